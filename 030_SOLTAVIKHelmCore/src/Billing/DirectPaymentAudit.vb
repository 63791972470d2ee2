Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Namespace Billing
#Region " Direct Payment Audit "
''' <summary>
''' A credit cards audit log.
''' </summary>
Public NotInheritable Class DirectPaymentAudit
    Inherits HelmDataObject
    ''' <summary>
    ''' This name tags every log entry written by this class.
    ''' </summary>
    Private Const ClassName As String = "DirectPaymentAudit"

#Region " Member Variables "
    ''' <summary>
    ''' This is -1 for an entry not yet stored; the constructor sets IsNew from that. It is replaced
    ''' by the engine's id after a successful Save.
    ''' </summary>
    Private _directPaymentAuditId As Integer          ' _directPaymentAuditId
    Private _accountId As Integer                     ' _accountId
    ''' <summary>
    ''' This is loaded on first use of ParentAccount from _accountId; the constructor does not set
    ''' it.
    ''' </summary>
    Private _parentAccount As Account                 ' _parentAccount
    Private _creditCardId As Integer                  ' _creditCardId
    Private _cardNumber As String                     ' _cardNumber
    Private _cardTypeName As String                   ' _cardTypeName
    ''' <summary>
    ''' This holds DateTime ticks that are always read as UTC. For example, 0 is 1 January 0001
    ''' 00:00 UTC.
    ''' </summary>
    Private _transactionDateTime As Long              ' _transactionDateTime
    Private _amount As Decimal                        ' _amount
    Private _transactionType As EnumDirectPaymentAuditTransactionType      ' _transactionType
    Private _status As EnumDirectPaymentAuditStatus   ' _status
    ''' <summary>
    ''' This is filled on first use of Card and is never reset, so later changes to the card are not
    ''' seen by this object.
    ''' </summary>
    Private _card As CreditCard = Nothing                             ' _card
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Creates a new instance of DirectPaymentAudit from information 
    ''' stored in the Helm database.
    ''' </summary>
    Friend Sub New(ByVal DirectPaymentAuditId As Integer, _
                   ByVal AccountId As Integer, _
                   ByVal CreditCardId As Integer, _
                   ByVal CardNumber As String, _
                   ByVal CardTypeName As String, _
                   ByVal TransactionDateTime As Long, _
                   ByVal Amount As Decimal, _
                   ByVal TransactionType As EnumDirectPaymentAuditTransactionType, _
                   ByVal Status As EnumDirectPaymentAuditStatus, _
                   ByVal CreationDate As DateTime, _
                   ByVal LastModifiedDate As DateTime)

        ' Initialize MyBase
        MyBase.New(CreationDate, LastModifiedDate)

        ' Log information about the constructor
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "Constructor", _
                "Creating a new object instance.")

        ' Set the truth
        _directPaymentAuditId = DirectPaymentAuditId
        _accountId = AccountId
        _creditCardId = CreditCardId
        ' This value is kept only until Card resolves; CardNumber then overwrites it with the
        ' card's display number.
        _cardNumber = CardNumber
        ' This may hold the "!$%NULL%$!" marker, which CardTypeName replaces from the card.
        _cardTypeName = CardTypeName
        _transactionDateTime = TransactionDateTime
        _amount = Amount
        _transactionType = TransactionType
        _status = Status

        ' Set the New(er) state
        IsNew = _directPaymentAuditId = -1
    End Sub ' New
#End Region

#Region " Properties "
    ''' <value>The parent account.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property ParentAccount() As Account
        Get
            ' If the lookup leaves the account unset, this returns Nothing, and the next read
            ' tries again.
            If _parentAccount Is Nothing Then
                ' Attempt to retrieve the account
                AccountEngine.GetInstance.GetAccount(_accountId, _parentAccount)
            End If

            ' Return what is there
            Return _parentAccount
        End Get
    End Property

    ''' <value>The direct payment audit's identifier.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property DirectPaymentAuditId() As Integer
        Get
            Return _directPaymentAuditId
        End Get
    End Property

    ''' <value>The account's identifier.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <value>The credit card's identifier.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property CreditCardId() As Integer
        Get
            Return _creditCardId
        End Get
    End Property

    ''' <value>The credit card's number.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property CardNumber() As String
        Get
            ' Reading this property replaces the stored number with the card's display number
            ' whenever the card resolves, and marks the object dirty. A plain read can therefore
            ' make the next Save submit the entry to the engine.
            If Not Card Is Nothing Then
                _cardNumber = Card.DisplayCardNumber
                IsDirty = True
            End If
            Return _cardNumber
        End Get
    End Property

    ''' <value>The credit card's type name.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property CardTypeName() As String
        Get
            ' The type name is taken from the card only when the stored value is the "!$%NULL%$!"
            ' marker. Any other stored value is kept even if the card's type differs. Filling it
            ' in marks the object dirty.
            If _cardTypeName = "!$%NULL%$!" AndAlso Not Card Is Nothing Then
                _cardTypeName = Card.CardTypeName
                IsDirty = True
            End If
            Return _cardTypeName
        End Get
    End Property

    ''' <value>The transaction's date and time in UTC format.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property TransactionDateTimeUTC() As DateTime
        Get
            ' Ticks outside the DateTime range make the constructor throw
            ' ArgumentOutOfRangeException.
            Return New DateTime(_transactionDateTime, DateTimeKind.Utc)
        End Get
    End Property

    ''' <value>The transaction's date and time in local format.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property TransactionDateTimeLocal() As DateTime
        Get
            ' The conversion uses the time zone of the machine running the code, so the same entry
            ' can show different local times on different servers.
            Return New DateTime(_transactionDateTime, DateTimeKind.Utc).ToLocalTime
        End Get
    End Property

    ''' <value>The transaction's amount.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property Amount() As Decimal
        Get
            Return _amount
        End Get
    End Property

    ''' <value>The transaction's type.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property TransactionType() As EnumDirectPaymentAuditTransactionType
        Get
            Return _transactionType
        End Get
    End Property

    ''' <value>The transaction's status.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property Status() As EnumDirectPaymentAuditStatus
        Get
            Return _status
        End Get
    End Property

    ''' <value>The credit card associated with this audit.</value>
    ''' <remarks>A read-only value.</remarks>
    Public ReadOnly Property Card() As CreditCard
        Get
            ' The card is fetched once and cached. If the fetch fails, this returns Nothing and
            ' each later read retries. CardNumber and CardTypeName depend on this.
            If _card Is Nothing Then
                ' Attempt to retrieve the credit card
                CreditCardEngine.GetCreditCard(_creditCardId, _card)
            End If

            ' Return what we have
            Return _card
        End Get
    End Property

    ''' <value>The direct payment audit's key.</value>
    ''' <remarks>A read-only value.</remarks>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' This key is what the collection's Contains matches against.
            Return _directPaymentAuditId.ToString
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' The base save runs first and its failure is returned unchanged. The engine is called only
    ''' when the object is dirty or new; otherwise the result is a success with no write. On success
    ''' the id becomes the engine's integer result, so Key changes with it. A new entry's Key "-1"
    ''' becomes the stored id.
    ''' </summary>
    Public Overrides Function Save() As Result
        ' Create our message
        Dim mResult As Result = Nothing
        ' On a successful save, this result's integer carries the stored entry's id.
        Dim mDetailResult As Result = Nothing
        Dim mIsDirty As Boolean

        ' Save the dirty flag before it gets cleared in the call the MyBase
        mIsDirty = IsDirty

        ' Log the attempt
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "Save", _
                String.Format("Attempting to save DirectPaymentAudit Id {0}.", _directPaymentAuditId))

        ' Try to save the base object
        mResult = MyBase.Save()

        ' Have we already failed?
        If mResult.Status <> ResponseStatus.Success Then
            ' Yes, return the result 
            Return mResult
        End If

        ' Is the object dirty?
        If mIsDirty OrElse IsNew Then
            ' Yes, submit it to the broker
            Try
                ' Set the last modified date
                LastModifiedDateUTC = DateTime.UtcNow

                ' Save the object
                mDetailResult = DirectPaymentAuditEngine.Save(Me)

                ' Was the save a success?
                If mDetailResult.Status = ResponseStatus.Success Then
                    ' Yes, this object successfully saved
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "Save", _
                        String.Format("Successfully saved DirectPaymentAudit Id {0} for Account Id {1}.", _directPaymentAuditId, _accountId))

                    ' Set the response
                    mResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditSuccess")

                    ' Update the audit id
                    _directPaymentAuditId = mDetailResult.GetInteger
                Else
                    ' There was a problem
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "Save", _
                            String.Format("Failed to save DirectPaymentAudit Id {0} for Account Id {1}.", _directPaymentAuditId, _accountId))

                    ' Set the response
                    mResult.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditError")

                    ' Append the result detail
                    mResult.AppendChild(mDetailResult)
                End If
            Catch e As Exception
                ' There was a problem
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                        ClassName, _
                        "Save", _
                        String.Format("The exception {0} occurred while attempting to save the DirectPaymentAudit.", e.Message))

                ' Set the response
                mResult.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditError")

                ' Append the result detail
                mResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DirectPaymentAudit: {0}.", e.StackTrace)
            End Try
        Else
            ' Tell the caller that there was not save needed
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                    ClassName, _
                    "Save", _
                    String.Format("No data has changed for DirectPaymentAudit Id {0}. A save is not required.", _directPaymentAuditId))

            ' Set the response
            mResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditSuccess")
        End If

        ' Return the result
        Return mResult
    End Function

    ''' <summary>
    ''' The base delete runs first and its failure is returned unchanged. The engine delete needs
    ''' the "DeleteCreditCard" permission. IsDeleted is set only when the engine reports success.
    ''' Response code 2 separates delete results from save results, which use 1.
    ''' </summary>
    Public Overrides Function Delete() As Result
        ' Create our message
        Dim mResult As Result = Nothing
        Dim mDetailResult As Result = Nothing

        ' Log the attempt
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "Delete", _
                String.Format("Attempting to delete the DirectPaymentAudit Id: {0}.", _directPaymentAuditId))

        ' Try to delete the base object
        mResult = MyBase.Delete

        ' Have we already failed?
        If mResult.Status <> ResponseStatus.Success Then
            ' Yes, return the result 
            Return mResult
        End If

        ' Are we authorized?
        If PermissionEngine.GetInstance.CheckPermission("DeleteCreditCard") Then
            ' Attempt to delete the object
            Try
                ' Delete the object
                mDetailResult = DirectPaymentAuditEngine.Delete(Me)

                ' Was the delete a success?
                If mDetailResult.Status = ResponseStatus.Success Then
                    ' Yes, this object successfully deleted
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "Delete", _
                            String.Format("Successfully deleted DirectPaymentAudit Id: {0}.", _directPaymentAuditId))

                    ' Set the response
                    mResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditSuccess")

                    ' Mark the object as deleted
                    IsDeleted = True
                Else
                    ' No, there was a problem
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "Delete", _
                            String.Format("Failed to delete DirectPaymentAudit Id: {0}).", _directPaymentAuditId))

                    ' Set the response
                    mResult.SetResponse(ResponseStatus.Error, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditError")

                    ' Append the result detail
                    mResult.AppendChild(mDetailResult)
                End If
            Catch e As Exception
                ' Yes, there was a problem
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          ClassName, _
                          "Delete", _
                          String.Format("The exception {0} occurred while attempting to delete the DirectPaymentAudit.", e.Message))

                ' Set the response
                mResult.SetResponse(ResponseStatus.Error, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDirectPaymentAuditError")

                ' Append the result detail
                mResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DirectPaymentAudit: {0}.", e.StackTrace)
            End Try
        Else
            ' No, there was a problem
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      ClassName, _
                      "Delete", _
                      String.Format("The Account Id: {0} has insufficient permissions to delete a DirectPaymentAudit.", CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))

            ' Set the response
            mResult.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Return the result
        Return mResult
    End Function

#End Region

End Class ' DirectPaymentAudit
#End Region

#Region " Direct Payment Audit collection "
''' <summary>
''' Contains a strongly-typed collection of <see cref="DirectPaymentAudit">DirectPaymentAudit</see> objects.
''' </summary>
Public NotInheritable Class DirectPaymentAuditCollection
    Inherits HelmObjectList(Of DirectPaymentAudit)
    ''' <summary>
    ''' This name tags every log entry written by this collection.
    ''' </summary>
    Private Const ClassName As String = "DirectPaymentAuditCollection"

#Region " Constructors "
    Public Sub New()
        ' Log information about the constructor
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "Constructor", _
                "Creating a new object instance.")
    End Sub
#End Region

#Region " Properties "
    ''' <value>The information stored at the specified index.</value>
    Public Overloads ReadOnly Property Item(ByVal Index As Integer) As DirectPaymentAudit
        Get
            ' Index is positional and separate from the audit id; use Entry to look up by id.
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <value>The information stored for the specified direct payment audit.</value>
    Public ReadOnly Property Entry(ByVal DirectPaymentAuditId As Integer) As DirectPaymentAudit
        Get
            ' This stays Nothing when the id is neither cached nor found. Exceptions are logged
            ' and swallowed, so callers must check for Nothing rather than catch.
            Dim mDirectPaymentAudit As DirectPaymentAudit = Nothing
            Dim mResult As Result = Nothing

            ' Attempt to retrieve the audit
            Try
                ' The lookup goes through the string key, which matches DirectPaymentAudit.Key. An
                ' entry saved after being added stays under its old key until it is re-added.
                If Not Contains(DirectPaymentAuditId, mDirectPaymentAudit) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "Entry", _
                            String.Format("Credit Card Id {0} is not in the collection. Attempting to retrieve the Credit Card from the database.", DirectPaymentAuditId))

                    ' The direct payment audit was not in the collection, try to get it from the database
                    mResult = DirectPaymentAuditEngine.GetDirectPaymentAudit(DirectPaymentAuditId, mDirectPaymentAudit)

                    ' Only a successful lookup that returns an object is cached. Failed or empty
                    ' lookups are not remembered, so each later request for that id goes back to
                    ' storage.
                    If mResult.Status = ResponseStatus.Success AndAlso Not mDirectPaymentAudit Is Nothing Then
                        ' Add us to the local collection
                        Add(mDirectPaymentAudit)
                    End If
                End If
            Catch e As Exception
                ' There was a problem
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                        ClassName, _
                        "Entry", _
                        String.Format("The exception {0} occurred while attempting to retrieve the Credit Card Id {1} from the collection.", e.Message, DirectPaymentAuditId))
            End Try

            ' Return what we found
            Return mDirectPaymentAudit
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <returns>Whether the <see cref="DirectPaymentAudit">DirectPaymentAudit</see> is in the collection.</returns>
    Public Overloads Function Contains(ByVal DirectPaymentAuditId As Integer, ByRef DirectPaymentAuditRef As DirectPaymentAudit) As Boolean
        ' The id is converted to its string form because the base list is keyed by Key. For
        ' example, id 42 is looked up as "42".
        Return MyBase.Contains(DirectPaymentAuditId.ToString, DirectPaymentAuditRef)
    End Function
#End Region

End Class ' DirectPaymentAuditCollection
#End Region

End Namespace ' SOLTAVIK.Helm.Core.Billing
