' Models a promotion tied to one billing plan, and a keyed collection of such promotions.
' PlanPromotion adds a plan id and two availability flags (setup, recurrence) to Promotion. It
' loads its plan on first use to build display text. Save and Delete run the base class operation
' first and call PlanPromotionEngine only if that succeeds. The setters and Save check the
' UpdatePromotion permission, and the dirty flag set by the setters is what Save uses to decide
' whether a write is needed. PlanPromotionCollection finds entries by a composite
' code/plan/account key and, on a miss, loads the promotion through PlanPromotionEngine and adds
' it to the list.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports System.Text
Imports System.Threading
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators

Namespace Billing

Public Class PlanPromotion
    Inherits Promotion

#Region " Private Members "

    ''' <summary>
    ''' Passed as the class argument of every Log call in this class.
    ''' </summary>
    Private Const ClassName As String = "PlanPromotion"
    Private _planId As Integer
    ''' <summary>
    ''' Cache for ParentPlan; it starts as Nothing so the plan is looked up only when first read.
    ''' </summary>
    Private _parentPlan As Plan = Nothing
    Private _isAvailableOnSetup As Boolean
    Private _isAvailableOnRecurrence As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' The base class receives every argument except PlanId and the two availability flags, which
    ''' this class stores itself.
    ''' </summary>
    Friend Sub New(ByVal PromotionCode As String, _
                   ByVal AccountId As Integer, _
                   ByVal PlanId As Integer, _
                   ByVal Description As String, _
                   ByVal MoneyWorth As Decimal, _
                   ByVal PercentageWorth As Decimal, _
                   ByVal IsAvailableOnSetup As Boolean, _
                   ByVal IsAvailableOnRecurrence As Boolean, _
                   ByVal IsAvailable As Boolean, _
                   ByVal AvailableStartDate As Long, _
                   ByVal AvailableEndDate As Long, _
                   ByVal MinimumSpend As Decimal, _
                   ByVal MaximumUsagePerAccount As Integer, _
                   ByVal MaximumUsage As Integer, _
                   ByVal CreationDate As DateTime, _
                   ByVal LastModifiedDate As DateTime, _
                   ByVal DurationType As Integer, _
                   ByVal Duration As Integer, _
                   ByVal Interval As CostIntervalTypeEnum)

        MyBase.New(PromotionCode, AccountId, Description, MoneyWorth, PercentageWorth, IsAvailable, AvailableStartDate, _
                   AvailableEndDate, MinimumSpend, MaximumUsagePerAccount, MaximumUsage, CreationDate, LastModifiedDate, _
                   DurationType, Duration, Interval)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _planId = PlanId
        _isAvailableOnSetup = IsAvailableOnSetup
        _isAvailableOnRecurrence = IsAvailableOnRecurrence

    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property PlanId() As Integer
        Get
            Return _planId
        End Get
    End Property

    Public ReadOnly Property ParentPlan() As Plan
        Get

            ' Lookup happens only while the cache is empty, so a plan that stays Nothing after the
            ' call is looked up again on every read.
            If _parentPlan Is Nothing Then
                PlanEngine.GetPlan(_planId, _parentPlan)
            End If
            Return _parentPlan

        End Get
    End Property

    Public Property IsAvailableOnSetup() As Boolean
        Get
            Return _isAvailableOnSetup
        End Get
        Set(ByVal Value As Boolean)

            ' The new value is stored only if it differs and the caller holds UpdatePromotion.
            ' Otherwise the assignment is silently ignored and IsDirty is left as it was, so Save
            ' will not see a change.
            If Value <> _isAvailableOnSetup AndAlso Core.PermissionEngine.GetInstance().CheckPermission("UpdatePromotion") Then
                _isAvailableOnSetup = Value
                IsDirty = True
            End If

        End Set
    End Property

    Public Property IsAvailableOnRecurrence() As Boolean
        Get
            Return _isAvailableOnRecurrence
        End Get
        Set(ByVal Value As Boolean)

            ' Same rule as IsAvailableOnSetup: an unchanged value or a missing permission leaves
            ' both the flag and IsDirty untouched.
            If Value <> _isAvailableOnRecurrence AndAlso Core.PermissionEngine.GetInstance().CheckPermission("UpdatePromotion") Then
                _isAvailableOnRecurrence = Value
                IsDirty = True
            End If

        End Set
    End Property

    ''' <summary>
    ''' Builds text of the form code, then worth and plan-specific wording in parentheses. For
    ''' example, code SPRING at 10% on both setup and recurrence gives "SPRING (10% " followed by
    ''' the index 3 translation, then ")".
    ''' </summary>
    Public Overrides ReadOnly Property DisplayDescription() As String
        Get

            Dim _str As New StringBuilder
            _str.Append(PromotionCode)
            _str.Append(" (")

            ' A zero percentage means the promotion is a fixed amount, formatted through the
            ' parent account's billing currency settings. Any non-zero percentage wins over
            ' MoneyWorth.
            If PercentageWorth = 0 Then
                _str.Append(ParentAccount.Billing.FormatCurrency(MoneyWorth, BillingSettingsEnum.DoNotInclude))
            Else
                ' The "#.##" pattern rounds to two decimals and drops trailing zeros, so 12.5
                ' shows as "12.5", 10 as "10" and 0.5 as ".5".
                _str.Append(PercentageWorth.ToString("#.##"))
                _str.Append("%")
            End If
            _str.Append(" ")

            ' Translation index 3 covers both setup and recurrence, 1 setup only and 2 recurrence
            ' only. With neither flag set no wording is appended, leaving a trailing space before
            ' ")". Each branch reads ParentPlan, which may trigger the plan lookup.
            If IsAvailableOnSetup AndAlso IsAvailableOnRecurrence Then
                _str.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 3, _
                                                   String.Format("ItemName={0}", ParentPlan.Name)))
            ElseIf IsAvailableOnSetup Then
                _str.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 1, _
                                                   String.Format("ItemName={0}", ParentPlan.Name)))
            ElseIf IsAvailableOnRecurrence Then
                _str.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 2, _
                                                   String.Format("ItemName={0}", ParentPlan.Name)))
            End If

            _str.Append(")")

            Return _str.ToString()

        End Get
    End Property

    ''' <summary>
    ''' Same worth and wording as DisplayDescription, but without the promotion code and the
    ''' surrounding parentheses.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayWorth() As String
        Get

            Dim _str As New StringBuilder

            If PercentageWorth = 0 Then
                _str.Append(ParentAccount.Billing.FormatCurrency(MoneyWorth, BillingSettingsEnum.DoNotInclude))
            Else
                _str.Append(PercentageWorth.ToString("#.##"))
                _str.Append("%")
            End If

            _str.Append(" ")

            If IsAvailableOnSetup AndAlso IsAvailableOnRecurrence Then
                _str.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 3, _
                                                   String.Format("ItemName={0}", ParentPlan.Name)))
            ElseIf IsAvailableOnSetup Then
                _str.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 1, _
                                                   String.Format("ItemName={0}", ParentPlan.Name)))
            ElseIf IsAvailableOnRecurrence Then
                _str.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Promotion", 2, _
                                                   String.Format("ItemName={0}", ParentPlan.Name)))
            End If

            Return _str.ToString()

        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Overrides Function Save() As Result

        Dim _result As Result = Nothing
        Dim _ePayResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Plan Promotion {0}.", PromotionCode))

        'This will save the base promotion object. The call must succeed before we attempt to save the object.
        _result = MyBase.Save()

        If _result.Status = ResponseStatus.Success Then

            ' The permission is checked here even though the setters already check it, because a
            ' new object can reach Save without going through a setter.
            If Core.PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then

                ' A new promotion is always written; an existing one only if a setter or the base
                ' class marked it dirty.
                If IsDirty OrElse IsNew Then

                    Try

                        ' The timestamp is set before the engine call so the saved record carries
                        ' it. It is set again on every attempt, even one that fails.
                        LastModifiedDateUTC = DateTime.UtcNow

                        _ePayResult = PlanPromotionEngine.GetInstance().Save(Me)

                        If _ePayResult.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Plan Promotion {0}.", Key))
                            ' Status code 1 with the success key. The promotion code and plan name
                            ' fill the message placeholders, which reads ParentPlan and may load
                            ' the plan.
                            _result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPlanPromotionSuccess", _
                                                    String.Format("promotioncode={0}|planname={1}", _
                                                                  PromotionCode, _
                                                                  ParentPlan.Name))
                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Plan Promotion {0}.", Key))
                            _result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPlanPromotionError", _
                                                String.Format("promotioncode={0}|planname={1}", _
                                                              PromotionCode, _
                                                              ParentPlan.Name))
                            ' The engine's own result is attached as a child so callers can see
                            ' why the plan-specific save failed.
                            _result.AppendChild(_ePayResult)

                        End If

                    Catch ex As Exception

                        Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Plan Promotion.", ex.Message))
                        ' Exceptions from the engine or the plan lookup are turned into a generic
                        ' failure. The stack trace goes into AdvancedErrors instead of being
                        ' rethrown.
                        _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        _result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Promotion: {0}.", ex.StackTrace)

                    End Try

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Plan Promotion {0}. A save is not required.", PromotionCode))
                    ' Status code 3 signals success with nothing written.
                    _result.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")

                End If

            Else

                ' Reads the account id from the thread's current principal for the log. This
                ' assumes it is a UserPrincipal whose identity is a UserIdentity.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save Plan Promotion.", CType(CType(Thread.CurrentPrincipal, UserPrincipal).Identity(), UserIdentity).CurrentLogin.AccountId))
                _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        Return _result

    End Function

    Public Overrides Function Delete() As Result

        Dim _result As Result = Nothing
        Dim _ePayResults As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Promotion (Code: {0}, Plan Id: {1}) .", PromotionCode, _planId))

        ' Unlike Save, no UpdatePromotion check is made here. The engine delete runs only if the
        ' base delete reports success.
        _result = MyBase.Delete

        If _result.Status = ResponseStatus.Success Then

            _ePayResults = PlanPromotionEngine.GetInstance.Delete(Me)

            If _ePayResults.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Promotion Code {0} for Plan Id {1}.", PromotionCode, _planId))
                ' Status code 2 distinguishes delete messages from save messages, which use code 1
                ' with the same keys.
                _result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPlanPromotionSuccess", _
                                        String.Format("promotioncode={0}|planname={1}", PromotionCode, ParentPlan.Name))
                ' IsDeleted is set only after the engine delete succeeds, so a failed delete
                ' leaves the object marked as existing.
                IsDeleted = True
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Promotion Code {0} for Plan Id {1}.", PromotionCode, _planId))
                _result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPlanPromotionError", _
                                        String.Format("promotioncode={0}|planname={1}", PromotionCode, ParentPlan.Name))
                _result.AppendChild(_ePayResults)
            End If

        End If

        Return _result

    End Function

#End Region

End Class

Public NotInheritable Class PlanPromotionCollection
    Inherits HelmObjectList(Of PlanPromotion)

#Region " Private Members "

    Private Const ClassName As String = "PlanPromotionCollection"

#End Region

#Region " Public Constructors "

    Friend Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Properties "

    Public Default ReadOnly Property Item(ByVal Index As Integer) As PlanPromotion
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached promotion, or loads it from PlanPromotionEngine on a miss and caches it.
    ''' Errors are logged and swallowed, so the caller gets whatever the lookup left in the
    ''' variable, or Nothing if none set it.
    ''' </summary>
    Friend ReadOnly Property Entry(ByVal PromotionCode As String, ByVal PlanId As Integer, ByVal AccountId As Integer) As PlanPromotion
        Get

            Dim _planpromotion As PlanPromotion = Nothing
            Dim _result As Result = Nothing

            Try

                If Not Contains(PromotionCode, PlanId, AccountId, _planpromotion) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Plan Promotion {0} is not in the collection. Attempting to retrieve the Plan Promotion from the database.", PromotionCode))

                    _result = PlanPromotionEngine.GetInstance().GetPromotion(PromotionCode, PlanId, AccountId, _planpromotion)

                    ' A promotion is added to the list only when the engine reports success and
                    ' returns an object. This stops failed lookups from caching empty entries.
                    If _result.Status = ResponseStatus.Success AndAlso Not _planpromotion Is Nothing Then
                        MyBase.Add(_planpromotion)
                    End If

                End If

            Catch ex As Exception

                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Plan Promotion {1} from the collection.", ex.Message, PromotionCode))

            End Try

            Return _planpromotion

        End Get
    End Property

    ''' <summary>
    ''' Builds the lookup key as code, plan id and account id joined by "|". For example, SPRING, 7,
    ''' 42 becomes "SPRING|7|42". The base list is searched by that string, and the match is
    ''' returned through PlanPromotionRef.
    ''' </summary>
    Friend Overloads Function Contains(ByVal PromotionCode As String, ByVal PlanId As Integer, ByVal AccountId As Integer, ByRef PlanPromotionRef As PlanPromotion) As Boolean

        Return MyBase.Contains(PromotionCode & "|" & PlanId & "|" & AccountId, PlanPromotionRef)

    End Function

#End Region

End Class

End Namespace
