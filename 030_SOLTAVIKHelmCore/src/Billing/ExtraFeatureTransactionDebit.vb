Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Billing.Enumerators


Namespace Billing

    ''' <summary>
    '''  Transaction debit for the purchase of an extra feature 
    '''  for a package of an account.
    ''' </summary>
    Public Class ExtraFeatureTransactionDebit : Inherits TransactionDebit

#Region " Class Constants "

        Private Const ClassName As String = "ExtraFeatureTransactionDebit"

#End Region

#Region " Class Member Declarations "

        Private _extraFeatureId As Integer
        Private _packageExtraFeatureId As Integer
        Private _planTransactionDebitId As Integer
        Private _packageId As Integer
        ''' <summary>
        ''' This is the number of intervals between charges. RecurrenceType gives the unit, and
        ''' CostIntervalTypeEnum.None means there is no recurring charge.
        ''' </summary>
        Private _recurrence As Integer
        Private _recurrenceType As CostIntervalTypeEnum
        Private _recurringFee As Decimal
        ''' <summary>
        ''' Complete compares this value with a fixed number to decide whether the feature gets
        ''' purchased.
        ''' </summary>
        Private _recurringTransactionId As Integer

#End Region

#Region " Constructors "

        ''' <summary>
        '''  Default constructor.
        ''' </summary>
        ''' <param name="DebitId">The DebitId identifier.</param>
        ''' <param name="InvoiceId">The Invoice Id.</param>
        ''' <param name="ExtraFeatureId">The Feature Id.</param>
        ''' <param name="PackageExtraFeatureId">The Extra Feature Feature Id.</param>
        ''' <param name="PlanTransactionDebitId">The Plan Transaction Debit Id.</param>
        ''' <param name="PackageId">The Package Id.</param>
        ''' <param name="Recurrence">The recurrence.</param>
        ''' <param name="RecurrenceType">The recurrence type.</param>
        ''' <param name="RecurringFee">The recurring fee.</param>
        ''' <param name="RecurringTransactionId">The recurring transaction identifier.</param>
        ''' <param name="Description">The debit description.</param>
        ''' <param name="Status">The transaction status.</param>
        ''' <param name="NetAmount">The Net Amount.</param>
        ''' <param name="TaxAmount">The Tax Amount.</param>
        ''' <param name="DiscountAmount">The Discount Amount.</param>
        ''' <param name="GrossAmount">The Gross Amount.</param>
        ''' <param name="TaxPercentage">The Tax Percentage.</param>
        ''' <param name="DiscountPercentage">The Discount Percentage.</param>
        ''' <param name="PromotionCode">The Promotion Code.</param>
        ''' <param name="AccountId">The Account Id.</param>
        ''' <param name="Quantity">The Quantity.</param>
        ''' <param name="CostId">The Cost Id.</param>
        ''' <param name="CreationDate">The Creation Date.</param>
        ''' <param name="LastModifiedDate">The Lasted Modified Date.</param>
        Friend Sub New(DebitId As Integer, InvoiceId As Integer, ExtraFeatureId As Integer,
                       PackageExtraFeatureId As Integer, PlanTransactionDebitId As Integer, PackageId As Integer, Recurrence As Integer, RecurrenceType As CostIntervalTypeEnum, RecurringFee As Decimal,
                       RecurringTransactionId As Integer, Description As String, Status As TransactionDebitStatusEnum, NetAmount As Decimal, TaxAmount As Decimal,
                       DiscountAmount As Decimal, GrossAmount As Decimal, TaxPercentage As Decimal, DiscountPercentage As Decimal,
                       PromotionCode As String, AccountId As Integer, Quantity As Integer, CostId As Integer, CreationDate As DateTime, LastModifiedDate As DateTime)

            MyBase.New(DebitId, InvoiceId, Description, Status, NetAmount, TaxAmount, DiscountAmount, GrossAmount, TaxPercentage, DiscountPercentage,
                       PromotionCode, AccountId, Quantity, CostId, CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            ' Fields are assigned directly rather than through the properties, so building an
            ' instance never marks it dirty.
            _extraFeatureId = ExtraFeatureId
            _packageExtraFeatureId = PackageExtraFeatureId
            _planTransactionDebitId = PlanTransactionDebitId
            _packageId = PackageId
            _recurrence = Recurrence
            _recurrenceType = RecurrenceType
            _recurringFee = RecurringFee
            _recurringTransactionId = RecurringTransactionId

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        '''  Gets or sets the Extra Feature Id identifier.
        ''' </summary>
        Public Property ExtraFeatureId() As Integer
            Get
                Return _extraFeatureId
            End Get
            Set(ByVal Value As Integer)
                ' The object is marked dirty only on a real change, so setting the same value
                ' again does not force a save. The same rule holds for every setter below.
                If (_extraFeatureId <> Value) Then
                    _extraFeatureId = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the Package Extra Feature Id.
        ''' </summary>
        Public Property PackageExtraFeatureId() As Integer
            Get
                Return _packageExtraFeatureId
            End Get
            Set(ByVal Value As Integer)
                If (_packageExtraFeatureId <> Value) Then
                    _packageExtraFeatureId = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the Plan Transaction Debit Id related to this Transaction.
        ''' </summary>
        Public Property PlanTransactionDebitId() As Integer
            Get
                Return _planTransactionDebitId
            End Get
            Set(ByVal Value As Integer)
                If (_planTransactionDebitId <> Value) Then
                    _planTransactionDebitId = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the package the Feature will be linked to.
        ''' </summary>
        Public Property PackageId() As Integer
            Get
                Return _packageId
            End Get
            Set(ByVal Value As Integer)
                If (_packageId <> Value) Then
                    _packageId = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the recurrance interval of the recurring transaction.
        '''  E.g: using a Monthly recurring transaction, the interval is in 
        '''  amount of months.
        ''' </summary>
        Public Property Recurrence() As Integer
            Get
                Return _recurrence
            End Get
            Set(ByVal Value As Integer)
                If (_recurrence <> Value) Then
                    _recurrence = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the recurrance interval type of the recurring transaction.
        '''  E.g: using a Monthly recurring transaction, the interval type is 
        '''  recurring monthly.
        ''' </summary>
        Public Property RecurrenceType() As CostIntervalTypeEnum
            Get
                Return _recurrenceType
            End Get
            Set(ByVal Value As CostIntervalTypeEnum)
                If (_recurrenceType <> Value) Then
                    _recurrenceType = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the Fee charged per recurring period.
        ''' </summary>
        Public Property RecurringFee() As Decimal
            Get
                Return _recurringFee
            End Get
            Set(ByVal Value As Decimal)
                If (_recurringFee <> Value) Then
                    _recurringFee = Value
                    MyBase.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        '''  Gets or sets the Recurring Transaction Identifier.
        ''' </summary>
        Public Property RecurringTransactionId() As Integer
            Get
                Return _recurringTransactionId
            End Get
            Set(ByVal Value As Integer)

                If (_recurringTransactionId <> Value) Then
                    _recurringTransactionId = Value
                    MyBase.IsDirty = True
                End If

            End Set
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        '''  Mark the debit as complete.
        ''' </summary>
        Friend Overrides Function Complete() As Result

            Dim _result As New Result

            ' This local hides the field of the same name for the whole method. The field is read
            ' only through Me.PackageId, and this local holds the package that was resolved.
            Dim _packageId As Integer

            Dim _extraFeature As ExtraFeature = Nothing
            Dim _package As Package = Nothing
            Dim _transactionDebit As TransactionDebit

            ' ParentInvoice and its ParentAccount must both be set before Complete is called. A
            ' missing one throws here, before any status is set on the result.
            Dim _invoice As Invoice = ParentInvoice
            Dim _account As Account = _invoice.ParentAccount

            Dim _parentAccount As Account = _account.Parent
            Dim _packageExtraFeature As PackageExtraFeature

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Attempting to Set ExtraFeatureTransactionDebitId {0} To Complete.", MyBase.DebitId))

            ' Only the existence of the parent account is checked here. Packages and billing are
            ' still taken from the invoice's own account.
            If _parentAccount IsNot Nothing Then ' If Parent Account Exists

                ' #0 - Obtain the PackageId

                ' ... #0.1 Are We Upgrading an Extra Feature
                If Me.PackageId > 0 Then
                    _packageId = Me.PackageId

                ElseIf Me.PackageExtraFeatureId > 0 Then
                    Dim _thePackageExtraFeature As PackageExtraFeature = Nothing

                    ' A failed lookup leaves _packageId at 0. The engine's result is then replaced
                    ' by the code 17 failure further down.
                    _result = PackageExtraFeatureEngine.GetInstance.GetExtraFeature(Me.PackageExtraFeatureId, _thePackageExtraFeature)

                    If _result.Status = ResponseStatus.Success Then
                        _packageId = _thePackageExtraFeature.PackageId
                    End If

                Else

                    ' ... #0.2 Are We Buying a Plan
                    ' We Retrieve The Package Information From The Associated Feature Debit
                    For Each _transactionDebit In _invoice.Debits

                        ' This uses an exact type match, so a debit of a type derived from
                        ' PlanTransactionDebit is not used even when its DebitId matches.
                        If _transactionDebit.DebitId = Me.PlanTransactionDebitId AndAlso _transactionDebit.GetType Is GetType(PlanTransactionDebit) Then
                            _packageId = CType(_transactionDebit, PlanTransactionDebit).PackageId
                            Exit For
                        End If

                    Next

                End If

                If _packageId > 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Identified the PackageId {0}.", _packageId))

                    ' #1 - Check The Existance Of The PackageId Within The Associated Account
                    _package = _account.Packages.Entry(_packageId)

                    If _package IsNot Nothing Then

                        ' Only when RecurringTransactionId holds exactly this value is the extra
                        ' feature bought and added to the package. Any other value skips the
                        ' purchase and only marks the debit complete through the base class.
                        If (Me.RecurringTransactionId = Structures.VoidValue.VoidInteger) Then

                            ' ... #1.2.1 Retrieve The Associated Extra Feature
                            _result = ExtraFeatureEngine.GetExtraFeature(Me.ExtraFeatureId, _extraFeature)

                            If (_result.Status = ResponseStatus.Success) Then

                                ' Purchase The Extra Feature 
                                _packageExtraFeature = Nothing
                                _result = _package.PurchaseExtraFeature(_extraFeature, Me.Quantity, _packageExtraFeature)

                                ' ... #1.2.2 Add The Extra Feature
                                If (_result.Status = ResponseStatus.Success) Then

                                    ' ... #1.2.2.1 Update the Plan Extra Feature Id
                                    Me.PackageExtraFeatureId = _result.GetInteger

                                    ' ... #1.2.2.2 Mark Transaction as complete.
                                    _result = MyBase.Complete()

                                    ' ... #1.2.2.3 Add Extra Feature Recurring Transaction
                                    If RecurrenceType <> CostIntervalTypeEnum.None Then
                                        ' The recurring charge uses the feature cost chosen by
                                        ' this debit's CostId.
                                        Dim _cost As ExtraFeatureCost = _extraFeature.Billing.ExtraFeatureCosts.Entry(Me.CostId)

                                        ' The single argument to New Date is read as ticks. The
                                        ' first recurrence is counted from the current UTC time,
                                        ' not from the debit's creation date.
                                        _result = _account.Billing.AddExtraFeatureRecurringTransaction(Me.Description, Me.PromotionCode, Me.Quantity, _
                                                                                                       New Date(RecurringTransaction.GetNextRecurrence(DateTime.UtcNow, Me.Recurrence, Me.RecurrenceType)), _packageExtraFeature, _cost)
                                    End If

                                End If

                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Unable to Retrieve the Plan Extra Feature - Extra FeatureId = {0}!.", ExtraFeatureId))
                                ' Code 18 means the extra feature could not be loaded, so nothing
                                ' was bought and the debit was not completed.
                                _result.SetResponse(ResponseStatus.Failure, 18, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError", String.Format("packageid={0}", _packageId))
                            End If

                        Else

                            ' ... #1.3 Mark Transaction as complete.
                            MyBase.Complete()

                        End If

                    End If

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Unable to Find The Specified Package For PackageId!.", _packageId))
                    _result.SetResponse(ResponseStatus.Failure, 17, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Unable to Determine Parent Account For DebitId!.", MyBase.DebitId))
                ' Code 19 is returned whenever the account has no parent, whatever the package
                ' fields hold.
                _result.SetResponse(ResponseStatus.Failure, 19, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountError")
            End If

            If _result.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Succesfully to Set ExtraFeatureTransactionDebitId {0} To Complete.", MyBase.DebitId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Failed to Set ExtraFeatureTransactionDebitId {0} To Complete.", MyBase.DebitId))
            End If

            Return _result

        End Function

        ''' <summary>
        '''  Overrides the base save method. This method saves the 
        '''  extra feature transaction debit to the database.
        ''' </summary>
        Public Overrides Function Save() As Result

            Dim _result As Result = Nothing

            Dim _dataResult As Result = Nothing

            'Announce our presence
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Extra Feature Transaction Debit Id {0}.", MyBase.DebitId))

            'Save the base transaction debit
            _result = MyBase.Save()

            'Check to see if the Save() succeeded.
            If _result.Status = ResponseStatus.Success Then

                ' Dirty and new state is read after the base save, so the fields of this type are
                ' written only when something changed or the record does not exist yet.
                Dim _changed As Boolean = (MyBase.IsDirty OrElse MyBase.IsNew)

                'Check to see if the object is dirty, i.e. whether or not it has been changed.
                If _changed Then

                    Try
                        ' The stamp is set before the engine call so that the saved row carries
                        ' the new modified date.
                        MyBase.LastModifiedDateUTC = DateTime.UtcNow

                        'If so, call the engine to save this object.
                        _dataResult = ExtraFeatureTransactionDebitEngine.GetInstance.Save(Me)

                        'Test the result of the call to the engine, and populate the appropriate 
                        'information in our own result object.
                        If _dataResult.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Extra Feature Transaction Debit Id {0} for Invoice Id {1}.", MyBase.DebitId, MyBase.InvoiceId))
                            _result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Extra Feature Transaction Debit Id {0} for Invoice Id {1}.", MyBase.DebitId, MyBase.InvoiceId))
                            _result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                            ' The engine's result is kept as a child so that the caller can see
                            ' why the data layer failed.
                            _result.AppendChild(_dataResult)

                        End If

                    Catch exception As Exception

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Extra Feature Transaction Debit.", exception.Message))
                        _result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        ' The full stack trace is stored for diagnostics, while the main response
                        ' stays the generic code 1.
                        _result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Extra Feature Transaction Debit: {0}.", exception.StackTrace)

                    End Try

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Extra Feature Transation Debit Id {0}. A save is not required.", MyBase.DebitId))
                    _result.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")

                End If

            End If

            Return _result

        End Function

        ''' <summary>
        '''  Deletes the extra feature transaction debit from the account.
        ''' </summary>
        ''' <returns>The Result object.</returns>
        Public Overrides Function Delete() As Result

            Dim _result As Result = Nothing
            Dim _dataResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Extra Feature Transaction Debit (Debit Id: {0}, Extra Feature Id: {1}) .", MyBase.DebitId, Me._extraFeatureId))

            'Call the delete in the Base class
            _result = MyBase.Delete()

            'Check the result of the base class Delete() call. 
            'If it passed, we go ahead and call delete on our engine.
            If _result.Status = ResponseStatus.Success Then

                'Delete the Transaction from the database.
                _dataResult = ExtraFeatureTransactionDebitEngine.GetInstance.Delete(Me)

                'Test the result of the subsequent delete.
                If _dataResult.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Extra Feature Transaction Debit (Debit Id: {0}, Extra Feature Id: {1}).", MyBase.DebitId, Me._extraFeatureId))
                    _result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeatureTransactionSuccess")
                    ' The object is flagged as deleted only after both deletes succeeded.
                    MyBase.IsDeleted = True

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Extra Feature Transaction Debit (Debit Id: {0}, Extra Feature Id {1}.", MyBase.DebitId, Me._extraFeatureId))
                    _result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingExtraFeatureTransactionError")
                    _result.AppendChild(_dataResult)

                End If

            End If

            Return _result

        End Function

#End Region

    End Class

    ''' <summary>
    '''  This class serves as the structure for a collection of the 
    '''  extra feature transaction debits in the system.
    ''' </summary>
    Public NotInheritable Class ExtraFeatureTransactionDebitCollection : Inherits SOLTAVIK.Base.HelmObjectList(Of ExtraFeatureTransactionDebit)

#Region " Class Constants "

        Private Const ClassName As String = "ExtraFeatureTransactionDebitCollection"

#End Region

#Region " Constructors "

        ''' <summary>
        '''  Default constructor.
        ''' </summary>
        Friend Sub New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        '''  Retrieves an item from the extra feature transaction debit collection.
        ''' </summary>
        Default Public Overloads ReadOnly Property Entry(ByVal Index As Integer) As ExtraFeatureTransactionDebit
            Get

                ' This is positional access by list index, not a lookup by DebitId. That lookup is
                ' the two-argument Entry.
                Return MyBase.Item(Index)

            End Get
        End Property

#End Region

#Region " Friend Methods "

        ''' <summary>
        '''  Retrieves the Extra Feature debit identified by a given identifier.  
        ''' </summary>
        Default Friend Overloads ReadOnly Property Entry(ByVal DebitId As Integer, ByVal ExtraFeatureId As Integer) As ExtraFeatureTransactionDebit

            Get

                Dim _debit As ExtraFeatureTransactionDebit = Nothing
                Dim _result As Result = Nothing

                Try

                    ' The cache is searched by DebitId only. ExtraFeatureId is used just for the
                    ' database lookup, so a cached debit is returned even if its feature id
                    ' differs.
                    If Not Contains(DebitId, _debit) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Extra Feature Transaction Debit Id {0} is not in the collection. Attempting to retrieve the Extra Feature Transaction Debit from the database.", DebitId))

                        _result = ExtraFeatureTransactionDebitEngine.GetInstance.GetTransactionDebit(DebitId, ExtraFeatureId, _debit)

                        ' A debit loaded from the database is added to the collection, so later
                        ' calls for the same DebitId are served from memory.
                        If _result.Status = ResponseStatus.Success AndAlso _debit IsNot Nothing Then
                            MyBase.Add(_debit)
                        End If

                    End If

                Catch exception As Exception

                    ' Exceptions are logged and swallowed, so callers receive Nothing rather than
                    ' an exception and must check for it.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Extra Feature Transaction Debit {1} from the collection.", exception.Message, DebitId))

                End Try

                ' Nothing is returned when the debit is neither in the collection nor found by the
                ' engine.
                Return (_debit)

            End Get

        End Property

        ''' <summary>
        '''  Queries the Extra Feature debit collection to determine whether or not 
        '''  a given Extra Feature Transaction Debit object is in the collection.
        ''' </summary>
        ''' <returns>
        '''  A boolean value determining whether or not the Extra Feature transaction 
        '''  debit object is in the collection.
        ''' </returns>
        Friend Overloads Function Contains(ByVal DebitId As Integer, ByRef ExtraFeatureTransactionDebitRef As ExtraFeatureTransactionDebit) As Boolean

            ' Items are keyed by the DebitId rendered as a string, for example 42 becomes "42".
            Return MyBase.Contains(DebitId.ToString, ExtraFeatureTransactionDebitRef)

        End Function

#End Region

    End Class

End Namespace
