' Represents one debit line on an invoice: its amounts, promotion details and status, and it
' stores itself through TransactionDebitEngine. Amount getters round to the decimal places of the
' owning currency, which they reach by lazily loading the parent invoice through InvoiceEngine and
' walking its account chain, so reading any amount can trigger an invoice lookup. Setters flag
' IsDirty only when the value really changes, and Save writes to the engine only when the object
' is dirty or new, and only after the base class Save succeeds. Complete builds on Save, and
' Delete also removes the parent invoice once it has no debits left.
#Region " Imports "

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Namespace Billing
    ''' <summary>
    ''' Takes IsNew, IsDirty, IsDeleted, LastModifiedDateUTC and the base Save and Delete from
    ''' HelmDataObject; the overrides here call the base member first and only continue when it
    ''' reports success.
    ''' </summary>
    Public Class TransactionDebit
        Inherits HelmDataObject

#Region " Private Constants "

        Private Const ClassName As String = "TransactionDebit"

#End Region

#Region " Private Properties "
        ''' <summary>
        ''' Database id of the debit; -1 marks an object not yet stored, and a successful Save
        ''' replaces it with the id the engine returns.
        ''' </summary>
        Private _debitId As Integer
        Private _invoiceId As Integer
        Private _description As String
        ''' <summary>
        ''' Has no setter; among the members shown, only Complete changes it, moving it to Complete.
        ''' </summary>
        Private _status As Enumerators.TransactionDebitStatusEnum
        ''' <summary>
        ''' Money amounts and percentages are kept unrounded here; rounding to currency precision
        ''' happens in each getter, while the setters compare and store the raw value.
        ''' </summary>
        Private _netAmount As Decimal
        Private _taxAmount As Decimal
        Private _promotionAmount As Decimal
        Private _grossAmount As Decimal
        Private _taxPercentage As Decimal
        Private _promotionPercentage As Decimal
        ''' <summary>
        ''' HasPromotionCode compares this against a fixed marker string that stands for no
        ''' promotion.
        ''' </summary>
        Private _promotionCode As String
        Private _accountId As Integer
        Private _promotion As Core.Billing.Promotion = Nothing
        Private _quantity As Integer
        ''' <summary>
        ''' Cache behind ParentInvoice, filled lazily from InvoiceEngine on first access or set
        ''' directly by SetParent.
        ''' </summary>
        Private _invoice As Core.Billing.Invoice = Nothing
        Private _costId As Integer

#End Region

#Region " Constructor, Initialisation & Destruction "

        ''' <summary>
        ''' Friend, so only code in this assembly can create debits; the creation and last-modified
        ''' dates go to the base class, and IsNew is derived from whether DebitId is -1.
        ''' </summary>
        Friend Sub New(ByVal DebitId As Integer, _
                      ByVal InvoiceId As Integer, _
                      ByVal Description As String, _
                      ByVal Status As Enumerators.TransactionDebitStatusEnum, _
                      ByVal NetAmount As Decimal, _
                      ByVal TaxAmount As Decimal, _
                      ByVal PromotionAmount As Decimal, _
                      ByVal GrossAmount As Decimal, _
                      ByVal TaxPercentage As Decimal, _
                      ByVal PromotionPercentage As Decimal, _
                      ByVal PromotionCode As String, _
                      ByVal AccountId As Integer, _
                      ByVal Quantity As Integer, _
                      ByVal CostId As Integer, _
                      ByVal CreationDate As DateTime, _
                      ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
                      "Creating a new object instance.")
            _debitId = DebitId
            _invoiceId = InvoiceId
            _description = Description
            _status = Status
            _netAmount = NetAmount
            _taxAmount = TaxAmount
            _promotionAmount = PromotionAmount
            _grossAmount = GrossAmount
            _taxPercentage = TaxPercentage
            _promotionPercentage = PromotionPercentage
            _promotionCode = PromotionCode
            _accountId = AccountId
            _quantity = Quantity
            _costId = CostId
            ' Signify that this is a new entry if necessary
            Me.IsNew = (_debitId = -1)
        End Sub

#End Region

#Region " Public Properties "

        ReadOnly Property DebitId() As Integer
            Get
                Return _debitId
            End Get
        End Property

        ReadOnly Property InvoiceId() As Integer
            Get
                Return _invoiceId
            End Get
        End Property

        Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                ' String.Compare treats two Nothing values as equal and Nothing as less than any
                ' string, and the comparison is case-sensitive, so changing "abc" to "ABC" or
                ' Nothing to text marks the object dirty, while an identical string leaves it
                ' clean.
                If String.Compare(_description, value) <> 0 Then
                    _description = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only for callers; call Complete to change it so the new status is also saved.
        ''' </summary>
        ReadOnly Property Status() As Enumerators.TransactionDebitStatusEnum
            Get
                Return _status
            End Get
        End Property

        ReadOnly Property NetAmount() As Decimal
            Get
                ' Rounds on every read to the currency's decimal places with midpoints away from
                ' zero: with 2 places, 10.125 reads as 10.13 and -10.125 as -10.13, where banker's
                ' rounding would give 10.12.
                Return Decimal.Round(_netAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ReadOnly Property TaxAmount() As Decimal
            Get
                Return Decimal.Round(_taxAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Property PromotionAmount() As Decimal
            Get
                Return Decimal.Round(_promotionAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal value As Decimal)
                ' Compares against the unrounded field, so with 2 places a stored 5.001 set to
                ' 5.00 marks the object dirty even though the getter shows 5.00 both times.
                If value <> _promotionAmount Then
                    _promotionAmount = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Property GrossAmount() As Decimal
            Get
                Return Decimal.Round(_grossAmount, Precision, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal value As Decimal)
                If value <> _grossAmount Then
                    _grossAmount = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Property TaxPercentage() As Decimal
            Get
                ' Percentages are rounded with the same currency precision as money amounts, so
                ' with 2 decimal places a stored 17.555 reads as 17.56.
                Return Decimal.Round(_taxPercentage, Precision, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal value As Decimal)
                If value <> _taxPercentage Then
                    _taxPercentage = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Property PromotionPercentage() As Decimal
            Get
                Return Decimal.Round(_promotionPercentage, Precision, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal value As Decimal)
                If value <> _promotionPercentage Then
                    _promotionPercentage = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Property PromotionCode() As String
            Get
                Return _promotionCode
            End Get
            Set(ByVal value As String)
                ' Unlike the other setters, this assigns unconditionally and leaves IsDirty alone,
                ' so if only the code changes on an existing debit, Save returns NoChanges and
                ' does not call the engine.
                _promotionCode = value
            End Set
        End Property

        ''' <summary>
        ''' Friend and read-only: the account id is fixed by the constructor.
        ''' </summary>
        Friend ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property

        Property Quantity() As Integer
            Get
                Return _quantity
            End Get
            Set(ByVal value As Integer)
                ' Quantity multiplies the rounded unit amounts in the total properties below.
                If value <> _quantity Then
                    _quantity = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        Friend ReadOnly Property ParentInvoice() As Core.Billing.Invoice
            Get
                ' Loads the invoice once and then reuses it; if the engine leaves _invoice as
                ' Nothing, every later access queries again, and chained members such as Precision
                ' would raise a NullReferenceException.
                If _invoice Is Nothing Then
                    With InvoiceEngine.GetInstance
                        .GetInvoice(_invoiceId, _invoice)
                    End With
                End If
                Return _invoice
            End Get
        End Property

        Private ReadOnly Property Precision() As Integer
            Get
                ' Walks from the invoice to its account, that account's parent, its billing
                ' settings and currency; every rounded amount getter depends on this chain, so no
                ' amount can be read until the parent invoice resolves.
                Return ParentInvoice.ParentAccount.Parent.Billing.Currency.DecimalPlaces
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property Key() As String
            Get
                ' TransactionDebitCollection.Contains looks debits up by DebitId.ToString, which
                ' matches this key, so both must produce the same text.
                Return _debitId.ToString
            End Get
        End Property

        Property CostId() As Integer
            Get
                Return _costId
            End Get
            Set(ByVal value As Integer)
                ' Same change check as the other numeric setters: only a different id marks the
                ' object dirty.
                If _costId <> value Then
                    _costId = value
                    Me.IsDirty = True
                End If
            End Set
        End Property

#End Region

#Region " Public Read-Only Properties "

        ReadOnly Property FormattedPromotionValue() As String
            Get
                Dim Result As New Response.Result
                ' Returns an empty string when there is no promotion code or the code does not
                ' resolve to a promotion in the billing settings.
                If Me.HasPromotionCode Then
                    ' This is some stage should be done within a transaction
                    Dim Promotion = ParentInvoice.ParentAccount.Parent.Billing.Promotion(PromotionCode)
                    ' As promotions can have a value or a percentage worth we have to handle the values returned differently
                    If Promotion IsNot Nothing Then
                        ' A positive fixed MoneyWorth takes precedence; otherwise the value is
                        ' PercentageWorth percent of the rounded gross amount, so 15 percent of
                        ' 40.00 formats the amount 6.00, and a promotion whose two worths are both
                        ' zero formats 0.
                        If Promotion.MoneyWorth > 0 Then
                            Return ParentInvoice.ParentAccount.Billing.FormatCurrency(Promotion.MoneyWorth)
                        Else
                            Return ParentInvoice.ParentAccount.Billing.FormatCurrency((Promotion.PercentageWorth * GrossAmount) / 100)

                        End If
                    End If
                End If
                Return ""
            End Get
        End Property

        ReadOnly Property FormattedPromotionDescription() As String
            Get
                Dim Result As New Response.Result
                If Me.HasPromotionCode Then
                    ' The lookup and empty-string fallback match FormattedPromotionValue; the
                    ' result joins the promotion's own code and description as "code -
                    ' description".
                    Dim Promotion = ParentInvoice.ParentAccount.Parent.Billing.Promotion(PromotionCode)
                    If Promotion IsNot Nothing Then
                        ' This is neater as we do not need to worry about spacing and the other inconsistencies of the HMTL.
                        Return String.Format("{0} - {1}", Promotion.PromotionCode, Promotion.Description)
                    End If
                End If
                Return ""
            End Get
        End Property

        ReadOnly Property PromotionDescription() As String
            Get
                Dim Result As New Response.Result
                If Me.HasPromotionCode Then
                    ' Same lookup as the two formatted variants, returning only the promotion's
                    ' description.
                    Dim Promotion = ParentInvoice.ParentAccount.Parent.Billing.Promotion(PromotionCode)
                    If Promotion IsNot Nothing Then
                        Return Promotion.Description
                    End If
                End If
                Return ""
            End Get
        End Property

        ReadOnly Property HasPromotionCode() As Boolean
            Get
                ' Any value other than the marker string counts as a promotion code; the three
                ' promotion properties above rely on this to decide whether to look a promotion
                ' up.
                If PromotionCode <> "!$%NULL%$!" Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ReadOnly Property FormattedGrossAmount() As String
            Get
                ' Formats through the account's billing settings with the currency symbol option,
                ' applied to the amount already rounded by the GrossAmount getter.
                Return ParentInvoice.ParentAccount.Billing.FormatCurrency(GrossAmount, BillingSettingsEnum.ShowCurrencySymbol)
            End Get
        End Property

        ReadOnly Property FormattedTaxAmount() As String
            Get
                Return ParentInvoice.ParentAccount.Billing.FormatCurrency(TaxAmount, BillingSettingsEnum.ShowCurrencySymbol)
            End Get
        End Property

        ReadOnly Property FormattedNetAmount() As String
            Get
                Return ParentInvoice.ParentAccount.Billing.FormatCurrency(NetAmount, BillingSettingsEnum.ShowCurrencySymbol)
            End Get
        End Property

        ReadOnly Property FormattedNetTotalAmount() As String
            Get
                ' NetAmount is rounded before multiplying, so with 2 places a net of 3.333 and a
                ' quantity of 3 gives 3.33 times 3 = 9.99, not the 10.00 that rounding the full
                ' product would give.
                Return ParentInvoice.ParentAccount.Billing.FormatCurrency(NetAmount * Quantity, BillingSettingsEnum.ShowCurrencySymbol)
            End Get
        End Property
        ReadOnly Property FormattedGrossTotalAmount() As String
            Get
                ' Same order as the net total: the gross amount is rounded first and then
                ' multiplied by Quantity.
                Return ParentInvoice.ParentAccount.Billing.FormatCurrency(GrossAmount * Quantity, BillingSettingsEnum.ShowCurrencySymbol)
            End Get
        End Property

#End Region

#Region " Friend Methods "

        ''' <summary>
        ''' Repeated calls are harmless: a debit already Complete returns success without saving,
        ''' otherwise the status is set, the object is forced dirty and saved, and the save outcome
        ''' becomes Complete success or ClosureFailure.
        ''' </summary>
        Friend Overridable Function Complete() As Response.Result
            Dim Result As New Response.Result
            Dim SaveResult As Response.Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", _
                      String.Format("Attempting to perform actions for Transaction Debit Id {0}.", _
                      _debitId))
            ' First we need to see if we need to make anychanges as it may be in the correct state already
            If _status = Enumerators.TransactionDebitStatusEnum.Complete Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", _
                          String.Format("No action are required to be performed against Transaction Debit Id {0} as the Transaction is complete.", _
                          _debitId))
                Result.SetResponse( _
                        ResponseStatus.Success, _
                        BillingTransactionSuccessEnum.Complete, _
                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                        "BillingTransactionSuccess")

            Else
                ' The status is changed before saving and is not put back if the save fails, so
                ' the object in memory reads Complete even when ClosureFailure is returned.
                _status = Enumerators.TransactionDebitStatusEnum.Complete
                ' Needed because _status has no setter that would flag the change; without it Save
                ' would return NoChanges for an existing debit and the new status would never be
                ' written.
                Me.IsDirty = True
                SaveResult = Me.Save
                If SaveResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", _
                              String.Format("The required actions have been performed successfully against Transaction Debit Id {0}.", _
                              _debitId))
                    Result.SetResponse( _
                            ResponseStatus.Success, _
                            BillingTransactionSuccessEnum.Complete, _
                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "BillingTransactionSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", _
                              String.Format("Failed to performed the required actions against Transaction Debit Id {0}.", _
                              _debitId))
                    ' Only the ClosureFailure code is returned; SaveResult's own detail is not
                    ' attached as a child.
                    Result.SetResponse( _
                            ResponseStatus.Failure, _
                            BillingTransactionFailureEnum.ClosureFailure, _
                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "BillingTransactionError")
                End If
            End If
            Return Result
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Sets the Invoice Id directly on the object.
        ''' </summary>
        ''' <param name="InvoiceId">Invoice Id.</param>
        ''' -----------------------------------------------------------------------------
        Friend Sub SetInvoiceId(ByVal InvoiceId As Integer)
            ' Changes only the id; an invoice already cached by ParentInvoice or SetParent stays
            ' in place, so SetParent must also be called when the parent object has to follow the
            ' new id.
            _invoiceId = InvoiceId
        End Sub

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Sets the parent Invoice object directly bypassing the property.
        ''' </summary>
        ''' <param name="InvoiceRef">Invoice.</param>
        ''' -----------------------------------------------------------------------------
        Friend Sub SetParent(ByRef InvoiceRef As Invoice)
            ' Lets a caller that already holds the invoice supply it, so ParentInvoice skips the
            ' InvoiceEngine lookup.
            _invoice = InvoiceRef
        End Sub
#End Region

#Region " Public Overridable Methods "

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Saves the object.
        ''' </summary>
        ''' <returns>The result object containing the status of the operation.</returns>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function Save() As Response.Result
            Dim Result As Response.Result = Nothing
            Dim SaveResult As Response.Result = Nothing
            Dim Changed As Boolean = Me.IsDirty
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                      String.Format("Attempting to save Transaction Debit Id {0}.", _
                      _debitId))

            ' First we save via the inherited Save method
            Result = MyBase.Save
            ' If we have been able to save the object and there are changes to be made
            If Result.Status = ResponseStatus.Success Then
                ' Reached only after the base Save succeeded, otherwise its result is returned
                ' unchanged; a new debit is written even when not dirty, and an unchanged existing
                ' one gets NoChanges.
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' Update the last modified date of the database level
                        Me.LastModifiedDateUTC = DateTime.UtcNow
                        ' The modified timestamp is set before calling the engine so the stored
                        ' row carries it; any exception from here on becomes a General failure
                        ' with the stack trace in AdvancedErrors.
                        SaveResult = TransactionDebitEngine.GetInstance.Save(Me)
                        If SaveResult.Status = ResponseStatus.Success Then
                            ' The engine reports the stored row's id through GetInteger; a new
                            ' debit gets its real id in place of -1 here, and the log lines after
                            ' this already show it.
                            _debitId = SaveResult.GetInteger
                        End If
                        If SaveResult.Status = ResponseStatus.Success Then
                            Log.Debug( _
                                      "SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "Save", _
                                      String.Format("Successfully saved Transaction Debit Id {0} for Invoice Id {1}.", _
                                                    _debitId, _
                                                    _invoiceId) _
                                     )
                            ' Addition is reported for updates of existing debits as well as for
                            ' inserts.
                            Result.SetResponse( _
                                    ResponseStatus.Success, _
                                    BillingTransactionSuccessEnum.Addition, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                    "BillingTransactionSuccess")
                        Else
                            Log.Debug( _
                                      "SOLTAVIK.Helm.Core.dll", _
                                      ClassName, _
                                      "Save", _
                                      String.Format("Failed to save Transaction Debit Id {0} for Invoice Id {1}.", _
                                                    _debitId, _
                                                    _invoiceId) _
                                     )
                            Result.SetResponse( _
                                    ResponseStatus.Failure, _
                                    BillingTransactionFailureEnum.AdditionFailure, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                    "BillingTransactionError")
                            ' Attaching the engine result keeps its detail beneath the
                            ' AdditionFailure response.
                            Result.AppendChild(SaveResult)
                        End If
                    Catch ex As Exception
                        Log.Error( _
                                  "SOLTAVIK.Helm.Core.dll", _
                                  ClassName, _
                                  "Save", _
                                  String.Format("The exception {0} occurred while attempting to save the Transaction Debit.", _
                                  ex.Message))
                        Result.SetResponse( _
                                  ResponseStatus.Failure, _
                                  SystemFailureEnum.General, _
                                  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                  "Generic")
                        ' The log gets only the exception message, while the caller gets the stack
                        ' trace through AdvancedErrors.
                        Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Transaction Debit: {0}.", _
                                                               ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("No data has changed for Transation Debit Id {0}. A save is not required.", _
                            _debitId))
                    Result.SetResponse( _
                                  ResponseStatus.Success, _
                                  SystemSuccessEnum.NoChanges, _
                                  "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                  "Generic")
                End If
            End If
            Return Result
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Deletes the object.
        ''' </summary>
        ''' <returns>The result object containing the status of the operation.</returns>
        ''' -----------------------------------------------------------------------------
        Public Overrides Function Delete() As Response.Result
            Dim Result As Result = Nothing
            Dim DeleteResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "Delete", _
                      String.Format("Attempting to delete the Transaction Debit (Debit Id: {0}) .", _
                      _debitId))
            'Slip the deletion event at the derived object level
            Result = MyBase.Delete
            ' The engine delete runs only if the base Delete succeeded; otherwise the base result
            ' is returned as is.
            If Result.Status = ResponseStatus.Success Then
                DeleteResult = TransactionDebitEngine.GetInstance.Delete(Me)
                If DeleteResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Successfully deleted Transaction Debit (Debit Id: {0}).", _
                            _debitId))
                    ' Return a successful response.
                    Result.SetResponse( _
                            ResponseStatus.Success, _
                            BillingTransactionSuccessEnum.Deletion, _
                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "BillingTransactionSuccess")
                    ' Flagged as deleted only after the engine succeeds, and before the parent
                    ' invoice's remaining debits are counted.
                    Me.IsDeleted = True
                    ' When no debits are left on the parent invoice, the invoice itself is deleted
                    ' and its result is attached as a child of this success response.
                    If ParentInvoice.Debits.Count = 0 Then
                        ' This is required as when you clear a debit association with an invoice, an attempt will be made to remove a debit to see
                        ' if you want to clear all the bill items.
                        Result.AppendChild(ParentInvoice.Delete)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Failed to delete Transaction Debit (Debit Id: {0}).", _
                            _debitId))
                    'Return a failure response.
                    Result.SetResponse( _
                            ResponseStatus.Failure, _
                            BillingTransactionFailureEnum.DeletionFailure, _
                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "BillingTransactionError")
                    ' The engine's result is attached so the cause sits beneath the
                    ' DeletionFailure response.
                    Result.AppendChild(DeleteResult)
                End If
            End If
            Return Result
        End Function

#End Region

#Region " Public methods "

        ''' <summary>
        ''' Calls the engine directly without going through Save, neither checking nor changing
        ''' IsDirty, and reports success with the Addition code; engine exceptions are caught,
        ''' logged and returned as a General failure.
        ''' </summary>
        Public Function MarkAsAffiliated() As Response.Result
            Dim Result As New Response.Result
            Dim AffiliationResult As Response.Result = Nothing
            Dim Changed As Boolean = Me.IsDirty
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "MarkAsAffiliated", _
                      String.Format("Attempting to mark Transaction Debit as affiliated Id {0}.", _
                      _debitId))

            Try
                AffiliationResult = TransactionDebitEngine.GetInstance.MarkAsAffiliated(Me)
                If AffiliationResult.Status = ResponseStatus.Success Then
                    Log.Debug( _
                              "SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "MarkAsAffiliated", _
                              String.Format("Successfully marked Transaction Debit Id as affiliated {0} for Invoice Id {1}.", _
                                            _debitId, _
                                            _invoiceId) _
                             )
                    Result.SetResponse( _
                            ResponseStatus.Success, _
                            BillingTransactionSuccessEnum.Addition, _
                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "BillingTransactionSuccess")
                Else
                    Log.Debug( _
                              "SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "MarkAsAffiliated", _
                              String.Format("Failed to mark Transaction Debit Id {0} as affiliated for Invoice Id {1}.", _
                                            _debitId, _
                                            _invoiceId) _
                             )
                    Result.SetResponse( _
                            ResponseStatus.Failure, _
                            BillingTransactionFailureEnum.AdditionFailure, _
                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                            "BillingTransactionError")
                    Result.AppendChild(AffiliationResult)
                End If
            Catch ex As Exception
                Log.Error( _
                          "SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "MarkAsAffiliated", _
                          String.Format("The exception {0} occurred while attempting to mark the Transaction Debit as affiliated.", _
                          ex.ToString))
                Result.SetResponse( _
                          ResponseStatus.Failure, _
                          SystemFailureEnum.General, _
                          "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                          "Generic")
                ' Unlike Save, the full exception text rather than only the stack trace goes into
                ' AdvancedErrors.
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to mark the Transaction Debit as affiliated: {0}.", _
                                                       ex.ToString)
            End Try

            Return Result
        End Function
#End Region

    End Class
End Namespace
