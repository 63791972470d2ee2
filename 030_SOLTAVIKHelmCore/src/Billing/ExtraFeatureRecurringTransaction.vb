' Represents a recurring charge for an extra feature on an account. It extends the base recurring
' transaction with a package extra feature id and an extra feature cost id. The parent cost and
' the promotion are loaded lazily through their engines and then cached in fields. The promotion
' lookup needs the cost first, because it passes the cost's extra feature id. DiscountAmount reads
' the promotion to produce a negative amount against RecurringFee. Save and Delete run the base
' class operation first and call the extra feature engine only when that succeeds, folding the
' engine's outcome into the base result.
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing

    ''' <summary>
    ''' Encapsulates an Extra Feature Recurring Transaction object.
    ''' </summary>
    Public Class ExtraFeatureRecurringTransaction
        Inherits SOLTAVIK.Helm.Core.Billing.RecurringTransaction

#Region " Class Member Declarations "
        ''' <summary>
        ''' Source name passed to every Log call in this class.
        ''' </summary>
        Private Const ClassName As String = "ExtraFeatureRecurringTransaction"
        ''' <summary>
        ''' Set only by the constructor and kept here, because the base constructor is not given it.
        ''' </summary>
        Private _packageExtraFeatureId As Integer
        Private _extraFeatureCostId As Integer
        ''' <summary>
        ''' Cache for ParentExtraFeatureCost; it stays Nothing until that property first loads it.
        ''' </summary>
        Private _parentExtraFeatureCost As SOLTAVIK.Helm.Core.Billing.ExtraFeatureCost = Nothing
        ''' <summary>
        ''' Cache for RecurringPromotion, filled on first read and not reloaded afterwards, even if
        ''' PromotionCode later changes.
        ''' </summary>
        Private _extraFeaturePromotion As SOLTAVIK.Helm.Core.Billing.ExtraFeaturePromotion
#End Region

#Region " Public Properties "
        ''' <summary>
        ''' Gets the Package Extra Feature Id.
        ''' </summary>
        Public ReadOnly Property PackageExtraFeatureId() As Integer
            Get
                Return _packageExtraFeatureId
            End Get
        End Property
        ''' <summary>
        ''' Gets the Extra Feature Cost Id.
        ''' </summary>
        Public ReadOnly Property ExtraFeatureCostId() As Integer
            Get
                Return _extraFeatureCostId
            End Get
        End Property
        Public ReadOnly Property ParentExtraFeatureCost() As SOLTAVIK.Helm.Core.Billing.ExtraFeatureCost
            Get
                ' Loads the cost by id into the field through the engine's ByRef argument, but
                ' only while the cache is empty; if the engine leaves it Nothing, the lookup is
                ' repeated on the next read.
                If _parentExtraFeatureCost Is Nothing Then ExtraFeatureCostEngine.GetInstance.GetExtraFeatureCost(_extraFeatureCostId, _parentExtraFeatureCost)
                Return _parentExtraFeatureCost
            End Get
        End Property
        ''' <summary>
        ''' Gets the Discount amount for this Recurring Transaction
        ''' </summary>
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Dim oPromotion As SOLTAVIK.Helm.Core.Billing.ExtraFeaturePromotion

                ' Starts at zero, so a marker promotion code, a promotion not available on
                ' recurrence, or a caught exception all yield 0.
                DiscountAmount = 0

                Try

                    ' Only a promotion code that differs from this marker string is looked up;
                    ' otherwise the discount stays 0.
                    If PromotionCode <> "!$%NULL%$!" Then
                        oPromotion = Me.RecurringPromotion
                        If oPromotion.IsAvailableOnRecurrence Then
                            ' A non-zero MoneyWorth takes precedence over PercentageWorth, which
                            ' is only used when MoneyWorth is 0.
                            If oPromotion.MoneyWorth <> 0 Then
                                ' Caps a fixed discount at the fee: with RecurringFee 10 and
                                ' MoneyWorth 15 the discount is 10, returned as -10.
                                If oPromotion.MoneyWorth > RecurringFee Then
                                    DiscountAmount = RecurringFee
                                Else
                                    DiscountAmount = oPromotion.MoneyWorth
                                End If
                            Else
                                ' A percentage of 100 or more discounts exactly the whole fee
                                ' rather than more than it.
                                If oPromotion.PercentageWorth >= 100 Then
                                    DiscountAmount = RecurringFee
                                Else
                                    ' Rounds to the account currency's decimal places, with halves
                                    ' going away from zero: RecurringFee 19.99 at 15 percent gives
                                    ' 2.9985, which becomes 3.00 with two decimal places and is
                                    ' returned as -3.00.
                                    DiscountAmount = Decimal.Round((RecurringFee / 100) * oPromotion.PercentageWorth, ParentAccount.Parent.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
                                End If
                            End If
                        End If
                        'This is not a charge against the account so convert the amount to a negative value
                        DiscountAmount = DiscountAmount * -1

                    End If

                Catch ex As Exception
                    ' Errors are logged, not raised, so callers get the amount assigned before the
                    ' failure instead of an exception.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DiscountAmount", String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))
                End Try

            End Get
        End Property
        ''' <summary>
        ''' Returns the Extra Feature Promotion object associated with this Recurring Transaction.
        ''' </summary>
        Public ReadOnly Property RecurringPromotion() As SOLTAVIK.Helm.Core.Billing.ExtraFeaturePromotion
            Get
                If _extraFeaturePromotion Is Nothing Then
                    ' The promotion lookup needs the code, the owning account's id and the extra
                    ' feature id; reading the extra feature id forces ParentExtraFeatureCost to
                    ' load first.
                    SOLTAVIK.Helm.Core.Billing.ExtraFeaturePromotionEngine.GetInstance.GetPromotion(PromotionCode, Me.ParentAccount.Parent.AccountId, Me.ParentExtraFeatureCost.ExtraFeatureId, _extraFeaturePromotion)
                End If
                Return _extraFeaturePromotion
            End Get
        End Property
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' Saves the Extra Feature Recurring Transaction information.
        ''' </summary>
        ''' <returns>A <see cref="Result">Result</see> object containing the result of the operation.</returns>
        Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result

            ' The base save result becomes the returned result. When its status is not Success, it
            ' is returned as is, without the permission check or the engine save.
            Dim oReturnResult As SOLTAVIK.Helm.Response.Result = Nothing
            Dim oPartialResult As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Extra Feature Recurring Transaction Id {0}.", Me.RecurringTransactionId))
            'Invoke the base class save method to make sure that all the inherited properties are saved as well.
            oReturnResult = MyBase.Save()

            'Validate the result code from the parent save method.
            If oReturnResult.Status = Response.ResponseStatus.Success Then

                'Allow the account itself to save new objects in case the system needs to setup billing options for new accounts,
                'otherwise check that the caller has access to update recurring transactions.
                If (SystemSetting.CurrentLogin.AccountId = AccountId AndAlso IsNew) OrElse PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then

                    ' Existing records with no changes skip the engine call and report success
                    ' with code 4.
                    If IsDirty OrElse IsNew Then

                        Try

                            ' Stamped before the engine save so the stored record carries the new
                            ' modification time; it stays set even if the save then fails.
                            LastModifiedDateUTC = DateTime.UtcNow

                            ' Persists the extra feature fields through the engine, which receives
                            ' this object itself.
                            oPartialResult = Billing.ExtraFeatureRecurringTransactionEngine.Save(Me)
                            If oPartialResult.Status = Response.ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Extra Feature Recurring Transaction Id {0}.", Me.RecurringTransactionId))
                                ' Reading the feature name here may trigger the lazy cost lookup.
                                oReturnResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 17, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess", String.Format("extrafeaturename={0}", Me.ParentExtraFeatureCost.ParentExtraFeature.Name))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Extra Feature Recurring Transaction Id {0}.", Me.RecurringTransactionId))
                                oReturnResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 20, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError", String.Format("extrafeaturename={0}", Me.ParentExtraFeatureCost.ParentExtraFeature.Name))
                                ' The engine's own result is kept as a child, so its details reach
                                ' the caller.
                                oReturnResult.AppendChild(oPartialResult)
                            End If

                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Extra Feature Recurring Transaction.", ex.Message))
                            ' Any exception, including one from the lazy cost lookup in the
                            ' messages above, becomes a generic failure with the stack trace in
                            ' AdvancedErrors.
                            oReturnResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            oReturnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Extra Feature Recurring Transaction: {0}.", ex.StackTrace)
                        End Try

                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Extra Feature Recurring Transaction Id {0}. A save is not required.", Me.RecurringTransactionId))
                        oReturnResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    End If

                Else
                    ' Logs the account id of the current thread principal's login, which is the
                    ' caller that lacked UpdateRecurringTransaction.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Extra Feature Recurring Transaction.", DirectCast(DirectCast(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                    oReturnResult.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If

            End If

            Return oReturnResult

        End Function
        ''' <summary>
        ''' Marks this Extra Feature Recurring Transaction record for deletion.
        ''' </summary>
        ''' <returns>A <see cref="Result">Result</see> object containing the result of the operation.</returns>
        Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result

            ' As in Save, the base delete runs first, and its result is returned unchanged if it
            ' fails.
            Dim oReturnResult As SOLTAVIK.Helm.Response.Result = Nothing
            Dim oPartialResult As SOLTAVIK.Helm.Response.Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Extra Feature Recurring Transaction Id : {0}.", Me.RecurringTransactionId))
            oReturnResult = MyBase.Delete()

            If oReturnResult.Status = Response.ResponseStatus.Success Then
                ' There is no Try block here, so exceptions from the engine delete reach the
                ' caller.
                oPartialResult = Billing.ExtraFeatureRecurringTransactionEngine.Delete(Me)
                If oPartialResult.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Extra Feature Recurring Transaction Id: {0}.", Me.RecurringTransactionId))
                    oReturnResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 13, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                    ' The flag is set only after the engine delete succeeds.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Extra Feature Recurring Transaction Id: {0}.", Me.RecurringTransactionId))
                    oReturnResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 17, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    oReturnResult.AppendChild(oPartialResult)
                End If

            End If

            Return oReturnResult

        End Function
#End Region

#Region " Constructor "
        ''' <summary>
        ''' Being Friend, only code in this assembly builds instances. The shared recurring fields
        ''' go to the base constructor and the two extra feature ids are kept here; neither the cost
        ''' nor the promotion is loaded until first read.
        ''' </summary>
        Friend Sub New(ByVal RecurringTransactionId As Integer, _
                       ByVal PackageExtraFeatureId As Integer, _
                       ByVal ExtraFeatureCostId As Integer, _
                       ByVal AccountId As Integer, _
                       ByVal Description As String, _
                       ByVal StartDate As DateTime, _
                       ByVal Recurrence As Integer, _
                       ByVal RecurrenceType As SOLTAVIK.Helm.Core.Enumerators.RecurringTransactionIntervalEnum, _
                       ByVal RecurringFee As Decimal, _
                       ByVal NextRecurrence As DateTime, _
                       ByVal LastRecurrence As Long, _
                       ByVal PromotionCode As String, _
                       ByVal Quantity As Integer, _
                       ByVal CreationDate As DateTime, _
                       ByVal LastModifiedDate As DateTime, _
                       ByVal PromotionDurationType As Integer, _
                       ByVal PromotionDuration As Integer, _
                       ByVal PromotionInterval As SOLTAVIK.Helm.Core.Enumerators.CostIntervalTypeEnum, _
                       ByVal PromotionMoneyWorth As Decimal, _
                       ByVal PromotionPercentageworth As Decimal)

            MyBase.New(RecurringTransactionId, AccountId, Description, StartDate, Recurrence, RecurrenceType, RecurringFee, NextRecurrence, LastRecurrence, PromotionCode, Quantity, CreationDate, LastModifiedDate, PromotionDurationType, PromotionDuration, PromotionInterval, PromotionMoneyWorth, PromotionPercentageworth)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _packageExtraFeatureId = PackageExtraFeatureId
            _extraFeatureCostId = ExtraFeatureCostId

        End Sub
#End Region

    End Class


End Namespace
