' Represents a promotion tied to one extra feature, adding to the shared Promotion data the
' feature id and two flags that say whether the discount applies on setup, on recurrence, or both.
' The parent ExtraFeature is fetched lazily through ExtraFeatureEngine the first time it is
' needed, which happens when building display text and the save and delete messages. Save and
' Delete first run the base Promotion step and call ExtraFeaturePromotionEngine only when that
' step succeeds, folding the engine outcome into the same Result object. Flag changes go through
' permission-checked setters that mark the object dirty, and Save writes only when the object is
' dirty or new.
#Region " U S I N G "
Imports System.Text
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
#End Region

Namespace Billing

    Public Class ExtraFeaturePromotion
        Inherits Promotion

#Region " M E M B E R   V A R I A B L E S "
        Private Const ClassName As String = "ExtraFeaturePromotion"

        '-- Variables related to the object.   
        Private _extraFeatureId As Integer
        ''' <summary>
        ''' These two flags pick the translated phrase used in the display properties: message 1 for
        ''' setup only, 2 for recurrence only, 3 for both, and no phrase when neither is set.
        ''' </summary>
        Private _isAvailableOnSetup As Boolean
        Private _isAvailableOnRecurrence As Boolean

        '-- Create an empty reference to its related parent object.
        Private _parentExtraFeature As ExtraFeature = Nothing
#End Region

#Region " C O N S T R U C T O R S "
        ''' <summary>
        ''' Friend, so instances are built only inside this assembly. All the shared promotion
        ''' values go to the base class, and only the feature id and the two availability flags are
        ''' kept here.
        ''' </summary>
        Friend Sub New(ByVal PromotionCode As String, _
                       ByVal ExtraFeatureId As Integer, _
                       ByVal AccountId As Integer, _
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
                       ByVal CreationDate As Date, _
                       ByVal LastModifiedDate As Date, _
                       ByVal DurationType As Integer, _
                       ByVal Duration As Integer, _
                       ByVal Interval As CostIntervalTypeEnum)
            ' The base constructor runs before the fields below are assigned, so the three fields
            ' here still hold their defaults while the base constructor runs.
            MyBase.New(PromotionCode, _
                       AccountId, _
                       Description, _
                       MoneyWorth, _
                       PercentageWorth, _
                       IsAvailable, _
                       AvailableStartDate, _
                       AvailableEndDate, _
                       MinimumSpend, _
                       MaximumUsagePerAccount, _
                       MaximumUsage, _
                       CreationDate, _
                       LastModifiedDate, _
                       DurationType, _
                       Duration, _
                       Interval)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            ' The fields are set directly rather than through the properties, so building an
            ' object neither checks permissions nor marks it dirty.
            _extraFeatureId = ExtraFeatureId
            _isAvailableOnSetup = IsAvailableOnSetup
            _isAvailableOnRecurrence = IsAvailableOnRecurrence
        End Sub
#End Region

#Region " P R O P E R T I E S "
        Public ReadOnly Property ExtraFeatureId() As Integer
            Get
                Return _extraFeatureId
            End Get
        End Property

        ''' <summary>
        ''' Lazily loads the parent by passing the cached field to
        ''' ExtraFeatureEngine.GetExtraFeature. While the field stays Nothing, every read repeats
        ''' the lookup, and callers that read .Name on a Nothing result raise a
        ''' NullReferenceException.
        ''' </summary>
        Public ReadOnly Property ParentExtraFeature() As ExtraFeature
            Get
                If _parentExtraFeature Is Nothing Then
                    ExtraFeatureEngine.GetExtraFeature(_extraFeatureId, _parentExtraFeature)
                End If

                Return _parentExtraFeature
            End Get
        End Property

        Public Property IsAvailableOnSetup() As Boolean
            Get
                Return _isAvailableOnSetup
            End Get
            Set(ByVal value As Boolean)
                ' A change is applied only when the value really differs and the caller holds the
                ' UpdatePromotion permission. Otherwise the assignment is silently ignored, with
                ' no error and no dirty flag. Because AndAlso short-circuits, the permission is
                ' not checked at all when the value is unchanged.
                If value <> _isAvailableOnSetup AndAlso _
                                            PermissionEngine.GetInstance().CheckPermission("UpdatePromotion") = True Then

                    '-- Update the property.
                    _isAvailableOnSetup = value

                    '-- Flag that the object is dirty.
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property IsAvailableOnRecurrence() As Boolean
            Get
                Return _isAvailableOnRecurrence
            End Get
            Set(ByVal value As Boolean)
                ' Same rule as IsAvailableOnSetup: the change is applied and marked dirty only
                ' when the value differs and the UpdatePromotion permission check passes.
                If value <> _isAvailableOnRecurrence AndAlso _
                                            PermissionEngine.GetInstance().CheckPermission("UpdatePromotion") = True Then

                    '-- Update the property.
                    _isAvailableOnRecurrence = value

                    '-- Flag that the object is dirty.
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Builds "code (worth phrase)". For example, code SPRING with PercentageWorth 12.5 and
        ''' both flags set gives "SPRING (12.5% " followed by translated message 3 for the feature
        ''' name and ")". Reading the phrase triggers the lazy parent lookup.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayDescription() As String
            Get
                Dim Description As New StringBuilder
                Dim Worth As Decimal

                Description.Append(PromotionCode)
                Description.Append(" (")

                '--  First we determine if we will need to display the percentage or the fixed amount.
                If PercentageWorth = 0 Then
                    ' A zero PercentageWorth means the promotion is a fixed amount, formatted with
                    ' the account's currency settings. Any nonzero percentage takes priority, and
                    ' MoneyWorth is then ignored.
                    Description.Append(ParentAccount.Billing.FormatCurrency(MoneyWorth, BillingSettingsEnum.Account))
                Else
                    Worth = PercentageWorth
                    ' The "#.##" format rounds to at most two decimals and drops a leading zero,
                    ' so 12.5 shows as "12.5" and 0.5 shows as ".5".
                    Description.Append(Worth.ToString("#.##"))
                    Description.Append("%")
                End If

                Description.Append(" ")

                ' The setup-and-recurrence case must be tested first, because either single flag
                ' would also match the two ElseIf branches below.
                If IsAvailableOnSetup AndAlso IsAvailableOnRecurrence Then
                    Description.Append(TranslationEngine.GetInstance(). _
                                                         Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                                          "Promotion", _
                                                          3, _
                                                          String.Format("ItemName={0}", Me.ParentExtraFeature.Name)))
                ElseIf IsAvailableOnSetup Then
                    Description.Append(TranslationEngine.GetInstance(). _
                                                         Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                                          "Promotion", _
                                                          1, _
                                                          String.Format("ItemName={0}", Me.ParentExtraFeature.Name)))
                ElseIf IsAvailableOnRecurrence Then
                    Description.Append(TranslationEngine.GetInstance(). _
                                                         Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                                          "Promotion", _
                                                          2, _
                                                          String.Format("ItemName={0}", Me.ParentExtraFeature.Name)))
                End If

                ' When neither flag is set, no phrase is appended, so the text ends with the space
                ' from above and then ")", as in "SPRING (.5% )".
                Description.Append(")")


                Return Description.ToString
            End Get
        End Property

        ''' <summary>
        ''' Produces the same worth text and availability phrase as DisplayDescription, without the
        ''' promotion code and the surrounding parentheses.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayWorth() As String
            Get
                Dim Description As New StringBuilder
                Dim Worth As Decimal

                '--  First we determine if we will need to display the percentage or the fixed amount.
                If PercentageWorth = 0 Then
                    Description.Append(ParentAccount.Billing.FormatCurrency(MoneyWorth, BillingSettingsEnum.Account))
                Else
                    Worth = PercentageWorth
                    Description.Append(Worth.ToString("#.##"))
                    Description.Append("%")
                End If

                Description.Append(" ")

                If IsAvailableOnSetup AndAlso IsAvailableOnRecurrence Then
                    Description.Append(TranslationEngine.GetInstance(). _
                                                         Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                                          "Promotion", _
                                                          3, _
                                                          String.Format("ItemName={0}", Me.ParentExtraFeature.Name)))
                ElseIf IsAvailableOnSetup Then
                    Description.Append(TranslationEngine.GetInstance(). _
                                                         Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                                          "Promotion", _
                                                          1, _
                                                          String.Format("ItemName={0}", Me.ParentExtraFeature.Name)))
                ElseIf IsAvailableOnRecurrence Then
                    Description.Append(TranslationEngine.GetInstance(). _
                                                         Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                                          "Promotion", _
                                                          2, _
                                                          String.Format("ItemName={0}", Me.ParentExtraFeature.Name)))
                End If

                Return Description.ToString
            End Get
        End Property
#End Region

#Region " M E T H O D S "
        ''' <summary>
        ''' Persists the promotion in two stages, the base Promotion save and then the extra-feature
        ''' part through ExtraFeaturePromotionEngine. It reports the outcome by rewriting the base
        ''' Result instead of creating a new one.
        ''' </summary>
        Public Overrides Function Save() As Result
            Dim SaveResult As Result = Nothing
            Dim ChildResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Extra Feature Promotion {0}.", PromotionCode))

            '-- Get the base result.
            SaveResult = MyBase.Save()
            ' If the base save failed or the permission check fails, control goes to the final
            ' Else, which replaces the base response with SecurityError. Both conditions lead to
            ' the same message.
            If SaveResult.Status = ResponseStatus.Success AndAlso _
                                   PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") = True Then

                ' Skips the database write when nothing has changed, which is why the setters
                ' above set IsDirty. LastModifiedDateUTC is stamped before the engine call so that
                ' the saved record carries the new time.
                If IsDirty OrElse IsNew Then
                    Try
                        '-- Flag the last modified date to now!
                        LastModifiedDateUTC = Date.UtcNow

                        '-- Attempt to save the object to the database.
                        ChildResult = ExtraFeaturePromotionEngine.GetInstance.Save(Me)

                        ' Building the success or failure message reads ParentExtraFeature.Name,
                        ' so a lazy load can happen here, inside the Try.
                        If ChildResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Extra Feature Promotion {0}.", Key))
                            SaveResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeaturePromotionSuccess", String.Format("promotioncode={0}|extrafeaturename={1}", PromotionCode, ParentExtraFeature.Name))

                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Extra Feature Promotion {0}.", Key))
                            SaveResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeaturePromotionError", String.Format("promotioncode={0}|extrafeaturename={1}", PromotionCode, ParentExtraFeature.Name))
                            ' The engine's own Result is attached as a child, so callers can
                            ' inspect the underlying failure beneath the billing message.
                            SaveResult.AppendChild(ChildResult)
                        End If

                    Catch Ex As Exception
                        ' Any exception, including one from the lazy parent lookup, is logged and
                        ' turned into a generic failure, with the stack trace kept in
                        ' AdvancedErrors rather than in the user-facing message.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Extra Feature Promotion.", Ex.Message))
                        SaveResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        SaveResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Extra Feature Promotion: {0}.", Ex.StackTrace)
                    End Try

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Extra Feature Promotion {0}. A save is not required.", PromotionCode))
                    ' Response code 3 marks an unnecessary save that still counts as success.
                    SaveResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                End If
            Else
                ' The current principal is cast to UserPrincipal and UserIdentity just to log the
                ' account id. This is outside the Try, so a principal of another type raises
                ' InvalidCastException from Save.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save Extra Feature Promotion.", CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                SaveResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return SaveResult
        End Function

        ''' <summary>
        ''' This method makes no permission check of its own. It relies on the base Delete result
        ''' and deletes the extra-feature part only after that result succeeds.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim DeleteResult As Result = Nothing
            Dim ChildResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Extra Feature Promotion (Code: {0}, Extra Feature Id: {1}) .", PromotionCode, _extraFeatureId))

            '-- Get the base result.
            DeleteResult = MyBase.Delete()
            ' When the base delete fails, its Result is returned unchanged and the engine is never
            ' called.
            If DeleteResult.Status = ResponseStatus.Success Then
                '-- Attempt to delete the object from the database.
                ChildResult = ExtraFeaturePromotionEngine.GetInstance.Delete(Me)

                If ChildResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Extra Feature Promotion Code {0} for Extra Feature Id {1}.", PromotionCode, _extraFeatureId))
                    ' Response code 2 distinguishes a delete from a save (code 1) under the same
                    ' message keys. IsDeleted is set only on this success path.
                    DeleteResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeaturePromotionSuccess", String.Format("promotioncode={0}|extrafeaturename={1}", PromotionCode, ParentExtraFeature.Name))

                    '-- Set the flag to indicate we have been deleted.
                    IsDeleted = True

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Extra Feature Promotion Code {0} for Extra Feature Id {1}.", PromotionCode, _extraFeatureId))
                    ' On failure, IsDeleted stays False, and unlike Save, the engine's ChildResult
                    ' is not attached to the returned Result.
                    DeleteResult.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeaturePromotionError", String.Format("promotioncode={0}|extrafeaturename={1}", PromotionCode, ParentExtraFeature.Name))
                End If
            End If

            Return DeleteResult
        End Function


#End Region

    End Class

End Namespace
