' Handles billing for one plan, held by plan id. It lazily loads and caches the plan's costs and
' promotions, and creates new costs and promotions through their engines after a demo-login check
' and an "UpdatePlan" permission check. It also deletes the plan's billing settings. Outcomes come
' back as Result objects rather than exceptions, with the engine's failure Result nested as a
' child. A newly created item is appended to a cached collection only if that collection is
' already loaded. The parent Plan is fetched once and supplies the account id that promotion
' lookup and creation need.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.SystemSetting

Namespace Billing
    Public NotInheritable Class PlanBilling : Inherits SOLTAVIK.Base.HelmObjectBase

        'Properties
        Private Const ClassName As String = "PlanBilling"
        Private _planId As Integer
        ''' <summary>
        ''' Stays Nothing until the first read of PlanCosts, and CreatePlanCost appends to it only
        ''' once it exists.
        ''' </summary>
        Private _planCosts As PlanCostCollection = Nothing
        Private _planPromotions As PlanPromotionCollection = Nothing
        ' Plan Engine variables
        Private _parentPlan As Plan = Nothing

#Region " Constructors "

#Region " New "
        Friend Sub New(ByVal PlanId As Integer)
            MyBase.New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _planId = PlanId
        End Sub

#End Region

#End Region

#Region " Public Methods "

#Region " Get... "

        '''<Summary>
        ''' Plan Cost Engine (GetPlanCosts)
        '''</Summary>
        Public ReadOnly Property PlanCosts() As PlanCostCollection
            Get
                ' The first read loads costs from PlanCostEngine. Later reads reuse the same
                ' instance and call Clean on it instead of reloading, so every caller shares one
                ' collection.
                If _planCosts Is Nothing Then
                    _planCosts = New PlanCostCollection
                    PlanCostEngine.GetPlanCosts(_planId, _planCosts)
                Else
                    _planCosts.Clean()
                End If
                Return _planCosts
            End Get
        End Property
        '''<Summary>
        '''Returns Plan Promotion
        '''</Summary>
        Default Public ReadOnly Property Promotion(ByVal PromotionCode As String) As PlanPromotion
            Get
                ' Reading a promotion by code forces both Promotions and ParentPlan to load,
                ' because Entry is keyed by code, plan id and the plan's account id.
                Return Promotions.Entry(PromotionCode, _planId, ParentPlan.AccountId)
            End Get
        End Property
        '''<Summary>
        ''' Plan Promotion Engine (GetPromotions)
        '''</Summary>
        Public ReadOnly Property Promotions() As PlanPromotionCollection
            Get
                If _planPromotions Is Nothing Then
                    _planPromotions = New PlanPromotionCollection
                    ' Promotions are scoped by plan id and by the parent plan's account id, so
                    ' ParentPlan is resolved before the first load.
                    PlanPromotionEngine.GetInstance.GetPromotions(_planId, ParentPlan.AccountId, _planPromotions)
                Else
                    _planPromotions.Clean()
                End If
                Return _planPromotions
            End Get
        End Property

#End Region

        '''<Summary>
        ''' Plan Cost Engine (Create)
        '''</Summary>
        Public Function CreatePlanCost(ByVal Recurrence As Integer, ByVal RecurrenceType As CostIntervalTypeEnum, ByVal SetupFee As Decimal, ByVal RecurringFee As Decimal, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal IsAvailable As Boolean) As Result
            Dim CreateResult As New Result
            Dim FailureResult As Result = Nothing
            Dim NewPlanCost As PlanCost = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("Attempting create Plan Cost for Plan Id: {0}", _planId))

            ' Checks run in a fixed order. A demo login fails with code 5 before permissions are
            ' checked. Then come the "UpdatePlan" permission, the two fee ceilings and the date
            ' order, and only after all of these pass is the engine called.
            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", "The current Login is for Demonstration only. A Plan Cost cannot be created.")
                CreateResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlan") Then
                ' Each fee is compared to the same upper bound and rejected separately: the setup
                ' fee first with code 6, then the recurring fee with code 7. The bound is also
                ' passed as maxvalue for the message text.
                If SetupFee > 922337203685477.5807D Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("Unable to create Plan Cost as the Setup Fee is greater than {0}.", 922337203685477.5807D))
                    CreateResult.SetResponse(ResponseStatus.Failure, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError", String.Format("maxvalue={0}", 922337203685477.5807D))
                ElseIf RecurringFee > 922337203685477.5807D Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("Unable to create Plan Cost as the Recurring Fee is greater than {0}.", 922337203685477.5807D))
                    CreateResult.SetResponse(ResponseStatus.Failure, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError", String.Format("maxvalue={0}", 922337203685477.5807D))
                Else
                    Try
                        ' A value of DateTime.MaxValue.Ticks on either side skips the ordering
                        ' test. Example: start 200, end 100 fails with code 1, but start 200 with
                        ' end DateTime.MaxValue.Ticks goes on to the engine.
                        If AvailableStartDate <> DateTime.MaxValue.Ticks AndAlso AvailableEndDate <> DateTime.MaxValue.Ticks AndAlso AvailableStartDate > AvailableEndDate Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("Unable to create Plan Cost as the Available Start Date {0} is after the Available End Date {1}.", AvailableStartDate, AvailableEndDate))
                            CreateResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError")
                        Else
                            ' The engine returns its own Result and hands back the created
                            ' PlanCost through NewPlanCost.
                            FailureResult = PlanCostEngine.Create(_planId, Recurrence, RecurrenceType, SetupFee, RecurringFee, AvailableStartDate, AvailableEndDate, IsAvailable, NewPlanCost)
                            If FailureResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("Successfully created Plan Cost Id {0}.", NewPlanCost.PlanCostId))
                                CreateResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingSuccess")
                                ' Only an already loaded cache is extended; an unloaded one is
                                ' filled by GetPlanCosts on its first read instead.
                                If Not _planCosts Is Nothing Then
                                    _planCosts.Add(NewPlanCost)
                                End If
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("Failed to create Plan Cost for Plan Id {0}.", _planId))
                                CreateResult.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError")
                                ' The engine's failure Result is nested so the caller can see the
                                ' underlying cause.
                                CreateResult.AppendChild(FailureResult)
                            End If
                        End If
                    Catch exception As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("The exception {0} occurred while attempting to create a Plan Cost.", exception.Message))
                        ' A fresh Result replaces anything set earlier, so the exception outcome
                        ' never mixes with a partial response. The stack trace goes to
                        ' AdvancedErrors, while the log records only the message.
                        CreateResult = New Result
                        CreateResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        CreateResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Cost: {0}.", exception.StackTrace)
                    End Try
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanCost", String.Format("The Account Id: {0} has insufficient permissions to create a Plan Cost.", CurrentLogin.AccountId))
                CreateResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return CreateResult
        End Function

        '''<Summary>
        '''Create a new PlanPromotion
        '''</Summary>
        Public Function CreatePromotion(ByVal PromotionCode As String, ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, ByVal IsAvailableOnSetup As Boolean, ByVal IsAvailableOnRecurrence As Boolean, ByVal IsAvailable As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal MinimumSpend As Decimal, ByVal MaximumUsagePerAccount As Integer, ByVal MaximumUsage As Integer, ByVal DurationType As Integer, ByVal Duration As Integer, ByVal Interval As CostIntervalTypeEnum) As Result
            Dim CreateResult As New Result
            Dim FailureResult As Result = Nothing
            Dim NewPlanPromotion As PlanPromotion = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Attempting create Promotion for Plan Id: {0}", _planId))

            ' Uses the same demo-then-permission gate as CreatePlanCost, but no field is validated
            ' here; every promotion value goes straight to the engine.
            If CoreEngine.GetInstance.IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", "The current Login is for Demonstration only. A Plan Promotion cannot be created.")
                CreateResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePlan") Then
                Try
                    ' ParentPlan.AccountId is read inside the Try, so any exception while
                    ' resolving the parent plan ends in the Generic failure result.
                    FailureResult = PlanPromotionEngine.GetInstance.Create(PromotionCode, ParentPlan.AccountId, _planId, Description, MoneyWorth, PercentageWorth, IsAvailableOnSetup, IsAvailableOnRecurrence, IsAvailable, AvailableStartDate, AvailableEndDate, MinimumSpend, MaximumUsagePerAccount, MaximumUsage, DurationType, Duration, Interval, NewPlanPromotion)
                    If FailureResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Successfully created Plan Promotion {0}.", NewPlanPromotion.PromotionCode))
                        ' The success message carries the new promotion's code and its parent
                        ' plan's name, joined by a pipe.
                        CreateResult.SetResponse(ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingSuccess", String.Format("promotioncode={0}|planname={1}", NewPlanPromotion.PromotionCode, NewPlanPromotion.ParentPlan.Name))
                        If Not _planPromotions Is Nothing Then
                            _planPromotions.Add(NewPlanPromotion)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("Failed to create Plan Promotion for Plan Id {0}.", _planId))
                        CreateResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError", String.Format("promotioncode={0}|planname={1}", NewPlanPromotion.PromotionCode, NewPlanPromotion.ParentPlan.Name))
                        CreateResult.AppendChild(FailureResult)
                    End If
                Catch exception As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("The exception {0} occurred while attempting to create a Plan Promotion.", exception.Message))
                    CreateResult = New Result
                    CreateResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    CreateResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Promotion: {0}.", exception.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", String.Format("The Account Id: {0} has insufficient permissions to create a Plan Promotion.", CurrentLogin.AccountId))
                CreateResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return CreateResult
        End Function

#End Region

#Region " Friend Methods "

        '''<Summary>
        ''' Billing Engine (DeletePlan)
        '''</Summary>
        Friend Function Delete() As Result
            Dim DeleteResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Billing Settings for Plan Id {0}.", _planId))

            ' No demo or permission check happens here; the engine's Result is returned unchanged.
            DeleteResult = BillingEngine.GetInstance.DeletePlan(_planId)

            Return DeleteResult
        End Function

#End Region


#Region " Child Properties / Parent Object "

        '''<Summary>
        ''' Plan Engine (GetPlan)
        '''</Summary>
        Friend ReadOnly Property ParentPlan() As Plan
            Get
                ' Fetched on first use and cached. If GetPlan leaves it Nothing, each later access
                ' asks the engine again.
                If _parentPlan Is Nothing Then
                    PlanEngine.GetPlan(_planId, _parentPlan)
                End If
                Return _parentPlan
            End Get
        End Property

#End Region

#Region " Key "

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _planId.ToString
            End Get
        End Property

#End Region

    End Class
End Namespace
