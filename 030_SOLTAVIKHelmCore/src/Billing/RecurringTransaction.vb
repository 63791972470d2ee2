' Holds one recurring charge on an account and persists it through RecurringTransactionEngine. The
' charge is made of a fee, a quantity, a start date, an interval and promotion terms. Each
' settable property changes its field only when the new value differs and the
' UpdateRecurringTransaction permission check passes, and then raises IsDirty, which Save reads to
' decide whether to write anything. The related Account and Promotion objects are fetched on first
' read and kept in fields, and the discount and pro rata rules reach billing settings through the
' account's Parent. Shared helpers compute the next occurrence from an interval. Save and Delete
' call the base class first and continue only when it reports success.
#Region " Imports "

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing

    Public Class RecurringTransaction
        Inherits HelmDataObject

#Region " Declarations "

        Private Const ClassName As String = "RecurringTransaction"

        ''' <summary>
        ''' Holds -1 for a record not yet stored, until Save takes the id returned by the engine.
        ''' </summary>
        Private _recurringTransactionId As Int32
        Private _accountId As Int32
        Private _description As String
        Private _startDate As DateTime
        Private _recurrence As Int32 ' Interval frequency of the recurrence, i.e. every 5 days.
        Private _recurrenceType As RecurringTransactionIntervalEnum ' Interval which describes the recurrence, i.e. every 5 Days, type = Days.
        Private _recurringFee As Decimal
        Private _quantity As Int32
        Private _promotionCode As String
        Private _nextRecurrence As DateTime ' Next Date/ Time that the fee will occur.
        ''' <summary>
        ''' Kept as DateTime ticks rather than a DateTime. The VoidInteger marker from
        ''' Structures.VoidValue means no last recurrence, which LastRecurrenceDateUTC and
        ''' LastRecurrenceDateLocal turn into Nothing.
        ''' </summary>
        Private _lastRecurrence As Long
        ''' <summary>
        ''' Loaded on the first read of ParentAccount and reused after that.
        ''' </summary>
        Private _parentAccount As Account = Nothing
        ''' <summary>
        ''' Filled on the first read of RecurringPromotion from _promotionCode and reused while it
        ''' is not Nothing.
        ''' </summary>
        Private _promotion As Promotion = Nothing
        Private _promotionDurationType As Int32
        Private _promotionDuration As Int32
        Private _promotionInterval As CostIntervalTypeEnum
        ''' <summary>
        ''' These stored promotion terms are only carried and saved. DiscountAmount reads the terms
        ''' of the Promotion looked up by code, not these fields.
        ''' </summary>
        Private _promotionMoneyWorth As Decimal
        Private _promotionPercentageWorth As Decimal

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Creates a new instance of an Recurring Transaction object.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New(ByVal RecurringTransactionId As Int32, _
                ByVal AccountId As Int32, _
                ByVal Description As String, _
                ByVal StartDate As DateTime, _
                ByVal Recurrence As Int32, _
                ByVal RecurrenceType As RecurringTransactionIntervalEnum, _
                ByVal RecurringFee As Decimal, _
                ByVal NextRecurrence As DateTime, _
                ByVal LastRecurrence As Long, _
                ByVal PromotionCode As String, _
                ByVal Quantity As Int32, _
                ByVal CreationDate As DateTime, _
                ByVal LastModifiedDate As DateTime, _
                ByVal PromotionDurationType As Int32, _
                ByVal PromotionDuration As Int32, _
                ByVal PromotionInterval As CostIntervalTypeEnum, _
                ByVal PromotionMoneyWorth As Decimal, _
                ByVal PromotionPercentageworth As Decimal)

            ' The base class keeps the creation and modification dates. The constructor is Friend,
            ' so instances are built only inside this assembly.
            MyBase.New(CreationDate, LastModifiedDate)

            Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _recurringTransactionId = RecurringTransactionId
            _accountId = AccountId
            _startDate = StartDate
            _recurrence = Recurrence
            _recurrenceType = RecurrenceType
            _recurringFee = RecurringFee
            _nextRecurrence = NextRecurrence
            _lastRecurrence = LastRecurrence
            _description = Description
            _promotionCode = PromotionCode
            _quantity = Quantity
            _promotionDurationType = PromotionDurationType
            _promotionDuration = PromotionDuration
            _promotionInterval = PromotionInterval
            _promotionMoneyWorth = PromotionMoneyWorth
            _promotionPercentageWorth = PromotionPercentageworth

            ' An id of -1 marks an unsaved record. IsNew then makes Save write it even when no
            ' property was changed.
            If _recurringTransactionId = -1 Then
                IsNew = True
            Else
                IsNew = False
            End If

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Gets the Id of the recurring transaction.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property RecurringTransactionId() As Int32
            Get
                Return _recurringTransactionId
            End Get
        End Property

        ''' <summary>
        ''' Gets the account Id that the recurring transaction is associated with.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountId() As Int32
            Get
                Return _accountId
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the description.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                ' String.Compare counts two Nothing values as equal, so reassigning Nothing is a
                ' no-op. The permission is checked only once the value differs, and a denied
                ' permission drops the change without an error or any signal. Every setter below
                ' follows this same pattern.
                If String.Compare(Value, _description) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _description = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Start Date after which the recurring transactions occurrences will be billed. Does not affect previous occurrences.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property StartDateUTC() As DateTime
            Get
                Return _startDate
            End Get
            Set(ByVal Value As DateTime)
                ' Moving the start date also resets the next recurrence to the same instant. It
                ' writes the field directly, skipping NextRecurrenceDateUTC's own checks, so the
                ' schedule restarts from the new start.
                If Value <> _startDate AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _startDate = Value
                    _nextRecurrence = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property StartDateLocal() As DateTime
            Get
                ' ToLocalTime uses the machine's time zone, and a value of Unspecified kind is
                ' treated as UTC.
                Return _startDate.ToLocalTime
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the frequency that the recurrence occurs i.e. every 5 (Frequency) Days (Type)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Recurrence() As Int32
            Get
                Return _recurrence
            End Get
            Set(ByVal Value As Int32)
                If Value <> _recurrence AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _recurrence = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the type of frequency that the recurrence occurs i.e. every 5 Days
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RecurrenceType() As RecurringTransactionIntervalEnum
            Get
                Return _recurrenceType
            End Get
            Set(ByVal Value As RecurringTransactionIntervalEnum)
                If Value <> _recurrenceType AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _recurrenceType = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Fee to charge on the recurrence.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property RecurringFee() As Decimal
            Get
                Return _recurringFee
            End Get
            Set(ByVal Value As Decimal)
                If Value <> _recurringFee AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _recurringFee = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Next Recurrance Date
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property NextRecurrenceDateUTC() As DateTime
            Get
                Return _nextRecurrence
            End Get
            Set(ByVal Value As DateTime)
                ' This setter does not check the value against the start date or the last
                ' recurrence. Under pro rata billing, Save refuses the record when the last
                ' recurrence is not strictly before this date.
                If Value <> _nextRecurrence AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _nextRecurrence = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property NextRecurrenceDateLocal() As DateTime
            Get
                Return _nextRecurrence.ToLocalTime
            End Get
        End Property

        ''' <summary>
        ''' Gives the raw stored value, including the VoidInteger marker when no recurrence is
        ''' recorded.
        ''' </summary>
        Public ReadOnly Property LastRecurrenceTicks() As Long
            Get
                Return _lastRecurrence
            End Get
        End Property

        Public Property LastRecurrenceDateUTC() As Nullable(Of DateTime)
            Get
                Dim value As Nullable(Of DateTime) = Nothing

                If _lastRecurrence <> Structures.VoidValue.VoidInteger Then
                    ' Only Ticks is stored, so the value always comes back with Utc kind, whatever
                    ' kind the setter was given.
                    value = New DateTime(_lastRecurrence, DateTimeKind.Utc)
                End If

                Return value
            End Get
            Set(value As Nullable(Of DateTime))
                ' Unlike the other setters, this one checks permission before comparing. Values
                ' are compared by Ticks alone, so a DateTime with the same ticks but a different
                ' Kind counts as unchanged.
                If PermissionEngine.GetInstance().CheckPermission("UpdateRecurringTransaction") Then
                    If value.HasValue AndAlso value.Value.Ticks <> _lastRecurrence Then
                        _lastRecurrence = value.Value.Ticks
                        Me.IsDirty = True
                    ElseIf Not value.HasValue AndAlso _lastRecurrence <> Structures.VoidValue.VoidInteger Then
                        _lastRecurrence = Structures.VoidValue.VoidInteger
                        Me.IsDirty = True
                    End If
                End If
            End Set
        End Property

        Public ReadOnly Property LastRecurrenceDateLocal() As Nullable(Of DateTime)
            Get
                Dim value As Nullable(Of DateTime) = Nothing

                If _lastRecurrence <> Structures.VoidValue.VoidInteger Then
                    value = New DateTime(_lastRecurrence, DateTimeKind.Utc).ToLocalTime
                End If

                Return value
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the Promotion code to apply against the recurrence.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property PromotionCode() As String
            Get
                Return _promotionCode
            End Get
            Set(ByVal Value As String)
                If String.Compare(Value, _promotionCode) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _promotionCode = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property RecurringPromotion As Promotion
            Get
                If _promotion Is Nothing Then
                    ' The promotion is looked up by the current code under the account id of the
                    ' parent account's Parent. If _promotion is still Nothing afterwards, the next
                    ' read tries the lookup again.
                    PromotionEngine.GetInstance().GetPromotion(_promotionCode, ParentAccount.Parent.AccountId, _promotion)
                End If

                Return _promotion
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the quantity charged on the recurrence.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Quantity() As Int32
            Get
                Return _quantity
            End Get
            Set(ByVal Value As Int32)
                If Value <> _quantity AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _quantity = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Friend ReadOnly Property ParentAccount() As Account
            Get
                If _parentAccount Is Nothing Then
                    ' The account is fetched through AccountEngine by _accountId.
                    ' RecurringPromotion, DiscountAmount and Save all go through this property to
                    ' reach the account's Parent.
                    AccountEngine.GetInstance.GetAccount(_accountId, _parentAccount)
                End If
                Return _parentAccount
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                ' The id as text is the same string form that
                ' RecurringTransactionCollection.Contains looks up.
                Return _recurringTransactionId.ToString
            End Get
        End Property

        Public Property PromotionDurationType() As Int32
            Get
                Return _promotionDurationType
            End Get
            Set(ByVal Value As Int32)
                If Value <> _promotionDurationType AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _promotionDurationType = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property PromotionDuration() As Int32
            Get
                Return _promotionDuration
            End Get
            Set(ByVal Value As Int32)
                If Value <> _promotionDuration AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _promotionDuration = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property PromotionInterval() As CostIntervalTypeEnum
            Get
                Return _promotionInterval
            End Get
            Set(ByVal Value As CostIntervalTypeEnum)
                If Value <> _promotionInterval AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _promotionInterval = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property PromotionMoneyWorth() As Decimal
            Get
                Return _promotionMoneyWorth
            End Get
            Set(ByVal Value As Decimal)
                If Value <> _promotionMoneyWorth AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _promotionMoneyWorth = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property PromotionPercentageWorth() As Decimal
            Get
                Return _promotionPercentageWorth
            End Get
            Set(ByVal Value As Decimal)
                If Value <> _promotionPercentageWorth AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateRecurringTransaction") Then
                    _promotionPercentageWorth = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                ' The result is returned negated or as 0. For example, a discount of 10.00 yields
                ' -10.00.
                Dim Discount As Decimal = 0

                Try
                    ' When the code equals this literal, no promotion lookup happens and the
                    ' discount stays 0.
                    If Me.PromotionCode <> "!$%NULL%$!" Then

                        Dim Promo As Promotion = Me.RecurringPromotion

                        ' A non-zero money amount takes priority over any percentage and is capped
                        ' at the fee. With a fee of 50, a MoneyWorth of 60 gives a discount of 50,
                        ' and a MoneyWorth of 20 gives 20.
                        If Promo.MoneyWorth <> 0 Then
                            If Promo.MoneyWorth > Me.RecurringFee Then
                                Discount = Me.RecurringFee
                            Else
                                Discount = Promo.MoneyWorth
                            End If
                        ElseIf Promo.PercentageWorth >= 100 Then
                            Discount = Me.RecurringFee
                        Else
                            ' The result is rounded to the currency's decimal places, with halves
                            ' going away from zero. A fee of 49.99 at 15 percent is 7.4985, which
                            ' becomes 7.50 with two places and is returned as -7.50.
                            Discount = Math.Round((Me.RecurringFee / 100) * Promo.PercentageWorth, Me.ParentAccount.Parent.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
                        End If
                        Discount = -Discount
                    End If
                Catch ex As Exception
                    ' Every failure point comes before Discount is assigned. So any exception,
                    ' such as a lookup that returned Nothing, is logged with its stack trace and
                    ' the property returns 0 rather than throwing.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DiscountAmount", String.Format("An error occurred: {0} {1}", ex.Message, ex.StackTrace))
                End Try

                Return Discount
            End Get
        End Property

#End Region

#Region " Functions "

        ''' <summary>
        ''' Adds RecurrenceInterval units to the last occurrence and returns the result as ticks.
        ''' Weeks are seven days each, so 2 weeks adds 14 days. AddMonths and AddYears clamp to the
        ''' last valid day, so the 31st plus one month lands on the end of a shorter month. An
        ''' Interval outside the four cases returns 0.
        ''' </summary>
        Friend Shared Function GetNextRecurrence(ByVal LastRecurranceDateUTC As DateTime, ByVal RecurrenceInterval As Int32, ByVal Interval As RecurringTransactionIntervalEnum) As Long
            Dim NextOccurrence As Long = 0
            Select Case Interval
                Case RecurringTransactionIntervalEnum.Days
                    NextOccurrence = LastRecurranceDateUTC.AddDays(RecurrenceInterval).Ticks
                Case RecurringTransactionIntervalEnum.Months
                    NextOccurrence = LastRecurranceDateUTC.AddMonths(RecurrenceInterval).Ticks
                Case RecurringTransactionIntervalEnum.Weeks
                    NextOccurrence = LastRecurranceDateUTC.AddDays(RecurrenceInterval * 7).Ticks
                Case RecurringTransactionIntervalEnum.Years
                    NextOccurrence = LastRecurranceDateUTC.AddYears(RecurrenceInterval).Ticks
            End Select

            Return NextOccurrence
        End Function

        ''' <summary>
        ''' Maps the days, weeks and months cost intervals to the matching recurrence interval.
        ''' </summary>
        Friend Shared Function ConvertToTransactionInterval(ByVal CostInterval As CostIntervalTypeEnum) As RecurringTransactionIntervalEnum
            Select Case CostInterval
                Case CostIntervalTypeEnum.Days
                    Return RecurringTransactionIntervalEnum.Days
                Case CostIntervalTypeEnum.Months
                    Return RecurringTransactionIntervalEnum.Months
                Case CostIntervalTypeEnum.Weeks
                    Return RecurringTransactionIntervalEnum.Weeks
            End Select
        End Function

        Public Overrides Function Save() As Result

            Dim res As Result = Nothing
            Dim tmp As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Recurring Transaction Id {0}.", _recurringTransactionId))

            ' The base save runs first. If it fails, its result is returned as is and nothing is
            ' written here.
            res = MyBase.Save
            If res.Status = ResponseStatus.Success Then
                ' Only changed or never-stored records reach the engine. Otherwise the record
                ' counts as saved without touching storage.
                If IsDirty OrElse IsNew Then
                    ' With pro rata billing enabled, the record is refused when the last
                    ' recurrence ticks are at or after the next recurrence ticks. Equal ticks
                    ' fail, while a last recurrence one tick earlier passes.
                    If ParentAccount.Parent.Billing.IsProRataEnabled AndAlso _lastRecurrence >= _nextRecurrence.Ticks Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Unable to save Recurring Transaction for Pro Rata Billing as the Next Recurrence date is invalid.")
                        res.SetResponse(ResponseStatus.Failure, 30, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    Else
                        Try

                            ' Stamped before the engine call, so the engine receives the new
                            ' modification time.
                            LastModifiedDateUTC = Date.UtcNow

                            tmp = RecurringTransactionEngine.GetInstance.Save(Me)

                            If tmp.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Recurring Transaction Id {0}.", _recurringTransactionId))
                                res.SetResponse(ResponseStatus.Success, 11, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                                ' The engine result carries the stored id. On a new record it
                                ' replaces -1, so Key and later saves use the real id.
                                _recurringTransactionId = tmp.GetInteger
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Recurring Transaction Id {0}.", _recurringTransactionId))
                                res.SetResponse(ResponseStatus.Failure, 14, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                                ' The engine's own result is nested under the failure, so callers
                                ' can see the underlying reason.
                                res.AppendChild(tmp)
                            End If

                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Recurring Transaction.", ex.Message))
                            ' An exception becomes a generic failure, and the stack trace goes
                            ' into AdvancedErrors rather than into the message.
                            res.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                            res.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Recurring Transaction Debit: {0}.", ex.StackTrace)
                        End Try
                    End If

                Else
                    ' Nothing has changed, consider this a success.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Recurring Transation Id {0}. A save is not required.", _recurringTransactionId))
                    res.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                End If

            End If

            Return res

        End Function

        Public Overrides Function Delete() As Result

            Dim res As Result = Nothing
            Dim tmp As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Recurring Transaction Id: {0} .", _recurringTransactionId))

            res = MyBase.Delete()

            ' The engine delete happens only when the base delete succeeds and this object's
            ' runtime type is exactly RecurringTransaction. A derived type gets the base result
            ' back with no engine call.
            If res.Status = ResponseStatus.Success AndAlso Me.GetType Is GetType(RecurringTransaction) Then

                tmp = RecurringTransactionEngine.GetInstance.Delete(Me)

                If tmp.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Recurring Transaction Id: {0}.", _recurringTransactionId))
                    res.SetResponse(ResponseStatus.Success, 12, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeatureTransactionSuccess")
                    ' The object is flagged deleted only after the engine confirms the delete.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Recurring Transaction Id: {0}.", _recurringTransactionId))
                    res.SetResponse(ResponseStatus.Failure, 16, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeatureTransactionError")
                    res.AppendChild(tmp)
                End If
            End If

            Return res

        End Function

#End Region

    End Class

End Namespace
