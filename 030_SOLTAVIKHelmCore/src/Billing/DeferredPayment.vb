' Represents a deferred payment on an account and keeps it in step with storage through
' DeferredPaymentEngine, which loads its linked orders and invoices, links and unlinks them, and
' saves or deletes the record. Setters flag the object dirty only on a real change, and Save
' writes only when the object is dirty or new. When a saved record's status triggers payment and
' it is not yet paid, Save credits the parent account's billing, marks the record paid, saves
' again and then unlinks its invoices and orders. Each write path runs the base class check first,
' then a PermissionEngine check, and reports through Result objects that carry the engine's
' failing result as a child. Status, type and account lookups are cached in fields; status and
' type reload when their id changes.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Notification
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.ReportEngine
Imports SOLTAVIK.Helm.Diagnostics

Namespace Billing
    Public NotInheritable Class DeferredPayment
        Inherits HelmDataObject

        Private Const ClassName As String = "DeferredPayment"

        ''' <summary>
        ''' An id of -1 marks a record not yet stored; Save replaces it with the id the engine
        ''' returns.
        ''' </summary>
        Private _DeferredPaymentId As Integer
        Private _AccountId As Integer
        Private _DeferredPaymentTypeId As Integer
        Private _DeferredPaymentStatusId As Integer
        ''' <summary>
        ''' Both descriptions are set only by the constructor and have no setters, so they keep
        ''' their loaded text even after the matching type or status id is changed.
        ''' </summary>
        Private _typeDescription As String
        Private _statusDescription As String
        Private _Amount As Decimal
        Private _PaymentRef As String
        Private _Notes As String
        Private _Paid As Boolean
        ''' <summary>
        ''' This is a separate status cache used only by Completed, filled from the PaymentStatus
        ''' property rather than straight from the engine.
        ''' </summary>
        Private _StatusObj As DeferredPaymentStatus
        ''' <summary>
        ''' The invoice and order collections stay Nothing until first read and are then loaded once
        ''' from the engine for the current id.
        ''' </summary>
        Private _invoices As InvoiceCollection
        Private _orders As OrderCollection

#Region " Construction "

        ''' <summary>
        ''' The constructor is Friend, so only this assembly builds instances, passing every stored
        ''' column including the base dates. It sets fields directly and so leaves IsDirty
        ''' untouched.
        ''' </summary>
        Friend Sub New(ByVal DeferredPaymentId As Integer, ByVal AccountId As Integer, ByVal DeferredPaymentTypeId As Integer, _
                       ByVal DeferredPaymentStatusId As Integer, ByVal TypeDescription As String, ByVal StatusDescription As String, _
                       ByVal Amount As Decimal, ByVal Paid As Boolean, ByVal PaymentRef As String, ByVal Notes As String, _
                       ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
            _DeferredPaymentId = DeferredPaymentId
            _AccountId = AccountId
            _typeDescription = TypeDescription
            _statusDescription = StatusDescription
            _DeferredPaymentStatusId = DeferredPaymentStatusId
            _DeferredPaymentTypeId = DeferredPaymentTypeId
            _Amount = Amount
            _PaymentRef = PaymentRef
            _Paid = Paid
            _Notes = Notes
            ' A record built with id -1 counts as new, which makes Save write it even when no
            ' property has changed since construction.
            IsNew = (_DeferredPaymentId = -1)
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' The first read loads the linked orders for the current id. Later reads return the same
        ''' collection after calling its Clean, without going back to the engine, so links made or
        ''' removed afterwards are not reloaded here.
        ''' </summary>
        Friend ReadOnly Property Orders() As OrderCollection
            Get
                If (_orders Is Nothing) Then
                    _orders = New OrderCollection()
                    DeferredPaymentEngine.GetInstance.GetOrders(_DeferredPaymentId, _orders)
                Else
                    _orders.Clean()
                End If
                Return _orders
            End Get
        End Property

        ''' <summary>
        ''' This works the same way as Orders: a lazy single load of the linked invoices, then the
        ''' cached collection with Clean called on each later read.
        ''' </summary>
        Friend ReadOnly Property Invoices() As InvoiceCollection
            Get
                If (_invoices Is Nothing) Then
                    _invoices = New InvoiceCollection
                    DeferredPaymentEngine.GetInstance.GetInvoices(_DeferredPaymentId, _invoices)
                Else
                    _invoices.Clean()
                End If
                Return _invoices
            End Get
        End Property

        Public ReadOnly Property DeferredPaymentId() As Integer
            Get
                Return _DeferredPaymentId
            End Get
        End Property

        Public Property AccountId() As Integer
            Get
                Return _AccountId
            End Get
            Set(ByVal value As Integer)
                ' Each setter in this class flags IsDirty only when the new value differs.
                ' Assigning the current value again therefore leaves a clean object clean, and
                ' Save skips the write.
                If (_AccountId <> value) Then
                    _AccountId = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The account is fetched again on every read instead of using the ParentAccount cache. Any
        ''' non-success result yields an empty string instead of an error.
        ''' </summary>
        Public ReadOnly Property AccountName() As String
            Get
                Dim objAccount As Account = Nothing
                Dim objResult As New Result

                objResult = AccountEngine.GetInstance.GetAccount(AccountId, objAccount)

                If (objResult.Status = ResponseStatus.Success) Then

                    Return objAccount.Name
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property TypeDescription() As String
            Get
                Return _typeDescription
            End Get
        End Property

        Public ReadOnly Property StatusDescription() As String
            Get
                Return _statusDescription
            End Get
        End Property

        Public Property DeferredPaymentStatusId() As Integer
            Get
                Return _DeferredPaymentStatusId
            End Get
            Set(ByVal value As Integer)
                If (_DeferredPaymentStatusId <> value) Then
                    _DeferredPaymentStatusId = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property DeferredPaymentTypeId() As Integer
            Get
                Return _DeferredPaymentTypeId
            End Get
            Set(ByVal value As Integer)
                If (_DeferredPaymentTypeId <> value) Then
                    _DeferredPaymentTypeId = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set(ByVal value As Decimal)
                If (_Amount <> value) Then
                    _Amount = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The amount is formatted with the account's billing currency symbol when the account can
        ''' be loaded. The account is looked up afresh on each read.
        ''' </summary>
        Public ReadOnly Property FormattedAmount() As String
            Get
                Dim objAccount As Account = Nothing
                Dim objResult As New Result
                Dim strFormattedAmount As String = ""

                objResult = AccountEngine.GetInstance.GetAccount(AccountId, objAccount)

                If (objResult.Status = ResponseStatus.Success) Then
                    strFormattedAmount = objAccount.Billing.FormatCurrency(Amount, BillingSettingsEnum.CurrencySymbol)
                Else
                    ' If the account lookup fails, the result is the plain Decimal text in the
                    ' current culture; for example, an Amount of 12.5 gives "12.5" with no symbol.
                    strFormattedAmount = Amount.ToString
                End If
                Return strFormattedAmount
            End Get
        End Property


        Public Property PaymentRef() As String
            Get
                Return _PaymentRef
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and "" as equal. Changing between those two
                ' values therefore does not mark the object dirty, for this property and for Notes
                ' alike.
                If (_PaymentRef <> value) Then
                    _PaymentRef = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Notes() As String
            Get
                Return _Notes
            End Get
            Set(ByVal value As String)
                If (_Notes <> value) Then
                    _Notes = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Paid() As Boolean
            Get
                Return _Paid
            End Get
            Set(ByVal value As Boolean)
                If (_Paid <> value) Then
                    _Paid = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' True when the current status either triggers payment or marks the payment as failed.
        ''' Statuses with neither flag give False.
        ''' </summary>
        Public ReadOnly Property Completed() As Boolean
            Get
                ' The cached status is refreshed when it is missing or belongs to a different
                ' status id, so changing DeferredPaymentStatusId is picked up on the next read.
                If Not (_StatusObj IsNot Nothing AndAlso _StatusObj.DeferredPaymentStatusId = DeferredPaymentStatusId) Then
                    _StatusObj = PaymentStatus()
                End If
                ' Or is used rather than OrElse, so both flags are read, although either one alone
                ' decides the result.
                If (_StatusObj.TriggersPayment Or _StatusObj.PaymentFailed) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property CustomTags() As Base.TagTextValueCollection
            Get
                ' The "today" tag, holding the current date formatted for display, is added only
                ' when p_customTags is Nothing on entry. Whatever the base property holds
                ' afterwards is returned.
                If p_customTags Is Nothing Then
                    MyBase.CustomTags.Add(New Base.TagTextValue("today", Base.Utility.FormatDisplayDate(Date.Now.Date)))
                End If
                Return MyBase.CustomTags
            End Get
        End Property

        ''' <summary>
        ''' The key is the id as text; for example, id 42 gives "42", and an unsaved record gives
        ''' "-1".
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return _DeferredPaymentId.ToString
            End Get
        End Property

#End Region

#Region "Properties (Object)"

        Private _paymentType As DeferredPaymentType
        Public ReadOnly Property PaymentType() As DeferredPaymentType
            Get
                ' The type is reloaded from the engine when nothing is cached or the cached type's
                ' id no longer matches DeferredPaymentTypeId. The engine's result status is not
                ' checked here.
                If Not (_paymentType IsNot Nothing AndAlso _paymentType.DeferredPaymentTypeId = _DeferredPaymentTypeId) Then
                    DeferredPaymentTypeEngine.GetInstance.GetDeferredPaymentType(DeferredPaymentTypeId, _paymentType)
                End If
                Return _paymentType
            End Get
        End Property

        Private _paymentStatus As DeferredPaymentStatus
        ''' <summary>
        ''' The status uses the same cache-and-compare rule as PaymentType. Save and
        ''' SendNotification both read this property to decide whether to credit the account and
        ''' which notification to send.
        ''' </summary>
        Public ReadOnly Property PaymentStatus() As DeferredPaymentStatus
            Get
                If Not (_paymentStatus IsNot Nothing AndAlso _paymentStatus.DeferredPaymentStatusId = _DeferredPaymentStatusId) Then
                    DeferredPaymentStatusEngine.GetInstance.GetDeferredPaymentStatus(DeferredPaymentStatusId, _paymentStatus)
                End If
                Return _paymentStatus
            End Get
        End Property

        Private _account As Account
        ''' <summary>
        ''' The account loads once while the field is Nothing. Unlike the type and status lookups,
        ''' it is not reloaded after AccountId changes.
        ''' </summary>
        Public ReadOnly Property ParentAccount() As Account
            Get
                If (_account Is Nothing) Then AccountEngine.GetInstance.GetAccount(AccountId, _account)
                Return _account
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Links an order to this deferred payment through the engine after an
        ''' "UpdateDeferredPayment" permission check. Exceptions are caught and returned as a
        ''' failure rather than thrown.
        ''' </summary>
        Public Function AddOrder(ByRef OrderRef As Order) As Result
            Dim objResult As New Result
            Dim objResultBuilder As New Result

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddOrder", String.Format("Attempting to associate Order Id {0} with Deferred Payment Id {1}.", OrderRef.OrderId, _DeferredPaymentId))

            ' When permission is denied, the engine is never called and a security failure is
            ' returned instead.
            If PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment") Then
                Try
                    objResultBuilder = DeferredPaymentEngine.GetInstance.CreateDeferredPaymentOrder(Me, OrderRef)
                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                        objResult.SetResponse(ResponseStatus.Success, 1, _
                                  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess")
                    Else
                        objResult.SetResponse(ResponseStatus.Failure, 1, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                        ' The engine's own failing result is attached as a child so callers can
                        ' see why the link failed.
                        objResult.AppendChild(objResultBuilder)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddOrder", String.Format("The exception {0} occurred while attempting to save the Deferred Payment Order.", ex.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                    ' Only the message goes to the log; the stack trace is kept on the returned
                    ' result's AdvancedErrors.
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Deferred Payment Order: {0}.", ex.StackTrace)
                End Try
            Else
                ' The denial log reads the login's account id by casting the thread principal and
                ' its identity to the application's own types. A principal of any other type would
                ' make this line throw.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddOrder", String.Format("The Account Id: {0} has insufficient permissions to save a Deferred Payment Order.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Works like AddOrder but links an invoice through CreateDeferredPaymentInvoice. Its
        ''' failure responses use a different number from AddOrder's.
        ''' </summary>
        Public Function AddInvoice(ByRef InvoiceRef As Invoice) As Result
            Dim objResult As New Result
            Dim objResultBuilder As New Result

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddInvoice", String.Format("Attempting to associate Invoice Id {0} with Deferred Payment Id {1}.", InvoiceRef.InvoiceId, _DeferredPaymentId))

            If PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment") Then
                Try
                    objResultBuilder = DeferredPaymentEngine.GetInstance.CreateDeferredPaymentInvoice(Me, InvoiceRef)
                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                        objResult.SetResponse(ResponseStatus.Success, 1, _
                                  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess")
                    Else
                        objResult.SetResponse(ResponseStatus.Failure, 2, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                        objResult.AppendChild(objResultBuilder)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddInvoice", String.Format("The exception {0} occurred while attempting to save the Deferred Payment Invoice.", ex.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Deferred Payment Invoice: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddInvoice", String.Format("The Account Id: {0} has insufficient permissions to save a Deferred Payment Invoice.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Unlinks an order through the engine under the same permission as adding one. Save calls
        ''' it for each linked order once the account has been credited.
        ''' </summary>
        Public Function RemoveOrder(ByRef OrderRef As Order) As Result
            Dim objResult As New Result
            Dim objResultBuilder As New Result

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveOrder", String.Format("Attempting to disassociate Order Id {0} with Deferred Payment Id {1}.", OrderRef.OrderId, _DeferredPaymentId))

            If PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment") Then
                Try
                    objResultBuilder = DeferredPaymentEngine.GetInstance.DeleteDeferredPaymentOrder(Me, OrderRef)
                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                        objResult.SetResponse(ResponseStatus.Success, 3, _
                                  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess")
                    Else
                        objResult.SetResponse(ResponseStatus.Failure, 4, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                        objResult.AppendChild(objResultBuilder)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveOrder", String.Format("The exception {0} occurred while attempting to delete the Deferred Payment Order.", ex.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Deferred Payment Order: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveOrder", String.Format("The Account Id: {0} has insufficient permissions to delete a Deferred Payment Order.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Unlinks an invoice through the engine. Save calls it for each linked invoice after
        ''' crediting the account; each call repeats the permission check.
        ''' </summary>
        Public Function RemoveInvoice(ByRef InvoiceRef As Invoice) As Result
            Dim objResult As New Result
            Dim objResultBuilder As New Result

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveInvoice", String.Format("Attempting to disassociate Invoice Id {0} with Deferred Payment Id {1}.", InvoiceRef.InvoiceId, _DeferredPaymentId))

            If PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment") Then
                Try
                    objResultBuilder = DeferredPaymentEngine.GetInstance.DeleteDeferredPaymentInvoice(Me, InvoiceRef)
                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                        objResult.SetResponse(ResponseStatus.Success, 3, _
                                  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess")
                    Else
                        objResult.SetResponse(ResponseStatus.Failure, 5, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                        objResult.AppendChild(objResultBuilder)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveInvoice", String.Format("The exception {0} occurred while attempting to delete the Deferred Payment Invoice.", ex.Message))
                    objResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Deferred Payment Invoice: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveInvoice", String.Format("The Account Id: {0} has insufficient permissions to delete a Deferred Payment Invoice.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Runs the base Save first and continues only when it succeeds. The base result object is
        ''' reused as the returned result, with its response overwritten by the outcome of the steps
        ''' below.
        ''' </summary>
        Public Overrides Function Save() As Result
            Dim objResult As Result = Nothing
            Dim objResultBuilder As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Deferred Payment Id {0}.", _DeferredPaymentId))
            objResult = MyBase.Save()

            If (objResult.Status = ResponseStatus.Success) Then
                ' With nothing changed and the record not new, no engine call or permission check
                ' happens and success is reported with the amount.
                If (IsDirty Or IsNew) Then

                    If PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment") Then
                        Try
                            ' The modified time is stamped in UTC before the engine save, so the
                            ' stored row carries it.
                            LastModifiedDateUTC = DateTime.UtcNow
                            objResultBuilder = DeferredPaymentEngine.GetInstance.Save(Me)

                            If (objResultBuilder.Status = ResponseStatus.Success) Then
                                ' On success the engine returns the stored id. For a new record
                                ' this replaces -1, so the later steps and links use the real id.
                                _DeferredPaymentId = objResultBuilder.GetInteger
                            End If

                            ' The account is credited only when the save succeeded, the status
                            ' triggers payment and the record is not yet marked paid. Because Paid
                            ' is set to True after a successful credit, a later save does not
                            ' credit the same payment again.
                            If (objResultBuilder.Status = ResponseStatus.Success AndAlso PaymentStatus IsNot Nothing AndAlso PaymentStatus.TriggersPayment AndAlso Not (Paid)) Then

                                'The payment succeeded so add credit
                                objResultBuilder = DirectCast(ParentAccount().Billing, AccountBilling) _
                                .AddCredit(PaymentRef, Enumerators.CreditTypeEnum.DeferredPayment, Amount, PaymentRef, False, "", PaymentType.Description, Enumerators.TransactionCreditPaymentSourceType.DeferredPayment, DeferredPaymentId, Orders, Invoices)

                                ' AddCredit receives the amount, the payment reference, the type
                                ' description and the current orders and invoices, which loads
                                ' those collections if they have not been read yet.
                                If (objResultBuilder.Status = ResponseStatus.Success) Then

                                    'Mark Deferred Payment as paid
                                    Paid = True
                                    ' Setting Paid flags the object dirty, and this second engine
                                    ' save stores the paid flag. The credit has already been added
                                    ' at this point, so a failure here leaves a credited but
                                    ' unpaid record.
                                    objResultBuilder = DeferredPaymentEngine.GetInstance.Save(Me)

                                    'Now delete the invoices and orders if the save was successful
                                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                                        ' Invoices are unlinked one by one, stopping at the first
                                        ' failure. Orders are handled only if every invoice
                                        ' removal succeeded.
                                        For Each objInvoice As Invoice In Invoices
                                            objResultBuilder = Me.RemoveInvoice(objInvoice)
                                            If (objResultBuilder.Status = ResponseStatus.Failure) Then
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' objResultBuilder now holds the last step that ran, so any
                                    ' failure in the credit, the second save or an unlink skips
                                    ' the order removal.
                                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                                        For Each objOrder As Order In Orders
                                            objResultBuilder = Me.RemoveOrder(objOrder)
                                            If (objResultBuilder.Status = ResponseStatus.Failure) Then
                                                Exit For
                                            End If
                                        Next
                                    End If

                                End If

                            End If

                            ' Success is judged on whichever step ran last: the first engine save
                            ' when no credit was due, otherwise the last credit, save or unlink
                            ' call.
                            If (objResultBuilder.Status = ResponseStatus.Success) Then
                                objResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess")
                                ' A notification is sent for a triggering or failed status on any
                                ' successful save. A record that is already paid and still
                                ' triggers payment therefore notifies again when it is saved.
                                If (PaymentStatus.TriggersPayment() OrElse PaymentStatus.PaymentFailed()) Then
                                    objResult.AppendChild(Me.SendNotification())
                                End If
                            Else
                                ' The failing step's result is attached as a child, so callers can
                                ' tell which stage of the save stopped the process.
                                objResult.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                                objResult.AppendChild(objResultBuilder)
                            End If

                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Deferred Payment.", ex.Message))
                            objResult.SetResponse(ResponseStatus.Failure, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError")
                            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Deferred Payment: {0}.", ex.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Deferred Payment.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                        objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Deferred Payment Id {0}. A save is not required.", _DeferredPaymentId))
                    objResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess", String.Format("Amount={0}", Amount))
                End If
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Runs the base Delete first, then requires the separate "DeleteDeferredPayment"
        ''' permission before the engine removes the record.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim objResult As Result = Nothing
            Dim objResultBuilder As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Deferred Payment Id: {0}.", _DeferredPaymentId))
            objResult = MyBase.Delete()

            If (objResult.Status = ResponseStatus.Success) Then
                If PermissionEngine.GetInstance.CheckPermission("DeleteDeferredPayment") Then
                    Try
                        objResultBuilder = DeferredPaymentEngine.GetInstance.Delete(Me)
                        If (objResultBuilder.Status = ResponseStatus.Success) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Deferred Payment Id: {0}.", _DeferredPaymentId))
                            objResult.SetResponse(ResponseStatus.Success, 2, _
                                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentSuccess", String.Format("Amount={0}", _Amount))
                            ' IsDeleted is set only after the engine reports success, so a failed
                            ' or throwing delete leaves the object usable.
                            IsDeleted = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Deferred Payment Id: {0}).", _DeferredPaymentId))
                            objResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError", String.Format("Amount={0}", _Amount))
                            objResult.AppendChild(objResultBuilder)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Deferred Payment.", ex.Message))
                        objResult.SetResponse(ResponseStatus.Failure, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentError", String.Format("Amount={0}", _Amount))
                        objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Deferred Payment: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Deferred Payment.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                    objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return objResult
        End Function

        ''' <summary>
        ''' Queues and sends the success or failure notification for this payment to the account and
        ''' its parent. It returns Nothing when no template applies.
        ''' </summary>
        Public Function SendNotification() As Result
            Dim objAlertCollection As AlertCollection
            Dim objAccountMessageCollection As AccountMessageCollection
            Dim objResultBuilder As Result = Nothing
            Dim objAccount As Account = Nothing

            objAlertCollection = New AlertCollection
            objAccountMessageCollection = New AccountMessageCollection

            ' Notifications go out only when the parent account loads and itself has a parent
            ' account, which is passed to QueueNotifications as well.
            If Not (ParentAccount Is Nothing OrElse Not ParentAccount.HasParent) Then
                ' TriggersPayment is checked first, so a status with both flags set sends only the
                ' success notification.
                If (PaymentStatus.TriggersPayment) Then
                    objResultBuilder = ActionNotificationTemplate.QueueNotifications("DeferredPaymentSuccess", Me, ParentAccount, ParentAccount.Parent, objAlertCollection, objAccountMessageCollection)
                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                        ' Alerts are sent and account messages saved only after queueing succeeds;
                        ' both results are attached to the queueing result.
                        objResultBuilder.AppendChild(objAlertCollection.Send)
                        objResultBuilder.AppendChild(objAccountMessageCollection.Save)
                    End If
                ElseIf (PaymentStatus.PaymentFailed) Then
                    objResultBuilder = ActionNotificationTemplate.QueueNotifications("DeferredPaymentFailed", Me, ParentAccount, ParentAccount.Parent, objAlertCollection, objAccountMessageCollection)
                    If (objResultBuilder.Status = ResponseStatus.Success) Then
                        objResultBuilder.AppendChild(objAlertCollection.Send)
                        objResultBuilder.AppendChild(objAccountMessageCollection.Save)
                    End If
                End If
            End If
            ' This is Nothing when the account has no parent or the status has neither flag. Save
            ' calls this method only when one of the flags is set.
            Return objResultBuilder
        End Function

#End Region

    End Class
End Namespace
