Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base

Namespace Billing

#Region "Voucher (class)"
    ''' <summary>
    ''' <para>Represents a voucher that can be used to reduce the cost of an Invoice.</para>
    ''' </summary>

    Public NotInheritable Class Voucher

        Inherits HelmDataObject

#Region "Class-Level Variables"
        ''' <summary>
        ''' The name of this class.
        ''' </summary>

        Private Const ClassName As String = "Voucher"

        ''' <summary>
        ''' The Voucher Code.
        ''' </summary>

        Private _voucherCode As String

        ''' <summary>
        ''' The Account Id that owns this Voucher.
        ''' </summary>

        Private _accountId As Integer

        ''' <summary>
        ''' The Voucher's description.
        ''' </summary>

        Private _description As String

        ''' <summary>
        ''' <para>The money-based worth of this Voucher.</para>
        ''' <remarks>This value is always greater than or equal to 0 and is in the Account's Currency.</remarks>
        ''' </summary>

        Private _moneyWorth As Decimal

        ''' <summary>
        ''' <para>The percentage-based worth of this Voucher.</para>
        ''' <remarks>This value is between 0.00 and 100.00.</remarks>
        ''' </summary>

        Private _percentageWorth As Decimal

        ''' <summary>
        ''' <para>Determines if this Voucher is enabled.</para>
        ''' <remarks>Used in combination with the dates to determine if this Voucher is available for use.</remarks>
        ''' </summary>

        Private _isEnabled As Boolean

        ''' <summary>
        ''' The starting date when this Voucher is available for use, based on UTC.
        ''' </summary>

        Private _availableStartDate As Long

        ''' <summary>
        ''' The ending date when this Voucher is available for use, based on UTC.
        ''' </summary>

        Private _availableEndDate As Long

        ''' <summary>
        ''' The Invoice Id that "owns" this Voucher.
        ''' </summary>

        Private _invoiceId As Integer

        ''' <summary>
        ''' A reference to the Invoice object associated with this Voucher.
        ''' </summary>

        Private _invoice As Invoice = Nothing

        ''' <summary>
        ''' A reference to the Account object associated with this Voucher.
        ''' </summary>

        Private _account As Account

        ''' <summary>
        ''' <para>The Transaction Credit Id of the Transaction Credit that used this Voucher.</para>
        ''' <remarks>Obviously, this value remains 0 until the voucher is attached to a transaction credit.</remarks>
        ''' </summary>

        Private _voucherUsedTransactionCreditId As Integer

        ''' <summary>
        ''' <para>The Transaction Credit that used this Voucher.</para>
        ''' <remarks>Starts as a null reference until it is requested by the outside world.</remarks>
        ''' </summary>

        Private _transactionCredit As TransactionCredit

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new (empty) instance.
        ''' </summary>
        ''' 
        ''' <param name="VoucherCode">The Voucher Code.</param>
        ''' <param name="AccountId">The Account Id that owns this Voucher.</param>
        ''' <param name="Description">The Voucher description.</param>
        ''' <param name="MoneyWorth">The Money Worth associated with this Voucher.</param>
        ''' <param name="PercentageWorth">The Percentage Worth associated with this Voucher.</param>
        ''' <param name="IsEnabled">The enabled state of this Voucher.</param>
        ''' <param name="AvailableStartDate">The available start date.</param>
        ''' <param name="AvailableEndDate">The available end date.</param>
        ''' <param name="InvoiceId">The Invoice Id.</param>
        ''' <param name="VoucherUsedTransactionCreditId">The Transaction Credit Id of the Transaction Credit that used this Voucher. Can be 0.</param>
        ''' <param name="CreationDate">Date object was created.</param>
        ''' <param name="LastModifiedDate">Date object was last modified.</param>
        ''' 
        ''' <remarks>For more information, please see the help topic for this class.</remarks>

        Friend Sub New(ByVal VoucherCode As String, ByVal AccountId As Integer, ByVal Description As String, ByVal MoneyWorth As Decimal, ByVal PercentageWorth As Decimal, ByVal IsEnabled As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal InvoiceId As Integer, ByVal VoucherUsedTransactionCreditId As Integer, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            'Load up the private class-level variables based on what has been passed in.

            _voucherCode = VoucherCode
            _accountId = AccountId
            _description = Description
            _moneyWorth = MoneyWorth
            _percentageWorth = PercentageWorth
            _isEnabled = IsEnabled
            ' Both dates arrive as UTC tick counts. The value -777745684 is the one the date
            ' properties read as "no date".
            _availableStartDate = AvailableStartDate
            _availableEndDate = AvailableEndDate
            _invoiceId = InvoiceId
            _voucherUsedTransactionCreditId = VoucherUsedTransactionCreditId
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Loads the credit lazily and reuses it while its Id still matches. Changing
        ''' VoucherUsedTransactionCreditId causes a reload on the next read. When the Id is 0,
        ''' whatever credit was cached before is still returned.
        ''' </summary>
        Public ReadOnly Property AssociatedTransactionCredit() As TransactionCredit
            Get
                If VoucherUsedTransactionCreditId <> 0 AndAlso (_transactionCredit Is Nothing OrElse VoucherUsedTransactionCreditId <> _transactionCredit.TransactionCreditId) Then
                    TransactionCreditEngine.GetTransactionCredit(VoucherUsedTransactionCreditId, _transactionCredit)
                End If

                Return _transactionCredit
            End Get
        End Property

#Region "ParentAccount"
        ''' <summary>
        ''' Gets and sets the parent Account object associated with this Voucher.
        ''' </summary>

        Friend ReadOnly Property ParentAccount() As Account
            Get
                'The Account has not been instantiated. Go to the Account Engine and attempt to load it.

                If _account Is Nothing Then
                    ' Loaded on first access and then cached for the life of this instance,
                    ' because _accountId never changes after construction.
                    AccountEngine.GetInstance.GetAccount(_accountId, _account)
                End If

                Return _account
            End Get
        End Property
#End Region

#Region "Voucher Code"
        ''' <summary>
        ''' Gets and sets the voucher code.
        ''' </summary>

        Public ReadOnly Property VoucherCode() As String
            Get
                Return _voucherCode
            End Get
        End Property
#End Region

#Region "Account Id"
        ''' <summary>
        ''' Gets and sets the Account Id that owns this Voucher.
        ''' </summary>

        Friend ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property
#End Region

#Region "Voucher Used Transaction Credit Id"
        ''' <summary>
        ''' Gets and sets the Transaction Credit Id that used this Voucher.
        ''' </summary>

        Public Property VoucherUsedTransactionCreditId() As Integer
            Get
                Return _voucherUsedTransactionCreditId
            End Get
            Set(ByVal value As Integer)
                ' Unlike the other setters, this one runs no UpdateVoucher check. An unchanged
                ' value leaves IsDirty untouched.
                If _voucherUsedTransactionCreditId = value Then
                    Exit Property
                End If

                Me.IsDirty = True

                _voucherUsedTransactionCreditId = value
            End Set
        End Property
#End Region

#Region "Description"
        ''' <summary>
        ''' Gets and sets the Voucher's description.
        ''' </summary>

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                'Return if the values match.

                If String.Compare(_description, value) = 0 OrElse PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    ' Also exits without the UpdateVoucher permission. The new value is dropped
                    ' and the caller gets no signal.
                    Exit Property
                End If

                'The values differ. Save the value and mark the object as dirty.

                _description = value

                ' Save writes only objects that are dirty or new, so skipping this flag would make
                ' the change get lost.
                Me.IsDirty = True
            End Set
        End Property
#End Region

#Region "MoneyWorth"
        ''' <summary>
        ''' Gets and sets the Money Worth associated with this Voucher.
        ''' </summary>
        ''' 
        ''' <remarks>This value is always greater than or equal to 0 and is in the Account's Currency.</remarks>

        Public Property MoneyWorth() As Decimal
            Get
                ' Rounds on read to the account currency's decimal places, with midpoints away
                ' from zero. For example, 12.345 with 2 places reads as 12.35. The field keeps
                ' full precision, and the setter compares against that unrounded value. Reading
                ' this loads ParentAccount.
                Return Decimal.Round(_moneyWorth, Me.ParentAccount.Billing.Currency.DecimalPlaces, MidpointRounding.AwayFromZero)
            End Get
            Set(ByVal Value As Decimal)
                'Return if the values match.

                If _moneyWorth = Value OrElse PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    ' Without the UpdateVoucher permission, the value is silently ignored.
                    Exit Property
                End If

                'The values differ. Save the value and mark the object as dirty.

                _moneyWorth = Value

                Me.IsDirty = True
            End Set
        End Property
#End Region

#Region "PercentageWorth"
        ''' <summary>
        ''' Gets and sets the percentage-based worth of this Voucher.
        ''' </summary>
        ''' 
        ''' <remarks>This value is between 0.00 and 100.00.</remarks>

        Public Property PercentageWorth() As Decimal
            Get
                Return _percentageWorth
            End Get
            Set(ByVal value As Decimal)
                'Return if the values match.

                If _percentageWorth = value OrElse PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    ' Without the UpdateVoucher permission, the value is silently ignored. No
                    ' check here keeps the value within 0 to 100.
                    Exit Property
                End If

                'The values differ. Save the value and mark the object as dirty.

                _percentageWorth = value

                Me.IsDirty = True
            End Set
        End Property
#End Region

#Region "IsEnabled"
        ''' <summary>
        ''' Gets and sets the enabled state of this Voucher.
        ''' </summary>

        Public Property IsEnabled() As Boolean
            Get
                Return _isEnabled
            End Get
            Set(ByVal Value As Boolean)
                'Return if the values match.

                If _isEnabled = Value OrElse PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    ' Without the UpdateVoucher permission, the value is silently ignored.
                    Exit Property
                End If

                'The values differ. Save the value and mark the object as dirty.

                _isEnabled = Value

                Me.IsDirty = True
            End Set
        End Property
#End Region

#Region "AvailableStartDate"
        ''' <summary>
        ''' Raw ticks are exposed so collection filters can compare them by property name.
        ''' VoucherCollection.IsAvailable refers to this name as a string.
        ''' </summary>
        Public ReadOnly Property AvailableStartDateTicks() As Long
            Get
                Return _availableStartDate
            End Get
        End Property

        ''' <summary>
        ''' Gets and Sets the date when Voucher creation balance is available based on UTC.
        ''' </summary>

        Public Property AvailableStartDateUTC() As Date?
            Get
                Dim d As Nullable(Of Date) = Nothing

                ' Any value other than -777745684 is read as UTC ticks.
                If _availableStartDate <> Structures.VoidValue.VoidInteger64 Then
                    d = New Date(_availableStartDate, DateTimeKind.Utc)
                End If

                Return d
            End Get
            Set(ByVal Value As Date?)
                ' Without the UpdateVoucher permission the call is ignored, and that includes
                ' clearing the date.
                If PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    Exit Property
                End If

                ' Only the tick count is kept and the Kind is discarded. A local-time Date is
                ' therefore stored as its local ticks and read back as if it were UTC, so callers
                ' must pass UTC values.
                If Value.HasValue = True Then
                    If Not _availableStartDate = Value.Value.Ticks Then
                        _availableStartDate = Value.Value.Ticks

                        Me.IsDirty = True
                    End If
                Else
                    ' Nothing is stored as -777745684, which the getters map back to Nothing.
                    If Not _availableStartDate = Structures.VoidValue.VoidInteger64 Then
                        _availableStartDate = Structures.VoidValue.VoidInteger64

                        Me.IsDirty = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the date when Voucher creation balance is available based on Local Time.
        ''' </summary>

        Public ReadOnly Property AvailableStartDateLocal() As Date?
            Get
                Dim d As Nullable(Of Date) = Nothing

                If _availableStartDate <> Structures.VoidValue.VoidInteger64 Then
                    ' Converted using the time zone of the machine running this code.
                    d = New Date(_availableStartDate, DateTimeKind.Utc).ToLocalTime()
                End If

                Return d
            End Get
        End Property
#End Region

#Region "AvailableEndDate"
        Public ReadOnly Property AvailableEndDateTicks() As Long
            Get
                Return _availableEndDate
            End Get
        End Property

        ''' <summary>
        ''' Gets and Sets the date when Voucher creation ends based on UTC.
        ''' </summary>

        Public Property AvailableEndDateUTC() As Date?
            Get
                Dim d As Nullable(Of Date) = Nothing

                If _availableEndDate <> Structures.VoidValue.VoidInteger64 Then
                    d = New Date(_availableEndDate, DateTimeKind.Utc)
                End If

                Return d
            End Get
            Set(ByVal Value As Date?)
                ' Without the UpdateVoucher permission the call is ignored, and that includes
                ' clearing the date.
                If PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    Exit Property
                End If

                ' Only the tick count is kept, so callers must pass UTC values, as with the start
                ' date.
                If Value.HasValue = True Then
                    If Not _availableEndDate = Value.Value.Ticks Then
                        _availableEndDate = Value.Value.Ticks

                        Me.IsDirty = True
                    End If
                Else
                    ' Nothing is stored as -777745684, which the getters map back to Nothing.
                    If Not _availableEndDate = Structures.VoidValue.VoidInteger64 Then
                        _availableEndDate = Structures.VoidValue.VoidInteger64

                        Me.IsDirty = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the date when Voucher creation ends based on Local Time.
        ''' </summary>

        Public ReadOnly Property AvailableEndDateLocal() As Date?
            Get
                Dim d As Nullable(Of Date) = Nothing

                If _availableEndDate <> Structures.VoidValue.VoidInteger64 Then
                    ' Converted using the time zone of the machine running this code.
                    d = New Date(_availableEndDate, DateTimeKind.Utc).ToLocalTime()
                End If

                Return d
            End Get
        End Property
#End Region

#Region "AssignedInvoiceId"
        ''' <summary>
        ''' Gets and sets the Invoice Id.
        ''' </summary>

        Friend ReadOnly Property AssignedInvoiceId() As Integer
            Get
                Return _invoiceId
            End Get
        End Property
#End Region

#Region "AssignedInvoice"
        ''' <summary>
        ''' Gets and sets the Invoice object for this Voucher.
        ''' </summary>

        Public ReadOnly Property AssignedInvoice() As Invoice
            Get
                'An Invoice object has not been created. Go to the Invoice Engine to create it.

                If _invoice Is Nothing Then
                    ' Loaded on first access and cached afterwards.
                    InvoiceEngine.GetInstance.GetInvoice(_invoiceId, _invoice)
                End If

                Return _invoice
            End Get
        End Property
#End Region

#Region "IsAvailableForUse"
        ''' <summary>
        ''' Determines if this Voucher can be used for a Transaction Credit.
        ''' </summary>

        Public ReadOnly Property IsAvailableForUse() As Boolean
            Get
                Dim returnValue As Boolean = False

                ' Both ends of the date window are inclusive. Any exception is logged and the
                ' voucher is reported as not available.
                Try
                    'First, ensure that the IsEnabled property is True.
                    'Next, ensure that the current UTC date is greater than or equal to the StartDate.
                    'Next, ensure that the current UTC date is less than or equal to the EndDate.
                    'Next, ensure that Voucher has not been attached to another Transaction Credit.

                    If _isEnabled = True _
                    AndAlso DateTime.UtcNow.Ticks >= _availableStartDate _
                    AndAlso (_availableEndDate = Structures.VoidValue.VoidInteger64 OrElse DateTime.UtcNow.Ticks <= _availableEndDate) _
                    AndAlso VoucherUsedTransactionCreditId = 0 Then
                        returnValue = True
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "IsAvailableForUse", String.Format("The exception {0} occurred while attempting to determine if the Voucher Code {1} is available for use.", ex.Message, _voucherCode))

                    returnValue = False
                End Try

                Return returnValue
            End Get
        End Property
#End Region

#Region "Key"
        ''' <summary>
        ''' <para>Represents a value used to uniquely identify an instance's data creation state in a collection.</para>
        ''' <remarks>This value is used by Helm's object collections.</remarks>
        ''' </summary>

        Public Overrides ReadOnly Property Key() As String
            Get
                ' Joins the code and the account Id with "|". For example, code "ABC" and account
                ' 42 give "ABC|42". VoucherCollection.Contains builds the same string, so both
                ' must change together.
                Return _voucherCode & "|" & _accountId
            End Get
        End Property
#End Region

#End Region

#Region "Public Methods"
#Region "SetInvoice"
        ''' <summary>
        ''' <para>Sets the Invoice Id on this Voucher.</para>
        ''' </summary>
        ''' 
        ''' <param name="InvoiceId">The Invoice Id to be assigned to this Voucher.</param>
        ''' 
        ''' <returns>
        ''' <para>True if the operation was successful, otherwise False.</para>
        ''' <remarks>For more information, please see the help topic for this method.</remarks>
        ''' </returns>

        Friend Function SetInvoice(ByVal InvoiceId As Integer) As Result
            Dim returnValue As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetInvoice", String.Format("Attempting to set the Invoice Id {0} for Voucher Code {1}.", InvoiceId, VoucherCode))

            ' Assigns only when the voucher has no invoice (-777745684) or the new Id is
            ' -777745684. This means an assigned voucher can be detached but cannot be moved
            ' straight to another invoice. _invoiceId is changed before Save runs and is not
            ' reverted if Save fails.
            Try
                'Determine the version of the function to run.

                If _invoiceId = Structures.VoidValue.VoidInteger OrElse InvoiceId = Structures.VoidValue.VoidInteger Then
                    'Associate the new value.

                    _invoiceId = InvoiceId
                    _invoice = Nothing

                    'Mark this instance as "dirty" so it is saved properly.

                    Me.IsDirty = True

                    'Save the information.

                    returnValue = Save()

                    If returnValue.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetInvoice", String.Format("Successfully set the Invoice Id {0} for Voucher Code {1}.", InvoiceId, VoucherCode))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetInvoice", String.Format("Failed to set the Invoice Id {0} for Voucher Code {1}.", InvoiceId, VoucherCode))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetInvoice", String.Format("Unable to set the Invoice Id {0} for Voucher Code {1} as the Voucher has already been Assigned to Invoice Id {2}.", InvoiceId, VoucherCode, _invoiceId))

                    ' Code 4 marks the refusal because the voucher is already assigned.
                    returnValue = New Result

                    returnValue.SetResponse(ResponseStatus.Failure, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingVoucherError", String.Format("vouchercode={0}", _voucherCode))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetInvoice", String.Format("An Exception occurred while assigned the Invoice Id {0} to Voucher Code {1}: {2}.", _invoiceId, _voucherCode, ex.Message))

                If returnValue Is Nothing Then
                    returnValue = New Result
                End If

                returnValue.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                returnValue.AdvancedErrors = String.Format("An Exception occurred while assigning the Invoice for Voucher Code {0}: {1}.", _voucherCode, ex.StackTrace)
            End Try

            Return returnValue
        End Function
#End Region

#Region "Save"
        ''' <summary>
        ''' <para>Saves any changes to the object to the database.</para>
        ''' </summary>
        ''' 
        ''' <returns>
        ''' <para>A Result object to indicate success or failure.</para>
        ''' <remarks>For more information, please see the help topic for this method.</remarks>
        ''' </returns>

        Public Overrides Function Save() As Result
            Dim baseResult As Result = Nothing
            Dim realResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save the Voucher.")

            'Run the base functionality first.

            baseResult = MyBase.Save()

            ' Base Save runs first. If it fails, its result is returned unchanged, and neither the
            ' permission check nor the write happens.
            If baseResult.Status = ResponseStatus.Success Then
                'Verify that the current user has permission to perform this action. Exit if they do not.

                If PermissionEngine.GetInstance().CheckPermission("UpdateVoucher") = False Then
                    ' This runs outside the Try. A current principal that is not a UserPrincipal
                    ' with a UserIdentity throws InvalidCastException to the caller.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to update a Voucher.", DirectCast(DirectCast(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))

                    baseResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

                    Return baseResult
                End If

                'To save any updates, the object must have been flagged as dirty or be new.

                If IsDirty = False AndAlso IsNew = False Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Voucher Code {0}. A save is not required.", _voucherCode))

                    ' Code 3 with Success means nothing was written.
                    baseResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")

                    Return baseResult
                End If

                ' LastModifiedDateUTC is set before the engine call, so it changes in memory even
                ' when the engine save fails.
                Try
                    'Update the LastMofiedDate field.

                    Me.LastModifiedDateUTC = DateTime.UtcNow

                    'Attempt to save the data.

                    realResult = VoucherEngine.GetInstance.Save(Me)

                    If realResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Voucher Code {0}.", _voucherCode))
                        baseResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingVoucherSuccess", String.Format("vouchercode={0}", _voucherCode))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Voucher Code {0}.", _voucherCode))
                        baseResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingVoucherError", String.Format("vouchercode={0}", _voucherCode))
                        ' The engine result is attached as a child so the caller can see the
                        ' underlying reason.
                        baseResult.AppendChild(realResult)
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Voucher", ex.Message))
                    baseResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    baseResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Voucher: {0}.", ex.StackTrace)
                End Try
            End If

            Return baseResult
        End Function
#End Region

#Region "Delete"
        ''' <summary>
        ''' <para>Deletes the information associated with this object from the database.</para>
        ''' </summary>
        ''' 
        ''' <returns>
        ''' <para>A Result object.</para>
        ''' <remarks>For more information, please see the help topic for this method.</remarks>
        ''' </returns>

        Public Overrides Function Delete() As Result
            Dim baseResult As Result = Nothing
            Dim realResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Voucher Code {0}.", _voucherCode))

            'Run the base functionality first.

            baseResult = MyBase.Delete()

            If baseResult.Status = ResponseStatus.Success Then
                'Verify that the current user has permission to perform this action. Exit if they do not.

                If PermissionEngine.GetInstance().CheckPermission("DeleteVoucher") = True Then
                    ' Only vouchers with no invoice (-777745684) can be deleted. Assigned ones
                    ' fail with code 3 without reaching the engine.
                    Try
                        'Is this Voucher associated to an invoice? If so, exit.

                        If _invoiceId = Structures.VoidValue.VoidInteger Then
                            'It is not assigned to an Invoice, let's begin the delete process.

                            realResult = VoucherEngine.GetInstance().Delete(Me)

                            If realResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Voucher Code {0}.", _voucherCode))
                                baseResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingVoucherSuccess", String.Format("vouchercode={0}", _voucherCode))
                                ' IsDeleted is set only after the engine reports success.
                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Voucher {0}.", _voucherCode))
                                baseResult.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingVoucherError", String.Format("vouchercode={0}", _voucherCode))
                                baseResult.AppendChild(realResult)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Voucher Code {0} as the Voucher is assigned to Invoice Id {1}.", _voucherCode, _invoiceId))
                            baseResult.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingVoucherError", String.Format("vouchercode={0}", _voucherCode))
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Voucher.", ex.Message))
                        baseResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        baseResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Voucher: {0}.", ex.StackTrace)
                    End Try
                Else
                    baseResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return baseResult
        End Function
#End Region

#End Region
    End Class

#End Region

#Region "VoucherCollection (class)"
    ''' <summary>
    ''' Holds Voucher objects keyed by Voucher.Key, which is the voucher code and account Id joined
    ''' with "|".
    ''' </summary>
    Public NotInheritable Class VoucherCollection

        Inherits HelmObjectList(Of Voucher)

#Region "Class-Level Variables"
        ''' <summary>
        ''' The name of this class.
        ''' </summary>

        Private Const ClassName As String = "VoucherCollection"

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new (empty) instance.
        ''' </summary>

        Friend Sub New()
            MyBase.New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Gets and sets all Voucher objects based on an index number.
        ''' </summary>

        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As Voucher
            Get
                Return MyBase.Item(Index)
            End Get
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' <para>Gets a voucher based on a Voucher Code and Account Id.</para>
        ''' </summary>
        ''' 
        ''' <param name="VoucherCode">The Voucher Code.</param>
        ''' <param name="AccountId">The Account Id to filter on.</param>
        ''' 
        ''' <returns>Returns a Voucher if it exists, otherwise returns a null reference.</returns>

        Friend Overloads ReadOnly Property Entry(ByVal VoucherCode As String, ByVal AccountId As Integer) As Voucher
            Get
                'Return the Voucher as it exists already.

                Dim returnValue As Voucher = Nothing

                Dim r As Result = Nothing

                Try
                    ' Checks the in-memory list first and goes to the database only on a miss.
                    ' Only a successful, non-Nothing lookup is added, so a missing voucher is
                    ' looked up again on every call. Exceptions are logged, and whatever
                    ' returnValue holds is returned.
                    If Contains(VoucherCode, AccountId, returnValue) = False Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Voucher Code {0} for Account Id {1} is not in the collection. Attempting to retrieve the Voucher from the database.", VoucherCode, AccountId))

                        r = VoucherEngine.GetInstance.GetVoucher(VoucherCode, AccountId, returnValue)

                        If r.Status = ResponseStatus.Success AndAlso Not returnValue Is Nothing Then
                            Me.Add(returnValue)
                        End If
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Voucher Code {1} from the collection.", ex.Message, VoucherCode))
                End Try

                Return returnValue
            End Get
        End Property

        Public ReadOnly Property IsAvailable() As VoucherCollection
            Get
                Dim returnValue As New VoucherCollection
                Dim filter As New HelmCollectionFilter
                ' A single timestamp is taken so every criterion compares against the same
                ' instant.
                Dim currentTicks As Long = DateTime.UtcNow.Ticks

                'See if the Date field of the collection is within the Start and End Date fields.
                'Also, ensure that the object is enabled.

                filter.Criteria.Add(New HelmCollectionFilterCriteria("IsEnabled", FilterOperators.EqualTo, Boolean.TrueString))
                ' Properties are named as strings. Renaming IsEnabled, AvailableStartDateTicks or
                ' AvailableEndDateTicks in Voucher must be matched here.
                filter.Criteria.Add(New HelmCollectionFilterCriteria("AvailableStartDateTicks", FilterOperators.LessThanOrEqualTo, currentTicks.ToString))
                Dim endCriteria As New HelmCollectionFilterCriteria("AvailableEndDateTicks", FilterOperators.GreaterThanOrEqualTo, currentTicks.ToString)
                ' A voucher without an end date (-777745684) stays available.
                endCriteria.AddCriteria(New HelmCollectionFilterCriteria("AvailableEndDateTicks", FilterOperators.EqualTo, "-777745684"), FilterAssociationEnum.Or)
                filter.Criteria.Add(endCriteria)

                Me.Filter(filter, returnValue)

                Return returnValue
            End Get
        End Property
#End Region

#Region "Contains"
        ''' <summary>
        ''' <para>Determines if an object is contained in a Helm object collection based on a Voucher Code and AccountId.</para>
        ''' </summary>
        ''' 
        ''' <param name="VoucherCode">The Voucher Code to look for.</param>
        ''' <param name="AccountId">The Account Id to look for.</param>
        ''' <param name="VoucherRef">A reference to a Voucher object.</param>
        ''' 
        ''' <returns>
        ''' <para>True if the object was found, otherwise False.</para>
        ''' <remarks>For more information, please see the help topic for this method.</remarks>
        ''' </returns>

        Friend Overloads Function Contains(ByVal VoucherCode As String, ByVal AccountId As Integer, ByRef VoucherRef As Voucher) As Boolean
            ' Builds the key in the same format as Voucher.Key. For example, "ABC" and 42 look up
            ' "ABC|42".
            Return MyBase.Contains(VoucherCode & "|" & AccountId, VoucherRef)
        End Function
#End Region

    End Class

#End Region

End Namespace
