Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Globalization
Imports SOLTAVIK.Utils


Namespace Billing

    ''' <summary>
    ''' An order belonging to an account and a reseller. GrossAmount is recomputed here from the
    ''' item collections on every read. The item collections and the reseller load lazily on first
    ''' use, and an OrderId of -1 marks a new, unsaved order.
    ''' </summary>
    Public Class Order
        Inherits OrderBase


#Region "Variables & Constructor"

        'Constant variables.
        Private Const CLASS_NAME As String = "Order"

        'Variables.
        Private _orderId As Integer
        ''' <summary>
        ''' Only the id is held; Reseller loads the Account on demand.
        ''' </summary>
        Private _resellerId As Integer
        Private _friendlyName As String
        Private _status As OrderStatus
        ''' <summary>
        ''' These stay Nothing until their property is first read.
        ''' </summary>
        Private _planCosts As OrderPlanCostCollection
        Private _extraFeatureCosts As OrderExtraFeatureCostCollection
        Private _orderDomainRegistrations As OrderDomainRegistrationCollection

        'Standard Objects.
        Private _reseller As Account

        'Constructor.
        Public Sub New(ByVal OrderId As Integer, ByVal ResellerId As Integer, ByVal AccountId As Integer, ByVal FriendlyName As String, ByVal Status As OrderStatus, _
            ByVal NetAmount As Decimal, _
            ByVal DiscountAmount As Decimal, _
            ByVal DiscountPercentage As Decimal, _
            ByVal PromotionCode As String, _
            ByVal PromotionAmount As Decimal, _
            ByVal PromotionPercentage As Decimal, _
            ByVal TaxBandName As String, _
            ByVal TaxRate As Decimal, _
            ByVal TaxAmount As Decimal, _
            ByVal GrossAmount As Decimal, _
            ByVal CreationDate As DateTime, _
            ByVal LastModifiedDate As DateTime)

            'Call the OrderBase constructor.
            MyBase.New(AccountId, GrossAmount, NetAmount, DiscountAmount, DiscountPercentage, PromotionPercentage, PromotionAmount, PromotionCode, TaxBandName, TaxRate, TaxAmount, CreationDate, LastModifiedDate)

            'Log the creation of the object.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new Order object instance.")

            'Initialise internal variables.
            _orderId = OrderId
            _resellerId = ResellerId
            _friendlyName = FriendlyName
            _status = Status

            'Determine if the order is new.
            IsNew = (_orderId = -1)

        End Sub

#End Region

#Region "Public Read-Only Properties"

        ''' <summary>
        ''' Returns the first pending holder of this order. Deferred payments are searched first,
        ''' then credits not yet authorised, then form based gateway transactions; the result is
        ''' Nothing when none holds the order. Matching is by Key, the order id as text.
        ''' </summary>
        Public ReadOnly Property PendingPayment() As HelmDataObject
            Get

                'Return the transaction combination credit, deferred payment, or form based payment gateway transaction that contains this order.
                Dim returnObj As HelmDataObject = Nothing

                For Each deferredPaymentObj As DeferredPayment In Me.ParentAccount.Billing.DeferredPayments()
                    If deferredPaymentObj.Orders.Contains(Me.Key) = True Then
                        returnObj = deferredPaymentObj
                        Exit For
                    End If
                Next

                If returnObj Is Nothing Then
                    For Each creditObj As TransactionCredit In Me.ParentAccount.Billing.Credits()
                        ' An authorised credit no longer counts as pending, so it is skipped even
                        ' when it lists this order.
                        If creditObj.IsAuthorised = False AndAlso creditObj.Orders.Contains(Me.Key) = True Then
                            returnObj = creditObj
                            Exit For
                        End If
                    Next
                End If

                If returnObj Is Nothing Then
                    For Each payment As FormBasedPaymentGatewayTransaction In Me.ParentAccount.Billing.FormBasedPaymentGatewayTransactions
                        If payment.Orders.Contains(Me.Key) = True Then
                            returnObj = payment
                            Exit For
                        End If
                    Next
                End If

                Return returnObj
            End Get
        End Property
        ''' <summary>
        ''' Uses the same search order as PendingPayment but matches the order object itself rather
        ''' than its Key. The first hit ends the search.
        ''' </summary>
        Public Overrides ReadOnly Property PaymentPending() As Boolean
            Get

                'Return if a transaction combination credit, deferred payment, or form based payment gateway contains this order.
                Dim isPending As Boolean = False
                For Each deferredPaymentObj As DeferredPayment In Me.ParentAccount.Billing.DeferredPayments()
                    If deferredPaymentObj.Orders.Contains(Me) = True Then
                        isPending = True
                        Exit For
                    End If
                Next

                If isPending = False Then
                    For Each creditObj As TransactionCredit In Me.ParentAccount.Billing.Credits()
                        If Not creditObj.IsAuthorised AndAlso creditObj.Orders.Contains(Me) Then
                            isPending = True
                            Exit For
                        End If
                    Next
                End If

                If isPending = False Then
                    For Each payment As FormBasedPaymentGatewayTransaction In Me.ParentAccount.Billing.FormBasedPaymentGatewayTransactions
                        If payment.Orders.Contains(Me) = True Then
                            isPending = True
                            Exit For
                        End If
                    Next
                End If
                Return isPending

            End Get
        End Property
        ''' <summary>
        ''' Returns String.Empty when no holder is found. The text comes from a different member for
        ''' each holder: PaymentType.Description, PaymentSource or TransactionDescription.
        ''' </summary>
        Public Overrides ReadOnly Property PaymentPendingMethod() As String
            Get

                'Return the method of the transaction combination credit, deferred payment, or form based payment gateway transaction that contains this order.
                Dim returnString As String = String.Empty
                Dim isPending As Boolean = False

                For Each deferredPaymentObj As DeferredPayment In Me.ParentAccount.Billing.DeferredPayments()
                    If deferredPaymentObj.Orders.Contains(Me) = True Then
                        returnString = deferredPaymentObj.PaymentType.Description
                        isPending = True
                        Exit For
                    End If
                Next

                If isPending = False Then
                    For Each creditObj As TransactionCredit In Me.ParentAccount.Billing.Credits()
                        If Not creditObj.IsAuthorised AndAlso creditObj.Orders.Contains(Me) Then
                            returnString = creditObj.PaymentSource
                            isPending = True
                            Exit For
                        End If
                    Next
                End If

                If isPending = False Then
                    For Each payment As FormBasedPaymentGatewayTransaction In Me.ParentAccount.Billing.FormBasedPaymentGatewayTransactions
                        If payment.Orders.Contains(Me) = True Then
                            returnString = payment.TransactionDescription
                            isPending = True
                            Exit For
                        End If
                    Next
                End If
                Return returnString

            End Get
        End Property

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Loaded once on first use. If GetAccount leaves it Nothing, the next access tries again,
        ''' and members such as Precision then throw.
        ''' </summary>
        Friend ReadOnly Property Reseller() As Account
            Get

                If _reseller Is Nothing Then
                    AccountEngine.GetInstance.GetAccount(_resellerId, _reseller)
                End If

                Return _reseller

            End Get
        End Property
        Public ReadOnly Property ResellerId() As Integer
            Get
                Return _resellerId
            End Get
        End Property
        ''' <summary>
        ''' Reading this loads the reseller account; GrossAmount uses it for rounding.
        ''' </summary>
        Friend Overrides ReadOnly Property Precision() As Integer
            Get
                Return Reseller.Billing.Currency.DecimalPlaces
            End Get
        End Property
        Public Overrides ReadOnly Property GrossAmount() As Decimal
            Get

                'Variables.
                Dim tempGrossAmount As Decimal = 0

                'Calculate the plan cost, extra feature cost and domain registration gross amounts.
                For Each orderPlanCostObj As OrderPlanCost In Me.PlanCosts()
                    ' Each item adds its gross and its discount amount as stored, whatever the
                    ' sign. Example: a plan at 10.00 with discount -1.00 and a feature at 2.50
                    ' with quantity 3 and discount 0 give 10.00 - 1.00 + 7.50 = 16.50.
                    tempGrossAmount += orderPlanCostObj.GrossAmount
                    tempGrossAmount += orderPlanCostObj.DiscountAmount

                    For Each orderExtraFeatureCostObj As OrderExtraFeatureCost In orderPlanCostObj.ExtraFeatureCosts()
                        ' Quantity multiplies the gross only; DiscountAmount is added once per
                        ' feature line, not once per unit.
                        tempGrossAmount += (orderExtraFeatureCostObj.GrossAmount * orderExtraFeatureCostObj.Quantity)
                        tempGrossAmount += orderExtraFeatureCostObj.DiscountAmount
                    Next
                Next

                ' Features not tied to a plan cost. Nested features were counted in the loop
                ' above, so a feature held in both places would be counted twice.
                For Each orderExtraFeatureCostObj As OrderExtraFeatureCost In Me.ExtraFeatureCosts
                    tempGrossAmount += (orderExtraFeatureCostObj.GrossAmount * orderExtraFeatureCostObj.Quantity)
                    tempGrossAmount += orderExtraFeatureCostObj.DiscountAmount
                Next
                For Each DomainRegCostObject As OrderDomainRegistration In Me.DomainRegistrations()
                    ' Domain registrations have no quantity; each adds its gross once.
                    tempGrossAmount += DomainRegCostObject.GrossAmount
                    tempGrossAmount += DomainRegCostObject.DiscountAmount
                Next

                ' Rounds to the reseller currency's decimal places, halves away from zero: with 2
                ' places 16.125 becomes 16.13 and -16.125 becomes -16.13. The getter also stores
                ' the value in p_grossAmount, so that field is only current after this property
                ' has been read.
                p_grossAmount = Math.Round(tempGrossAmount, Precision, MidpointRounding.AwayFromZero)
                Return p_grossAmount

            End Get
        End Property
        ''' <summary>
        ''' The first access loads the collection for _orderId. Later accesses reuse the cached one
        ''' after Clean() and never call the engine again, so an order read before its first save
        ''' keeps what was loaded for id -1.
        ''' </summary>
        Public ReadOnly Property DomainRegistrations() As OrderDomainRegistrationCollection
            Get

                If _orderDomainRegistrations Is Nothing Then
                    _orderDomainRegistrations = New OrderDomainRegistrationCollection

                    OrderDomainRegistrationEngine.GetInstance().GetOrderDomainRegistrations(_orderId, _orderDomainRegistrations)
                Else
                    _orderDomainRegistrations.Clean()
                End If

                Return _orderDomainRegistrations

            End Get
        End Property
        ''' <summary>
        ''' Same caching as DomainRegistrations.
        ''' </summary>
        Public ReadOnly Property PlanCosts() As OrderPlanCostCollection
            Get
                If _planCosts Is Nothing Then
                    _planCosts = New OrderPlanCostCollection

                    OrderPlanCostEngine.GetOrderPlanCosts(_orderId, _planCosts)
                Else
                    _planCosts.Clean()
                End If

                Return _planCosts
            End Get
        End Property
        ''' <summary>
        ''' Same caching as DomainRegistrations.
        ''' </summary>
        Public ReadOnly Property ExtraFeatureCosts() As OrderExtraFeatureCostCollection
            Get

                If _extraFeatureCosts Is Nothing Then
                    _extraFeatureCosts = New OrderExtraFeatureCostCollection

                    OrderExtraFeatureCostEngine.GetInstance.GetOrderOrderExtraFeatureCosts(_orderId, _extraFeatureCosts)
                Else
                    _extraFeatureCosts.Clean()
                End If

                Return _extraFeatureCosts

            End Get
        End Property
        Public ReadOnly Property OrderId() As Integer
            Get
                Return _orderId
            End Get
        End Property
        ''' <summary>
        ''' The new value is ignored without error when it is unchanged or the UpdateAccount
        ''' permission is missing. Only an accepted change marks the object dirty for Save.
        ''' </summary>
        Public Property AccountId() As Integer
            Get
                Return p_accountId
            End Get
            Set(ByVal Value As Integer)

                'Check the user has permission to UPDATE (and CREATE) accounts.
                If Value <> p_accountId AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                    p_accountId = Value
                    IsDirty = True
                End If

            End Set
        End Property
        ''' <summary>
        ''' The comparison is case-sensitive, so a change of case alone counts as a change, and
        ''' Nothing over a non-empty name does too. The same UpdateAccount rule as AccountId
        ''' applies.
        ''' </summary>
        Public Property FriendlyName() As String
            Get
                Return _friendlyName
            End Get
            Set(ByVal Value As String)

                'Check the user has permission to UPDATE (and CREATE) accounts.
                If String.Compare(Value, _friendlyName, False, CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                    _friendlyName = Value
                    IsDirty = True
                End If

            End Set
        End Property
        Public ReadOnly Property Status() As OrderStatus
            Get
                Return _status
            End Get
        End Property
        ''' <summary>
        ''' Returns 0, the Integer default, when no promotion is attached.
        ''' </summary>
        Public ReadOnly Property PromotionAccountId() As Integer
            Get
                Dim returnValue As Integer
                If Me.Promotion IsNot Nothing Then
                    returnValue = Promotion.AccountId
                End If
                Return returnValue


            End Get
        End Property
        ''' <summary>
        ''' Counts only top-level items: extra feature costs held inside a plan cost add nothing.
        ''' Reading it loads any collection not yet loaded.
        ''' </summary>
        Private ReadOnly Property ItemCount() As Integer
            Get

                'Return the total number of domain registrations, plan costs and extra feature costs.
                Return ((Me.DomainRegistrations().Count() + Me.PlanCosts().Count() + Me.ExtraFeatureCosts().Count()))

            End Get
        End Property
        ''' <summary>
        ''' For an unsaved order this is "-1", and it changes once Save assigns the real id.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _orderId.ToString()
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Saves the base transactional data first. The order row is written only if that succeeds
        ''' and the caller has UpdateAccount. The base result object is reused and its response
        ''' overwritten, so a base failure is returned unchanged.
        ''' </summary>
        Public Overrides Function Save() As Result

            'Declare objects.
            Dim resultObj As Result = Nothing
            Dim responseObj As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Order {0} for Account Id {1}", _orderId, p_accountId))

            'Save the transactional data.
            resultObj = MyBase.Save()
            If resultObj.Status = ResponseStatus.Success Then

                'Check the user has permission.
                If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

                    'Check if the data object has changed.
                    If IsDirty OrElse IsNew Then
                        ' LastModifiedDateUTC is set before the engine call so the new time is
                        ' saved with the row. It stays set on the object even when the save fails.
                        Try

                            'Update the last modified date.
                            LastModifiedDateUTC = DateTime.UtcNow

                            'Attempt to save the object.
                            responseObj = OrderEngine.GetInstance.Save(Me)

                            'Check the response status i.e. was the save successful.
                            If responseObj.Status = ResponseStatus.Success Then

                                'Set the id of the object in case it has been created.
                                _orderId = responseObj.GetInteger()

                                ' _orderId now holds the id returned by the engine, which gives a
                                ' new order its real id and Key. Collections already loaded under
                                ' -1 are not reloaded.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Order '{0}'.", _orderId))

                                resultObj.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess", String.Format("OrderId={0}", _orderId))

                            Else

                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Order '{0}'.", _orderId))

                                resultObj.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError", String.Format("OrderId={0}", _orderId))
                                resultObj.AppendChild(responseObj)

                            End If
                        Catch exp As Exception

                            'Log the exception.
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Order.", exp.Message))

                            'Update the response to reflect the exception.
                            resultObj.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                            ' The log gets the message and the result gets the stack trace;
                            ' neither carries both.
                            resultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Order: {0}.", exp.StackTrace)
                        End Try
                    Else

                        'No data has changed. a save is not required.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Order '{0}'. A save is not required.", _orderId))

                        'The object has not changed, the save operation will be successful but a save will not be attempted against the database.
                        resultObj.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")

                    End If
                Else

                    ' Permission is checked before the dirty test, so a caller without
                    ' UpdateAccount gets SecurityError even when nothing changed.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Order.", SystemSetting.CurrentLogin.AccountId))

                    'Update the response to reflect the permission denied.
                    resultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            'Return the response.
            Return resultObj

        End Function
        ''' <summary>
        ''' Deletes the base data first. The order row is deleted only when that succeeds and the
        ''' caller has UpdateAccount, and the permission check runs only after MyBase.Delete has
        ''' completed.
        ''' </summary>
        Public Overrides Function Delete() As Result

            'Declare objects.
            Dim resultObj As Result = Nothing
            Dim responseObj As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Order Id {0}.", _orderId))

            'First delete the base object.
            resultObj = MyBase.Delete()
            If resultObj.Status = ResponseStatus.Success Then

                'Check the user has permission.
                If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                    Try

                        'Attempt to delete the child object.
                        responseObj = OrderEngine.GetInstance().Delete(Me)

                        'Check the response status i.e. was the delete successful.
                        If responseObj.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Order '{0}'.", _orderId))

                            resultObj.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess", String.Format("OrderId={0}", _orderId))

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Order '{0}'.", _orderId))

                            resultObj.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError", String.Format("OrderId={0}", _orderId))
                            resultObj.AppendChild(responseObj)

                        End If
                    Catch exp As Exception

                        'Log the exception.
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception '{0}' occurred while attempting to delete the Order.", exp.Message))

                        'Update the response to reflect the exception.
                        resultObj.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        resultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Order: {0}.", exp.StackTrace)
                    End Try
                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Order.", SystemSetting.CurrentLogin.AccountId))

                    'Update the response to reflect the permission denied.
                    resultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            'Return the response.
            Return resultObj

        End Function

        ''' <summary>
        ''' A new order is saved first so the registration is created under a real _orderId. On
        ''' success the new line is added to DomainRegistrations and returned through
        ''' OrderDomainRegistrationRef, and its id is set on the result. On failure the Ref argument
        ''' is left as passed.
        ''' </summary>
        Public Function AddDomainRegistration(ByVal Name As String, ByVal DomainRegistrationId As Integer, ByVal DomainRegistrationExtId As Integer, ByVal DomainRegistrationExtPeriodId As Integer, ByVal RegistrationType As DomainRegistration.Enumerators.DomainRegistrationTypeEnum, ByVal DomainName As String, ByVal TaxPercentage As Decimal, ByVal Cost As Decimal, ByVal PromotionCode As String, ByRef OrderDomainRegistrationRef As OrderDomainRegistration) As Result

            Dim OrderDomainRegistrationObject As Result = New Result
            Dim responseObj As Result = Nothing
            Dim newOrderDomainRegistration As OrderDomainRegistration = Nothing
            Dim SaveOrderFirst As Boolean = True

            'Log the action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddDomainRegistration", String.Format("Attempting to add the OrderDomainRegistration to Order Id '{0}'.", _orderId))

            Try
                'Check if the order object is new.
                If IsNew Then

                    'Attempt to save the order object, i.e. create.
                    responseObj = Save()

                    If responseObj.Status = ResponseStatus.Failure Then
                        ' When the parent save fails the create is skipped, and the failed save
                        ' result drives the failure branch below.
                        OrderDomainRegistrationObject.AdvancedErrors = "Could not save the parent Order"
                        SaveOrderFirst = False
                    End If
                End If
                If SaveOrderFirst = True Then
                    'Attempt to create the OrderDomainRegistration.
                    responseObj = OrderDomainRegistrationEngine.GetInstance.Create(_orderId, Name, DomainRegistrationExtId, DomainRegistrationExtPeriodId, RegistrationType, DomainName, TaxPercentage, Cost, PromotionCode, newOrderDomainRegistration)
                End If

                'Check the response status i.e. was the create successful.
                If responseObj.Status = ResponseStatus.Success Then

                    'Add to the integer to the result object.
                    OrderDomainRegistrationObject.SetInteger(newOrderDomainRegistration.orderDomainRegistrationId)

                    'Successfully created the OrderDomainRegistration, add it to the domain registrations of this Order.
                    DomainRegistrations.Add(newOrderDomainRegistration)

                    'Update the OrderDomainRegistration reference object to reflect the new id.
                    OrderDomainRegistrationRef = newOrderDomainRegistration

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddDomainRegistration", String.Format("Successfully added OrderDomainRegistration Id '{0}' to the Order Id '{1}'.", newOrderDomainRegistration.orderDomainRegistrationId, _orderId))
                    OrderDomainRegistrationObject.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationSuccess", String.Format("OrderDomainRegistrationId={0}", newOrderDomainRegistration.orderDomainRegistrationId))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddDomainRegistration", String.Format("Failed to add OrderDomainRegistration Id '{0}' to the Order Id '{1}'.", newOrderDomainRegistration.orderDomainRegistrationId, _orderId))

                    'Failed to add the OrderDomainRegistration, forward the response.
                    OrderDomainRegistrationObject.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationError", String.Format("OrderDomainRegistrationId={0}", newOrderDomainRegistration.orderDomainRegistrationId))
                    OrderDomainRegistrationObject.AppendChild(responseObj)

                End If
            Catch exp As Exception

                'Log the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddDomainRegistration", String.Format("The exception '{0}' occurred while attempting to add a OrderDomainRegistration to an Order.", exp.Message))

                'Update the response to reflect the exception.
                OrderDomainRegistrationObject.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                OrderDomainRegistrationObject.AdvancedErrors = String.Format("The following exception occurred while attempting to add a OrderDomainRegistration to an Order: {0}.", exp.StackTrace)
            End Try

            Return OrderDomainRegistrationObject

        End Function
        ''' <summary>
        ''' PlanCostRef must not be Nothing: it is read for the log line before the Try, so Nothing
        ''' throws to the caller instead of coming back as a Failure result. A new order is saved
        ''' first, as in AddDomainRegistration.
        ''' </summary>
        Public Function AddPlanCost(ByVal Name As String, ByVal OnlineServiceTypeCode As Integer, ByRef PlanCostRef As PlanCost) As Result

            Dim responseObj As Result = New Result()
            Dim resultObj As Result = Nothing
            Dim newOrderPlanCost As OrderPlanCost = Nothing
            Dim saveOrderFirst As Boolean = True

            'Log the action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddPlanCost", String.Format("Attempting to add the PlanCost Id '{0}' to Order Id '{1}'.", PlanCostRef.PlanCostId, _orderId))

            Try


                'Check if the order object is new.
                If IsNew Then

                    'Attempt to save the order object, i.e. create.
                    resultObj = Save()

                    If resultObj.Status = ResponseStatus.Failure Then
                        responseObj.AdvancedErrors = "Could not save the parent Order"
                        saveOrderFirst = False
                    End If

                End If

                If saveOrderFirst = True Then
                    'Attempt to create the plan cost.
                    resultObj = OrderPlanCostEngine.Create(_orderId, Name, OnlineServiceTypeCode, PlanCostRef, newOrderPlanCost)
                End If

                'Check the response status i.e. was the create successful.
                If resultObj.Status = ResponseStatus.Success Then

                    'Add to the integer to the result object.
                    responseObj.SetInteger(newOrderPlanCost.OrderPlanCostId)

                    'Successfully created the PlanCost, add the PlanCost to the plan costs of this Order.
                    PlanCosts.Add(newOrderPlanCost)

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddPlanCost", String.Format("Successfully added PlanCost Id '{0}' to the Order Id '{1}'.", PlanCostRef.PlanCostId, _orderId))
                    responseObj.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostSuccess", String.Format("PlanCostId={0}", PlanCostRef.PlanCostId))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddPlanCost", String.Format("Failed to add PlanCost Id '{0}' to the Order Id '{1}'.", PlanCostRef.PlanCostId, _orderId))

                    'Failed to add the plan cost, forward the response.
                    responseObj.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostError", String.Format("PlanCostId={0}", PlanCostRef.PlanCostId))
                    responseObj.AppendChild(resultObj)

                End If
            Catch exp As Exception

                'Log the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddPlanCost", String.Format("The exception '{0}' occurred while attempting to add a PlanCost to an Order.", exp.Message))

                'Update the response to reflect the exception.
                responseObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                responseObj.AdvancedErrors = String.Format("The following exception occurred while attempting to add a PlanCost to an Order: {0}.", exp.StackTrace)
            End Try

            Return responseObj

        End Function
        ''' <summary>
        ''' ExtraFeatureCostRef must not be Nothing, for the same reason as in AddPlanCost;
        ''' PackageRef is only read inside the Try. Unlike AddPlanCost, no id is set on the result,
        ''' and both success and failure use code 3.
        ''' </summary>
        Public Function AddExtraFeatureCost(ByRef PackageRef As Package, ByRef ExtraFeatureCostRef As ExtraFeatureCost, ByVal Quantity As Integer) As Result

            Dim responseObj As Result = New Result()
            Dim resultObj As Result = Nothing
            Dim newOrderExtraFeatureCost As OrderExtraFeatureCost = Nothing
            Dim saveOrderFirst As Boolean = True

            'Log the action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("Attempting to add the ExtraFeatureCost Id '{0}' to Order Id '{1}'.", ExtraFeatureCostRef.ExtraFeatureCostId, _orderId))
            Try

                'Check if the order object is new.
                If IsNew Then

                    'Attempt to save the order object, i.e. create.
                    resultObj = Save()

                    If resultObj.Status = ResponseStatus.Failure Then
                        responseObj.AdvancedErrors = "Could not save the parent Order"
                        saveOrderFirst = False
                    End If

                End If
                If saveOrderFirst = True Then
                    'Attempt to create the extra feature cost.
                    resultObj = OrderExtraFeatureCostEngine.GetInstance.Create(Structures.VoidValue.VoidInteger, _orderId, PackageRef.PackageId, Quantity, ExtraFeatureCostRef, newOrderExtraFeatureCost)
                End If

                'Check the response status i.e. was the create successful.
                If resultObj.Status = ResponseStatus.Success Then

                    'Successfully created the ExtraFeatureCost, add the ExtraFeatureCost to the extra feature costs of this Order.
                    ExtraFeatureCosts.Add(newOrderExtraFeatureCost)

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("Successfully added ExtraFeatureCost Id '{0}' to the Order Id '{1}'.", ExtraFeatureCostRef.ExtraFeatureCostId, _orderId))
                    responseObj.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess", String.Format("ExtraFeatureCostId={0}", ExtraFeatureCostRef.ExtraFeatureCostId))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("Failed to add ExtraFeatureCost Id '{0}' to the Order Id '{1}'.", ExtraFeatureCostRef.ExtraFeatureCostId, _orderId))

                    'Failed to add the extra feature cost, forward the response.
                    responseObj.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError", String.Format("ExtraFeatureCostId={0}", ExtraFeatureCostRef.ExtraFeatureCostId))
                    responseObj.AppendChild(resultObj)

                End If

            Catch exp As Exception

                'Log the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddExtraFeatureCost", String.Format("The exception '{0}' occurred while attempting to add an ExtraFeatureCost to an Order.", exp.Message))

                'Update the response to reflect the exception.
                responseObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                responseObj.AdvancedErrors = String.Format("The following exception occurred while attempting to add a ExtraFeatureCost to an Order: {0}.", exp.StackTrace)

            End Try

            Return responseObj

        End Function
        ''' <summary>
        ''' Returns the promotion's discount as a negative amount. A non-zero MoneyWorth wins over
        ''' PercentageWorth and is capped at GrossValue; a percentage of 100 or more takes the whole
        ''' gross. Example: gross 80 with MoneyWorth 100 gives -80, and gross 80 at 25% gives -20.
        ''' Any exception, such as a Nothing promotion, is logged and 0 is returned.
        ''' </summary>
        Public Shared Function CalculatePromotionDiscount(ByVal GrossValue As Decimal, ByRef PromotionObj As Promotion) As Decimal

            'Declare variables.
            Dim originalValue As Decimal

            Try

                'Calculate the discount.
                'Handle Denominated Promotions.
                If PromotionObj.MoneyWorth <> 0 Then

                    If PromotionObj.MoneyWorth > GrossValue Then
                        originalValue = GrossValue
                    Else
                        originalValue = PromotionObj.MoneyWorth
                    End If

                Else
                    'Handle Percentage Promotions.
                    If PromotionObj.PercentageWorth >= 100 Then
                        originalValue = GrossValue
                    Else
                        ' Divides before multiplying and does not round: 33.33 at 15% gives
                        ' 4.9995, which is left for the caller to round.
                        originalValue = GrossValue / 100 * PromotionObj.PercentageWorth
                    End If
                End If

                'We want - discount.
                originalValue -= (2 * originalValue)

            Catch ex As Exception

                'Log the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CalculateDiscount", String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))

            End Try

            ' originalValue - 2 * originalValue equals -originalValue, so a discount of 20 comes
            ' back as -20.
            Return originalValue

        End Function
        ''' <summary>
        ''' Works only for orders of the caller's own customers that are at AwaitingPayment. It
        ''' raises the invoice and settles it with Pay(False, False) instead of the instant Pay().
        ''' The outcome is reported with code 7.
        ''' </summary>
        Public Function ManualComplete() As Result

            Dim resultObj As New Result, responseObj As Result = Nothing

            'Ensure that the Parent Account is OK. You can only manually complete your customers' orders.
            If SystemSetting.CurrentLogin.ParentAccount.Customers(True).Contains(Me.ParentAccount) = False Then
                resultObj.SetResponse(ResponseStatus.Failure, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError")
                resultObj.AdvancedErrors = "The order that you are trying to complete must belong to one of your customers."
            ElseIf Me.Status <> OrderStatus.AwaitingPayment Then
                resultObj.SetResponse(ResponseStatus.Failure, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError")
                resultObj.AdvancedErrors = "The order is not currently at the Awaiting Payment status."
            Else

                responseObj = IncrementStatus(Nothing, False, True)
                If responseObj.Status = ResponseStatus.Success Then
                    resultObj.SetResponse(ResponseStatus.Success, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess")
                Else
                    resultObj.SetResponse(ResponseStatus.Failure, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError")
                    resultObj.AppendChild(responseObj)
                End If
            End If

            Return resultObj

        End Function

        ''' <summary>
        ''' Advances the status of this order
        ''' </summary>
        ''' <returns>A result object confirming the outcome of the task</returns>
        ''' <remarks>
        ''' Use <c>GenerateInvoice()</c>
        ''' followed by <c>Invoice.Pay()</c> when this method
        ''' fails, or when you need a greater control over the order process.
        ''' </remarks>
        Public Function IncrementStatus() As Result
            Return IncrementStatus(True)
        End Function

        ''' <summary>
        ''' Advances the status of this order
        ''' </summary>
        ''' <param name="Pay">
        ''' Whether to attempt an immediate settlement
        ''' of the invoice, if any
        ''' </param>
        ''' <returns>A result object confirming the outcome of the task</returns>
        ''' <remarks>
        ''' Use <c>GenerateInvoice()</c>
        ''' followed by <c>Invoice.Pay()</c> when this method
        ''' fails, or when you need a greater control over the order process.
        ''' </remarks>
        Friend Function IncrementStatus(ByVal Pay As Boolean) As Result
            Return IncrementStatus(Nothing, Pay, False)
        End Function
        ''' <summary>
        ''' Advances the status of this order
        ''' </summary>
        ''' <param name="InvoiceObj">Returns the invoice if generated</param>
        ''' <param name="Pay">
        ''' Whether to attempt an immediate settlement
        ''' of the invoice, if any
        ''' </param>
        ''' <param name="ManualComplete">
        ''' Whether to attempt a completion of the invoice
        ''' manually by an operator
        ''' </param>
        ''' <returns>A result object confirming the outcome of the task</returns>
        ''' <remarks>
        ''' Use <c>GenerateInvoice()</c>
        ''' followed by <c>Invoice.Pay()</c> when this method
        ''' fails, or when you need a greater control over the order process.
        ''' </remarks>
        Friend Function IncrementStatus(ByRef InvoiceObj As Invoice, ByVal Pay As Boolean, ByVal ManualComplete As Boolean) As Result

            'Declare objects.
            Dim resultObj As New Result, responseObj As New Result

            ' For any starting status other than New or AwaitingPayment only the number advances;
            ' responseObj is then the fresh Result created above, and its status decides the
            ' outcome. _status is not put back when a step fails, so this instance keeps the
            ' advanced value after a failed call.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IncrementStatus", String.Format("Attempting to increment status for Order Id '{0}' from '{1}'.", _orderId, _status.ToString()))

            'Increment the status.
            Try

                'Increment the order.
                _status = CType(_status + 1, OrderStatus)

                ' Increments based on Current Status
                Select Case _status - 1
                    ' The case is picked from the status before the increment above, so this
                    ' branch runs when the order was New. _status already holds the next value,
                    ' and that value is what the Save below writes.
                    Case OrderStatus.[New]

                        'Try and Confirm the Costs 
                        For Each orderPlanCostObj As Billing.OrderPlanCost In PlanCosts()
                            ' Stops at the first failed confirmation. Costs confirmed before it
                            ' are not undone here, and the later groups are skipped because each
                            ' one checks responseObj first.
                            responseObj = orderPlanCostObj.ConfirmCosts()
                            If responseObj.Status = ResponseStatus.Failure Then
                                Exit For
                            End If
                        Next

                        If responseObj.Status = ResponseStatus.Success Then
                            'Try and Confirm the Extra Costs 
                            For Each orderExtraFeatureObj As OrderExtraFeatureCost In ExtraFeatureCosts
                                responseObj = orderExtraFeatureObj.ConfirmCosts()
                                If responseObj.Status = ResponseStatus.Failure Then
                                    Exit For
                                End If
                            Next
                        End If

                        If responseObj.Status = ResponseStatus.Success Then
                            'Try and Confirm the Domain Registration Costs
                            For Each DomainReg As OrderDomainRegistration In DomainRegistrations
                                responseObj = DomainReg.ConfirmCosts()
                                If responseObj.Status = ResponseStatus.Failure Then
                                    Exit For
                                End If
                            Next
                        End If

                        'Check to see if the addons were added.
                        If responseObj.Status = ResponseStatus.Success Then

                            'The data object has changed.
                            IsDirty = True
                            ' IsDirty is forced so Save writes the row even when no other field
                            ' changed, which stores the advanced status.
                            responseObj = Me.Save()

                        End If

                    ' Runs when the order was AwaitingPayment. GenerateInvoice advances _status
                    ' one more step when it succeeds, so this path leaves the order two values
                    ' past AwaitingPayment. Pay is tested before ManualComplete, so when both are
                    ' True the instant Pay() is used.
                    Case OrderStatus.AwaitingPayment


                        responseObj = GenerateInvoice(InvoiceObj)

                        If responseObj.Status = ResponseStatus.Success AndAlso Pay Then
                            'Attempt Instant Completion
                            responseObj = InvoiceObj.Pay()
                        ElseIf responseObj.Status = ResponseStatus.Success AndAlso ManualComplete Then
                            'Attempt Manual Completion
                            responseObj = InvoiceObj.Pay(False, False)
                        End If

                End Select

                'Check to see if the status has been successful.
                If responseObj.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IncrementStatus", String.Format("Successfully incremented the status of Order Id '{0}'.", _orderId))

                    'Return the result.
                    resultObj.SetResponse(ResponseStatus.Success, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IncrementStatus", String.Format("Failed to increment the status of Order Id '{0}'.", _orderId))

                    'Return the response.
                    resultObj.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderError")
                    resultObj.AppendChild(responseObj)

                End If

            Catch exp As Exception

                'Log the exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IncrementStatus", String.Format("The exception '{0}' occurred while attempting to increment the Order status.", exp.Message))

                'Update the response to reflect the exception.
                resultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                resultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to increment the Order status: {0}.", exp.StackTrace)

            End Try

            Return resultObj

        End Function
        ''' <summary>
        ''' Raises an invoice for this order on a connection opened here. It adds a debit for each
        ''' plan cost, each feature and each domain registration, and creates a domain registration
        ''' record for each registration. It then advances the status and saves. Steps stop at the
        ''' first failure, and the transaction is committed only when the final result is Success
        ''' and rolled back otherwise. InvoiceObj receives the created invoice.
        ''' </summary>
        Public Function GenerateInvoice(ByRef InvoiceObj As Invoice) As Result

            'Initialise internal variables.
            Dim sqlConn As New SqlConnection
            Dim cnnTran As SqlTransaction = Nothing
            Dim resultObj As New Result
            sqlConn.ConnectionString = HelmData.GetInstance().GetConnStr()
            sqlConn.Open()
            ' The due date below is today's UTC date plus the parent account's CreditDays. With 14
            ' credit days, an invoice raised at any hour of day D is due at 00:00 on day D+14.
            cnnTran = sqlConn.BeginTransaction("CreateInvoice")
            'Create the order invoice.
            resultObj = InvoiceEngine.GetInstance().Create(Me.AccountId, "!$%NULL%$!", DateTime.UtcNow.Date.AddDays(ParentAccount.Billing.CreditDays), Me.NetAmount, Me.TaxAmount, Me.DiscountAmount, Me.GrossAmount, _
                Me.DiscountPercentage, Me.PromotionCode, Me.PromotionAccountId, Me.PromotionAmount, Me.PromotionPercentage, Me.TaxApplies, Me.TaxBandName, Me.TaxRate, False, Nothing, InvoiceObj)
            If resultObj.Status = ResponseStatus.Success Then

                'Loop through each plan cost, and for each plan cost
                'loop through each extra feature cost, generating an transaction
                'debit for them.
                For Each PlanCost As OrderPlanCost In PlanCosts()

                    Dim PlanDebit As PlanTransactionDebit = Nothing
                    ' Plan debits are raised with quantity 1. PlanDebit is kept so that the plan's
                    ' nested features below attach to its DebitId.
                    resultObj = InvoiceObj.AddPlanDebit(PlanCost.PlanId, PlanCost.PackageId, PlanCost.ItemName, PlanCost.OnlineServiceTypeCode, _
                    PlanCost.Recurrence, PlanCost.RecurrenceType, PlanCost.RecurringFee, Structures.VoidValue.VoidInteger, _
                    PlanCost.Name, PlanCost.GrossAmount, Me.TaxBand.Percentage, 1, PlanCost.PlanCostId, PlanCost.PromotionCode, PlanCost.DiscountAmount, Structures.VoidValue.VoidInteger, PlanDebit)

                    If resultObj.Status = ResponseStatus.Failure Then
                        Exit For
                    ElseIf resultObj.Status = ResponseStatus.Success Then
                        ' Entered only on Success. Any other non-failure status skips this plan's
                        ' features without ending the loop.
                        For Each ExtraFeatureCost As OrderExtraFeatureCost In PlanCost.ExtraFeatureCosts
                            Dim ExtraFeatureDebit As ExtraFeatureTransactionDebit = Nothing
                            ' The feature name is looked up in ParentAccount.AvailablePlans for
                            ' this plan, so the plan must still be available to the parent account
                            ' when the invoice is raised.
                            resultObj = InvoiceObj.AddExtraFeatureDebit(ExtraFeatureCost.ExtraFeatureId, ExtraFeatureCost.PackageExtraFeatureId, _
                            PlanDebit.DebitId, Structures.VoidValue.VoidInteger, _
                             ExtraFeatureCost.Recurrence, ExtraFeatureCost.RecurrenceType, ExtraFeatureCost.RecurringFee, Structures.VoidValue.VoidInteger, _
                            Me.ParentAccount.AvailablePlans(PlanCost.PlanId).ExtraFeatures(ExtraFeatureCost.ExtraFeatureId).Name, _
                            ExtraFeatureCost.GrossAmount, Me.TaxBand.Percentage, ExtraFeatureCost.Quantity, ExtraFeatureCost.ExtraFeatureCostId, _
                            ExtraFeatureCost.PromotionCode, ExtraFeatureCost.DiscountAmount, Structures.VoidValue.VoidInteger, ExtraFeatureDebit)

                            If resultObj.Status = ResponseStatus.Failure Then
                                Exit For
                            End If
                        Next
                    End If
                Next

                'Loop through the extra feature costs and add them to the package.
                If resultObj.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GenerateInvoice", "Add Extra Features To Existing Packages.")

                    For Each ExtraFeatureCost As OrderExtraFeatureCost In ExtraFeatureCosts()

                        Dim packageObj As Package = ParentAccount.Packages(ExtraFeatureCost.PackageId)

                        ' A feature on an existing package is invoiced only when the package is
                        ' found in ParentAccount.Packages. Otherwise the cost is skipped with no
                        ' debit, and resultObj keeps its previous status.
                        If Not packageObj Is Nothing Then

                            Dim ExtraFeatureDebit As ExtraFeatureTransactionDebit = Nothing
                            ' These debits hang off the invoice's InvoiceId and the existing
                            ' PackageId rather than a plan debit. The name comes from the
                            ' package's parent plan.
                            resultObj = InvoiceObj.AddExtraFeatureDebit(ExtraFeatureCost.ExtraFeatureId, ExtraFeatureCost.PackageExtraFeatureId, _
                                        InvoiceObj.InvoiceId, ExtraFeatureCost.PackageId, _
                                         ExtraFeatureCost.Recurrence, ExtraFeatureCost.RecurrenceType, ExtraFeatureCost.RecurringFee, Structures.VoidValue.VoidInteger, _
                                        CType(ParentAccount.Packages(ExtraFeatureCost.PackageId), Package).ParentPlan.AvailableExtraFeatures(True).Entry(ExtraFeatureCost.ExtraFeatureId).Name, _
                                        ExtraFeatureCost.GrossAmount, Me.TaxBand.Percentage, ExtraFeatureCost.Quantity, ExtraFeatureCost.ExtraFeatureCostId, _
                                        ExtraFeatureCost.PromotionCode, ExtraFeatureCost.DiscountAmount, Structures.VoidValue.VoidInteger, ExtraFeatureDebit)

                        End If
                        If resultObj.Status = ResponseStatus.Failure Then
                            Exit For
                        End If

                    Next
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GenerateInvoice", "Finished Adding Extra Features To Existing Packages.")

                    'Add The DomainRegistrationPackages As transactions
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GenerateInvoice", "Add Domain Registration Requests.")

                    For Each DomainReg As OrderDomainRegistration In DomainRegistrations
                        Dim TmpDescription As String = ""
                        ' Registration types other than Register, Renew and Transfer leave the
                        ' description empty here and the status below at the enum's zero value.
                        Select Case DomainReg.RegistrationType
                            Case DomainRegistration.Enumerators.DomainRegistrationTypeEnum.Register
                                TmpDescription = String.Format("{0} {1}", TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 36), DomainReg.DomainName)
                            Case DomainRegistration.Enumerators.DomainRegistrationTypeEnum.Renew
                                TmpDescription = String.Format("{0} {1}", TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 37), DomainReg.DomainName)
                            Case DomainRegistration.Enumerators.DomainRegistrationTypeEnum.Transfer
                                TmpDescription = String.Format("{0} {1}", TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 38), DomainReg.DomainName)
                        End Select
                        'Create The domainRegistration
                        'Add Registration to Helm3 with status of
                        Dim tempDomainRegistrationStatus As DomainRegistration.Enumerators.DomainRegistrationStatusEnum
                        Select Case DomainReg.RegistrationType
                            Case DomainRegistration.Enumerators.DomainRegistrationTypeEnum.Register
                                tempDomainRegistrationStatus = DomainRegistration.Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment
                            Case DomainRegistration.Enumerators.DomainRegistrationTypeEnum.Renew
                                tempDomainRegistrationStatus = DomainRegistration.Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment
                            Case DomainRegistration.Enumerators.DomainRegistrationTypeEnum.Transfer
                                tempDomainRegistrationStatus = DomainRegistration.Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment
                        End Select

                        Dim domainRegistrationExtObj As DomainRegistration.DomainRegistrationExt = Nothing
                        resultObj = DomainRegistration.DomainRegistrationExtEngine.GetInstance.GetDomainRegistrationExt(DomainReg.DomainRegistrationExtId, domainRegistrationExtObj)

                        ' Any status other than Failure continues, here and for the registrar and
                        ' save steps below.
                        If resultObj.Status <> ResponseStatus.Failure Then

                            Dim registrarObj As DomainRegistration.Registrar = Nothing
                            ' registrarObj is loaded only to confirm the registrar exists; a
                            ' Failure here ends the loop for all remaining registrations.
                            resultObj = DomainRegistration.RegistrarEngine.GetInstance.GetRegistrar(domainRegistrationExtObj.Registrar.RegistrarId, registrarObj)

                            If resultObj.Status <> ResponseStatus.Failure Then

                                'Create a shopping basket registration item for this domain registration.
                                Dim basketDomainRegistrationItem As DomainRegistration.DomainRegistration = New Core.DomainRegistration.DomainRegistration(-1, _
                                    Me.p_accountId, DomainReg.DomainRegistrationExtId, tempDomainRegistrationStatus, _
                                    True, DomainReg.DomainRegistrationExtPeriodId, DomainReg.DomainRegistrationExtPeriodId, DomainReg.DomainName, Structures.VoidValue.VoidInteger64, Structures.VoidValue.VoidInteger64, True, _
                                    domainRegistrationExtObj.ExtensionName, True, _
                                    -1, "", False, _
                                    "!$%NULL%$!", DateTime.Now, DateTime.Now)
                                ' Saving with id -1 creates a new domain registration record in
                                ' the status chosen above; its new id is then copied onto the
                                ' order line.
                                resultObj = basketDomainRegistrationItem.Save()

                                If resultObj.Status <> ResponseStatus.Failure Then
                                    'save the basket domain registration id to the order domain registration, it enabled returning to cancel a domain regwhen not allowed post registration.
                                    DomainReg.DomainRegistrationId = basketDomainRegistrationItem.DomainRegistrationId
                                    ' Saving the order line keeps the link. A failure ends the
                                    ' loop before any properties or debit are added for this
                                    ' domain.
                                    resultObj = DomainReg.Save()

                                    If resultObj.Status = ResponseStatus.Failure Then
                                        Exit For
                                    End If

                                    'Order the Domain Registration Property As Added by Customers 
                                    Dim BasketdomainRegistrationProperty As DomainRegistration.DomainRegistrationPropertyCollection = basketDomainRegistrationItem.DomainRegistrationProperties()
                                    Dim orderDomainRegistrationProperties As OrderDomainRegistrationPropertyCollection = DomainReg.OrderDomainRegistrationProperties
                                    ' A failed property create only ends this inner loop.
                                    ' resultObj is then replaced by the debit call below, so a
                                    ' property failure does not by itself stop the invoice.
                                    For Each property_ As OrderDomainRegistrationProperty In orderDomainRegistrationProperties
                                        Dim newProperty As DomainRegistration.DomainRegistrationProperty = Nothing
                                        resultObj = BasketdomainRegistrationProperty.Create(property_.PropertyName, property_.PropertyValue, newProperty)
                                        If resultObj.Status = ResponseStatus.Failure Then
                                            Exit For
                                        End If
                                    Next
                                    'Add this registration to the invoice as a domain registration debit.
                                    resultObj = InvoiceObj.AddDomainRegistrationDebit(DomainReg.DomainRegistrationId, DomainReg.DomainRegistrationExtId, DomainReg.DomainRegistrationExtPeriodId, DomainReg.RegistrationType, TmpDescription, DomainReg.GrossAmount, Me.TaxBand.Percentage)
                                    ' The debit is added only after the registration record
                                    ' exists, so it carries the saved DomainRegistrationId.
                                    If resultObj.Status = ResponseStatus.Failure Then
                                        Exit For
                                    End If
                                Else
                                    Exit For
                                End If

                            Else

                                Exit For
                            End If
                        Else
                            Exit For
                        End If
                    Next


                End If

            End If

            'Check to see if the status has been successful.
            If resultObj.Status = ResponseStatus.Success Then

                'Change the status of this order now that an invoice exists for it.
                _status = CType(_status + 1, OrderStatus)

                'The data object has changed.
                IsDirty = True
                ' The status advances one step above. The result of this Save is what decides
                ' commit or rollback below.
                resultObj = Me.Save()

            End If

            'End the current running transaction.
            If Not cnnTran Is Nothing Then
                'Check to see if the create was successful or not and 
                'if we need to rollback or commit.
                If resultObj.Status = ResponseStatus.Success Then
                    cnnTran.Commit()
                Else
                    cnnTran.Rollback()
                End If
            End If

            'Release the connection.
            sqlConn.Close()

            ' The notification goes out only after a commit, so a rolled-back invoice never raises
            ' PurchaseInvoiceRaised.
            If resultObj.Status = ResponseStatus.Success Then
                'Send Purchase Notification
                InvoiceObj.SendNotification(Invoice.InvoiceNotificationType.PurchaseInvoiceRaised)
            End If

            'Return the result.
            Return resultObj

        End Function
        ''' <summary>
        ''' Deletes the line, then deletes the whole order once ItemCount reaches zero, so removing
        ''' the last item removes the order as well. If the order delete fails, the line is already
        ''' gone and the result reports failure.
        ''' </summary>
        Public Function RemoveDomainRegistration(ByRef DomainReg As OrderDomainRegistration) As Result

            'Declare objects.
            Dim resultObj As Result
            Dim returnResultObj As New Result

            'Initialise variables.
            Dim success As Boolean = True

            Try
                'Attempt to remove the Domain Registration from the database.
                resultObj = DomainReg.Delete()

                'Check if the deletion was successful.
                If resultObj.Status = ResponseStatus.Failure Then success = False

                'Check if the delete was successful and this order
                'can be deleted safely, i.e. there are no addon costs
                'that the account has purchased linked to this order 
                'or Domain Registrations
                If success AndAlso ItemCount() = 0 Then

                    'Attempt to delete this order.
                    resultObj = Me.Delete()

                    'Check if the deletion was successful.
                    If resultObj.Status = ResponseStatus.Failure Then success = False

                End If

                'Check the success status and return the result.
                If success Then
                    returnResultObj.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationSuccess")
                Else
                    returnResultObj.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationError")
                    returnResultObj.AppendChild(resultObj)
                End If


            Catch exp As Exception
                'An exception occurred, inform the UI and return the result object that
                'was populated above.
                returnResultObj.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDomainRegistrationError")
                returnResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to remove the OrderDomainRegistration: {0} {1}", exp.Message, exp.StackTrace)
            End Try

            'Return the resultant object.
            Return returnResultObj

        End Function
        ''' <summary>
        ''' Same flow as RemoveDomainRegistration for a plan cost, reported with code 2.
        ''' </summary>
        Public Function RemovePlanCost(ByRef PlanCost As OrderPlanCost) As Result

            'Declare objects.
            Dim resultObj As Result
            Dim returnResultObj As New Result

            'Initialise variables.
            Dim success As Boolean = True

            Try

                'Attempt to remove the plan cost from the database.
                resultObj = PlanCost.Delete()

                'Check if the deletion was successful.
                If resultObj.Status = ResponseStatus.Failure Then success = False

                'Check if the delete was successful and this order
                'can be deleted safely, i.e. there are no addon costs
                'that the account has purchased linked to this order.
                If success AndAlso ItemCount() = 0 Then

                    'Attempt to delete this order.
                    resultObj = Me.Delete()

                    'Check if the deletion was successful.
                    If resultObj.Status = ResponseStatus.Failure Then success = False

                End If

                'Check the success status and return the result.
                If success Then
                    returnResultObj.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostSuccess")
                Else
                    returnResultObj.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostError")
                    returnResultObj.AppendChild(resultObj)
                End If
            Catch exp As Exception
                'An exception occurred, inform the UI and return the result object that
                'was populated above.
                returnResultObj.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderPlanCostError")
                returnResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to remove the OrderPlanCost: {0} {1}", exp.Message, exp.StackTrace)
            End Try

            'Return the resultant object.
            Return returnResultObj

        End Function
        ''' <summary>
        ''' Same flow as RemoveDomainRegistration for an extra feature cost, reported with code 1.
        ''' </summary>
        Public Function RemoveExtraFeatureCost(ByVal ExtraFeatureCost As OrderExtraFeatureCost) As Result

            'Declare objects.
            Dim resultObj As Result
            Dim returnResultObj As New Result

            'Initialise variables.
            Dim success As Boolean = True

            Try

                'Attempt to remove the extra feature cost from the database.
                resultObj = ExtraFeatureCost.Delete()

                'Check if the deletion was successful.
                If resultObj.Status = ResponseStatus.Failure Then success = False

                'Check if the delete was successful and this order
                'can be deleted safely, i.e. there are no addon costs
                'that the account has purchased linked to this order.
                If success AndAlso ItemCount() = 0 Then

                    'Attempt to delete this order.
                    resultObj = Me.Delete()

                    'Check if the deletion was successful.
                    If resultObj.Status = ResponseStatus.Failure Then success = False

                End If

                'Check the success status and return the result.
                If success Then
                    returnResultObj.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderExtraFeatureCostSuccess")
                Else
                    returnResultObj.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderExtraFeatureCostError")
                    returnResultObj.AppendChild(resultObj)
                End If

            Catch exp As Exception
                'An exception occurred, inform the UI and return the result object that
                'was populated above.
                returnResultObj.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingOrderExtraFeatureCostError")
                returnResultObj.AdvancedErrors = String.Format("An exception occurred while attempting to remove the OrderExtraFeatureCost: {0} {1}", exp.Message, exp.StackTrace)
            End Try

            'Return the resultant object.
            Return returnResultObj

        End Function

#End Region

    End Class

End Namespace
