#Region " Imports "

Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing
''' <summary>
''' A credit on a customer account. Its state is held in IsAuthorised, IsCancelled and IsRefunded,
''' which PossibleAmendments reads to decide which action is open. Save, Delete and the link methods
''' catch datastore exceptions and return them as failure Results.
''' </summary>
Public Class TransactionCredit : Inherits HelmDataObject

#Region " Declarations "

    '==========================================================================================
    ' Class constants.
    '==========================================================================================
    Private Const ClassName As String = "TransactionCredit"

    '==========================================================================================
    ' Local storage.
    '==========================================================================================
    Private _transactionCreditId As Integer
    Private _accountId As Integer
    Private _description As String
    Private _creditType As CreditTypeEnum
    Private _creditCardId As Integer
    Private _isAuthorised As Boolean
    Private _value As Decimal
    Private _paymentRef As String
    Private _isRefunded As Boolean
    Private _isCancelled As Boolean
    Private _authorisationNumber As String
    Private _paymentSource As String
    Private _paymentSourceType As TransactionCreditPaymentSourceType
    Private _paymentSourceId As Integer
    ''' <summary>
    ''' These stay Nothing until the first read of Orders or Invoices. After that the same instance
    ''' is returned on every read.
    ''' </summary>
    Private _associatedOrders As OrderCollection = Nothing
    Private _associatedInvoices As InvoiceCollection = Nothing
    ''' <summary>
    ''' Loaded on demand by ParentAccount and Card. While a field is still Nothing, each read
    ''' repeats its lookup.
    ''' </summary>
    Private _account As Account = Nothing
    Private _creditCard As CreditCard = Nothing

#End Region

#Region " Constructors "

    '==========================================================================================
    '' <summary>
    '' Class Constructor. Create an instance of the Transaction object.
    '' </summary>
    ''
    '' <param name="TransactionCreditId">Argument containing the Transaction Credit ID</param>
    '' <param name="AccountId">Argument containing the Account of who initiated the Credit</param>
    '' <param name="Description">Argument containing the description of the Transaction Credit</param>
    '' <param name="CreditType">Argument containing <see cref="CreditTypeEnum"></see> of the Credit used to purchase the credit</param>
    '' <param name="CreditCardId">Argument containing the ID of the Credit used to purchase the credit</param>
    '' <param name="IsAuthorised">Argument containing whether or not the Credit Purchase was successfully authorised against the gateway</param>
    '' <param name="Value">Argument containing the amount of credit the user has purchased</param>
    '' <param name="PaymentRef">Argument containing the payment reference number from the originating of the credit</param>
    '' <param name="AuthorisationNumber">Argument containing the Authorisation Number from the originating of the credit</param>
    '' <param name="IsRefunded">Argument containing whether or not the credit has been refunded</param>
    ''
    '' <remarks>
    '' This object should not be created manually. The PaymentEngine is the only object which
    '' should create instances of these objects.
    '' </remarks>
    '==========================================================================================
    Friend Sub New(ByVal TransactionCreditId As Integer, _
                   ByVal AccountId As Integer, _
                   ByVal Description As String, _
                   ByVal CreditType As CreditTypeEnum, _
                   ByVal CreditCardId As Integer, _
                   ByVal IsAuthorised As Boolean, _
                   ByVal Value As Decimal, _
                   ByVal PaymentRef As String, _
                   ByVal IsRefunded As Boolean, _
                   ByVal IsCancelled As Boolean, _
                   ByVal AuthorisationNumber As String, _
                   ByVal PaymentSource As String, _
                   ByVal PaymentSourceType As TransactionCreditPaymentSourceType, _
                   ByVal PaymentSourceId As Integer, _
                   ByVal CreationDate As DateTime, _
                   ByVal LastModifiedDate As DateTime)

        ' The dates go to the base class. IsNew is derived below from the ID, so passing -1 is the
        ' only way to build an unsaved credit.
        MyBase.New(CreationDate, LastModifiedDate)

        '==========================================================================================
        ' Log the fact we are creating a new instance.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        '==========================================================================================
        ' Set the module level variables.
        '==========================================================================================
        _transactionCreditId = TransactionCreditId
        _accountId = AccountId
        _description = Description
        _creditType = CreditType
        _creditCardId = CreditCardId
        _isAuthorised = IsAuthorised
        _value = Value
        _paymentRef = PaymentRef
        _isRefunded = IsRefunded
        _isCancelled = IsCancelled
        _authorisationNumber = AuthorisationNumber
        _paymentSource = PaymentSource
        _paymentSourceType = PaymentSourceType
        _paymentSourceId = PaymentSourceId

        '==========================================================================================
        ' A Transaction Credit Id of -1 denotes an unsaved object.
        '==========================================================================================
        IsNew = (_transactionCreditId = -1)

    End Sub

#End Region

#Region " Public Properties "

    '==========================================================================================
    '' <summary>
    '' This property exposes the ID of the Transaction Credit.
    '' </summary>
    '' <value></value>
    '' <returns>An Integer containing the ID of the Transaction Credit</returns>
    '==========================================================================================
    Public ReadOnly Property TransactionCreditId() As Integer
        Get
            Return _transactionCreditId
        End Get
    End Property

    '==========================================================================================
    '' <summary>
    '' This property exposes the reference to a parent Account object.
    '' </summary>
    '' <value></value>
    '' <returns>
    '' An instance of an <see cref="Account">Account</see> object for the Account that made the payment.
    '' In the case of a Customer charge this Account will most likely not be the
    '' parent Account of the system, When an Administrator performs a payment charge
    '' on their own account this value will be the same.
    '' </returns>
    '==========================================================================================
    Public ReadOnly Property ParentAccount() As Account
        Get
            ' The GetAccount result is ignored. Precision reads straight through the returned
            ' value, so it needs the account to load.
            If _account Is Nothing Then
                AccountEngine.GetInstance.GetAccount(_accountId, _account)
            End If
            Return _account
        End Get
    End Property

    '==========================================================================================
    '' <summary>
    '' This property exposes the ID of the Account that has made the Transaction.
    '' </summary>
    '' <value></value>
    '' <returns>An Integer containing the Account ID</returns>
    '==========================================================================================
    Friend ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to the description of the Transaction Credit.
    '' </summary>
    '' <value>A string containing the description of the Transaction.</value>
    '' <returns>A string containing the description of the Transaction.</returns>
    '========================================================================================
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            ' A change made without UpdateTransactionCredit is dropped silently: no error is
            ' raised and IsDirty is left as it was. Equal strings, including two Nothing values,
            ' leave the object clean.
            If String.Compare(_description, Value) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then
                _description = Value
                IsDirty = True
            End If
        End Set
    End Property

    '==========================================================================================
    '' <summary>
    '' This property exposes reference to the Credit Card used to purchase the credit.
    '' </summary>
    '' <value></value>
    '' <returns>
    '' An instance of a <see cref="CreditCard">CreditCard</see> object for the card used to purchase the transaction amount.
    '' </returns>
    '==========================================================================================
    Public ReadOnly Property Card() As CreditCard
        Get
            ' The lookup result is ignored here. Cancel and Refund call GetCreditCard themselves
            ' so that a failed lookup can be reported.
            If _creditCard Is Nothing Then
                CreditCardEngine.GetCreditCard(_creditCardId, _creditCard)
            End If
            Return _creditCard
        End Get
    End Property

    '==========================================================================================
    '' <summary>
    '' This property exposes the type of the Transaction Credit.
    '' </summary>
    '' <value></value>
    '' <returns>A <see cref="CreditTypeEnum">CreditTypeEnum</see> value.</returns>
    '==========================================================================================
    Public ReadOnly Property CreditType() As CreditTypeEnum
        Get
            Return _creditType
        End Get
    End Property

    '==========================================================================================
    '' <summary>
    '' This property exposes the ID of the Credit Card used to purchase the credit.
    '' </summary>
    '' <value></value>
    '' <returns>An Integer containing the Credit Card ID</returns>
    '==========================================================================================
    Friend ReadOnly Property CreditCardId() As Integer
        Get
            Return _creditCardId
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This property defines if an authorisation on a Transaction Credit was successful.
    '' </summary>
    '' <value></value>
    '' <returns>A Boolean indicating if the Transaction Credit has been successfully authorised.</returns>
    '========================================================================================
    Public ReadOnly Property IsAuthorised() As Boolean
        Get
            Return _isAuthorised
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This property defines if an Transaction Credit has been cancelled.
    '' </summary>
    '' <value>A boolean containing the cancellation status of the Transaction.</value>
    '' <returns>A boolean containing the cancellation status of the Transaction. </returns>
    '========================================================================================
    Public Property IsCancelled() As Boolean
        Get
            Return _isCancelled
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change marks the object dirty, so setting True on an already cancelled
            ' credit leaves Save with nothing to write.
            If _isCancelled <> Value Then
                _isCancelled = Value
                IsDirty = True
            End If
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property breaks determines if the Transaction Credit has been used for a Order.
    '' </summary>
    '' <value></value>
    '' <returns>A collection of <see cref="Order">Order</see> objects.</returns>
    '========================================================================================
    Friend ReadOnly Property Orders() As OrderCollection
        Get
            ' The first read loads the links from the engine. Later reads reuse the cached
            ' collection after calling Clean and do not call the engine again.
            If _associatedOrders Is Nothing Then
                _associatedOrders = New OrderCollection
                TransactionCreditEngine.GetOrders(_transactionCreditId, _associatedOrders)
            Else
                _associatedOrders.Clean()
            End If
            Return _associatedOrders
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This property breaks determines if the Transaction Credit has been associated to any Invoices.
    '' </summary>
    '' <value></value>
    '' <returns>A collection of <see cref="Invoice">Invoice</see> objects.</returns>
    '========================================================================================
    Friend ReadOnly Property Invoices() As InvoiceCollection
        Get
            ' Same caching as Orders: loaded from the engine once, then reused after Clean.
            If _associatedInvoices Is Nothing Then
                _associatedInvoices = New InvoiceCollection
                TransactionCreditEngine.GetInvoices(_transactionCreditId, _associatedInvoices)
            Else
                _associatedInvoices.Clean()
            End If
            Return _associatedInvoices
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This property defines the precision of a Currency
    '' </summary>
    '' <value></value>
    '' <returns>An integer specifying the decimal places value of the currency.</returns>
    '========================================================================================
    Private ReadOnly Property Precision() As Integer
        Get
            ' This is the decimal places of the currency on the parent of this credit's account,
            ' so it depends on ParentAccount loading.
            Return ParentAccount.Parent.Billing.Currency.DecimalPlaces
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to the amount of credit obtained during the purchase.
    '' </summary>
    '' <value>A decimal amount of credit to be added to the Account that made the original Credit.</value>
    '' <returns>A decimal amount of credit to be added to the Account that made the original Credit. </returns>
    '========================================================================================
    Public Property Value() As Decimal
        Get
            ' Only the read is rounded. The stored _value keeps full precision, and the setter
            ' compares against that stored value. Math.Round with no mode rounds halves to even,
            ' so with 2 decimal places 12.345 reads as 12.34 and 12.355 reads as 12.36.
            Return Math.Round(_value, Me.Precision())
        End Get
        Set(ByVal Value As Decimal)
            ' Same silent permission rule as Description. The comparison is against the unrounded
            ' stored value, not the rounded Value.
            If _value <> Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then
                _value = Value
                IsDirty = True
            End If
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to the gateway transaction reference relating specific within the Gateway store .
    '' </summary>
    '' <value>A string containing the transaction reference of the Transaction Credit.</value>
    '' <returns>A string containing the transaction reference of the Transaction Credit.</returns>
    '========================================================================================
    Public Property PaymentRef() As String
        Get
            Return _paymentRef
        End Get
        Set(ByVal Value As String)
            ' There is no permission check and no change test: any assignment, even of the same
            ' value, marks the object dirty. The permission is enforced only when Save runs.
            _paymentRef = Value
            IsDirty = True
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to a authorisation number of a Transaction Credit.
    '' </summary>
    '' <value>A string containing the authorisation number of the Transaction Credit.</value>
    '' <returns>A string containing the authorisation number of the Transaction Credit.</returns>
    '========================================================================================
    Public Property AuthorisationNumber() As String
        Get
            Return _authorisationNumber
        End Get
        Set(ByVal Value As String)
            _authorisationNumber = Value
            IsDirty = True
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to the Payment Credit source.
    '' </summary>
    '' <value>A string containing the transaction payment source.</value>
    '' <returns>A string containing the transaction payment source.</returns>
    '========================================================================================
    Public Property PaymentSource() As String
        Get
            Return _paymentSource
        End Get
        Set(ByVal Value As String)
            IsDirty = True
            _paymentSource = Value
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to the Payment Credit Source Id
    '' </summary>
    '' <value>An Integer containing a Payment Credit Source Id</value>
    '' <returns>An Integer containing a Payment Credit Source Id</returns>
    '========================================================================================
    Public Property PaymentSourceId() As Integer
        Get
            Return _paymentSourceId
        End Get
        Set(ByVal Value As Integer)
            If Value <> _paymentSourceId Then
                _paymentSourceId = Value
                IsDirty = True
            End If
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to the type of the source which was used to add credit
    '' </summary>
    '' <value>A <see cref="TransactionCreditPaymentSourceType">TransactionCreditPaymentSourceType</see> value</value>
    '' <returns>A <see cref="TransactionCreditPaymentSourceType">TransactionCreditPaymentSourceType</see> value</returns>
    '========================================================================================
    Public Property PaymentSourceType() As TransactionCreditPaymentSourceType
        Get
            Return _paymentSourceType
        End Get
        Set(ByVal Value As TransactionCreditPaymentSourceType)
            IsDirty = True
            _paymentSourceType = Value
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property defines if the transaction has been refunded.
    '' </summary>
    '' <value></value>
    '' <returns>A boolean specifying if the transaction has been refunded.</returns>
    '========================================================================================
    Public Property IsRefunded() As Boolean
        Get
            Return _isRefunded
        End Get
        Set(ByVal Value As Boolean)
            ' Same as PaymentRef: assigning marks the object dirty even when the value is
            ' unchanged.
            _isRefunded = Value
            IsDirty = True
        End Set
    End Property

    '========================================================================================
    '' <summary>
    '' This property allows access to a String which represents the Transaction Credit's unique key.
    '' </summary>
    '' <value></value>
    '' <returns>String containing the transaction credit id of the transaction.</returns>
    '========================================================================================
    Public Overrides ReadOnly Property Key() As String
        Get
            ' An unsaved credit has the key "-1". The key changes once Save stores the datastore
            ' ID.
            Return _transactionCreditId.ToString
        End Get
    End Property

    '========================================================================================
    '' <summary>
    '' This function is used to create an instance of the Transaction Details object
    '' based upon a Transaction Credit.
    '' </summary>
    '' <value></value>
    '' <returns>An instance Of <see cref="TransactionDetails">TransactionDetails</see></returns>
    '========================================================================================
    Public Function GetTransactionDetails() As TransactionDetails

        ' Uses the rounded Value, so the details carry the amount at currency precision.
        Return New TransactionDetails(TransactionCreditId.ToString(), Value, _
                                      Description, PaymentRef, AuthorisationNumber)

    End Function

#End Region

#Region " Public Functions "

    '========================================================================================
    '' <summary>
    '' This function breaks associates an Order with a Transaction Credit.
    '' </summary>
    ''
    '' <param name="OrderRef">Reference to the order</param>
    ''
    '' <remarks></remarks>
    '========================================================================================
    Public Function AddOrder(ByRef OrderRef As Order) As Result
        ' OrderRef must not be Nothing: its OrderId is read for the log before the permission
        ' check and outside the Try, so a null reference throws to the caller. The ByRef argument
        ' is never reassigned here.
        Dim thisResult As New Result
        Dim tmpResult As New Result

        '==========================================================================================
        ' Log the fact we are attempt to create a Transaction Credit Order instance.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddOrder", String.Format("Attempting to associate Order Id {0} with Transaction Credit Id {1}.", OrderRef.OrderId, _transactionCreditId))

        '==========================================================================================
        ' Check to see if the account has permission to update the Transaction Credit.
        '==========================================================================================
        If PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then

            ' Engine failures and exceptions map to the same failure code. Only the exception path
            ' fills AdvancedErrors, with the stack trace, while the message goes to the log.
            Try

                ' Save the Transaction Credit Order.
                tmpResult = TransactionCreditEngine.CreateTransactionCreditOrder(Me, OrderRef)

                '==========================================================================================
                ' If the transaction credit order was successfully saved then send a success back to the calling object. Otherwise we construct a error result and
                ' append the error type to it.
                '==========================================================================================
                If tmpResult.Status = ResponseStatus.Success Then
                    thisResult.SetResponse(ResponseStatus.Success, 21, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                Else
                    thisResult.SetResponse(ResponseStatus.Failure, 25, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    thisResult.AppendChild(tmpResult)
                End If

            Catch ex As Exception

                ' An exception occured during the save process.        
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddOrder", String.Format("The exception {0} occurred while attempting to save the Transaction Credit Order.", ex.Message))
                thisResult.SetResponse(ResponseStatus.Failure, 25, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Transaction Credit Order: {0}.", ex.StackTrace)

            End Try

        Else
            ' The account has insufficient permissions. Therefore an error is logged and a security error returned to the calling object.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddOrder", String.Format("The Account Id: {0} has insufficient permissions to save a Transaction Credit Order.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId()))
            ' A permission failure uses the SecurityError set, not the billing one, so callers can
            ' tell a denial from a datastore failure.
            thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Return object to the calling method.
        Return thisResult

    End Function

    '========================================================================================
    '' <summary>
    '' This function breaks associates an Invoice with a Transaction Credit.
    '' </summary>
    ''
    '' <param name="InvoiceRef">Reference to the Invoice</param>
    ''
    '' <remarks></remarks>
    '========================================================================================
    Public Function AddInvoice(ByRef InvoiceRef As Invoice) As Result
        ' InvoiceRef must not be Nothing: its InvoiceId is read for the log outside the Try, so a
        ' null reference throws to the caller.
        Dim thisResult As New Result
        Dim tmpResult As New Result

        '==========================================================================================
        ' Log the fact we are attempt to create a Transaction Credit Invoice instance.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddInvoice", String.Format("Attempting to associate Invoice Id {0} with Transaction Credit Id {1}.", InvoiceRef.InvoiceId(), _transactionCreditId))

        '==========================================================================================
        ' Check to see if the account has permission to update the Transaction Credit.
        '==========================================================================================
        If PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then

            Try

                ' Save the Transaction Credit invoice.
                tmpResult = TransactionCreditEngine.CreateTransactionCreditInvoice(Me, InvoiceRef)

                '==========================================================================================
                ' If the transaction credit invoice was successfully saved then send a success back to the calling object. Otherwise we construct a error result and
                ' append the error type to it.
                '==========================================================================================
                If tmpResult.Status = ResponseStatus.Success Then
                    thisResult.SetResponse(ResponseStatus.Success, 21, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                Else
                    thisResult.SetResponse(ResponseStatus.Failure, 26, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    thisResult.AppendChild(tmpResult)
                End If

            Catch ex As Exception

                ' An exception occured during the save process.        
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddInvoice", String.Format("The exception {0} occurred while attempting to save the Transaction Credit Invoice.", ex.Message))
                thisResult.SetResponse(ResponseStatus.Failure, 26, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Transaction Credit Invoice: {0}.", ex.StackTrace)

            End Try

        Else
            ' The account has insufficient permissions. Therefore an error is logged and a security error returned to the calling object.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddInvoice", String.Format("The Account Id: {0} has insufficient permissions to save a Transaction Credit Invoice.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId()))
            thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Return object to the calling method.
        Return thisResult

    End Function

    '========================================================================================
    '' <summary>
    '' This function breaks removes an association of an Order with a Transaction Credit.
    '' </summary>
    ''
    '' <param name="OrderRef">Reference to the Order</param>
    ''
    '' <remarks></remarks>
    '========================================================================================
    Public Function RemoveOrder(ByRef OrderRef As Order) As Result
        Dim thisResult As New Result
        Dim tmpResult As New Result

        '==========================================================================================
        ' Log the fact we are attempt to delete a Transaction Credit Order instance.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveOrder", String.Format("Attempting to disassociate Order Id {0} with Transaction Credit Id {1}.", OrderRef.OrderId(), _transactionCreditId))

        '==========================================================================================
        ' Check to see if the account has permission to update the Transaction Credit.
        '==========================================================================================
        If PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then

            ' Authorise calls this method for every linked order, so without
            ' UpdateTransactionCredit the links stay in place and the failures become children of
            ' the authorisation result.
            Try

                ' Delete the Transaction Credit Order.
                tmpResult = TransactionCreditEngine.DeleteTransactionCreditOrder(Me, OrderRef)

                '==========================================================================================
                ' If the Transaction Credit Order was successfully deleted then send a success back to the calling object. Otherwise we construct a error result and
                ' append the error type to it.
                '==========================================================================================
                If tmpResult.Status = ResponseStatus.Success Then
                    thisResult.SetResponse(ResponseStatus.Success, 22, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                Else
                    thisResult.SetResponse(ResponseStatus.Failure, 27, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    thisResult.AppendChild(tmpResult)
                End If

            Catch ex As Exception

                ' An exception occured during the delete process.        
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveOrder", String.Format("The exception {0} occurred while attempting to delete the Transaction Credit Order.", ex.Message))
                thisResult.SetResponse(ResponseStatus.Failure, 27, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Transaction Credit Order: {0}.", ex.StackTrace)

            End Try

        Else
            ' The account has insufficient permissions. Therefore an error is logged and a security error returned to the calling object.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveOrder", String.Format("The Account Id: {0} has insufficient permissions to delete a Transaction Credit Order.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId()))
            thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If


        ' Return object to the calling function
        Return thisResult

    End Function

    '========================================================================================
    '' <summary>
    '' This function breaks removes an association of an Invoice with a Transaction Credit.
    '' </summary>
    ''
    '' <param name="InvoiceRef">Reference to the Invoice</param>
    ''
    '' <remarks></remarks>
    '========================================================================================
    Public Function RemoveInvoice(ByRef InvoiceRef As Invoice) As Result
        Dim thisResult As New Result
        Dim tmpResult As New Result
        '==========================================================================================
        ' Log the fact we are attempt to delete a Transaction Credit Invoice instance.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveInvoice", String.Format("Attempting to disassociate Invoice Id {0} with Transaction Credit Id {1}.", InvoiceRef.InvoiceId(), _transactionCreditId))

        '==========================================================================================
        ' Check to see if the account has permission to update the Transaction Credit.
        '==========================================================================================
        If PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then

            ' Authorise calls this method for every linked invoice, so the same permission rule
            ' applies during authorisation.
            Try

                ' delete the Transaction Credit Invoice.
                tmpResult = TransactionCreditEngine.DeleteTransactionCreditInvoice(Me, InvoiceRef)

                '==========================================================================================
                ' If the Transaction Credit Invoice was successfully deleted then send a success back to the calling object. Otherwise we construct a error result and
                ' append the error type to it.
                '==========================================================================================
                If tmpResult.Status = ResponseStatus.Success Then
                    thisResult.SetResponse(ResponseStatus.Success, 22, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                Else
                    thisResult.SetResponse(ResponseStatus.Failure, 28, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    thisResult.AppendChild(tmpResult)
                End If

            Catch ex As Exception

                ' An exception occured during the delete process.        
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveInvoice", String.Format("The exception {0} occurred while attempting to delete the Transaction Credit Invoice.", ex.Message))
                thisResult.SetResponse(ResponseStatus.Failure, 28, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Transaction Credit Invoice: {0}.", ex.StackTrace)

            End Try

        Else
            ' The account has insufficient permissions. Therefore an error is logged and a security error returned to the calling object.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RemoveInvoice", String.Format("The Account Id: {0} has insufficient permissions to delete a Transaction Credit Invoice.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId()))
            thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If


        ' Return object to the calling function
        Return thisResult

    End Function

    '========================================================================================
    '' <summary>
    '' This function is used to determine if a Transaction Credit can be amended
    '' </summary>
    ''
    '' <returns>An instance of <see cref="TransactionCreditAmendmentType">TransactionCreditAmendmentType</see></returns>
    '' <remarks></remarks>
    '========================================================================================
    Public Function PossibleAmendments() As TransactionCreditAmendmentType
        '==========================================================================================
        ' Can only amend a transaction credit of purchase type
        '==========================================================================================
        If CreditType = CreditTypeEnum.Purchase Then
            ' The checks run in this order, so cancelled wins: a cancelled, unauthorised credit
            ' gives CannotAmend, not AuthoriseandCancel. Refund is offered only when the credit is
            ' authorised and not yet refunded, and an authorised, refunded credit gives
            ' CannotAmend.
            If SystemSetting.CurrentLogin().ParentAccount().Customers(True).Contains(ParentAccount) Then
                If Me.IsCancelled Then Return TransactionCreditAmendmentType.CannotAmend
                If Not Me.IsAuthorised Then Return TransactionCreditAmendmentType.AuthoriseandCancel
                If Not Me.IsRefunded Then Return TransactionCreditAmendmentType.Refund
                Return TransactionCreditAmendmentType.CannotAmend
            Else
                Return TransactionCreditAmendmentType.CannotAmend
            End If
        Else
            Return TransactionCreditAmendmentType.CannotAmend
        End If
    End Function

    '========================================================================================
    '' <summary>
    '' This function breaks attempts to authorise a Transaction Credit payment via the Gateway.
    '' </summary>
    '' <returns>An instance of a <see cref="Response.Result">Result</see> object</returns>
    '' <param name="ManualAuthorisation">Argument containing a boolean defining a Gateway should be processed.</param>
    '' <remarks>
    '' If a Transaction Credit payment fails for any reason this function WILL NOT cancel the Transaction Credit.
    '' Any calling application must use the Cancel function against the Transaction Credit to cancel the payment.
    '' </remarks>
    '========================================================================================
    Public Function Authorise(ByVal ManualAuthorisation As Boolean) As Result
        Dim thisResult As Result
        Dim tmpResult As Result = Nothing
        Dim doNextStep As Boolean
        Dim itemResult As Result
        '==========================================================================================
        ' Create the instances of each of the entities that we require.
        '==========================================================================================
        thisResult = New Result
        ' doNextStep starts True, so a credit that is already authorised skips every stage and
        ' still returns success 20 without touching the gateway or the datastore. Authorise does
        ' not look at IsCancelled or PossibleAmendments.
        doNextStep = True
        ' The customer check here passes the account ID, while PossibleAmendments and Cancel pass
        ' the ParentAccount object.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Authorise", String.Format("Attempting to authorise TransactionCredit {0}.", TransactionCreditId))

        '==========================================================================================
        ' Check to see if the Transaction Credit account belongs to a customer.
        '==========================================================================================
        If SystemSetting.CurrentLogin().ParentAccount().Customers(True).Contains(AccountId) Then

            '==========================================================================================
            ' Only attempt to authorise a Transaction Credit that is NOT already authorised.
            '==========================================================================================
            If Me.IsAuthorised = False Then

                '==========================================================================================
                ' If we are NOT performing a Manual payment then we must connect to the Gateway.
                '==========================================================================================
                If ManualAuthorisation = False Then

                    '==========================================================================================
                    '' We only need to authorise Payments that have been Direct Debited.
                    '==========================================================================================
                    Select Case PaymentSourceType

                        ' Only Direct sources go to the gateway. Every other source type falls
                        ' through and is marked authorised with no external call, the same as a
                        ' manual authorisation.
                        Case TransactionCreditPaymentSourceType.Direct

                            Dim thisPayment As New BillingMakePayment(SystemSetting.CurrentLogin, Me.ParentAccount)
                            tmpResult = thisPayment.AuthoriseDeferredPayment(Me)

                            '==========================================================================================
                            '' If the result is a failure then simply inform the user, Do NOT
                            '' cancel the debit. The Cancel function must be used separately.
                            '==========================================================================================
                            If tmpResult.Status = ResponseStatus.Failure Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Authorise", "Authorisation via the Gateway failed.")
                                thisResult.AppendChild(tmpResult)
                                thisResult.AdvancedErrors = "Authorisation via the Gateway failed."
                                doNextStep = False
                            End If

                    End Select
                End If

                '==========================================================================================
                ' If we get here then the Transaction Credit has been Authorised successfully, either via a Gateway
                ' for Direct Debits or simply bypassing the Gateway for other Credits. Attempt to update that Transaction
                ' Credit to be authorised at the Data Store level.
                '==========================================================================================
                If doNextStep Then
                    ' The flag is set in memory before Save so that the save writes it. If the
                    ' save fails, the flag stays True in memory while the stored record does not
                    ' change.
                    _isAuthorised = True
                    IsDirty = True
                    tmpResult = Save()

                    '==========================================================================================
                    ' If the save succeeds then we are done.
                    '==========================================================================================
                    If tmpResult.Status = ResponseStatus.Success Then
                        '==========================================================================================
                        ' Add the audit entry
                        '==========================================================================================
                        If PaymentSourceType = TransactionCreditPaymentSourceType.Direct Then
                            ' Audit entries are written only for Direct sources, including manual
                            ' authorisations of a Direct credit. A gateway failure above writes no
                            ' audit entry, because this block is skipped.
                            Card.WriteAuditEntry(Me.Value, EnumDirectPaymentAuditTransactionType.AuthoriseDeferredPayment, _
                                                 EnumDirectPaymentAuditStatus.OK)
                        End If

                    Else
                        ' The authorisation status could not be saved.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Authorise", "Failed to update the authorisation status of the transaction.")
                        thisResult.AppendChild(tmpResult)
                        thisResult.AdvancedErrors = "Failed to update the authorisation status of the transaction."
                        doNextStep = False
                        ' Add the audit entry
                        If PaymentSourceType = TransactionCreditPaymentSourceType.Direct Then
                            Card.WriteAuditEntry(Me.Value, EnumDirectPaymentAuditTransactionType.AuthoriseDeferredPayment, _
                                                EnumDirectPaymentAuditStatus.Failed)
                        End If
                    End If
                End If

                ' Per-item failures in the loops below are attached as children but never clear
                ' doNextStep, so the overall result is still success 20 even when some invoices or
                ' orders could not be paid, advanced or unlinked.
                If doNextStep Then
                    '==========================================================================================
                    ' Mark all Invoices associated with this Transaction Credit as PAID.
                    ' Mark all Orders assoicated with this Transaction Credit as INVOICESSENDPAID.
                    ' Remove all the Associations between this Transaction Credit and the Order and Invoice.
                    '==========================================================================================

                    ' Loop through all Invoices and pay them.
                    For Each thisInvoice As Invoice In Invoices
                        ' Paying and advancing come before the removal loops, because those loops
                        ' delete the links that tie invoices and orders to this credit.
                        If Not thisInvoice.IsPaid Then
                            itemResult = thisInvoice.Pay()
                            If itemResult.Status = ResponseStatus.Failure Then
                                thisResult.AppendChild(itemResult)
                            End If
                        End If
                    Next

                    ' Loop through all Orders and increment their status if necessary.
                    For Each thisOrder As Order In Orders
                        If thisOrder.Status = OrderStatus.AwaitingPayment Then
                            itemResult = thisOrder.IncrementStatus(True)
                            If itemResult.Status = ResponseStatus.Failure Then
                                thisResult.AppendChild(itemResult)
                            End If
                        End If
                    Next

                    ' Loop through all Invoices and remove them.
                    For Each thisInvoice As Invoice In Invoices
                        ' Links are removed whether or not the invoice was paid above, so after a
                        ' failed Pay the invoice is left unpaid and no longer linked to this
                        ' credit.
                        itemResult = RemoveInvoice(thisInvoice)
                        If itemResult.Status = ResponseStatus.Failure Then
                            thisResult.AppendChild(itemResult)
                        End If
                    Next

                    ' Loop through all Orders and remove them.
                    For Each thisOrder As Order In Orders
                        itemResult = RemoveOrder(thisOrder)
                        If itemResult.Status = ResponseStatus.Failure Then
                            thisResult.AppendChild(itemResult)
                        End If
                    Next

                End If

            End If

            If doNextStep Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Authorise", "The TransactionCredit has been successfully authorised.")
                thisResult.SetResponse(ResponseStatus.Success, 20, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Authorise", "The TransactionCredit failed to authorise.")
                thisResult.SetResponse(ResponseStatus.Failure, 24, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
            End If

        Else
            '==========================================================================================
            ' The Transaction Credit account does NOT belong to a customer, therefore raise 
            ' an error. Return this Result instance to the calling function.
            '==========================================================================================
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Authorise", "Unable to authorise the TransactionCredit as it does not belong to a customer.")
            thisResult.SetResponse(ResponseStatus.Failure, 23, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")

        End If

        Return thisResult

    End Function

    '========================================================================================
    '' <summary>
    '' This function breaks attempts to cancel a Transaction Credit
    '' </summary>
    '' <returns>Result specifying the status of the request</returns>
    '' <param name="ManualCancellation">Specifies if a the Gateway should be used when cancelling the Credit</param>
    '' <remarks></remarks>
    '========================================================================================
    Public Function Cancel(ByVal ManualCancellation As Boolean) As Result
        ' Cancel does not check IsCancelled. Repeating a manual cancel on a cancelled credit
        ' leaves the object clean, so Save returns its no-changes success and Cancel reports
        ' success 23 again.
        Dim thisResult As New Result
        Dim tmpResult As Result
        '==========================================================================================
        ' Only allow a Transaction Credit to be cancelled if the following criteria are met:
        ' 1. The Credit was performed against a customer and the account has permission
        ' 2. The transaction hasnt already been refunded or authorised
        '==========================================================================================
        If SystemSetting.CurrentLogin().ParentAccount().Customers(True).Contains(ParentAccount) AndAlso _
                    PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then
            If Not (IsRefunded) AndAlso Not (IsAuthorised) Then
                ' The gateway path neither sets IsCancelled nor calls Save in this method. Only
                ' the manual path changes the flag here.
                If ManualCancellation = False Then
                    '==========================================================================================
                    ' We need to Cancel the Direct Payment.
                    '==========================================================================================
                    Dim paymentEngine As New BillingMakePayment(ParentAccount)
                    ' The card is fetched through the engine rather than the Card property, so a
                    ' failed lookup comes back as a Result and is reported with AdvancedErrors.
                    Dim originalCard As CreditCard = Nothing
                    tmpResult = CreditCardEngine.GetCreditCard(CreditCardId, originalCard)
                    If tmpResult.Status = ResponseStatus.Success Then
                        tmpResult = paymentEngine.CancelDeferredPayment(originalCard, Me.ParentAccount, Me)
                        If tmpResult.Status = ResponseStatus.Success Then
                            thisResult.SetResponse(ResponseStatus.Success, 23, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                        Else
                            thisResult.SetResponse(ResponseStatus.Failure, 29, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                            thisResult.AppendChild(tmpResult)
                        End If
                    Else
                        thisResult.SetResponse(ResponseStatus.Failure, 29, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                        thisResult.AppendChild(tmpResult)
                        thisResult.AdvancedErrors = "The original Credit Card that made the transaction cannot be retrieved."
                    End If

                Else
                    '==========================================================================================
                    ' Process the Transaction Credit Result.
                    '==========================================================================================
                    IsCancelled = True
                    ' The permission check above already covers the UpdateTransactionCredit check
                    ' that Save repeats.
                    tmpResult = Save()
                    If tmpResult.Status = ResponseStatus.Success Then
                        thisResult.SetResponse(ResponseStatus.Success, 23, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                    Else
                        thisResult.SetResponse(ResponseStatus.Failure, 29, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                        thisResult.AppendChild(tmpResult)
                    End If
                End If

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Cancel", String.Format("Cannot Cancel transaction {0} as it has already been Refunded or Authorised.", Me.TransactionCreditId))
                thisResult.SetResponse(ResponseStatus.Failure, 29, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                thisResult.AdvancedErrors = "The transaction has already been Refunded or Authorised."
            End If
        Else
            ' Reached on a missing permission and also when the account is not a customer of the
            ' current login's parent account. Both cases give SecurityError.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Cancel", String.Format("The Account Id: {0} has insufficient permissions to cancel TransactionCredit: {1}.", SystemSetting.CurrentLogin.AccountId(), Me.TransactionCreditId))
            thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return thisResult

    End Function

    '========================================================================================
    '' <summary>
    '' This function breaks attempts to refund a Transaction Credit
    '' </summary>
    ''
    '' <returns>Result specifying the status of the request</returns>
    ''
    '' <param name="AccountObj">Account of the refund</param>
    '' <param name="LoginObj">Login of the refund</param>
    '' 
    '' <remarks></remarks>
    '========================================================================================
    Public Function Refund(ByVal AccountObj As Account, ByVal LoginObj As Login) As Result
        Dim thisResult As New Result
        Dim creditCardObj As CreditCard
        Dim paymentEngine As BillingMakePayment

        ' PossibleAmendments gates the refund. The credit must be a Purchase for a customer of the
        ' current login's parent account, not cancelled, authorised and not yet refunded. Any
        ' other state returns a BillingTransactionError failure with no AdvancedErrors.
        If Me.PossibleAmendments = TransactionCreditAmendmentType.Refund Then
            ' The payment object is built from the supplied account and login, not ParentAccount
            ' or the current login. The gate above still checks the current login's customer list.
            paymentEngine = New BillingMakePayment(LoginObj, AccountObj)
            creditCardObj = Nothing
            ' If the card lookup fails, its own Result is returned as it stands instead of a
            ' billing error.
            thisResult = CreditCardEngine.GetCreditCard(CreditCardId, creditCardObj)
            If thisResult.Status = ResponseStatus.Success Then
                ' The refund uses the rounded Value. IsRefunded is not set in this method.
                thisResult = paymentEngine.Refund(creditCardObj, Me.Value, AccountObj, Me)
            End If
        Else
            thisResult.SetResponse(ResponseStatus.Failure, 666, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
        End If

        Return thisResult
    End Function

#End Region

#Region " Public Functions "

    '==========================================================================================
    '' <summary>
    '' The Save function is responsible for both Add and Update instances of the Transaction.
    '' </summary>
    ''
    '' <returns>A Result containing the status of the Save action.</returns>
    ''
    '' <remarks>
    '' The values of the Result response are updated appropriately once this function has
    '' executed. The following Result values can be returned:
    ''
    '' - TransactionSaveSuccess on successful execution.
    '' - GenericSaveNoChangesRequired indicating that no changes have been made to the object. 
    '' - SecurityError value if the current account does not have permission to perform this action (this is set by the Security Manager).
    '' </remarks>
    '==========================================================================================
    Public Overrides Function Save() As Result
        ' A failure from MyBase.Save is returned unchanged and skips the permission and dirty
        ' checks. Every later status is written onto that same Result object.
        Dim thisResult As Result = Nothing
        Dim tmpResult As Result = Nothing

        '==========================================================================================
        '' Output a log entry so the calling operation can be traced.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Transaction Credit Id {0}.", _transactionCreditId))

        '==========================================================================================
        '' Run the base Save function to ensure no non-derived properties require saving, also
        '' this will ensure the permissions for the current account have been previously set.
        '==========================================================================================
        thisResult = MyBase.Save()

        '==========================================================================================
        '' If the Save function succeeds at the base level, then perform the next step.
        '==========================================================================================
        If thisResult.Status = ResponseStatus.Success Then

            '==========================================================================================
            '' Ensure the current account has permissions to Save.
            '==========================================================================================
            If PermissionEngine.GetInstance.CheckPermission("UpdateTransactionCredit") Then

                '==========================================================================================
                '' Ensure the Transaction Credit has either been changed or is new.
                '==========================================================================================
                If IsDirty OrElse IsNew Then

                    ' LastModifiedDateUTC is set before the datastore call, so it changes in
                    ' memory even when the save fails or throws.
                    Try
                        '==========================================================================================
                        '' Set the updated date to the universal time.
                        '==========================================================================================
                        LastModifiedDateUTC = DateTime.UtcNow

                        '==========================================================================================
                        '' Call the TransactionCreditEngine Save function to update the datastore.
                        '==========================================================================================
                        tmpResult = TransactionCreditEngine.Save(Me)

                        '==========================================================================================
                        '' If the Save function works on the datastore, then:
                        '' Create a Result instance and set to TransactionCreditSaveSuccess.
                        '==========================================================================================
                        If tmpResult.Status = ResponseStatus.Success Then

                            '==========================================================================================
                            '' Log status and update ID in case object was new.
                            '==========================================================================================
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Transaction Credit Id {0} for Account Id {1}.", _transactionCreditId, _accountId))
                            ' The ID is then replaced with the one the engine returns. For a new
                            ' credit this turns -1 into the stored ID and so changes Key.
                            thisResult.SetResponse(ResponseStatus.Success, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

                            '==========================================================================================
                            '' Set the ID property to the ID provided by the datastore.
                            '==========================================================================================
                            _transactionCreditId = tmpResult.GetInteger

                            '==========================================================================================
                            '' If saving the Transaction Credit in the datastore failed, then:
                            '' Log the status and return a TransactionSaveError for the clientID.
                            '==========================================================================================
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Transaction Credit Id {0} for Account Id {1}.", _transactionCreditId, _accountId))
                            thisResult.SetResponse(ResponseStatus.Failure, 11, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                            thisResult.AppendChild(tmpResult)
                        End If

                    Catch ex As Exception

                        '==========================================================================================
                        '' If any exception occurred, then:
                        '' Log an error with the relevant information.
                        '' Return a generic error response for the clientID.
                        '==========================================================================================
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Transaction Credit.", ex.Message))
                        ' Exceptions use the Generic set: the message goes to the log and the
                        ' stack trace to AdvancedErrors.
                        thisResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Transaction Credit: {0}.", ex.StackTrace)

                    End Try

                Else

                    '==========================================================================================
                    '' The Transaction Credit exists and has not been changed, therefore no save is needed.
                    '==========================================================================================
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Transation Credit Id {0}. A save is not required.", _transactionCreditId))
                    ' An unchanged, saved credit still counts as Success, so callers such as
                    ' Cancel treat a no-op save as saved.
                    thisResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")

                End If

            Else

                '==========================================================================================
                '' An account with insufficient permissions has attempted to save a Transaction Credit.
                '' Therefore an error is logged and a security error returned to the calling object.
                '==========================================================================================
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save transaction Credit.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId()))
                thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        '==========================================================================================
        '' Return the relevant result object back to the calling process.
        '==========================================================================================
        Return thisResult

    End Function

    '==========================================================================================
    '' <summary>
    '' The Delete function is responsible for removing a Transaction Credit from the datastore.
    '' </summary>
    ''
    '' <returns>A Result containing the status of the Delete action.</returns>
    ''
    '' <remarks>
    '' The values of the Result response are updated appropriately once this function has
    '' executed. The following Result values can be returned:
    ''
    '' - TransactionCreditDeleteSuccess on successful execution.
    '' - TransactionCreditDeleteError if the datastore could not delete the Transaction Credit.
    '' - SecurityError value if the current account does not have permission to perform this action (this is set by the Security Manager).
    '' </remarks>
    '==========================================================================================
    Public Overrides Function Delete() As Result
        ' Deletion needs DeleteTransactionCredit, a different permission from the
        ' UpdateTransactionCredit used everywhere else in this class.
        Dim thisResult As Result = Nothing
        Dim tmpResult As Result = Nothing

        '==========================================================================================
        '' Output a log entry so the calling operation can be traced.
        '==========================================================================================
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Transaction Credit Id: {0} .", _transactionCreditId))

        '==========================================================================================
        '' Initially pass the request to the parent object and check for a result of Success.
        '==========================================================================================
        thisResult = MyBase.Delete()

        '==========================================================================================
        '' If the Delete function succeeds at the base level, then perform the next step.
        '==========================================================================================
        If thisResult.Status = ResponseStatus.Success Then

            '==========================================================================================
            '' Ensure the current account has permissions to Delete.
            '==========================================================================================
            If PermissionEngine.GetInstance.CheckPermission("DeleteTransactionCredit") Then

                Try

                    '==========================================================================================
                    '' Call the TransactionCreditEngine Delete function to update the datastore.
                    '==========================================================================================
                    tmpResult = TransactionCreditEngine.Delete(Me)

                    '==========================================================================================
                    '' If Delete process succeeds, then:
                    '' Create a result instance and set to TransactionCreditDeleteSuccess.
                    '==========================================================================================
                    If tmpResult.Status = ResponseStatus.Success Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Transaction Credit Id: {0}.", _transactionCreditId))
                        thisResult.SetResponse(ResponseStatus.Success, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                        ' IsDeleted is set only after the engine reports success. Failures and
                        ' exceptions leave it unchanged.
                        IsDeleted = True

                        '==========================================================================================
                        '' If the process of deleting the Transaction Credit in the datastore fails then:
                        '' Log the status and return a TransactionDeleteError for the clientID.
                        '==========================================================================================
                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Transaction Credit Id: {0}.", _transactionCreditId))
                        thisResult.SetResponse(ResponseStatus.Failure, 12, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                        thisResult.AppendChild(tmpResult)

                    End If

                Catch ex As Exception

                    '==========================================================================================
                    '' If any exception occurred, then:
                    '' Log an error with the relevant information.
                    '' Return a generic error response for the clientID.
                    '==========================================================================================
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Transaction Credit.", ex.Message))
                    thisResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    thisResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Transaction Credit: {0}.", ex.StackTrace)

                End Try

            Else

                '==========================================================================================
                '' An account with insufficient permissions has attempted to delete a Transaction Credit.
                '' Therefore an error is logged and a security error returned to the calling object.
                '==========================================================================================
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Transaction Credit.", CType(CType(Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId()))
                thisResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        '==========================================================================================
        '' Send the result object back to the calling process.
        '==========================================================================================
        Return thisResult

    End Function

#End Region

End Class
End Namespace
