Namespace Billing

    ''' <summary>
    ''' This class represents the link between a Form Based payment gateway and an order.
    ''' </summary>
    Public Class FormBasedPaymentGatewayTransaction
        Inherits HelmDataObject

        ''' <summary>
        ''' Passed as the class argument to every log call in this class, so that log entries can be
        ''' filtered by class.
        ''' </summary>
        Private Const CLASS_NAME As String = "FormBasedPaymentGatewayTransaction"

        ' The transaction id.
        Private _transactionId As Integer

        ' The account form payment gateway used for the transaction.
        Private _accountFormBasedPaymentGatewayId As Integer
        ''' <summary>
        ''' The account that CheckStatus loads through AccountEngine.GetAccount and credits when the
        ''' gateway reports success.
        ''' </summary>
        Private _accountId As Integer

        ' The amount.
        Private _amount As Decimal

        ' The transaction reference. A unique identifier sent by the gateway.
        Private _transactionDescription As String

        ' Whether money is automatically allocated to a customer account. This determines if an order and/or an invoice should be provided.
        Private _autoAllocateMoney As Boolean

        ''' <summary>
        ''' Lazy caches that stay Nothing until Orders or Invoices is first read. After that, the
        ''' same collection instance is handed out on every read.
        ''' </summary>
        Private _orders As OrderCollection = Nothing
        Private _invoices As InvoiceCollection = Nothing

        ''' <summary>
        ''' Stores the given values as they are. It does not set IsDirty, so a freshly loaded
        ''' transaction counts as unchanged until a setter that flags dirtiness is used.
        ''' </summary>
        Sub New(ByVal TransactionId As Integer, ByVal AccountFormBasedPaymentGatewayId As Integer, ByVal AccountId As Integer, ByVal Amount As Decimal, ByVal TransactionDescription As String, ByVal AutoAllocateMoney As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

            ' The base constructor takes care of the creation and last modified date.
            MyBase.New(CreationDate, LastModifiedDate)
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
            Me._transactionId = TransactionId
            Me._accountFormBasedPaymentGatewayId = AccountFormBasedPaymentGatewayId
            Me._accountId = AccountId
            Me._amount = Amount
            Me._transactionDescription = TransactionDescription
            Me._autoAllocateMoney = AutoAllocateMoney
            ' IsNew is true only for the id -1. For example, New(-1, …) gives IsNew = True, so the
            ' first Save goes to the engine even if nothing was changed. New(42, …) gives IsNew =
            ' False.
            Me.IsNew = (Me._transactionId = -1)
        End Sub

        ''' <summary>
        ''' Friend, so it is visible only inside this assembly. The first read creates the
        ''' collection and has the engine fill it with the orders linked to _transactionId. Later
        ''' reads call Clean on the cached instance instead of querying the engine again.
        ''' </summary>
        Friend ReadOnly Property Orders As OrderCollection
            Get
                If _orders Is Nothing Then
                    _orders = New OrderCollection
                    ' Uses the id held at the time of the first read. If the id changes
                    ' afterwards, for example when Save assigns it, the cached collection is not
                    ' reloaded.
                    FormBasedPaymentGatewayTransactionEngine.GetInstance.GetOrders(Me._transactionId, _orders)
                Else
                    _orders.Clean()
                End If
                Return _orders
            End Get
        End Property
        ''' <summary>
        ''' Follows the same lazy pattern as Orders: the engine loads the invoices linked to
        ''' _transactionId on the first read, and later reads call Clean on the cached collection.
        ''' </summary>
        Friend ReadOnly Property Invoices As InvoiceCollection
            Get
                If _invoices Is Nothing Then
                    _invoices = New InvoiceCollection
                    FormBasedPaymentGatewayTransactionEngine.GetInstance.GetInvoices(Me._transactionId, _invoices)
                Else
                    _invoices.Clean()
                End If
                Return _invoices
            End Get
        End Property

        ''' <summary>
        ''' The setter writes the id without setting IsDirty. Key follows the new value at once, but
        ''' the cached Orders and Invoices do not.
        ''' </summary>
        Public Property TransactionId As Integer
            Get
                Return Me._transactionId
            End Get
            Set(ByVal value As Integer)
                Me._transactionId = value
            End Set
        End Property


        ''' <summary>
        ''' Like TransactionId, AccountId and Amount, this setter does not set IsDirty. Changing
        ''' only these fields on a stored transaction makes Save take its no-change branch.
        ''' </summary>
        Public Property AccountFormBasedPaymentGatewayId As Integer
            Get
                Return Me._accountFormBasedPaymentGatewayId
            End Get
            Set(ByVal value As Integer)
                Me._accountFormBasedPaymentGatewayId = value
            End Set
        End Property
        Public Property AccountId As Integer
            Get
                Return Me._accountId
            End Get
            Set(ByVal value As Integer)
                Me._accountId = value
            End Set
        End Property

        ''' <summary>
        ''' Passed to AddCredit by CheckStatus as the sum credited to the account.
        ''' </summary>
        Public Property Amount As Decimal
            Get
                Return Me._amount
            End Get
            Set(ByVal value As Decimal)
                Me._amount = value
            End Set
        End Property

        ''' <summary>
        ''' Key is the id as text, so every unsaved transaction has the key "-1" until Save assigns
        ''' a real id.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return Me._transactionId.ToString
            End Get
        End Property

        Public Property TransactionDescription() As String
            Get
                Return Me._transactionDescription
            End Get
            Set(ByVal value As String)
                ' Marks the object dirty only when the value really differs. VB string comparison
                ' treats Nothing and "" as equal, so setting "" on a Nothing description leaves
                ' IsDirty unchanged.
                If value <> Me._transactionDescription Then
                    Me._transactionDescription = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only, so the value passed to the constructor cannot be changed afterwards.
        ''' </summary>
        Public ReadOnly Property AutoAllocateMoney() As Boolean
            Get
                Return Me._autoAllocateMoney
            End Get
        End Property

        ''' <summary>
        ''' Writes the transaction through the engine only when it is new or dirty. On success it
        ''' adopts the id the engine returns. On an engine failure it wraps the engine's result as a
        ''' child. On an exception it reports a Generic error with the stack trace. When nothing
        ''' changed it returns Success with code 3, without calling the engine.
        ''' </summary>
        Public Overrides Function Save() As Helm.Response.Result
            Dim res As New Response.Result
            Dim res1 As Response.Result = Nothing
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the FormBasedPaymentGatewayTransaction '{0}''.", Me._transactionId))

            If Me.IsDirty = True OrElse Me.IsNew = True Then
                Try
                    ' The timestamp is set before the engine call, so the stored record carries
                    ' the time of this save.
                    Me.LastModifiedDateUTC = DateTime.UtcNow
                    res1 = FormBasedPaymentGatewayTransactionEngine.GetInstance.Save(Me)
                    If res1.Status = Response.ResponseStatus.Success Then

                        ' For a new object this replaces -1 with the id the engine assigned, which
                        ' later link calls and Key then use. IsNew and IsDirty are not reset here.
                        Me._transactionId = res1.GetInteger

                        Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved FormBasedPaymentGatewayTransaction '{0}'.", Me.TransactionId))
                        res.SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess", String.Format("TransactionId={0}", Me.TransactionId))
                    Else
                        Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save FormBasedPaymentGatewayTransaction '{0}'.", Me.TransactionId))
                        res.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", String.Format("TransactionId={0}", Me.TransactionId))
                        ' The engine's own result is kept as a child, so the caller sees both the
                        ' outer error and its cause.
                        res.AppendChild(res1)
                    End If

                Catch ex As Exception
                    Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the FormBasedPaymentGatewayTransaction.", ex.Message))
                    res.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    ' The exception message goes only to the log. The caller gets the stack trace
                    ' in AdvancedErrors.
                    res.AdvancedErrors = String.Format("The following exception occurred while attempting to save the FormBasedPaymentGatewayTransaction: {0}.", ex.StackTrace)
                End Try

            Else
                Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for FormBasedPaymentGatewayTransaction '{0}'. A save is not required.", Me.TransactionId))
                ' Code 3 lets callers tell a skipped save apart from a real save, which returns
                ' code 1.
                res.SetResponse(Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            End If

            Return res
        End Function

        ''' <summary>
        ''' Calls the engine without checking IsNew or IsDirty. It builds its result the same way
        ''' Save does: code 1 for both success and engine error, and a Generic error with the stack
        ''' trace on an exception.
        ''' </summary>
        Public Overrides Function Delete() As Helm.Response.Result
            Dim res As New Response.Result()
            Dim res1 As Response.Result = Nothing
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the FormBasedPaymentGatewayTransaction for TransactionId '{0}'.", Me.TransactionId))

            Try
                res1 = FormBasedPaymentGatewayTransactionEngine.GetInstance.Delete(Me)
                If res1.Status = Response.ResponseStatus.Success Then
                    Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted FormBasedPaymentGatewayTransaction '{0}'.", Me.TransactionId))
                    res.SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess", String.Format("TransactionId={0}", Me.TransactionId))
                Else
                    Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete FormBasedPaymentGatewayTransaction '{0}'.", Me.TransactionId))
                    res.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", String.Format("TransactionId={0}", Me.TransactionId))
                    res.AppendChild(res1)
                End If
            Catch ex As Exception
                Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the FormBasedPaymentGatewayTransaction.", ex.Message))
                res.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the FormBasedPaymentGatewayTransaction: {0}.", ex.StackTrace)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Has the engine store a link between this transaction and the given order. The cached
        ''' Orders collection is not updated. Success is code 1, and failure is code 4, with the
        ''' engine result attached as a child or the stack trace in AdvancedErrors.
        ''' </summary>
        Public Function AddOrder(ByRef OrderRef As Order) As Helm.Response.Result
            Dim res As New Response.Result
            Dim res1 As New Response.Result
            ' OrderRef.OrderId is read before the Try, so a Nothing OrderRef raises an exception
            ' to the caller instead of producing an error result.
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddOrder", String.Format("Attempting to associate Order Id {0} with Transaction Id {1}.", OrderRef.OrderId, Me._transactionId))

            Try
                res1 = FormBasedPaymentGatewayTransactionEngine.GetInstance.CreateFormBasedGatewayTransactionOrder(Me, OrderRef)
                If res1.Status = Response.ResponseStatus.Success Then
                    res.SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
                Else
                    res.SetResponse(Response.ResponseStatus.Error, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                    res.AppendChild(res1)
                End If
            Catch ex As Exception
                Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddOrder", String.Format("The exception {0} occurred while attempting to save the Form Based Gateway Transaction Order.", ex.Message))
                ' The exception path reports the key BillingFormBasedPaymentGatewayPropertyError,
                ' while the engine-failure path uses BillingFormBasedPaymentGatewayError. Both use
                ' code 4.
                res.SetResponse(Response.ResponseStatus.Error, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertyError")
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Form Based Gateway Transaction Order: {0}.", ex.StackTrace)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Same pattern as AddOrder, but for invoices: the engine stores the link, the cached
        ''' Invoices collection is left alone, success is code 1 and failure is code 5.
        ''' </summary>
        Public Function AddInvoice(ByRef InvoiceRef As Invoice) As Helm.Response.Result

            Dim res As New Response.Result
            Dim res1 As Response.Result = New Response.Result
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddInvoice", String.Format("Attempting to associate Invoice Id {0} with Transaction Id {1}.", InvoiceRef.InvoiceId, Me._transactionId))

            Try
                res1 = FormBasedPaymentGatewayTransactionEngine.GetInstance.CreateFormBasedGatewayTransactionInvoice(Me, InvoiceRef)
                If res1.Status = Response.ResponseStatus.Success Then
                    res.SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
                Else
                    res.SetResponse(Response.ResponseStatus.Error, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                    res.AppendChild(res1)
                End If
            Catch ex As Exception
                Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "AddInvoice", String.Format("The exception {0} occurred while attempting to save the Form Based Gateway Transaction Invoice.", ex.Message))
                res.SetResponse(Response.ResponseStatus.Error, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Form Based Gateway Transaction Invoice: {0}.", ex.StackTrace)
            End Try

            Return res
        End Function


        ''' <summary>
        ''' Has the engine delete the link between this transaction and the order. Success is code 2
        ''' and failure is code 6, so callers can tell this operation apart from AddOrder.
        ''' </summary>
        Public Function RemoveOrder(ByRef OrderRef As Order) As Helm.Response.Result
            Dim res As New Response.Result
            Dim res1 As New Response.Result
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveOrder", String.Format("Attempting to disassociate Order Id {0} with Transaction Id {1}.", OrderRef.OrderId, Me._transactionId))

            Try
                res1 = FormBasedPaymentGatewayTransactionEngine.GetInstance.DeleteFormBasedGatewayTransactionOrder(Me, OrderRef)
                If res1.Status = Response.ResponseStatus.Success Then
                    res.SetResponse(Response.ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
                Else
                    res.SetResponse(Response.ResponseStatus.Error, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                    res.AppendChild(res1)
                End If
            Catch ex As Exception
                Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveOrder", String.Format("The exception {0} occurred while attempting to delete the Form Based Gateway Transaction Order.", ex.Message))
                res.SetResponse(Response.ResponseStatus.Error, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Form Based Gateway Transaction Order: {0}.", ex.StackTrace)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Has the engine delete the link to the invoice. Success is code 3 and failure is code 7.
        ''' The cached Invoices collection still holds the invoice afterwards.
        ''' </summary>
        Public Function RemoveInvoice(ByRef InvoiceRef As Invoice) As Helm.Response.Result
            Dim res As New Response.Result
            Dim res1 As New Response.Result
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveInvoice", String.Format("Attempting to disassociate Invoice Id {0} with Form Based Gateway Transaction Id {1}.", InvoiceRef.InvoiceId, Me._transactionId))

            Try
                res1 = FormBasedPaymentGatewayTransactionEngine.GetInstance.DeleteFormBasedGatewayTransactionInvoice(Me, InvoiceRef)
                If res1.Status = Response.ResponseStatus.Success Then
                    res.SetResponse(Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
                Else
                    res.SetResponse(Response.ResponseStatus.Error, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                    res.AppendChild(res1)
                End If
            Catch ex As Exception
                Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "RemoveInvoice", String.Format("The exception {0} occurred while attempting to delete the Form Based Gateway Transaction Invoice.", ex.Message))
                res.SetResponse(Response.ResponseStatus.Error, 7, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
                res.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Form Based Gateway Transaction Invoice: {0}.", ex.StackTrace)
            End Try

            Return res
        End Function

    End Class

    ''' <summary>
    ''' A typed list of transactions built on HelmObjectList. It adds only a constructor that logs
    ''' and a typed indexer.
    ''' </summary>
    Public Class FormBasedPaymentGatewayTransactionCollection
        Inherits SOLTAVIK.Base.HelmObjectList(Of FormBasedPaymentGatewayTransaction)
        Private Const CLASS_NAME As String = "FormBasedPaymentGatewayTransactionCollection"

        Sub New()
            Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        End Sub
        ''' <summary>
        ''' Shadows the base indexer so that callers get a FormBasedPaymentGatewayTransaction by
        ''' position without a cast.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As FormBasedPaymentGatewayTransaction
            Get
                Return MyBase.Item(Index)
            End Get
        End Property

    End Class
End Namespace
