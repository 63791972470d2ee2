' Models a promotion code owned by one account: a fixed money or percentage worth, an availability
' window kept as UTC ticks, a minimum spend and usage limits. Every setter changes its field only
' when the new value differs and PermissionEngine grants "UpdatePromotion", then sets IsDirty so
' that Save sends the object to PromotionEngine after the base Save succeeds. ParentAccount is
' loaded lazily and supplies the currency rounding and formatting for money values.
' IsAvailableForUse checks the enabled flag, the dates and the usage counts from PromotionEngine,
' and stores a translated reason that AvailabilityDescription returns. Delete is refused while the
' code appears on an order or invoice reachable from the parent account.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Registry
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
''' <summary>
        ''' Represents promotional codes that can be given to Accounts which provide a perk to that Account.
        ''' </summary>
Public Class Promotion
    Inherits HelmDataObject

#Region " Properties "
    ''' <summary>
    ''' Gets whether or not this Promotion has been linked to an Order or Invoice.
    ''' </summary>
    Private ReadOnly Property IsUsed() As Boolean
        Get
            ' Orders of the parent account are scanned first, then the invoices of each customer
            ' account. A match needs only equal code strings, so the owning account id plays no
            ' part in it.
            Dim Used As Boolean
            Used = False
            For Each Order In ParentAccount.Billing.CustomerOrders
                If Order.PromotionCode = Me.PromotionCode Then
                    Used = True
                    Exit For
                End If
            Next
            ' The invoice scan runs only when no order matched. Once Used becomes True nothing
            ' resets it, so the property returns True.
            If Not Used Then
                For Each Account In ParentAccount.Customers
                    For Each Invoice In Account.Billing.Invoices
                        If Invoice.PromotionCode = Me.PromotionCode Then
                            Used = True
                            Exit For
                        End If
                        If Used Then Exit For
                    Next
                Next
            End If
            Return Used
        End Get
    End Property
#End Region

#Region " Private Properties "
    ''' <summary>
    ''' Passed to every Log call and used as the translation category for this class's availability
    ''' messages.
    ''' </summary>
    Private Const ClassName As String = "Promotion"
    Private _promotionCode As String
    Private _accountId As Integer
    Private _description As String
    Private _moneyWorth As Decimal
    Private _percentageWorth As Decimal
    Private _isEnabled As Boolean
    ''' <summary>
    ''' Both dates hold UTC ticks, and Structures.VoidValue.VoidInteger64 means the bound is not
    ''' set; the UTC and Local properties turn that marker into Nothing.
    ''' </summary>
    Private _availableStartDate As Long
    Private _availableEndDate As Long
    Private _minimumSpend As Decimal
    ''' <summary>
    ''' IsAvailableForUse treats Structures.VoidValue.VoidInteger in either limit as "no limit".
    ''' </summary>
    Private _maximumUsagePerAccount As Integer
    Private _maximumUsage As Integer
#End Region
#Region " Public Interface "

#Region " Constructors "
    ''' <summary>
    ''' Fields are assigned directly rather than through the property setters, so no permission
    ''' check runs and loading does not set IsDirty through them.
    ''' </summary>
    Friend Sub New(ByVal PromotionCode As String, ByVal AccountId As Integer, ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, ByVal IsEnabled As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal MinimumSpend As Decimal, ByVal MaximumUsagePerAccount As Integer, ByVal MaximumUsage As Integer, ByVal CreationDate As Date, ByVal LastModifiedDate As Date, ByVal DurationType As Integer, ByVal Duration As Integer, ByVal Interval As Core.Enumerators.CostIntervalTypeEnum)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._promotionCode = PromotionCode
        Me._accountId = AccountId
        Me._description = Description
        Me._moneyWorth = MoneyWorth
        Me._percentageWorth = PercentageWorth
        Me._isEnabled = IsEnabled
        Me._availableStartDate = AvailableStartDate
        Me._availableEndDate = AvailableEndDate
        Me._minimumSpend = MinimumSpend
        Me._maximumUsagePerAccount = MaximumUsagePerAccount
        Me._maximumUsage = MaximumUsage
        Me._durationType = DurationType
        Me._duration = Duration
        Me._interval = Interval
    End Sub
#End Region

#Region " Properties "
    Private _account As Account
    ''' <summary>
    ''' The account is loaded on first access. While _account is still Nothing, every access calls
    ''' AccountEngine again, and callers such as MoneyWorth and MinimumSpend dereference the result.
    ''' </summary>
    Friend ReadOnly Property ParentAccount() As Account
        Get
            If _account Is Nothing Then
                AccountEngine.GetInstance().GetAccount(_accountId, _account)
            End If
            Return _account
        End Get
    End Property

    Private _durationType As Integer
    ''' <summary>
    ''' Gets/sets the DurationType
    ''' </summary>
    ''' <value>The duration type of the Promotion</value>
    ''' <returns>The DurationType of the Promotion</returns>
    Public Property DurationType() As Integer
        Get
            Return _durationType
        End Get
        Set(ByVal Value As Integer)
            ' Every setter in this class follows this rule: an unchanged value is ignored, and a
            ' change without the "UpdatePromotion" permission is silently dropped, with no error
            ' and no dirty flag.
            If Value <> _durationType AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _durationType = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Private _duration As Integer
    ''' <summary>
    ''' Gets/sets the Duration
    ''' </summary>
    ''' <value>The duration of the Promotion</value>
    ''' <returns>The duration of the Promotion</returns>
    ''' <remarks>The duration when a Promotion is valid</remarks>
    Public Property Duration() As Integer
        Get
            Return _duration
        End Get
        Set(ByVal Value As Integer)
            If Value <> _duration AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _duration = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Private _interval As SOLTAVIK.Helm.Core.Enumerators.CostIntervalTypeEnum
    ''' <summary>
    ''' Gets/sets the Interval
    ''' </summary>
    ''' <value>The Interval of the Promotion</value>
    ''' <returns>The Interval of the Promotion</returns>
    ''' <remarks>The interval when a Promotion is valid</remarks>
    Public Property Interval() As Core.Enumerators.CostIntervalTypeEnum
        Get
            Return _interval
        End Get
        Set(ByVal Value As Core.Enumerators.CostIntervalTypeEnum)
            If Value <> _interval AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _interval = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property PromotionCode() As String
        Get
            Return _promotionCode
        End Get
    End Property
    Friend ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            ' String.Compare is case-sensitive, so a change in letter case alone counts as a
            ' change and marks the object dirty.
            If Not String.Compare(Value, _description) = 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _description = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    Public Overridable ReadOnly Property DisplayDescription() As String
        Get
            ' A PercentageWorth of zero marks a money-valued promotion. Otherwise the percentage
            ' is appended in "#.##" format, e.g. Description "Spring" with 12.5 gives "Spring
            ' (12.5%)", and with 10 gives "Spring (10%)".
            If PercentageWorth = 0 Then
                Return Description
            Else
                Return Description & " (" & PercentageWorth.ToString("#.##") & "%)"
            End If
        End Get
    End Property
    Public Overridable ReadOnly Property DisplayWorth() As String
        Get
            ' A money promotion is shown in the parent account's currency format, and a percentage
            ' promotion as the bare figure, e.g. "12.5%".
            If PercentageWorth = 0 Then
                Return ParentAccount.Billing.FormatCurrency(MoneyWorth).ToString
            Else
                Return PercentageWorth.ToString("#.##") & "%"
            End If
        End Get
    End Property
    Public Property MoneyWorth() As Decimal
        Get
            ' The stored amount is rounded to the currency's decimal places with midpoint away
            ' from zero, e.g. 4.125 with 2 places returns 4.13.
            Return Decimal.Round(_moneyWorth, ParentAccount.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal Value As Decimal)
            ' The comparison uses the raw stored amount, not the rounded value the getter returns.
            If Not Value = _moneyWorth AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _moneyWorth = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    Public Property PercentageWorth() As Decimal
        Get
            Return _percentageWorth
        End Get
        Set(ByVal Value As Decimal)
            If Not Value = _percentageWorth AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _percentageWorth = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    Public Property IsEnabled() As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _isEnabled AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _isEnabled = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    Public ReadOnly Property AvailableStartDateTicks() As Long
        Get
            Return _availableStartDate
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds a UTC Date from the stored ticks. Unlike the Local variant, this property can also
    ''' be set.
    ''' </summary>
    Public Property AvailableStartDateUTC() As Date?
        Get
            ' Value is a nullable Date, so an unset start (VoidInteger64) returns Nothing.
            Dim Value As Date? = Nothing
            If _availableStartDate <> Structures.VoidValue.VoidInteger64 Then Value = New Date(_availableStartDate, DateTimeKind.Utc)
            Return Value
        End Get
        Set(ByVal Value As Date?)
            If Value.HasValue Then
                ' Only Value.Ticks is stored and its Kind is not looked at, so the getters read
                ' any value given here as UTC.
                If Not _availableStartDate = Value.Value.Ticks AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                    _availableStartDate = Value.Value.Ticks
                    Me.IsDirty = True
                End If
            Else
                ' Setting Nothing clears the start bound by storing the VoidInteger64 marker,
                ' which also marks the object dirty.
                If Not _availableStartDate = Structures.VoidValue.VoidInteger64 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                    _availableStartDate = Structures.VoidValue.VoidInteger64
                    Me.IsDirty = True
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property AvailableStartDateLocal() As Date?
        Get
            Dim Value As Date? = Nothing
            ' Same ticks as AvailableStartDateUTC, converted to the machine's local time zone.
            If _availableStartDate <> Structures.VoidValue.VoidInteger64 Then Value = New Date(_availableStartDate, DateTimeKind.Utc).ToLocalTime
            Return Value
        End Get
    End Property
    Public ReadOnly Property AvailableEndDateTicks() As Long
        Get
            Return _availableEndDate
        End Get
    End Property
    Public Property AvailableEndDateUTC() As Date?
        Get
            Dim Value As Date? = Nothing
            ' As with the start date, an unset end yields Nothing.
            If _availableEndDate <> Structures.VoidValue.VoidInteger64 Then Value = New Date(_availableEndDate, DateTimeKind.Utc)
            Return Value
        End Get
        Set(ByVal Value As Date?)
            If Value.HasValue Then
                ' Same storage rule as the start date: the ticks are stored as given and read back
                ' as UTC.
                If Not _availableEndDate = Value.Value.Ticks AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                    _availableEndDate = Value.Value.Ticks
                    Me.IsDirty = True
                End If
            Else
                If Not _availableEndDate = Structures.VoidValue.VoidInteger64 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                    _availableEndDate = Structures.VoidValue.VoidInteger64
                    Me.IsDirty = True
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property AvailableEndDateLocal() As Date?
        Get
            Dim Value As Date? = Nothing
            ' Same ticks as AvailableEndDateUTC, converted to the machine's local time zone.
            If _availableEndDate <> Structures.VoidValue.VoidInteger64 Then Value = New Date(_availableEndDate, DateTimeKind.Utc).ToLocalTime
            Return Value
        End Get
    End Property
    Public Property MinimumSpend() As Decimal
        Get
            ' Rounded the same way as MoneyWorth, using the parent account's currency decimal
            ' places.
            Return Decimal.Round(_minimumSpend, ParentAccount.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
        End Get
        Set(ByVal Value As Decimal)
            If Not Value = _minimumSpend AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _minimumSpend = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Backed by _maximumUsagePerAccount. IsAvailableForUse compares it with the usage count for
    ''' the account id passed in.
    ''' </summary>
    Public Property MaximumUsagePerCustomer() As Integer
        Get
            Return _maximumUsagePerAccount
        End Get
        Set(ByVal Value As Integer)
            If Value <> _maximumUsagePerAccount AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _maximumUsagePerAccount = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    Public Property MaximumUsage() As Integer
        Get
            Return _maximumUsage
        End Get
        Set(ByVal Value As Integer)
            If Value <> _maximumUsage AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                _maximumUsage = Value
                Me.IsDirty = True
            End If
        End Set
    End Property
    Public ReadOnly Property Usage() As Integer
        Get
            ' Asks PromotionEngine for usage with VoidInteger as the account id, whereas
            ' AccountUsage passes one specific account. The value is fetched anew on every read.
            Return PromotionEngine.GetInstance.GetPromotionUsage(_promotionCode, Structures.VoidValue.VoidInteger).GetInteger
        End Get
    End Property
    ''' <summary>
    ''' Written only as a side effect of IsAvailableForUse. It is Protected so that an override of
    ''' IsAvailableForUse can set it too.
    ''' </summary>
    Protected p_availabilityDescription As String
    Public ReadOnly Property AvailabilityDescription() As String
        Get
            ' Runs the full check, dates included, for the parent account and discards the
            ' Boolean, only to refresh the description returned below.
            IsAvailableForUse(ParentAccount.AccountId, True)
            Return p_availabilityDescription
        End Get
    End Property
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Code and account id joined by "|", e.g. "SPRING|42". PromotionCollection.Contains
            ' builds the same form to look entries up.
            Return _promotionCode & "|" & _accountId
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Determines whether this Promotion is available for a Customer.
    ''' </summary>
    Public Overridable Function IsAvailableForUse(ByVal AccountId As Integer, ByVal CheckAvailableDates As Boolean) As Boolean
        ' Checks run in order: dates, enabled flag, total usage, then per-account usage. Each
        ' failing stage writes its own translated reason, and only the last success sets Result
        ' True.
        Dim Result As Boolean = False
        Dim AvailableDate As Boolean = False
        Try
            ' With date checking off, AvailableDate is True from the start and the date test below
            ' can only confirm it.
            If Not CheckAvailableDates Then AvailableDate = True
            ' Both bounds are inclusive, and an end of VoidInteger64 leaves the window open-ended.
            ' E.g. with the start a day ago and no end, the current time passes.
            If Date.UtcNow.Ticks >= _availableStartDate AndAlso (_availableEndDate = Structures.VoidValue.VoidInteger64 OrElse Date.UtcNow.Ticks <= _availableEndDate) Then
                AvailableDate = True
            End If
            If _isEnabled AndAlso AvailableDate Then
                ' The comparison is "<=", so with MaximumUsage 5 a Usage of 5 still passes. The
                ' per-account query is made only after the total check passes.
                If _maximumUsage = Structures.VoidValue.VoidInteger OrElse Usage <= _maximumUsage Then
                    If _maximumUsagePerAccount = Structures.VoidValue.VoidInteger OrElse PromotionEngine.GetInstance().GetPromotionUsage(_promotionCode, AccountId).GetInteger <= _maximumUsagePerAccount Then
                        Result = True
                        ' Success message from the "Generic" category. The three messages below
                        ' come from this class's category with indexes 4, 5 and 6.
                        p_availabilityDescription = Base.TranslationEngine.GetInstance.Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", 38)
                    Else
                        ' Reached when the given account's usage exceeds MaximumUsagePerCustomer.
                        p_availabilityDescription = Base.TranslationEngine.GetInstance.Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", ClassName, 4)
                    End If
                Else
                    ' Reached when the total usage exceeds MaximumUsage.
                    p_availabilityDescription = Base.TranslationEngine.GetInstance.Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", ClassName, 5)
                End If
            Else
                ' Reached when the promotion is disabled or the current time falls outside the
                ' availability window.
                p_availabilityDescription = Base.TranslationEngine.GetInstance.Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", ClassName, 6)
            End If
        Catch ex As System.Exception
            ' Any exception, for example from a usage lookup, is logged, Result stays False and
            ' the description becomes "Error".
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "IsAvailableForUse", String.Format("The exception {0} occurred while attempting to determine if the Promotion Code {1} is available for use.", ex.Message, _promotionCode))
            p_availabilityDescription = "Error"
        End Try
        Return Result
    End Function

    Public Function AccountUsage(ByVal AccountId As Integer) As Integer
        Return PromotionEngine.GetInstance.GetPromotionUsage(_promotionCode, AccountId).GetInteger
    End Function


#End Region

#Region " Overrides "
    ''' <summary>
    ''' The base Save runs first, and its Result object is reused and overwritten by each outcome
    ''' below.
    ''' </summary>
    Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
        Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim BillingResult As SOLTAVIK.Helm.Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Promotion {0}.", Me.PromotionCode))
        Result = MyBase.Save()
        ' When the base Save fails, its Result is returned unchanged and PromotionEngine is never
        ' called.
        If Result.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdatePromotion") Then
                If MyBase.IsDirty OrElse MyBase.IsNew Then
                    Try
                        ' The timestamp is set before the engine save so that it is persisted. It
                        ' stays changed in memory even if the save fails.
                        LastModifiedDateUTC = Date.UtcNow
                        BillingResult = PromotionEngine.GetInstance.Save(Me)
                        If BillingResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Promotion {0}.", _
                                                                              Me.Key))
                            Result.SetResponse(ResponseStatus.Success, MessageType.Confirmation, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionSuccess", String.Format("promotioncode={0}", Me.PromotionCode))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Promotion {0}.", _
                                                                              Me.Key))
                            Result.SetResponse(ResponseStatus.Failure, MessageType.Confirmation, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionError", String.Format("promotioncode={0}", Me.PromotionCode))
                            ' The engine's own Result is nested under the failure response so that
                            ' its detail reaches the caller.
                            Result.AppendChild(BillingResult)
                        End If
                    Catch ex As System.Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Promotion.", ex.Message))
                        Result.SetResponse(ResponseStatus.Failure, MessageType.Confirmation, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' AdvancedErrors receives the stack trace, while the user-facing response
                        ' carries only the generic message.
                        Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Promotion: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Promotion {0}. A save is not required.", Me.PromotionCode))
                    ' An object that is neither dirty nor new still reports success, as an
                    ' informational message.
                    Result.SetResponse(ResponseStatus.Success, MessageType.Information, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                End If
            Else
                ' DirectCast needs the thread principal to be a UserPrincipal with a UserIdentity;
                ' otherwise an InvalidCastException leaves Save, since this line is outside the
                ' Try.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Promotion.", DirectCast(DirectCast(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                Result.SetResponse(ResponseStatus.Failure, MessageType.Confirmation, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return Result
    End Function

    Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
        Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim DeleteResult As SOLTAVIK.Helm.Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Promotion Code: {0}.", PromotionCode))
        ' The usage check comes first. A promotion that is in use never reaches the base Delete.
        If Not IsUsed Then
            Result = MyBase.Delete()
            ' The engine delete runs only for an exact Promotion instance. For a derived type,
            ' Delete stops after the base Delete and returns its result.
            If Result.Status = ResponseStatus.Success AndAlso Me.GetType Is GetType(Promotion) Then
                DeleteResult = PromotionEngine.GetInstance.Delete(Me)
                If DeleteResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Promotion Code {0}.", PromotionCode))
                    Result.SetResponse(ResponseStatus.Success, MessageType.Delete, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionSuccess", String.Format("promotioncode={0}", PromotionCode))
                    ' IsDeleted is set only after PromotionEngine reports success.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Promotion Code {0}.", PromotionCode))
                    Result.SetResponse(ResponseStatus.Failure, MessageType.Delete, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionError", String.Format("promotioncode={0}", PromotionCode))
                    Result.AppendChild(DeleteResult)
                End If
            End If
        Else
            ' The base Delete was skipped, so a fresh Result is created to carry the refusal.
            Result = New SOLTAVIK.Helm.Response.Result
            Result.SetResponse(ResponseStatus.Failure, MessageType.Error, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingPromotionError", String.Format("promotioncode={0}", PromotionCode))
        End If
        Return Result
    End Function


#End Region

#End Region
End Class
End Namespace
