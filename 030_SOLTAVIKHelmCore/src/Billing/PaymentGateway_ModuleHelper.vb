Imports System.Reflection
Imports SOLTAVIK.Helm.Response

Namespace Billing
    ''' <summary>
    ''' Holds the shared entry point that handles a payment gateway callback for a form-based
    ''' transaction.
    ''' </summary>
    Public Class Billing_ProcessCallback

        ''' <summary>
        ''' Loads the account's gateway setup by GatewayId and then the base gateway. If a DLL is
        ''' required, it loads it and asks the plugin to verify the callback. It then reads the
        ''' transaction id from the posted fields and loads that transaction. If the success field
        ''' matches, it credits the account, removes the transaction's links, deletes it and sends
        ''' the queued notifications. Otherwise it stores the gateway's reference on the
        ''' transaction. res holds the outcome of the last step reached.
        ''' </summary>
        Shared Function CheckStatus(GatewayId As Integer, NameValuePairs As Hashtable, RequestForm As String) As SOLTAVIK.Helm.Response.Result
            Dim res As New SOLTAVIK.Helm.Response.Result
            Dim AccountFormBasedPaymentGateway As AccountFormBasedPaymentGateway = Nothing
            Dim FormBasedPaymentGateway As FormBasedPaymentGateway = Nothing
            Dim dsFormPropName As AccountFormBasedPaymentGatewayPropertyCollection = Nothing
            Dim TransactionId As Integer
            Dim transactionData As FormBasedPaymentGatewayTransaction = Nothing
            Dim _message As String = ""
            Dim credit As TransactionCredit = Nothing
            Dim cAcc As Account = Nothing
            Dim htParams As New Hashtable
            Dim cAlertCollection As New AlertCollection
            Dim cMessageCollection As New AccountMessageCollection
            ' A failure here skips everything else and is returned unchanged.
            res = AccountFormBasedPaymentGatewayEngine.GetInstance.GetAccountFormBasedPaymentGateway(GatewayId, AccountFormBasedPaymentGateway)

            If res.Status = ResponseStatus.Success Then

                ' get base payment gateway details
                res = FormBasedPaymentGatewayEngine.GetInstance.GetFormBasedPaymentGateway(AccountFormBasedPaymentGateway.FormBasedPaymentGatewayId, FormBasedPaymentGateway)

                If res.Status = ResponseStatus.Success Then
                    'Load DLL
                    If FormBasedPaymentGateway.DllRequired = True Then
                        ' The file is checked for existence first, so a missing DLL gives a clear
                        ' error instead of an exception from LoadFrom.
                        If FormBasedPaymentGateway.DllExists = True Then
                            Dim oAsm As Assembly = Assembly.LoadFrom(FormBasedPaymentGateway.DllPath)
                            Dim aCls() As Type = oAsm.GetTypes

                            Dim PayProcType As Type = Nothing

                            ' The first type found that derives from PaymentGatewayBase is used.
                            ' IsSubclassOf is false for PaymentGatewayBase itself, so only a
                            ' derived class qualifies.
                            For Each aCls1 As Type In aCls
                                If aCls1.IsSubclassOf(GetType(SOLTAVIK.Helm.GatewayBase.PaymentGatewayBase)) = True Then
                                    PayProcType = aCls1
                                    Exit For
                                End If
                            Next
                            If Not PayProcType Is Nothing Then
                                Dim oPayProc As SOLTAVIK.Helm.GatewayBase.PaymentGatewayBase
                                Try
                                    ' Activator.CreateInstance needs a public parameterless
                                    ' constructor. Any exception from creating the plugin,
                                    ' building the parameters or verifying the callback becomes
                                    ' code 3 BillingSettingError.
                                    oPayProc = Activator.CreateInstance(PayProcType)
                                    dsFormPropName = AccountFormBasedPaymentGateway.GatewayProperties
                                    ' setup parameters
                                    For Each cUStruct As AccountFormBasedPaymentGatewayProperty In dsFormPropName
                                        ' Hashtable.Add throws on a duplicate property name, and
                                        ' that exception lands in the Catch below.
                                        htParams.Add(cUStruct.PropertyName, cUStruct.Value)
                                    Next
                                    Dim _url As String
                                    ' TestMode decides whether the plugin verifies the callback
                                    ' against the test URL or the live URL.
                                    If AccountFormBasedPaymentGateway.TestMode = True Then
                                        _url = FormBasedPaymentGateway.GatewayTestURL
                                    Else
                                        _url = FormBasedPaymentGateway.GatewayURL
                                    End If
                                    ' If verification fails, res becomes an error with the
                                    ' plugin's message, and the Success check below stops all
                                    ' further processing.
                                    If oPayProc.VerifyCallbackParameters(_url, htParams, NameValuePairs, RequestForm, _message) = False Then
                                        res.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Failed post-processing callback request dll={0} Message={1}", FormBasedPaymentGateway.DllPath, _message))
                                    End If
                                Catch ex As System.Exception
                                    res.SetResponse(ResponseStatus.Error, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Failed loading additional processing dll {0} - {1}", FormBasedPaymentGateway.DllPath, ex.Message))
                                End Try
                            Else
                                res.SetResponse(ResponseStatus.Error, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Failed loading additional processing dll {0} - no payment gateway type found", FormBasedPaymentGateway.DllPath))
                            End If
                        Else
                            res.SetResponse(ResponseStatus.Error, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Failed loading additional processing dll {0} - file not found", FormBasedPaymentGateway.DllPath))
                        End If
                    End If
                    ' extract the reference to the transaction id
                    If res.Status = ResponseStatus.Success Then
                        ' Keys are looked up in upper case, so the caller must supply upper-case
                        ' keys in NameValuePairs. For example, a field named "txn" is looked up as
                        ' "TXN". If the key is absent, the value is Nothing and the method returns
                        ' Success without doing anything more.
                        Dim paymentgatewaystatus As String = CStr(NameValuePairs.Item(FormBasedPaymentGateway.TransactionCodeField.ToUpper))
                        If Not paymentgatewaystatus Is Nothing Then
                            ' Only the first comma-separated part is the transaction id. For the
                            ' value "1234,abc", the id is 1234, and the whole string "1234,abc" is
                            ' later passed to AddCredit.
                            Dim aStatus() As String = paymentgatewaystatus.Split(","c)

                            If Integer.TryParse(aStatus(0), TransactionId) = True Then
                                res = FormBasedPaymentGatewayTransactionEngine.GetInstance.GetFormBasedPaymentGatewayTransaction(TransactionId, transactionData)
                                ' If the engine succeeds but finds no transaction, nothing further
                                ' happens and res stays Success.
                                If res.Status = ResponseStatus.Success AndAlso Not transactionData Is Nothing Then

                                    ' Money gets allocated per the setting in the gateway.

                                    Dim PaymentGatewayReference As String = CStr(NameValuePairs.Item(FormBasedPaymentGateway.SuccessField.ToUpper))

                                    ' Only the received value is upper-cased, so SuccessValue must
                                    ' be stored in upper case. With SuccessValue "OK", both "ok"
                                    ' and "OK" match. With "Ok", nothing can ever match.
                                    If PaymentGatewayReference IsNot Nothing AndAlso PaymentGatewayReference.Length > 0 And PaymentGatewayReference.ToUpper = FormBasedPaymentGateway.SuccessValue Then
                                        res = AccountEngine.GetInstance.GetAccount(transactionData.AccountId, cAcc)
                                        If res.Status = ResponseStatus.Success Then

                                            Try
                                                ' OverridePermissionChecks is switched on only when
                                                ' the control server is not synchronising. The
                                                ' Finally resets it under the same condition, so the
                                                ' flag is cleared even after an exception.
                                                If CoreEngine.GetInstance.IsControlServerSynchronising = False Then
                                                    CoreEngine.GetInstance.OverridePermissionChecks = True
                                                End If
                                                ' Alerts and messages are only collected here. They
                                                ' are sent and saved at the end, and only if
                                                ' deleting the transaction succeeds.
                                                res = ActionNotificationTemplate.QueueNotifications("FormBasedPaymentSuccess", transactionData, cAcc.Parent, cAcc, cAlertCollection, cMessageCollection)

                                                ' Reading Orders and Invoices here triggers their
                                                ' lazy load. This passes the transaction's linked
                                                ' orders and invoices to AddCredit together with the
                                                ' amount and the gateway name.
                                                res = cAcc.Billing.AddCredit(paymentgatewaystatus, Enumerators.CreditTypeEnum.SpecialDeal, transactionData.Amount, "", False, "", FormBasedPaymentGateway.Name, Enumerators.TransactionCreditPaymentSourceType.BillingGateway, _
                                                   Structures.VoidValue.VoidInteger, transactionData.Orders, transactionData.Invoices)
                                                If res.Status = ResponseStatus.Success Then
                                                    ' Remove invoices
                                                    For Each cinv As Invoice In transactionData.Invoices
                                                        Dim r As Response.Result = transactionData.RemoveInvoice(cinv)
                                                        If r.Status = Response.ResponseStatus.Error Then
                                                            res.AppendChild(r)
                                                        End If
                                                    Next
                                                    For Each cordr As Order In transactionData.Orders
                                                        Dim r As Response.Result = transactionData.RemoveOrder(cordr)
                                                        If r.Status = Response.ResponseStatus.Error Then
                                                            res.AppendChild(r)
                                                        End If
                                                    Next
                                                    ' remove self
                                                    res = transactionData.Delete
                                                    If res.Status = ResponseStatus.Success Then
                                                        ' The results of sending the alerts and saving the
                                                        ' messages are attached as children, so a
                                                        ' notification failure does not turn a completed
                                                        ' payment into an error.
                                                        res.AppendChild(cAlertCollection.Send)
                                                        res.AppendChild(cMessageCollection.Save)
                                                    End If
                                                End If
                                            Catch ex As System.Exception
                                                ' Any exception during notification, crediting or
                                                ' cleanup is reported with the amount and the
                                                ' account name.
                                                res.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Failed crediting account amount={0} for Account={1}", transactionData.Amount, cAcc.Name))
                                            Finally
                                                If CoreEngine.GetInstance.IsControlServerSynchronising = False Then
                                                    CoreEngine.GetInstance.OverridePermissionChecks = False
                                                End If
                                            End Try
                                        End If
                                    Else
                                        ' When the gateway does not report success, the
                                        ' transaction is kept and its description is replaced by
                                        ' the value the gateway sent back. Because the setter
                                        ' flags dirtiness only on a change, Save writes only if
                                        ' that value differs. The result of Save is not checked.
                                        res.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Payment Gateway ={0} has been unable to accept payment={1} for Gateway Id={2}", GatewayId, transactionData.TransactionDescription, transactionData.Amount))
                                        transactionData.TransactionDescription = PaymentGatewayReference
                                        transactionData.Save()
                                    End If
                                End If
                            Else
                                res.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Payment Gateway Id ={0} has not returned a valid transaction id", GatewayId))
                            End If
                        End If
                    End If
                End If

            End If
            Return res
        End Function
    End Class

    ''' <summary>
    ''' An attribute class with no members of its own, visible only inside this assembly.
    ''' </summary>
    Friend Class HelmPublicPropertyAttribute
        Inherits System.Attribute

    End Class

End Namespace
