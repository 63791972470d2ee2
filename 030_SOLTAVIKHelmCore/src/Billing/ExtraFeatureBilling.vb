' Gives one extra feature, known only by its id, lazily loaded access to its cost items, its
' promotions and its parent feature, and lets callers create new costs and promotions under it.
' Each collection is fetched from its engine on first access. Every later access cleans the same
' collection instead of fetching it again. So the create methods add a new item to a collection
' only when that collection has already been loaded. Both create methods first reject
' demonstration logins, then check a permission, validate or delegate to an engine, and fold the
' outcome into one Result. Promotion lookups and promotion creation need the parent feature's
' account id, which loads the parent as a side effect.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators

Namespace Billing

    ''' <summary>
    ''' Represents the Billing control for a Extra Feature.
    ''' </summary>
    Public NotInheritable Class ExtraFeatureBilling

#Region "Constants"

        ''' <summary>
        ''' Passed to every Log call in this class as the class-name argument.
        ''' </summary>
        Private Const ClassName As String = "ExtraFeatureBilling"

#End Region

#Region "Variable Declaration"

        ''' <summary>
        ''' The only state set at construction; every engine call below is keyed on this id.
        ''' </summary>
        Private _extraFeatureId As Integer
        ''' <summary>
        ''' Loaded once through the engine's out parameter and then kept for the object's lifetime;
        ''' unlike the collections it is never cleaned or fetched again.
        ''' </summary>
        Private _parentExtraFeature As ExtraFeature = Nothing
        ''' <summary>
        ''' Nothing means not fetched yet; the getters and the create methods both test this to
        ''' decide whether to load the collection or add to it.
        ''' </summary>
        Private _extraFeatureCosts As ExtraFeatureCostCollection = Nothing
        Private _extraFeaturePromotions As ExtraFeaturePromotionCollection = Nothing

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Friend, so only code in this assembly builds the object; construction loads nothing, and
        ''' all data access is deferred to the properties.
        ''' </summary>
        Friend Sub New(ByVal ExtraFeatureId As Integer)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _extraFeatureId = ExtraFeatureId
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' The first call creates an empty collection and has the cost engine fill it for this
        ''' feature id. Later calls return the same instance after Clean, so a reference a caller
        ''' already holds is the one being cleaned.
        ''' </summary>
        Public ReadOnly Property ExtraFeatureCosts() As ExtraFeatureCostCollection
            Get
                If _extraFeatureCosts Is Nothing Then
                    _extraFeatureCosts = New ExtraFeatureCostCollection()
                    'Get the cost items for the specified extra feature id.
                    ExtraFeatureCostEngine.GetInstance.GetExtraFeatureCosts(_extraFeatureId, _extraFeatureCosts)
                Else
                    'Clean the Extra Feature Costs so that it only displays the most recent Cost items.
                    _extraFeatureCosts.Clean()
                End If

                Return _extraFeatureCosts
            End Get
        End Property

        ''' <summary>
        ''' Default property, so billing("CODE") looks up a promotion by its code. It goes through
        ''' Promotions, so the first lookup loads the whole collection. It passes the feature id and
        ''' the parent's account id to Entry alongside the code.
        ''' </summary>
        Default Public ReadOnly Property Promotion(ByVal PromotionCode As String) As ExtraFeaturePromotion
            Get
                Return Promotions.Entry(PromotionCode, _extraFeatureId, ParentExtraFeature.ParentAccount.AccountId)
            End Get
        End Property

        ''' <summary>
        ''' Loaded on first access like ExtraFeatureCosts, but the engine query also needs the
        ''' parent's account id, so the first call also loads ParentExtraFeature.
        ''' </summary>
        Public ReadOnly Property Promotions() As ExtraFeaturePromotionCollection
            Get
                If _extraFeaturePromotions Is Nothing Then
                    _extraFeaturePromotions = New ExtraFeaturePromotionCollection()
                    'Get the promotions for the specified extra feature id.
                    ExtraFeaturePromotionEngine.GetInstance.GetPromotions(_extraFeatureId, ParentExtraFeature.ParentAccount.AccountId, _extraFeaturePromotions)
                Else
                    'Clean the Extra Feature Promotions so that it only displays the most recent Promotion items.
                    _extraFeaturePromotions.Clean()
                End If

                Return _extraFeaturePromotions
            End Get
        End Property

#End Region

#Region "Friend Properties"

        Friend ReadOnly Property ParentExtraFeature() As ExtraFeature
            Get
                If _parentExtraFeature Is Nothing Then
                    'Get the parent Extra Feature.
                    ExtraFeatureEngine.GetExtraFeature(_extraFeatureId, _parentExtraFeature)
                End If
                Return _parentExtraFeature
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Validates a new cost and asks the cost engine to create it. The checks run in a fixed
        ''' order and stop at the first failure: demonstration login, the UpdateExtraFeature
        ''' permission, the setup fee ceiling, the recurring fee ceiling, then the date range. Only
        ''' one branch sets the response, so the returned Result carries at most one validation
        ''' error. Dates arrive as ticks, with Date.MaxValue.Ticks meaning no date.
        ''' </summary>
        Public Function CreateExtraFeatureCost(ByVal Recurrence As Integer, ByVal RecurrenceType As CostIntervalTypeEnum, ByVal SetupFee As Decimal, ByVal RecurringFee As Decimal, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal IsAvailable As Boolean) As Result
            Dim objResults As New Result()
            Dim objCreateResults As Result = Nothing
            Dim objExtraFeatureCost As ExtraFeatureCost = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                String.Format("Attempting create Extra Feature Cost for Extra Feature Id: {0}", _extraFeatureId))

            ' Demonstration logins are refused before any permission or value check, with error
            ' code 5 under the generic category.
            If CoreEngine.GetInstance().IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", "The current Login is for Demonstration only. An Extra Feature Cost cannot be created.")
                objResults.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                'Check that the Account has permission to create a Extra Feature Cost.
                If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeature") Then
                    'Check the Setup Fee is not greater than the maximum money value
                    If SetupFee > 922337203685477.5807D Then
                        ' The setup fee is tested before the recurring fee, so when both exceed
                        ' the ceiling only the setup-fee error (code 6) is returned; the ceiling
                        ' is also passed to the response as the maxvalue parameter.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                            String.Format("Unable to create Extra Feature Cost as " & _
                            "the Setup Fee is greater than {0}.", 922337203685477.5807D))

                        objResults.SetResponse(ResponseStatus.Error, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "ExtraFeatureBillingError", String.Format("maxvalue={0}", 922337203685477.5807D))

                        'Check the Recurring Fee is not greater than the maximum money value
                    ElseIf RecurringFee > 922337203685477.5807D Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                            String.Format("Unable to create Extra Feature Cost as " & _
                            "the Recurring Fee is greater than {0}.", 922337203685477.5807D))

                        ' Same error category as the setup-fee case but code 7, again with the
                        ' ceiling as the maxvalue parameter.
                        objResults.SetResponse(ResponseStatus.Error, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "ExtraFeatureBillingError", String.Format("maxvalue={0}", 922337203685477.5807D))
                    ElseIf AvailableStartDate <> Date.MaxValue.Ticks AndAlso AvailableEndDate <> Date.MaxValue.Ticks _
                        AndAlso AvailableStartDate > AvailableEndDate Then

                        ' The range check runs only when both dates are set, since
                        ' Date.MaxValue.Ticks marks an open bound. For example, start 200 and end
                        ' 100 fails here with code 1. Start 200 with end Date.MaxValue.Ticks skips
                        ' the comparison and goes on to creation. Equal dates pass.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                                                    String.Format("Unable to create Extra Feature Cost as " & _
                                                    "the Available Start Date {0} is after the Available End Date {1}.", AvailableStartDate, AvailableEndDate))

                        objResults.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "ExtraFeatureBillingError")
                    Else
                        ' The engine returns its status and hands the created cost back through
                        ' the last argument; that object is only dereferenced on success.
                        objCreateResults = ExtraFeatureCostEngine.GetInstance().Create(_extraFeatureId, Recurrence, _
                            RecurrenceType, SetupFee, RecurringFee, AvailableStartDate, AvailableEndDate, IsAvailable, objExtraFeatureCost)

                        If objCreateResults.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                                String.Format("Successfully created Extra Feature Cost Id {0}.", _
                                objExtraFeatureCost.ExtraFeatureCostId))

                            objResults.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                "ExtraFeatureBillingSuccess")

                            'Added the Extra Feature Cost if the list is currently loaded.
                            If Not _extraFeatureCosts Is Nothing Then
                                ' When the collection has not been loaded yet nothing is added
                                ' here; the next ExtraFeatureCosts access fetches from the engine
                                ' instead.
                                _extraFeatureCosts.Add(objExtraFeatureCost)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                                String.Format("Failed to create Extra Feature Cost for Extra Feature Id {0}.", _
                                _extraFeatureId))

                            objResults.SetResponse(ResponseStatus.Error, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                "ExtraFeatureBillingError")

                            ' The engine's own Result is nested under the billing error so callers
                            ' can see the underlying cause.
                            objResults.AppendChild(objCreateResults)
                        End If
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateExtraFeatureCost", _
                        String.Format("The Account Id: {0} has insufficient permissions to create an Extra Feature Cost.", _
                        SystemSetting.CurrentLogin.AccountId))

                    ' Permission failures use code 1 under the security category, separate from
                    ' the billing-error code 1 used for a bad date range.
                    objResults.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return objResults
        End Function

        ''' <summary>
        ''' Creates a promotion for this feature under the parent feature's account. It uses the
        ''' same demonstration-then-permission gate as CreateExtraFeatureCost but checks
        ''' UpdateExtraFeatureFee instead. It does no value validation of its own and wraps the
        ''' engine call in a Try, so exceptions raised inside it become an error Result.
        ''' </summary>
        Public Function CreatePromotion(ByVal PromotionCode As String, _
            ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, _
            ByVal IsAvailableOnSetup As Boolean, ByVal IsAvailableOnRecurrence As Boolean, _
            ByVal IsAvailable As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, _
            ByVal MaximumUsagePerAccount As Integer, ByVal MaximumUsage As Integer, ByVal MinimumSpend As Decimal, _
            ByVal DurationType As Integer, ByVal Duration As Integer, ByVal Interval As CostIntervalTypeEnum) As Result

            Dim objResults As New Result()
            Dim objCreateResults As Result = Nothing
            Dim objExtraFeaturePromotion As ExtraFeaturePromotion = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", _
                String.Format("Attempting create Promotion for Extra Feature Id: {0}", _extraFeatureId))

            If CoreEngine.GetInstance().IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", "The current Login is for Demonstration only. An Extra Feature Promotion cannot be created.")
                objResults.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                'Check that the Account has permission to create a Extra Feature Promotion.
                If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    Try
                        ' Reading ParentExtraFeature here can load the parent as a side effect,
                        ' and anything it throws is caught below. The engine takes MinimumSpend
                        ' ahead of the two usage limits, unlike this method's parameter order, so
                        ' keep the two in step when changing either signature.
                        objCreateResults = ExtraFeaturePromotionEngine.GetInstance().Create(PromotionCode, _
                           ParentExtraFeature.ParentAccount.AccountId, _extraFeatureId, Description, _
                            MoneyWorth, PercentageWorth, IsAvailableOnSetup, _
                            IsAvailableOnRecurrence, IsAvailable, AvailableStartDate, AvailableEndDate, _
                            MinimumSpend, MaximumUsagePerAccount, MaximumUsage, _
                            DurationType, Duration, Interval, objExtraFeaturePromotion)

                        If objCreateResults.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", _
                               String.Format("Successfully created Extra Feature Promotion {0}.", _
                               objExtraFeaturePromotion.PromotionCode))

                            ' Success parameters are pipe-separated key=value pairs taken from the
                            ' created promotion and that promotion's own parent feature.
                            objResults.SetResponse(ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                "ExtraFeatureBillingSuccess", _
                                String.Format("promotioncode={0}|extrafeaurename={1}", objExtraFeaturePromotion.PromotionCode, _
                                objExtraFeaturePromotion.ParentExtraFeature.Name))

                            'Added the Extra Feature Promotion if the list is currently loaded.
                            If Not _extraFeaturePromotions Is Nothing Then
                                _extraFeaturePromotions.Add(objExtraFeaturePromotion)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", _
                            String.Format("Failed to create Extra Feature Promotion for Extra Feature Id {0}.", _
                            _extraFeatureId))

                            ' On failure the parameters come from the input code and this object's
                            ' parent feature rather than from the promotion variable.
                            objResults.SetResponse(ResponseStatus.Error, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                "ExtraFeatureBillingError", String.Format("promotioncode={0}|extrafeaturename={1}", PromotionCode, ParentExtraFeature.Name))
                            objResults.AppendChild(objCreateResults)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", _
                        String.Format("The exception {0} occurred while attempting to create an Extra Feature Promotion.", ex.Message))

                        ' A fresh Result replaces whatever was set before, so only the generic
                        ' error code 1 and the stack trace in AdvancedErrors are returned.
                        objResults = New Result()
                        objResults.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        objResults.AdvancedErrors = "The following exception occurred while attempting to create an Extra Feature Promotion: " & ex.StackTrace & "."
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePromotion", _
                   String.Format("The Account Id: {0} has insufficient permissions to create an Extra Feature Promotion.", _
                    SystemSetting.CurrentLogin.AccountId))

                    objResults.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return objResults
        End Function

#End Region

#Region "Friend Methods"

        ''' <summary>
        ''' Friend, so it is called from inside the assembly. It makes no demonstration or
        ''' permission check of its own and returns the billing engine's Result for this feature's
        ''' billing settings unchanged.
        ''' </summary>
        Friend Function Delete() As Result

            Dim objResults As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Attempting to delete the Billing Settings for Extra Feature Id {0}.", _
                _extraFeatureId))

            objResults = BillingEngine.GetInstance.DeleteExtraFeature(_extraFeatureId)

            Return objResults
        End Function

#End Region

    End Class

End Namespace
