#Region " Imports "

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Interfaces
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing

    ''' <summary>
    ''' PlanRecurringTransaction class.
    ''' </summary>
    Public Class PlanRecurringTransaction
        Inherits RecurringTransaction

#Region " Private Members "

        Private Const ClassName As String = "PlanRecurringTransaction"
        Private _planCostId As Integer
        Private _packageId As Integer
        Private _parentPlanCost As PlanCost = Nothing
        Private _planPromotion As PlanPromotion

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of the PlanRecurringTransaction class.
        ''' </summary>
        Friend Sub New( _
                ByVal RecurringTransactionId As Integer, _
                ByVal PlanCostId As Integer, _
                ByVal PackageId As Integer, _
                ByVal AccountId As Integer, _
                ByVal Description As String, _
                ByVal StartDate As DateTime, _
                ByVal Recurrence As Integer, _
                ByVal RecurrenceType As RecurringTransactionIntervalEnum, _
                ByVal RecurringFee As Decimal, _
                ByVal NextRecurrence As DateTime, _
                ByVal LastRecurrence As Long, _
                ByVal PromotionCode As String, _
                ByVal Quantity As Integer, _
                ByVal CreationDate As DateTime, _
                ByVal LastModifiedDate As DateTime, _
                ByVal PromotionDurationType As Integer, _
                ByVal PromotionDuration As Integer, _
                ByVal PromotionInterval As CostIntervalTypeEnum, _
                ByVal PromotionMoneyWorth As Decimal, _
                ByVal PromotionPercentageworth As Decimal _
                )
            ' The base class receives every shared field. Only the plan cost and package ids are
            ' kept here.
            MyBase.New( _
                RecurringTransactionId, AccountId, Description, StartDate, Recurrence, _
                RecurrenceType, RecurringFee, NextRecurrence, LastRecurrence, PromotionCode, Quantity, _
                CreationDate, LastModifiedDate, PromotionDurationType, PromotionDuration, _
                PromotionInterval, PromotionMoneyWorth, PromotionPercentageworth _
                )

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            ' The fields are set directly rather than through the PlanCostId property, so a
            ' freshly built object is not marked dirty.
            _planCostId = PlanCostId
            _packageId = PackageId
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Gets or sets the PlanCostId property.
        ''' </summary>
        Public Property PlanCostId() As Integer
            Get
                Return _planCostId
            End Get
            Set(ByVal Value As Integer)
                _planCostId = Value
                ' Clear the cached plan cost so the next ParentPlanCost read loads the cost for
                ' the new id.
                _parentPlanCost = Nothing
                IsDirty = True
            End Set
        End Property

        ''' <summary>
        ''' Gets the PackageId property.
        ''' </summary>
        Public ReadOnly Property PackageId() As Integer
            Get
                Return _packageId
            End Get
        End Property

        ''' <summary>
        ''' Gets the ParentPlanCost property.
        ''' </summary>
        Public ReadOnly Property ParentPlanCost() As PlanCost
            Get
                If _parentPlanCost Is Nothing Then
                    ' GetPlanCost fills the field through its ByRef argument. If it leaves the
                    ' field as Nothing, every later read repeats the lookup.
                    PlanCostEngine.GetPlanCost(_planCostId, _parentPlanCost)
                End If

                Return _parentPlanCost
            End Get
        End Property

        ''' <summary>
        ''' Gets the DiscountAmount property.
        ''' </summary>
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Dim PromoObj As PlanPromotion
                Dim ChargeDiscount As Decimal = 0

                Try
                    'Only perform the discount operation if the recurring tx has a promo code associated to it.
                    If PromotionCode <> "!$%NULL%$!" Then
                        ' A promotion left as Nothing throws on the next line. That exception,
                        ' like any other here, is logged and the property returns 0, so a failed
                        ' lookup never produces a discount.
                        PromoObj = RecurringPromotion

                        'Only perform the discount operation if the promotion is available for recurrence
                        If PromoObj.IsAvailableOnRecurrence Then
                            ' A non-zero MoneyWorth always wins. PercentageWorth is used only when
                            ' MoneyWorth is exactly 0. Example: a worth of 30 on a fee of 20 is
                            ' capped at 20, and the result is -20 after negation.
                            If PromoObj.MoneyWorth <> 0 Then
                                'If the monetary value of the promotion is greater than the cost of the item, the discount should equal the cost of the item
                                If PromoObj.MoneyWorth > RecurringFee Then
                                    ChargeDiscount = RecurringFee
                                Else
                                    ChargeDiscount = PromoObj.MoneyWorth
                                End If
                            Else
                                'If the percentage value of the promotion is 100 or greater, the discount should equal the cost of the item
                                If PromoObj.PercentageWorth >= 100 Then
                                    ChargeDiscount = RecurringFee
                                Else
                                    ' Example with a 2-decimal currency: a fee of 25.00 at 15
                                    ' gives 3.75. A fee of 2.50 at 5 gives 0.125, which rounds
                                    ' away from zero to 0.13 rather than to the even 0.12.
                                    ChargeDiscount = Decimal.Round((RecurringFee / 100) * PromoObj.PercentageWorth, ParentAccount.Parent.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
                                End If
                            End If
                        End If

                        'Since the discount value is subtracted from the bill, we want the value to be a negative, irrespective of whether or not it is a money/percentage value.
                        ChargeDiscount *= -1
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DiscountAmount", _
                        String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))

                End Try

                ' The result is never positive. It is 0 when there is no promo code, when the
                ' promotion is not available on recurrence, or when an error occurs.
                Return ChargeDiscount
            End Get
        End Property

        ''' <summary>
        ''' Gets the recurring promotion
        ''' </summary>
        Public ReadOnly Property RecurringPromotion() As PlanPromotion
            Get
                If _planPromotion Is Nothing Then
                    ' This lookup reads ParentPlanCost, so it may first load the plan cost. The
                    ' promotion is cached after the first lookup, and changing PlanCostId does not
                    ' clear this cache.
                    PlanPromotionEngine.GetInstance.GetPromotion(Me.PromotionCode, Me.ParentPlanCost.PlanId, Me.ParentAccount.Parent.AccountId, _planPromotion)
                End If
                Return _planPromotion
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' This Save() method overrides the Save() method in the parent class.
        ''' </summary>
        ''' <returns>An instance of a Result object.</returns>
        Public Overrides Function Save() As Result
            Dim res As Result = Nothing
            Dim ires As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                String.Format("Attempting to save the Plan Recurring Transaction Id {0}.", RecurringTransactionId))

            'Validate the object hierarchy before proceeding. Everything must be valid in order to save.
            res = MyBase.Save()

            ' When base validation fails, its result is returned unchanged and no permission check
            ' or database call happens. OrElse short-circuits, so CheckPermission runs only when
            ' the login is not the owner creating a new record. Owners may create but not update
            ' without the permission.
            If res.Status = ResponseStatus.Success Then
                'If the account Id of the current login is equal to the account Id of the plan recurring transaction
                'and the object is a new object, the user can create a plan recurring transaction.  Otherwise they cannot.
                If (SystemSetting.CurrentLogin.AccountId = Me.AccountId _
                        AndAlso Me.IsNew) _
                    OrElse PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then

                    'Do not waste a trip to the DB if the object is not dirty.  However, new objects are considered
                    'dirty by default.
                    If IsDirty OrElse IsNew Then
                        Try
                            'Always set the last modified date/time before saving.
                            LastModifiedDateUTC = Date.UtcNow

                            ' LastModifiedDateUTC was stamped just above so the engine persists
                            ' it. The stamp stays on the object even if this save fails.
                            ires = PlanRecurringTransactionEngine.GetInstance.Save(Me)

                            If ires.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Successfully saved Plan Recurring Transaction Id {0}.", RecurringTransactionId))
                                res.SetResponse(ResponseStatus.Success, 16, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess", "planname=" & ParentPlanCost.ParentPlan.Name)
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Failed to save Plan Recurring Transaction Id {0}.", RecurringTransactionId))
                                'Bubble the error up
                                res.SetResponse(ResponseStatus.Failure, 18, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError", "planname=" & ParentPlanCost.ParentPlan.Name)
                                ' Nest the engine result so callers can see the underlying cause
                                ' beneath the billing error.
                                res.AppendChild(ires)
                            End If
                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("The exception {0} occurred while attempting to save the Plan Recurring Transaction.", ex.Message))

                            res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            ' Only the message is logged. The stack trace is returned to the
                            ' caller in AdvancedErrors.
                            res.AdvancedErrors = String.Format( _
                                "The following exception occurred while attempting to save the Plan Recurring Transaction: {0}.", _
                                ex.StackTrace)
                        End Try
                    Else
                        ' An unchanged, non-new object reports success without a database call.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("No data has changed for Plan Recurring Transaction Id {0}. A save is not required.", RecurringTransactionId))

                        'No changes have been made, set the success response.
                        res.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("The Account Id: {0} has insufficient permissions to save a Plan Recurring Transaction.", CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))

                    res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return res
        End Function

        ''' <summary>
        ''' This Delete() method overrides the Delete() method in the parent class.
        ''' </summary>
        ''' <returns>An instance of a Result object.</returns>
        Public Overrides Function Delete() As Result
            Dim res As Result = Nothing
            Dim ires As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Attempting to delete the Plan Recurring Transaction Id : {0}.", RecurringTransactionId))

            ' Base Delete runs first, and a failure there is returned as is.
            res = MyBase.Delete

            If res.Status = ResponseStatus.Success Then
                'Only users with the delete permission can delete plan recurring transactions.
                If PermissionEngine.GetInstance.CheckPermission("DeleteRecurringTransaction") Then

                    ires = PlanRecurringTransactionEngine.GetInstance.Delete(Me)

                    If ires.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Successfully deleted Plan Recurring Transaction Id: {0}.", RecurringTransactionId))
                        res.SetResponse(ResponseStatus.Success, 14, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

                        ' The object is flagged deleted only after the engine reports success. On
                        ' failure the flag is left as it was.
                        IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Failed to delete Plan Recurring Transaction Id: {0}.", RecurringTransactionId))
                        'Bubble the error up the chain
                        res.SetResponse(ResponseStatus.Failure, 18, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                        res.AppendChild(ires)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The Account Id: {0} has insufficient permissions to delete a Plan Recurring Transaction.", CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                    res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return res
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Collection of PlanRecurringTransaction objects.
    ''' </summary>
    Public NotInheritable Class PlanRecurringTransactionCollection
        Inherits HelmObjectList(Of PlanRecurringTransaction)

#Region " Private Members "

        Private Const ClassName As String = "PlanRecurringTransactionCollection"

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of the PlanRecurringTransactionCollection class.
        ''' </summary>
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Gets a specific PlanRecurringTransaction object by its ordinal position in the collection.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As PlanRecurringTransaction
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

        ''' <summary>
        ''' Gets a specific PlanRecurringTransaction object by its unique identifier.
        ''' </summary>
        Friend ReadOnly Property Entry(ByVal RecurringTransactionId As Integer) As PlanRecurringTransaction
            Get
                Dim prt As PlanRecurringTransaction = Nothing
                Dim res As Result = Nothing

                Try
                    'Determine if the PlanRecurringTransaction object exists in the collection.
                    If Not Contains(RecurringTransactionId, prt) Then
                        'The object is not in the collection, attempt to get the plan recurring transaction info from the DB.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                            String.Format("Plan Recurring Transaction Id {0} is not in the collection. Attempting to retrieve the Plan Recurring Transaction from the database.", RecurringTransactionId))

                        ' GetRecurringTransaction fills prt through its ByRef argument.
                        res = PlanRecurringTransactionEngine.GetInstance.GetRecurringTransaction(RecurringTransactionId, prt)

                        ' The object is cached only when the call succeeded and actually returned
                        ' an object, so a miss is retried on the next access.
                        If res.Status = ResponseStatus.Success AndAlso prt IsNot Nothing Then
                            'Got the info from the DB, add it to the collection.
                            Add(prt)
                        End If
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("The exception {0} occurred while attempting to retrieve the Plan Recurring Transaction Id {1} from the collection.", ex.Message, RecurringTransactionId))
                End Try

                ' Returns Nothing when the id is neither cached nor loadable, or when an exception
                ' occurred, so callers must check the result.
                Return prt
            End Get
        End Property

#End Region

#Region " Friend Methods "

        ''' <summary>
        ''' Determines whether a PlanRecurringTransaction object exists in the collection identified by its RecurringTransactionId.
        ''' </summary>
        Friend Overloads Function Contains(ByVal RecurringTransactionId As Integer, ByRef PlanRecurringTransactionRef As PlanRecurringTransaction) As Boolean
            ' Entries are matched by the string form of the id, so 42 is looked up as "42".
            Return Contains(RecurringTransactionId.ToString, PlanRecurringTransactionRef)
        End Function

#End Region

    End Class

End Namespace
