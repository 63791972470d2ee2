' Models one domain registration held by an account and runs its status lifecycle. Setting Status
' goes through ChangeStatus, which uses CheckStatus to turn a payment status into a processing
' status when no payment is needed. It then passes the change to a linked child or parent
' registration, queues a notification for the move, and stores the new status and registrar
' message. The owning account, the extension, the registration and renewal periods, and the parent
' and child registrations are loaded from the engine singletons on first use and cached in fields.
' Save persists a cached parent first, then this record, then copies dates to a cached child and
' saves it. Only after that does it raise the invoice debit that an earlier payment status
' flagged, so callers must call Save after changing Status for storage and billing to happen.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Notification
Imports SOLTAVIK.Helm.RegistrarBase

Namespace DomainRegistration

    ''' <summary>
    ''' Domain registration entity. IsNew, IsDirty, CustomTags, LastModifiedDateUTC and the
    ''' Save/Delete contract come from the inherited data-object base.
    ''' </summary>
    Public Class DomainRegistration
        Inherits HelmDataObject

#Region "Internal Variables "

        ''' <summary>
        ''' Class identifier passed to each Log call in this class.
        ''' </summary>
        Private Const CLASS_NAME As String = "DomainRegistration"

        ''' <summary>
        ''' Holds -1 for a record not yet stored, which the constructor turns into IsNew. Save
        ''' replaces it with the id the engine returns. The same id is also used to find the
        ''' matching parent and child registrations in other accounts' collections.
        ''' </summary>
        Private _DomainRegistrationId As Integer
        ''' <summary>
        ''' Owning account. It drives ParentAccount, tax lookup, invoice creation and the search for
        ''' the parent registration.
        ''' </summary>
        Private _AccountID As Integer
        Private _DomainRegistrationExtId As Integer
        ''' <summary>
        ''' Current lifecycle state. Outside the constructor it is written only by ChangeStatus, and
        ''' only after propagation and notification have read the old value.
        ''' </summary>
        Private _Status As Enumerators.DomainRegistrationStatusEnum
        Private _IsAutoRenewed As Boolean
        Private _DomainRegistrationExtPeriodId As Integer
        ''' <summary>
        ''' Cache for the registration period, filled by DomainRegistrationExtensionPeriod on first
        ''' read.
        ''' </summary>
        Private _DomainRegistrationExtPeriod As DomainRegistrationExtPeriod
        ''' <summary>
        ''' Renewal period id. Zero means no renewal period, which makes
        ''' DomainRegistrationExtensionRenewalPeriod return Nothing and switches IsAutoRenewed off
        ''' when it is read.
        ''' </summary>
        Private _DomainRenewalExtPeriodId As Integer

        Private _DomainName As String
        ''' <summary>
        ''' Registration and expiry dates are kept as DateTime ticks. The VoidInteger sentinel
        ''' stands for "no date" and maps to Nothing in the public properties.
        ''' </summary>
        Private _RegistrationDate As Long
        Private _ExpiryDate As Long
        Private _IsPropertiesUpdated As Boolean
        Private _ExtensionName As String
        ''' <summary>
        ''' Cache for the extension, filled by DomainRegistrationExtension on first read.
        ''' </summary>
        Private _DomainRegistrationExt As DomainRegistrationExt

        ''' <summary>
        ''' When True, no payment is taken (DoWeHaveToTakePayment) and status changes are never
        ''' pushed to a parent registration (ChangeParentStatus and CheckStatus_TellOthers).
        ''' </summary>
        Private _IsRootRegistrarAccount As Boolean

        Private _OrigionalStatus As Integer
        ''' <summary>
        ''' Matching registration in the owning account's parent account, loaded by
        ''' GetDomainRegistrationParent. If it is cached, Save saves it before this record.
        ''' </summary>
        Private _DomainRegistrationParentObj As DomainRegistration = Nothing
        ''' <summary>
        ''' Account that holds the child copy of this registration. -1 means there is none, so
        ''' notifications go to the owning account itself and ChangeChildStatus does nothing.
        ''' </summary>
        Private _ChildAccountId As Integer
        Private _ChildAccountName As String

        ''' <summary>
        ''' Matching registration in the child account, loaded by GetDomainRegistrationChild. If it
        ''' is cached, Save copies dates into it and saves it after this record.
        ''' </summary>
        Private _DomainRegistrationChildObj As DomainRegistration = Nothing

        ''' <summary>
        ''' Set by CheckStatus_TellOthers when the new status is a payment status, together with
        ''' that status. Save reads and clears it after persisting, then calls
        ''' CreateTransactionDebit.
        ''' </summary>
        Private _TriggerPayment As Boolean
        Private _TriggerPaymentStatus As Enumerators.DomainRegistrationStatusEnum

        ''' <summary>
        ''' When True and a debit line was added to the new invoice, CreateTransactionDebit
        ''' immediately calls the owning account's PayBills.
        ''' </summary>
        Private _AutoPay As Boolean

        ''' <summary>
        ''' Holds the message of the last registrar result passed to ChangeStatus. Any status change
        ''' made without a registrar result empties it.
        ''' </summary>
        Private _extraInfo As String

        Private _registrarObj As Registrar = Nothing
        ''' <summary>
        ''' Cache for the renewal period. It stays Nothing when the id is zero or the loaded period
        ''' is not renewable.
        ''' </summary>
        Private _DomainRegistrationExtRenewalPeriod As DomainRegistrationExtPeriod
        ''' <summary>
        ''' Cache for the owning account, filled by ParentAccount.
        ''' </summary>
        Private _account As Account = Nothing
#End Region

#Region "Constructors "

        ''' <summary>
        ''' Copies the stored values into fields without loading any related object. Dates arrive as
        ''' ticks, using the VoidInteger sentinel for an empty date.
        ''' </summary>
        Public Sub New(ByVal DomainRegistrationId As Integer, ByVal AccountId As Integer, ByVal DomainRegistrationExtId As Integer, ByVal Status As Enumerators.DomainRegistrationStatusEnum, ByVal IsAutoRenewed As Boolean, ByVal DomainRegistrationExtPeriodId As Integer, ByVal DomainRenewalExtPeriodId As Integer, ByVal DomainName As String, ByVal RegistrationDate As Long, ByVal ExpiryDate As Long, ByVal IsPropertiesUpdated As Boolean, ByVal ExtensionName As String, ByVal IsRootRegistrarAccount As Boolean, ByVal ChildAccountId As Integer, ByVal ChildAccountName As String, ByVal AutoPay As Boolean, ByVal ExtraInfo As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

            _DomainRegistrationId = DomainRegistrationId
            _AccountID = AccountId
            _DomainRegistrationExtId = DomainRegistrationExtId
            _Status = Status
            _IsAutoRenewed = IsAutoRenewed
            _DomainRegistrationExtPeriodId = DomainRegistrationExtPeriodId
            _DomainRenewalExtPeriodId = DomainRenewalExtPeriodId

            _DomainName = DomainName
            _RegistrationDate = RegistrationDate
            _ExpiryDate = ExpiryDate
            _IsPropertiesUpdated = IsPropertiesUpdated
            _ExtensionName = ExtensionName
            _IsRootRegistrarAccount = IsRootRegistrarAccount
            _ChildAccountId = ChildAccountId
            _ChildAccountName = ChildAccountName
            _AutoPay = AutoPay
            _extraInfo = ExtraInfo

            ' An id of -1 marks a record that Save must insert rather than update.
            IsNew = _DomainRegistrationId = -1

        End Sub

#End Region

#Region "Properties "


        ''' <summary>
        ''' Loads the owning account through AccountEngine on first read and caches it. If the
        ''' engine leaves it Nothing, each later read tries again. Changing AccountId afterwards
        ''' does not clear this cache.
        ''' </summary>
        Friend ReadOnly Property ParentAccount() As Account
            Get
                If _account Is Nothing Then
                    AccountEngine.GetInstance.GetAccount(_AccountID, _account)
                End If
                Return _account
            End Get
        End Property

        ''' <summary>
        ''' Adds the tags only when the base field p_customTags is Nothing at the time of the read.
        ''' The period length in years is always added. The registration, renewal and transfer fees
        ''' are added only when the owning account has a parent, formatted as text through that
        ''' account's billing currency settings. The fees come from the registration period and the
        ''' extension, which are loaded here if needed.
        ''' </summary>
        Public Overrides ReadOnly Property CustomTags() As SOLTAVIK.Base.TagTextValueCollection
            Get
                If p_customTags Is Nothing Then
                    MyBase.CustomTags.Add(New TagTextValue("registrationperiod", DomainRegistrationExtensionPeriod.Years.ToString()))
                    If ParentAccount.HasParent = True Then
                        MyBase.CustomTags.Add(New TagTextValue("registrationfee", ParentAccount.Billing.FormatCurrency(DomainRegistrationExtensionPeriod.RegistrationFee, Core.Billing.BillingSettingsEnum.FormattedString).ToString()))
                        MyBase.CustomTags.Add(New TagTextValue("registrationrenewalfee", ParentAccount.Billing.FormatCurrency(DomainRegistrationExtensionPeriod.RenewalFee, Core.Billing.BillingSettingsEnum.FormattedString).ToString()))
                        MyBase.CustomTags.Add(New TagTextValue("transferfee", ParentAccount.Billing.FormatCurrency(DomainRegistrationExtension.TransferFee, Core.Billing.BillingSettingsEnum.FormattedString).ToString()))
                    End If
                End If
                Return MyBase.CustomTags
            End Get
        End Property


        ''' <summary>
        ''' This setter, like the other plain setters that follow, does not set IsDirty, so a change
        ''' made only through them is not written by Save unless something else dirties the object.
        ''' </summary>
        Public Property ChildAccountId() As Integer

            Get
                Return _ChildAccountId
            End Get
            Set(ByVal value As Integer)

                _ChildAccountId = value

            End Set

        End Property

        Public Property ChildAccountName() As String
            Get
                Return _ChildAccountName
            End Get

            Set(ByVal value As String)
                _ChildAccountName = value
            End Set
        End Property

        ''' <summary>
        ''' Changing the id also changes Key and the id used to find parent and child registrations.
        ''' The cached parent and child objects are not cleared.
        ''' </summary>
        Public Property DomainRegistrationId() As Integer

            Get
                Return _DomainRegistrationId

            End Get

            Set(ByVal value As Integer)
                _DomainRegistrationId = value
            End Set

        End Property

        Public Property IsRootRegistrarAccount() As Boolean

            Get
                Return _IsRootRegistrarAccount
            End Get
            Set(ByVal value As Boolean)
                _IsRootRegistrarAccount = value
            End Set

        End Property

        ''' <summary>
        ''' The cached ParentAccount, and any cached parent registration, remain those of the
        ''' previous account after this changes.
        ''' </summary>
        Public Property AccountId() As Integer
            Get
                Return _AccountID

            End Get

            Set(ByVal value As Integer)

                _AccountID = value

            End Set

        End Property

        ''' <summary>
        ''' The cached DomainRegistrationExtension is not reset when this id changes.
        ''' </summary>
        Public Property DomainRegistrationExtId() As Integer

            Get
                Return _DomainRegistrationExtId

            End Get

            Set(ByVal value As Integer)

                _DomainRegistrationExtId = value

            End Set

        End Property

        ''' <summary>
        ''' Loads the period by _DomainRegistrationExtPeriodId on first read, with no check on the
        ''' id. Registration fee, renewal fee and years for billing and tags come from here.
        ''' </summary>
        Public ReadOnly Property DomainRegistrationExtensionPeriod() As DomainRegistrationExtPeriod

            Get

                If _DomainRegistrationExtPeriod Is Nothing Then

                    DomainRegistrationExtPeriodEngine.GetInstance().GetDomainRegistrationExtPeriod(_DomainRegistrationExtPeriodId, _DomainRegistrationExtPeriod)

                End If

                Return _DomainRegistrationExtPeriod

            End Get

        End Property

        ''' <summary>
        ''' Returns the period to use for renewals, or Nothing when none applies. Example: an id of
        ''' 0 skips the lookup and gives Nothing. An id whose period has IsRenewable False is loaded
        ''' and then dropped, so the result is again Nothing. Because a Nothing result is never
        ''' cached, each read with a non-zero id repeats the engine lookup.
        ''' </summary>
        Public ReadOnly Property DomainRegistrationExtensionRenewalPeriod() As DomainRegistrationExtPeriod

            Get

                If _DomainRegistrationExtRenewalPeriod Is Nothing Then

                    If Not _DomainRenewalExtPeriodId = 0 Then

                        DomainRegistrationExtPeriodEngine.GetInstance().GetDomainRegistrationExtPeriod(_DomainRenewalExtPeriodId, _DomainRegistrationExtRenewalPeriod)

                        If _DomainRegistrationExtRenewalPeriod IsNot Nothing AndAlso _DomainRegistrationExtRenewalPeriod.IsRenewable = False Then
                            _DomainRegistrationExtRenewalPeriod = Nothing
                        End If

                    End If

                End If

                Return _DomainRegistrationExtRenewalPeriod

            End Get

        End Property

        ''' <summary>
        ''' Loads the extension on first read. The transfer fee for billing and tags comes from
        ''' here.
        ''' </summary>
        Public ReadOnly Property DomainRegistrationExtension() As DomainRegistrationExt

            Get

                If _DomainRegistrationExt Is Nothing Then
                    DomainRegistrationExtEngine.GetInstance().GetDomainRegistrationExt(_DomainRegistrationExtId, _DomainRegistrationExt)
                End If

                Return _DomainRegistrationExt

            End Get

        End Property

        ''' <summary>
        ''' Setting the same value does nothing. A different value marks the object dirty and runs
        ''' the full ChangeStatus pipeline, so the stored status can differ from the one assigned.
        ''' Example: on a root registrar account, assigning AwaitingRegistrationPayment passes
        ''' through CheckStatus, where DoWeHaveToTakePayment returns False, and
        ''' AwaitingRegistrationProcessing is stored. Assigning DoNotModify marks the object dirty
        ''' but changes nothing.
        ''' </summary>
        Public Property Status() As Enumerators.DomainRegistrationStatusEnum
            Get
                Return _Status
            End Get
            Set(ByVal value As Enumerators.DomainRegistrationStatusEnum)

                If Me._Status <> value Then
                    Me.IsDirty = True
                    ChangeStatus(value, True, True)
                End If

            End Set

        End Property

        ''' <summary>
        ''' Moves each "rejected by registrar" status back to its matching "awaiting processing"
        ''' status so the request can be retried, then saves. Other statuses are left as they are.
        ''' Example: CancellationRejectedByRegistrar becomes AwaitingCancellationProcessing through
        ''' the Status setter. CheckStatus_TellOthers then mirrors that status to the child and the
        ''' parent, and Save persists all three.
        ''' </summary>
        Public Function ResetStatus() As Result

            Dim objResult As New Result

            Select Case Me.Status
                Case Enumerators.DomainRegistrationStatusEnum.CancellationRejectedByRegistrar
                    Me.Status = Enumerators.DomainRegistrationStatusEnum.AwaitingCancellationProcessing
                Case Enumerators.DomainRegistrationStatusEnum.InformationUpdateRejectedByRegistrar
                    Me.Status = Enumerators.DomainRegistrationStatusEnum.AwaitingInformationUpdateProcessing
                Case Enumerators.DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar
                    Me.Status = Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing
                Case Enumerators.DomainRegistrationStatusEnum.RenewalRejectedByRegistrar
                    Me.Status = Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalProcessing
                Case Enumerators.DomainRegistrationStatusEnum.TransferRejectedByRegistrar
                    Me.Status = Enumerators.DomainRegistrationStatusEnum.AwaitingTransferProcessing
            End Select


            ' Save is called even when no case matched. In that case it reports success without
            ' writing unless the object was already dirty or new.
            objResult = Save()

            Return objResult

        End Function

        ''' <summary>
        ''' Reading can switch auto renewal off. The getter writes the field without setting
        ''' IsDirty, so the cleared value reaches storage only if something else dirties the object
        ''' before Save.
        ''' </summary>
        Public Property IsAutoRenewed() As Boolean
            Get

                If _IsAutoRenewed = True Then

                    ' If the extension cannot be renewed, auto renewal is switched off.

                    If DomainRegistrationExtensionRenewalPeriod Is Nothing Then

                        _IsAutoRenewed = False
                    End If

                End If

                Return _IsAutoRenewed

            End Get

            Set(ByVal value As Boolean)

                ' A real change is also pushed to the parent registration, which
                ' GetDomainRegistrationParent(True) may create. The parent's own setter then
                ' repeats this for its parent, so the value travels up the whole chain. Both
                ' objects are marked dirty and are written by this object's Save, which saves the
                ' cached parent first.
                If _IsAutoRenewed <> value Then

                    If GetDomainRegistrationParent(True) Then
                        ' child object to parent 
                        _DomainRegistrationParentObj.IsAutoRenewed = value
                        _DomainRegistrationParentObj.IsDirty = True
                    End If

                    IsDirty = True

                    _IsAutoRenewed = value


                End If

            End Set

        End Property

        Public Property DomainRegistrationExtPeriodId() As Integer

            Get
                Return _DomainRegistrationExtPeriodId
            End Get

            Set(ByVal value As Integer)

                _DomainRegistrationExtPeriodId = value

            End Set

        End Property

        ''' <summary>
        ''' A real change travels up the parent chain and marks dirty the same way IsAutoRenewed
        ''' does. The cached renewal period object is not cleared, so
        ''' DomainRegistrationExtensionRenewalPeriod keeps returning any period it loaded earlier.
        ''' </summary>
        Public Property DomainRenewalExtPeriodId() As Integer

            Get
                Return _DomainRenewalExtPeriodId
            End Get
            Set(ByVal value As Integer)

                If _DomainRenewalExtPeriodId <> value Then

                    If GetDomainRegistrationParent(True) Then
                        ' child object to parent 
                        _DomainRegistrationParentObj.DomainRenewalExtPeriodId = value
                        _DomainRegistrationParentObj.IsDirty = True
                    End If

                    IsDirty = True
                    _DomainRenewalExtPeriodId = value

                End If

            End Set

        End Property


        ''' <summary>
        ''' Set only by the constructor. It is used in invoice titles and debit descriptions.
        ''' </summary>
        Public ReadOnly Property DomainName() As String
            Get

                Return _DomainName

            End Get

        End Property

        ''' <summary>
        ''' Marks dirty only on a real change. Any later ChangeStatus call overwrites the value with
        ''' the registrar message or an empty string.
        ''' </summary>
        Public Property ExtraInfo() As String
            Get
                Return _extraInfo
            End Get
            Set(ByVal value As String)
                If _extraInfo <> value Then
                    IsDirty = True
                    _extraInfo = value
                End If
            End Set
        End Property


        Public ReadOnly Property ExtensionName() As String
            Get
                Return _ExtensionName
            End Get
        End Property

        ''' <summary>
        ''' Converts the stored ticks to a DateTime, or Nothing for the VoidInteger sentinel. The
        ''' setter marks dirty only when the stored ticks actually change. Example: assigning
        ''' Nothing when the field already holds the sentinel leaves IsDirty untouched. Assigning
        ''' Nothing over a real date stores the sentinel and marks dirty.
        ''' </summary>
        Public Property RegistrationDate() As Nullable(Of DateTime)
            Get
                Dim objDate As Nullable(Of DateTime) = Nothing
                If _RegistrationDate <> Structures.VoidValue.VoidInteger Then
                    objDate = New DateTime(_RegistrationDate)
                End If
                Return objDate
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                If value.HasValue AndAlso value.Value.Ticks <> _RegistrationDate Then
                    _RegistrationDate = value.Value.Ticks
                    IsDirty = True
                ElseIf value.HasValue = False AndAlso _RegistrationDate <> Structures.VoidValue.VoidInteger Then
                    _RegistrationDate = Structures.VoidValue.VoidInteger
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same tick and sentinel mapping and change detection as RegistrationDate. Save rejects a
        ''' record whose registration date is later than this date.
        ''' </summary>
        Public Property ExpiryDate() As Nullable(Of DateTime)
            Get
                Dim objDate As Nullable(Of DateTime) = Nothing
                objDate = Nothing
                If _ExpiryDate <> Structures.VoidValue.VoidInteger Then
                    objDate = New DateTime(_ExpiryDate)
                End If
                Return objDate
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                If value.HasValue AndAlso value.Value.Ticks <> _ExpiryDate Then
                    _ExpiryDate = value.Value.Ticks
                    IsDirty = True
                ElseIf value.HasValue = False AndAlso _ExpiryDate <> Structures.VoidValue.VoidInteger Then
                    _ExpiryDate = Structures.VoidValue.VoidInteger
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Raw stored ticks, including the VoidInteger sentinel when no date is set, with no
        ''' conversion.
        ''' </summary>
        Public ReadOnly Property RegistrationDateTicks() As Long
            Get
                Return _RegistrationDate
            End Get
        End Property

        Public ReadOnly Property ExpiryDateTicks() As Long
            Get
                Return _ExpiryDate
            End Get

        End Property


        Public Property IsPropertiesUpdated() As Boolean
            Get
                Return _IsPropertiesUpdated
            End Get
            Set(ByVal value As Boolean)
                _IsPropertiesUpdated = value
            End Set
        End Property

        ''' <summary>
        ''' Collection key is the id as text, so "-1" for a record not yet saved.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get

                Return _DomainRegistrationId.ToString()

            End Get

        End Property

        ''' <summary>
        ''' Runs the full status change with no registrar result, so ExtraInfo is cleared.
        ''' </summary>
        Friend Sub ChangeStatus(ByVal Status As Enumerators.DomainRegistrationStatusEnum, ByVal blnTellParentIfRequired As Boolean, ByVal blnTellChildIfRequired As Boolean)
            ChangeStatus(Status, blnTellParentIfRequired, blnTellChildIfRequired, Nothing)
        End Sub

        ''' <summary>
        ''' Runs the status change, letting it propagate both to the parent and to the child.
        ''' </summary>
        Friend Sub ChangeStatus(ByVal Status As Enumerators.DomainRegistrationStatusEnum)

            ChangeStatus(Status, True, True, Nothing)

        End Sub

        ''' <summary>
        ''' Does nothing for DoNotModify. Otherwise the order of steps matters: propagation and
        ''' notification both compare the target status with the still-unchanged _Status. Because
        ''' _Status is written only after them, a retry from a rejected state or a completion from
        ''' an awaiting state is recognised correctly.
        ''' </summary>
        Friend Sub ChangeStatus(ByVal Status As Enumerators.DomainRegistrationStatusEnum, ByVal blnTellParentIfRequired As Boolean, ByVal blnTellChildIfRequired As Boolean, ByVal RegistrarResultObj As RegistrarRequestResult)

            If Status <> Enumerators.DomainRegistrationStatusEnum.DoNotModify Then

                Dim newStatus As Enumerators.DomainRegistrationStatusEnum

                ' May replace a payment status with its processing status when no payment has to
                ' be taken.
                newStatus = CheckStatus(Status)

                ' Must run before _Status is updated. Its registration and transfer branches
                ' decide whether to charge the parent by looking at the previous status.
                CheckStatus_TellOthers(newStatus, blnTellParentIfRequired, blnTellChildIfRequired, RegistrarResultObj)

                ' The result is not checked, so a failed notification never blocks the status
                ' change.
                SendNotification(newStatus, RegistrarResultObj)

                _Status = newStatus

                'If a registrar result is given, its message goes into the extra info field.
                If Not RegistrarResultObj Is Nothing Then

                    _extraInfo = RegistrarResultObj.Message

                Else

                    ' Without a registrar result, the previous registrar message is wiped.
                    _extraInfo = ""

                End If

            End If
        End Sub


        ''' <summary>
        ''' Chooses the message from the status already stored, for resending. Unlike the
        ''' two-argument overload, Active always maps to DomainRegistered here, and
        ''' information-update and renewal-due statuses send nothing. When no case matches, an empty
        ''' Result is returned.
        ''' </summary>
        Public Function SendNotification() As Result

            Dim objResult As New Result
            Dim blnSendAlert As Boolean = False
            Dim strMessageType As String = ""
            Dim objNotificationData As TagTextValueCollection = Nothing

            objNotificationData = New TagTextValueCollection


            Select Case Me.Status

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing

                    strMessageType = "DomainRegistrationProcessing"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.Active

                    strMessageType = "DomainRegistered"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar

                    strMessageType = "DomainRegistrationFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.Cancelled

                    strMessageType = "DomainCancelled"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.CancellationRejectedByRegistrar

                    strMessageType = "DomainCancellationFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.TransferRejectedByRegistrar

                    strMessageType = "DomainTransferFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.RenewalRejectedByRegistrar

                    strMessageType = "DomainRenewalFailed"
                    blnSendAlert = True

            End Select

            If blnSendAlert = True Then

                objResult = GenerateNotification(strMessageType)

            End If

            Return objResult

        End Function

        ''' <summary>
        ''' Chooses the message from the status being entered. For Active, the choice depends on
        ''' what the registration was waiting for before. Example: moving from
        ''' AwaitingRenewalProcessing to Active sends DomainRenewed, while moving from
        ''' AwaitingRenewalPayment straight to Active sends nothing. Statuses not listed produce an
        ''' empty Result.
        ''' </summary>
        Public Function SendNotification(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum, ByVal RegistrarResultObj As RegistrarRequestResult) As Result

            Dim objResult As New Result
            Dim blnSendAlert As Boolean = False
            Dim strMessageType As String = ""

            Select Case NewStatus

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing

                    strMessageType = "DomainRegistrationProcessing"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.Active

                    ' _Status still holds the old state because ChangeStatus updates it only after
                    ' this call.
                    Select Case Me._Status

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingCancellationProcessing, _
                            Enumerators.DomainRegistrationStatusEnum.AwaitingNewCancellationCompletion
                            strMessageType = "DomainCancelled"
                            blnSendAlert = True

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingInformationUpdateProcessing

                            strMessageType = "DomainUpdated"
                            blnSendAlert = True

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingTransferProcessing, _
                            Enumerators.DomainRegistrationStatusEnum.AwaitingNewTransferCompletion
                            strMessageType = "DomainTransfered"
                            blnSendAlert = True

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing, _
                            Enumerators.DomainRegistrationStatusEnum.AwaitingNewRegistrationCompletion
                            strMessageType = "DomainRegistered"
                            blnSendAlert = True

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalProcessing, _
                            Enumerators.DomainRegistrationStatusEnum.AwaitingNewRenewalCompletion
                            strMessageType = "DomainRenewed"
                            blnSendAlert = True

                    End Select

                Case Enumerators.DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar

                    strMessageType = "DomainRegistrationFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.RenewalRejectedByRegistrar

                    strMessageType = "DomainRenewalFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.TransferRejectedByRegistrar

                    strMessageType = "DomainTransferFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.InformationUpdateRejectedByRegistrar

                    strMessageType = "DomainInformationUpdateFailed"
                    blnSendAlert = True

                Case Enumerators.DomainRegistrationStatusEnum.CancellationRejectedByRegistrar

                    strMessageType = "DomainCancellationFailed"
                    blnSendAlert = True

                ' Entering the renewal payment state tells the customer that a renewal is due.
                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment

                    strMessageType = "DomainRenewalDue"
                    blnSendAlert = True

            End Select

            If blnSendAlert = True Then

                objResult = GenerateNotification(strMessageType)

            End If

            Return objResult

        End Function

        ''' <summary>
        ''' Works out the recipient and queues the message. When ChildAccountId is -1, the owning
        ''' account is both the owner and the recipient. Otherwise the child account is loaded, and
        ''' its lookup result becomes the return value if nothing further happens. If either account
        ''' is missing, no notification is queued.
        ''' </summary>
        Private Function GenerateNotification(ByVal NotificationType As String) As Result

            Dim objParentAccount As Account
            Dim objChildAccount As Account = Nothing
            Dim objResult As Result = Nothing
            Dim collAlerts As AlertCollection
            Dim collMessages As AccountMessageCollection
            Dim objNotificationData As HelmObjectBase
            Dim RegistrarResultObj As RegistrarRequestResult

            objParentAccount = Me.ParentAccount
            collAlerts = New AlertCollection
            collMessages = New AccountMessageCollection

            If ChildAccountId = -1 Then

                objChildAccount = objParentAccount

            Else

                objResult = AccountEngine.GetInstance().GetAccount(ChildAccountId, objChildAccount)

            End If

            If Not objChildAccount Is Nothing AndAlso Not objParentAccount Is Nothing Then

                RegistrarResultObj = New RegistrarRequestResult

                objNotificationData = New DomainRegistrationNotificationData(Me, RegistrarResultObj)

                ' The owning account's action for this message type is passed to the template
                ' together with both accounts. The two collections created above receive what is
                ' queued.
                objResult = ActionNotificationTemplate.QueueNotification(objParentAccount.ActionNotifications.GetAction(NotificationType).GetEnabled, Me, objParentAccount, objChildAccount, objParentAccount, collAlerts, collMessages)

                ' Alerts are sent and messages stored only after queuing succeeded. Their results
                ' are attached as children of the returned result.
                If objResult.Status = ResponseStatus.Success Then

                    objResult.AppendChild(collAlerts.Send())
                    objResult.AppendChild(collMessages.Save())

                End If

            End If

            Return objResult

        End Function

        ''' <summary>
        ''' Moves a registration that was waiting for payment to the matching processing status by
        ''' type. Any other type does nothing. Because it calls ChangeStatus directly, it does not
        ''' set IsDirty the way the Status setter does. For a non-root account, the processing
        ''' status still triggers the parent payment logic in CheckStatus_TellOthers.
        ''' </summary>
        Friend Sub SetAsPaid(ByVal DomainRegistrationType As Enumerators.DomainRegistrationTypeEnum)

            Select Case DomainRegistrationType
                Case Enumerators.DomainRegistrationTypeEnum.Registration

                    ChangeStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing, True, True, Nothing)

                Case Enumerators.DomainRegistrationTypeEnum.Renewal

                    ChangeStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalProcessing, True, True, Nothing)

                Case Enumerators.DomainRegistrationTypeEnum.Transfer

                    ChangeStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingTransferProcessing, True, True, Nothing)

            End Select

        End Sub

#Region "Supporting Private Methods"

        ''' <summary>
        ''' Picks the fee for the payment status being entered. Registration uses the registration
        ''' period's registration fee, renewal uses the same period's renewal fee, and transfer uses
        ''' the extension's transfer fee. Any other status costs 0.
        ''' </summary>
        Private Function GetTransactionCost(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum) As Decimal

            Dim decCost As Decimal = 0

            Select Case NewStatus
                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment

                    decCost = DomainRegistrationExtensionPeriod.RegistrationFee

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment

                    decCost = DomainRegistrationExtensionPeriod.RenewalFee

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment

                    decCost = DomainRegistrationExtension.TransferFee

            End Select

            Return decCost

        End Function

        ''' <summary>
        ''' Returns the owning account's tax band percentage, or 0 when any lookup in the chain
        ''' fails. The chain is extension, then registrar, then account, and reading the tax band
        ''' can throw, which also gives 0. The registrar lookup only gates the result; its object is
        ''' not used here.
        ''' </summary>
        Private Function GetTaxPercent() As Decimal

            Dim decTaxPercent As Decimal
            Dim objDomainRegistrationExt As DomainRegistrationExt = Nothing
            Dim objResult As Result

            objResult = DomainRegistrationExtEngine.GetInstance().GetDomainRegistrationExt(_DomainRegistrationExtId, objDomainRegistrationExt)

            If objResult.Status = ResponseStatus.Success Then

                Dim objRegistrar As Registrar = Nothing
                objResult = RegistrarEngine.GetInstance().GetRegistrar(objDomainRegistrationExt.Registrar.RegistrarId, objRegistrar)

                If objResult.Status = ResponseStatus.Success Then

                    Dim objAccount As Account = Nothing
                    objResult = AccountEngine.GetInstance().GetAccount(AccountId, objAccount)

                    If objResult.Status = ResponseStatus.Success Then

                        ' A missing tax object or band on the account is treated as no tax rather
                        ' than as an error.
                        Try

                            decTaxPercent = objAccount.Billing.Tax.TaxBand.Percentage

                        Catch

                            decTaxPercent = 0

                        End Try

                    Else

                        decTaxPercent = 0

                    End If

                Else
                    decTaxPercent = 0
                End If

            Else

                decTaxPercent = 0

            End If

            Return decTaxPercent

        End Function


        ''' <summary>
        ''' Invoices the owning account for the transition flagged by CheckStatus_TellOthers. It is
        ''' called only from Save, after this record has been persisted, so DomainRegistrationId is
        ''' the stored id. It creates an invoice dated today and adds one debit line for the payment
        ''' status, carrying the fee and tax percent. It then raises the purchase-invoice
        ''' notification and, with AutoPay, pays the account's bills. Failures are only logged.
        ''' </summary>
        Private Sub CreateTransactionDebit(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum)

            Dim objInvoice As Invoice = Nothing
            Dim objParentAccount As Account = Nothing
            Dim objResult As Result
            Dim gotInvoice As Boolean = False

            objResult = AccountEngine.GetInstance().GetAccount(AccountId, objParentAccount)

            If objResult.Status = ResponseStatus.Success Then

                ' The fee and the owner's tax percent are passed into the debit line below.
                Dim decTransactionCost As Decimal = GetTransactionCost(NewStatus)
                Dim decTaxPercent As Decimal = GetTaxPercent()

                Dim decTax As Decimal
                decTax = (decTransactionCost * decTax) / 100

                Dim decSubTotal As Decimal = decTransactionCost + decTax

                ' Invoice title is a translated prefix followed by the domain name.
                Dim strInvoiceTitle As String = Base.TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 36) & DomainName

                ' Creates the invoice record for the owning account dated today. The new invoice
                ' is returned through objInvoice.
                objResult = InvoiceEngine.GetInstance().Create(AccountId, strInvoiceTitle, Date.Now.Date, 0, 0, 0, 0, 0, "", Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, False, "!$%NULL%$!", Structures.VoidValue.VoidInteger, False, New DateTime(), objInvoice)

                If objResult.Status = ResponseStatus.Success Then

                    Select Case NewStatus

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment

                            objResult = objInvoice.AddDomainRegistrationDebit(Me.DomainRegistrationId, Me.DomainRegistrationExtId, Me.DomainRegistrationExtPeriodId, Enumerators.DomainRegistrationTypeEnum.Registration, String.Format("{0} {1}", Base.TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 36), DomainName), decTransactionCost, decTaxPercent)

                            If objResult.Status = ResponseStatus.Success Then

                                gotInvoice = True

                            Else

                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTransactionDebit", String.Format("Could not get create registation transaction debit for DomainRegistration '{0}'.", _DomainRegistrationId))

                            End If

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment

                            objResult = objInvoice.AddDomainRegistrationDebit(Me.DomainRegistrationId, Me.DomainRegistrationExtId, Me.DomainRegistrationExtPeriodId, Enumerators.DomainRegistrationTypeEnum.Renewal, String.Format("{0} {1}", Base.TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 37), DomainName), decTransactionCost, decTaxPercent)

                            If objResult.Status = ResponseStatus.Success Then

                                ' A successful renewal debit turns auto renewal on directly in the
                                ' field. Save has already written this record, so the flag reaches
                                ' storage only through a later save of a dirty object.
                                _IsAutoRenewed = True
                                gotInvoice = True

                            Else

                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTransactionDebit", String.Format("Could not get create renewal transaction debit for DomainRegistration '{0}'.", _DomainRegistrationId))

                            End If

                        Case Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment

                            objResult = objInvoice.AddDomainRegistrationDebit(Me.DomainRegistrationId, Me.DomainRegistrationExtId, Me.DomainRegistrationExtPeriodId, Enumerators.DomainRegistrationTypeEnum.Transfer, String.Format("{0} {1}", Base.TranslationEngine.GetInstance().Translation.Translate("Helm4_Interface_Account", "DomainRegistrations", 38), DomainName), decTransactionCost, decTaxPercent)

                            If objResult.Status = ResponseStatus.Success Then

                                ' A successful transfer debit also turns auto renewal on, with the
                                ' same persistence caveat as the renewal case.
                                _IsAutoRenewed = True
                                gotInvoice = True

                            Else

                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTransactionDebit", String.Format("Could not get create transfer transaction debit for DomainRegistration '{0}'.", _DomainRegistrationId))

                            End If

                    End Select

                    ' Sent whenever the invoice was created, even if no debit line could be added.
                    objInvoice.SendNotification(Invoice.InvoiceNotificationType.PurchaseInvoiceRaised)

                    ' Payment is attempted only when a line was actually added and AutoPay is set.
                    ' Only an Error status from PayBills is logged; the result is otherwise
                    ' discarded.
                    If gotInvoice = True And _AutoPay Then

                        objResult = objParentAccount.Billing.PayBills(True)

                        If objResult.Status = ResponseStatus.Error Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTransactionDebit", String.Format("Call to Paybills from DomainRegistration failed for Domain Registration '{0}'.", _DomainRegistrationId))

                        End If

                    End If

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTransactionDebit", String.Format("Failed to Create Parent Invoice For DomainRegistration '{0}'.", _DomainRegistrationId))

                End If

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateTransactionDebit", String.Format("Could not get account for DomainRegistration '{0}'.", _DomainRegistrationId))

            End If


        End Sub



        ''' <summary>
        ''' Decides what the status change means for billing and for the linked registrations.
        ''' Payment statuses only set the flag that Save acts on. Active and the mirrored group are
        ''' pushed down to the child and up to the parent. Each push passes False for the direction
        ''' it came from, so a change never bounces back. Example: a child entering
        ''' AwaitingCancellationProcessing tells its parent with tellChild False, so the parent
        ''' forwards it only upward.
        ''' </summary>
        Private Sub CheckStatus_TellOthers(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum, ByVal blnTellParentIfRequired As Boolean, ByVal blnTellChildIfRequired As Boolean, ByVal RegistrarResultObj As RegistrarRequestResult)

            Select Case NewStatus

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment, _
                    Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment, _
                    Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment

                    ' Payment is deferred until Save, once this record is stored and has its id.
                    _TriggerPayment = True
                    _TriggerPaymentStatus = NewStatus

                Case Enumerators.DomainRegistrationStatusEnum.Active

                    If blnTellChildIfRequired Then

                        ' The registrar result travels with the change so the child receives the
                        ' registrar's registration and expiry dates. The child is told not to
                        ' report back to this object.
                        ChangeChildStatus(NewStatus, False, True, RegistrarResultObj)

                    End If

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing

                    ' A root registrar account has no parent to charge.
                    If _IsRootRegistrarAccount = False Then

                        ' A child that has just been paid for, or that is retrying after a
                        ' registrar rejection, puts the parent into AwaitingRegistrationPayment.
                        ' The parent's own CheckStatus then resolves that to payment or
                        ' processing. Example: a child moving from AwaitingRegistrationPayment to
                        ' AwaitingRegistrationProcessing makes the parent charge its own account,
                        ' or go straight to processing if that account does not take payment. Any
                        ' other previous status leaves the parent alone.
                        If _Status = Enumerators.DomainRegistrationStatusEnum.AwaitingNewRegistrationCompletion Or _Status = Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment Then

                            If blnTellParentIfRequired Then

                                ' child object to parent 
                                ChangeParentStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment, blnTellParentIfRequired, blnTellChildIfRequired)

                            End If

                        ElseIf _Status = Enumerators.DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar Then

                            If blnTellParentIfRequired Then

                                ChangeParentStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment, blnTellParentIfRequired, blnTellChildIfRequired)

                            End If

                        End If

                    End If

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingTransferProcessing

                    If _IsRootRegistrarAccount = False Then

                        ' Same rule as registration: only a paid or retried transfer charges the
                        ' parent.
                        If _Status = Enumerators.DomainRegistrationStatusEnum.AwaitingNewTransferCompletion Or _Status = Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment Then

                            If blnTellParentIfRequired Then

                                ' child object to parent 
                                ChangeParentStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment, blnTellParentIfRequired, blnTellChildIfRequired)

                            End If

                        ElseIf _Status = Enumerators.DomainRegistrationStatusEnum.TransferRejectedByRegistrar Then

                            If blnTellParentIfRequired Then

                                ChangeParentStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment, blnTellParentIfRequired, blnTellChildIfRequired)

                            End If

                        End If

                    End If

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalProcessing

                    ' Unlike registration and transfer, renewal charges the parent whatever the
                    ' previous status was.
                    If _IsRootRegistrarAccount = False Then

                        If blnTellParentIfRequired Then

                            ' child object to parent 
                            ChangeParentStatus(Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment, blnTellParentIfRequired, blnTellChildIfRequired)

                        End If

                    End If

                ' These waiting and failure states are mirrored to both the child and the parent
                ' unchanged.
                Case Enumerators.DomainRegistrationStatusEnum.AwaitingInformationUpdateProcessing, _
                    Enumerators.DomainRegistrationStatusEnum.AwaitingCancellationProcessing, _
                    Enumerators.DomainRegistrationStatusEnum.AwaitingNewTransferCompletion, _
                    Enumerators.DomainRegistrationStatusEnum.AwaitingNewRegistrationCompletion, _
                    Enumerators.DomainRegistrationStatusEnum.RegistrationRejectedByRegistrar, _
                    Enumerators.DomainRegistrationStatusEnum.RenewalRejectedByRegistrar, _
                    Enumerators.DomainRegistrationStatusEnum.TransferRejectedByRegistrar, _
                    Enumerators.DomainRegistrationStatusEnum.CancellationRejectedByRegistrar, _
                    Enumerators.DomainRegistrationStatusEnum.InformationUpdateRejectedByRegistrar, _
                    Enumerators.DomainRegistrationStatusEnum.CancellationFailed, _
                    Enumerators.DomainRegistrationStatusEnum.RenewalFailed

                    If blnTellChildIfRequired Then
                        ' parent object to child 
                        ChangeChildStatus(NewStatus, False, True)
                    End If

                    If blnTellParentIfRequired Then
                        ' child object to parent 
                        ChangeParentStatus(NewStatus, True, False)
                    End If

            End Select

        End Sub

        Private Sub ChangeChildStatus(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum, ByVal blnTellParentIfRequired As Boolean, ByVal blnTellChildIfRequired As Boolean)
            ChangeChildStatus(NewStatus, blnTellParentIfRequired, blnTellChildIfRequired, Nothing)
        End Sub

        ''' <summary>
        ''' Does nothing when there is no child account or the child registration cannot be found.
        ''' Registrar dates are copied into the child before its status changes. The child's
        ''' ChangeStatus gets no registrar result, so its ExtraInfo is emptied. The child is marked
        ''' dirty and is written when this object's Save saves the cached child.
        ''' </summary>
        Private Sub ChangeChildStatus(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum, ByVal blnTellParentIfRequired As Boolean, ByVal blnTellChildIfRequired As Boolean, ByVal RegistrarResultObj As RegistrarRequestResult)

            If _ChildAccountId <> -1 Then

                If GetDomainRegistrationChild() = True Then

                    _DomainRegistrationChildObj.IsDirty = True

                    If Not RegistrarResultObj Is Nothing Then

                        _DomainRegistrationChildObj.RegistrationDate = RegistrarResultObj.RegistrationDate
                        _DomainRegistrationChildObj.ExpiryDate = RegistrarResultObj.ExpiryDate

                    End If

                    _DomainRegistrationChildObj.ChangeStatus(NewStatus, blnTellParentIfRequired, blnTellChildIfRequired)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Never touches a parent for a root registrar account. GetDomainRegistrationParent is
        ''' called with its default, so a missing parent registration may be created here. The
        ''' parent is marked dirty and is saved first by this object's Save.
        ''' </summary>
        Private Sub ChangeParentStatus(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum, ByVal blnTellParentIfRequired As Boolean, ByVal blnTellChildIfRequired As Boolean)

            If Not _IsRootRegistrarAccount Then

                If GetDomainRegistrationParent() Then
                    ' child object to parent 
                    _DomainRegistrationParentObj.IsDirty = True
                    _DomainRegistrationParentObj.ChangeStatus(NewStatus, blnTellParentIfRequired, blnTellChildIfRequired)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Starts from True, so payment is taken unless a reason not to is found. Root registrar
        ''' accounts never pay. Otherwise the account that owns the extension's registrar is
        ''' checked, and disabled billing there means no payment. If any lookup in the extension,
        ''' registrar and account chain fails, the failure is logged and the default of True stands.
        ''' </summary>
        Private Function DoWeHaveToTakePayment() As Boolean

            Dim blnDoWeHaveToTakePayment As Boolean = True

            If _IsRootRegistrarAccount Then

                'If this is the root account of the registrar then the 
                ' domain extensions are free to register, however 
                ' the registrar will pay their parent account to register coming from clients

                'However, a situation could arise the registrar has a domain name
                ' that it is trying to register from its parent account.

                blnDoWeHaveToTakePayment = False

            Else

                Dim objDomainRegistrationExt As DomainRegistrationExt = Nothing
                Dim objResult As Result = Nothing

                objResult = DomainRegistrationExtEngine.GetInstance().GetDomainRegistrationExt(_DomainRegistrationExtId, objDomainRegistrationExt)

                If objResult.Status = ResponseStatus.Success Then

                    Dim objRegistrar As Registrar = Nothing
                    objResult = RegistrarEngine.GetInstance().GetRegistrar(objDomainRegistrationExt.Registrar.RegistrarId, objRegistrar)

                    If objResult.Status = ResponseStatus.Success Then

                        Dim objAccount As Account = Nothing
                        objResult = AccountEngine.GetInstance().GetAccount(objRegistrar.AccountId, objAccount)

                        If objResult.Status = ResponseStatus.Success Then

                            If objAccount.Billing.IsBillingEnabled = False Then

                                blnDoWeHaveToTakePayment = False

                            End If

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DoWeHaveToTakePayment", String.Format("Failed to get the Owner account of Domain Extension for DomainRegistration '{0}'.", _DomainRegistrationId))

                        End If

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DoWeHaveToTakePayment", String.Format("Failed to Get Registar for DomainRegistration '{0}'.", _DomainRegistrationId))

                    End If

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "DoWeHaveToTakePayment", String.Format("Failed to Get DomainRegistrationExt for DomainRegistration '{0}'.", _DomainRegistrationId))

                End If

            End If

            Return blnDoWeHaveToTakePayment

        End Function

        ''' <summary>
        ''' Maps each of the three payment statuses to itself when payment is required, or to its
        ''' processing counterpart when it is not. Example: AwaitingTransferPayment with billing
        ''' disabled on the registrar's owner account becomes AwaitingTransferProcessing. Every
        ''' other status is returned unchanged, without any lookup.
        ''' </summary>
        Private Function CheckStatus(ByVal NewStatus As Enumerators.DomainRegistrationStatusEnum) As Enumerators.DomainRegistrationStatusEnum

            Dim objResult As New Result
            Dim blnDoWeHaveToTakePayment As Boolean
            Dim intNewStatus As Enumerators.DomainRegistrationStatusEnum
            Dim objDomainRegistrationExt As Result = Nothing

            Select Case NewStatus

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment

                    blnDoWeHaveToTakePayment = DoWeHaveToTakePayment()

                    If blnDoWeHaveToTakePayment = True Then

                        intNewStatus = Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationPayment

                    Else

                        intNewStatus = Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrationProcessing

                    End If

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment

                    blnDoWeHaveToTakePayment = DoWeHaveToTakePayment()

                    If blnDoWeHaveToTakePayment = True Then

                        intNewStatus = Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalPayment

                    Else

                        intNewStatus = Enumerators.DomainRegistrationStatusEnum.AwaitingRenewalProcessing

                    End If

                Case Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment

                    blnDoWeHaveToTakePayment = DoWeHaveToTakePayment()

                    If blnDoWeHaveToTakePayment = True Then

                        intNewStatus = Enumerators.DomainRegistrationStatusEnum.AwaitingTransferPayment

                    Else

                        intNewStatus = Enumerators.DomainRegistrationStatusEnum.AwaitingTransferProcessing

                    End If

                Case Else

                    intNewStatus = NewStatus

            End Select

            Return intNewStatus


        End Function


#End Region


        ''' <summary>
        ''' Returns True when a parent registration is cached or can be found. It looks in the
        ''' owning account's parent account for a registration with the same id. If none is found
        ''' and CreateAndRetry is True, it asks the engine to create one and retries once with
        ''' CreateAndRetry False, so each call makes at most one creation attempt. An account
        ''' without a parent, or a failed account lookup, gives False.
        ''' </summary>
        Private Function GetDomainRegistrationParent(Optional ByVal CreateAndRetry As Boolean = True) As Boolean

            Dim SourceAccountObj As Account = Nothing
            Dim objResult As Result = Nothing
            Dim blnResult As Boolean = False

            If _DomainRegistrationParentObj Is Nothing Then

                '*** Parents are stored in the source Registrar and not the destination ***

                objResult = AccountEngine.GetInstance().GetAccount(AccountId, SourceAccountObj)
                If objResult.Status = ResponseStatus.Success Then
                    If SourceAccountObj.HasParent Then

                        ' The parent copy shares this registration's id, so it is looked up by id
                        ' and cached directly into _DomainRegistrationParentObj.
                        If SourceAccountObj.Parent.DomainRegistration.DomainRegistrations.Contains(_DomainRegistrationId, _DomainRegistrationParentObj) Then

                            blnResult = True


                        Else

                            If CreateAndRetry Then

                                ' Try and create it

                                objResult = DomainRegistrationEngine.GetInstance().CreateParentDomainRegistrationAccount(_DomainRegistrationId, _AccountID)

                                If objResult.Status = ResponseStatus.Success Then
                                    blnResult = GetDomainRegistrationParent(False)

                                End If

                            End If


                        End If

                    End If
                End If

            Else
                blnResult = True
            End If

            Return blnResult

        End Function

        ''' <summary>
        ''' Finds the child copy by this registration's id in the child account's collection and
        ''' caches it. Unlike the parent lookup, it never creates a missing record, and a failed
        ''' account lookup gives False.
        ''' </summary>
        Private Function GetDomainRegistrationChild() As Boolean

            Dim SourceAccountObj As Account = Nothing
            Dim objResult As Result = Nothing
            Dim blnResult As Boolean = False

            If _DomainRegistrationChildObj Is Nothing Then

                objResult = AccountEngine.GetInstance().GetAccount(_ChildAccountId, SourceAccountObj)

                If objResult.Status = ResponseStatus.Success Then

                    If SourceAccountObj.DomainRegistration.DomainRegistrations.Contains(_DomainRegistrationId, _DomainRegistrationChildObj) Then

                        blnResult = True

                    Else

                        blnResult = False

                    End If


                End If


            Else

                blnResult = True

            End If

            Return blnResult

        End Function

        ''' <summary>
        ''' Saves in a fixed order: cached parent first (its result is not checked), then this
        ''' record if dirty or new, then the cached child with this record's dates, and finally the
        ''' deferred invoice debit. The returned result describes only this record's own save.
        ''' </summary>
        Public Overrides Function Save() As Result

            Dim objResult As New Result
            Dim engResult As Result = Nothing


            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the DomainRegistration '{0}'.", _DomainRegistrationId))

            If Not _DomainRegistrationParentObj Is Nothing Then ' child object to parent 

                _DomainRegistrationParentObj.Save()

            End If

            If IsDirty OrElse IsNew Then

                Try

                    ' Dates are checked only when both are set. Example: a registration date one
                    ' day after the expiry date fails with code 8 and nothing is written. The
                    ' child and payment steps below still run.
                    If (Me.RegistrationDate IsNot Nothing AndAlso Me.ExpiryDate IsNot Nothing) AndAlso Me.RegistrationDate.Value.Ticks > Me.ExpiryDate.Value.Ticks Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Unable to save the Domain Registration as the as the specified Start Date is later than the End Date.")
                        objResult.SetResponse(ResponseStatus.Error, 8, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError")

                    Else

                        ' Timestamp is set before the engine save so the stored row carries it.
                        LastModifiedDateUTC = DateTime.UtcNow

                        engResult = DomainRegistrationEngine.GetInstance().Save(Me)

                        If engResult.Status = ResponseStatus.Success Then

                            ' The engine returns the row id. For a new record this replaces the -1
                            ' placeholder, which changes Key and the id used for parent and child
                            ' lookups.
                            _DomainRegistrationId = engResult.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved DomainRegistration '{0}'.", _DomainRegistrationId))
                            objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationSuccess", String.Format("DomainRegistrationId={0}", _DomainRegistrationId))

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save DomainRegistration '{0}'.", _DomainRegistrationId))
                            objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", String.Format("DomainRegistrationId={0}", _DomainRegistrationId))
                            objResult.AppendChild(engResult)

                        End If

                    End If

                Catch ex As Exception

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the DomainRegistration.", ex.Message))
                    objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DomainRegistration: {0}.", ex.StackTrace)

                End Try

            Else

                ' Nothing to write, which is still reported as success (code 3). The child and
                ' payment steps below run anyway.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for DomainRegistration '{0}'. A save is not required.", _DomainRegistrationId))

                objResult.SetResponse(ResponseStatus.Success, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")

            End If

            'We want to update the registration and expirty dates of the child domain registration if we are passing the ownership.
            If _DomainRegistrationChildObj IsNot Nothing Then

                ' Only dates this record has are pushed, so an empty date here leaves the child's
                ' date as it is.
                If Me.RegistrationDate IsNot Nothing Then

                    _DomainRegistrationChildObj.RegistrationDate = Me.RegistrationDate

                End If

                If Me.ExpiryDate IsNot Nothing Then

                    _DomainRegistrationChildObj.ExpiryDate = Me.ExpiryDate

                End If

                ' The child's save result is not checked or attached.
                _DomainRegistrationChildObj.Save()

            End If

            If _TriggerPayment Then

                ' The flag is cleared before invoicing so a later Save does not raise a second
                ' debit for the same transition.
                _TriggerPayment = False
                CreateTransactionDebit(_TriggerPaymentStatus)

            End If

            Return objResult

        End Function

        ''' <summary>
        ''' Deletes through the engine with no IsDirty check and no effect on parent or child
        ''' registrations. On failure the engine's result is attached as a child. An exception
        ''' becomes a generic error with the stack trace in AdvancedErrors.
        ''' </summary>
        Public Overrides Function Delete() As Result

            Dim objResult As New Result
            Dim engResult As Result = Nothing


            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the DomainRegistration {0}'.", _DomainRegistrationId))

            Try

                engResult = DomainRegistrationEngine.GetInstance().Delete(Me)

                If engResult.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted DomainRegistration '{0}'.", _DomainRegistrationId))
                    objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationSuccess", String.Format("DomainRegistrationId={0}", _DomainRegistrationId))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete DomainRegistration '{0}'.", _DomainRegistrationId))
                    objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationError", String.Format("DomainRegistrationId={0}", _DomainRegistrationId))
                    objResult.AppendChild(engResult)

                End If

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the DomainRegistration.", ex.Message))
                objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DomainRegistration: {0}.", ex.StackTrace)

            End Try

            Return objResult

        End Function

        ''' <summary>
        ''' Builds a new collection on every call and has the engine fill it with this
        ''' registration's properties. Nothing is cached, so each call reads storage.
        ''' </summary>
        Public Function DomainRegistrationProperties() As DomainRegistrationPropertyCollection

            Dim colProperties As New DomainRegistrationPropertyCollection(DomainRegistrationId)

            DomainRegistrationPropertyEngine.GetInstance.GetDomainRegistrationProperties(DomainRegistrationId, colProperties)

            Return colProperties

        End Function

        ''' <summary>
        ''' Loads the whole property collection on each call and returns the property with the given
        ''' name. The result stays Nothing unless Contains supplies a match.
        ''' </summary>
        Public Function DomainRegistrationProperty(ByVal PropertyName As String) As DomainRegistrationProperty

            Dim objDomainRegistrationProperty As DomainRegistrationProperty = Nothing

            DomainRegistrationProperties.Contains(PropertyName, objDomainRegistrationProperty)

            Return objDomainRegistrationProperty

        End Function


#End Region

    End Class

End Namespace
