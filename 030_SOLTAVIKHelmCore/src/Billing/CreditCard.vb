Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.Core.Security
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Threading

Namespace Billing
    ''' <summary>
    ''' Credit Card class
    ''' </summary>
    Public NotInheritable Class CreditCard
        Inherits HelmDataObject

#Region "Scoped Variables"
        Private Const ClassName As String = "CreditCard"
        Private _creditCardId As Integer
        Private _accountId As Integer
        Private _parentAccount As Account
        Private _cardTypeName, _friendlyName, _cardNumber, _cardPrefix, _cardSuffix, _cardHolderName, _holderAddressLine1 As String
        Private _holderAddressLine2, _holderAddressLine3, _holderTown, _holderCounty, _holderCountyCode, _holderCountryCode, _holderPostCode As String
        Private _startMonth, _startYear, _expiryMonth, _expiryYear As Short
        Private _issueNumber As Short
        Private _isDefault As Boolean
        Private _errorCount As Byte
        ' non db
        Private _cardVerificationNumber As String
#End Region

#Region "Constructors"
        ''' <summary>
        ''' The constructor - an instance of this object type can only be created from
        ''' within the assembly
        ''' </summary>
        ''' <param name="CreditCardId">The unique Id of the Credit Card in the database</param>
        ''' <param name="AccountId">The unique Id of the Account that owns this object in the database</param>
        ''' <param name="CardTypeName">The Credit Card type name</param>
        ''' <param name="FriendlyName">The Credit Card's friendly name</param>
        ''' <param name="CardNumber">The Credit Card's encrypted number</param>
        ''' <param name="CardPrefix">The first four digits of the Credit Card Number</param>
        ''' <param name="CardSuffix">The last four digits of the Credit Card Number</param>
        ''' <param name="CardHolderName">The Name of the Credit Card holder</param>
        ''' <param name="HolderAddressLine1">The 1st line of the Credit Card address</param>
        ''' <param name="HolderAddressLine2">The 2nd line of the Credit Card address</param>
        ''' <param name="HolderAddressLine3">The 3rd line of the Credit Card address</param>
        ''' <param name="HolderTown">The town of the Credit Card address</param>
        ''' <param name="HolderCounty">The county of the Credit Card address</param>
        ''' <param name="HolderCountyCode">The county code of the Credit Card address</param>
        ''' <param name="HolderCountryCode">The country code of the Credit Card address</param>
        ''' <param name="HolderPostCode">The postcode of the Credit Card address</param>
        ''' <param name="StartMonth">The month the Credit Card begins</param>
        ''' <param name="StartYear">The year the Credit Card begins</param>
        ''' <param name="ExpiryMonth">The month the Credit Card expires</param>
        ''' <param name="ExpiryYear">The year the Credit Card expires</param>
        ''' <param name="IssueNumber">The Credit Car issue number</param>
        ''' <param name="IsDefault">Indicates if this is the account holders default Credit Card or not</param>
        ''' <param name="ErrorCount">The count of transaction failures using this Credit Card</param>
        ''' <param name="CreationDate">The date the Credit Card was created</param>
        ''' <param name="LastModifiedDate">The date the Credit Card was last modified</param>
        Friend Sub New(ByVal CreditCardId As Integer, ByVal AccountId As Integer, ByVal CardTypeName As String, ByVal FriendlyName As String, _
            ByVal CardNumber As String, ByVal CardPrefix As String, ByVal CardSuffix As String, ByVal CardHolderName As String, _
            ByVal HolderAddressLine1 As String, ByVal HolderAddressLine2 As String, ByVal HolderAddressLine3 As String, ByVal HolderTown As String, _
            ByVal HolderCounty As String, ByVal HolderCountyCode As String, ByVal HolderCountryCode As String, ByVal HolderPostcode As String, _
            ByVal StartMonth As Short, ByVal StartYear As Short, ByVal ExpiryMonth As Short, ByVal ExpiryYear As Short, _
            ByVal IssueNumber As Short, ByVal IsDefault As Boolean, ByVal ErrorCount As Byte, ByVal CreationDate As Date, _
            ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _creditCardId = CreditCardId
            _accountId = AccountId
            _cardTypeName = CardTypeName
            _friendlyName = FriendlyName
            _cardNumber = CardNumber
            _cardPrefix = CardPrefix
            _cardSuffix = CardSuffix
            _cardHolderName = CardHolderName
            _holderAddressLine1 = HolderAddressLine1
            _holderAddressLine2 = HolderAddressLine2
            _holderAddressLine3 = HolderAddressLine3
            _holderTown = HolderTown
            _holderCounty = HolderCounty
            _holderCountyCode = HolderCountyCode
            _holderCountryCode = HolderCountryCode
            _holderPostCode = HolderPostcode
            _startMonth = StartMonth
            _startYear = StartYear
            _expiryMonth = ExpiryMonth
            _expiryYear = ExpiryYear
            _issueNumber = IssueNumber
            _isDefault = IsDefault
            _errorCount = ErrorCount

            ' Only an id of -1 marks a new card. Every other id, including zero, is treated as an
            ' existing row.
            IsNew = (_creditCardId = -1)
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' True - if the card number isn't available (when obtained from a raw SQL query),
        ''' otherwise false
        ''' </summary>
        Public ReadOnly Property IsCardNumberReEntryRequired() As Boolean
            Get
                ' The marker text stands for a card number that was not loaded with the card.
                ' Matching ignores case.
                Return (String.Compare(Me.CardNumber(False), "!$%NULL%$!", True, System.Globalization.CultureInfo.InvariantCulture) = 0)
            End Get
        End Property
        ''' <summary>
        ''' Returns a string that represents whether the Credit Card's full card number has
        ''' been provided (when obtained from a raw SQL query), and whether it is available for use, 
        ''' i.e. expiry dates vs start dates
        ''' </summary>
        Public ReadOnly Property Availability() As String
            Get
                Dim mResBuilder As New System.Text.StringBuilder()
                ' Messages are added in a fixed order and joined with ", ": re-entry needed, then
                ' expired, then not started. A usable card gives an empty string.
                If (String.Compare(Me.CardNumber(False), "!$%NULL%$!", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                    mResBuilder.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCard", 1))
                End If

                ' A card stays valid through its whole expiry month. With expiry month 3 in the
                ' current year, it is available in month 3 and expired from month 4.
                If ((Me.ExpiryYear < Date.Now.Year) OrElse ((Date.Now.Year = Me.ExpiryYear) AndAlso (Me.ExpiryMonth < Date.Now.Month))) Then
                    If (mResBuilder.Length > 0) Then
                        mResBuilder.Append(", ")
                        mResBuilder.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCard", 2))
                    Else
                        mResBuilder.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCard", 2))
                    End If
                End If

                ' A start year or month of zero counts as not yet valid. The year and month
                ' setters reject zero, so a zero can only arrive through the constructor.
                If ((Me.StartYear = 0) OrElse (Me.StartMonth = 0) OrElse (Me.StartYear > Date.Now.Year) OrElse _
                    ((Me.StartYear = Date.Now.Year) AndAlso (Me.StartMonth > Date.Now.Month))) Then
                    If (mResBuilder.Length > 0) Then
                        mResBuilder.Append(", ")
                        mResBuilder.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCard", 3))
                    Else
                        mResBuilder.Append(TranslationEngine.GetInstance().Translation.Translate("ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCard", 3))
                    End If
                End If

                Return mResBuilder.ToString()
            End Get
        End Property
        ''' <summary>
        ''' True - if the Credit Card is available for use, i.e. expiry dates vs start dates,
        ''' otherwise false
        ''' </summary>
        Public ReadOnly Property IsAvailable() As Boolean
            Get
                Dim mIsAvailable As Boolean = True

                ' The same three tests as Availability, which is not called here. A change to one
                ' check must be made in both places. The checks use the local clock, not UTC.
                If ((String.Compare(Me.CardNumber(False), "!$%NULL%$!", True, System.Globalization.CultureInfo.InvariantCulture) = 0) OrElse (Me.ExpiryYear < Date.Now.Year) OrElse ((Date.Now.Year = Me.ExpiryYear) AndAlso _
                     (Me.ExpiryMonth < Date.Now.Month))) Then
                    mIsAvailable = False
                ElseIf ((Me.StartYear = 0) OrElse (Me.StartMonth = 0) OrElse (Me.StartYear > Date.Now.Year) OrElse _
                    ((Me.StartYear = Date.Now.Year) AndAlso (Me.StartMonth > Date.Now.Month))) Then

                    mIsAvailable = False
                End If

                Return mIsAvailable
            End Get
        End Property
        ''' <summary>
        ''' Gets or sets the Credit Card's verification number
        ''' </summary>
        Public Property CardVerificationNumber() As String
            Get
                Return _cardVerificationNumber
            End Get
            Set(ByVal value As String)
                _cardVerificationNumber = value
            End Set
        End Property
        ''' <summary>
        ''' Get's the parent account
        ''' </summary>
        Public ReadOnly Property ParentAccount() As Account
            Get
                ' The account is loaded on first use and then kept. If the load leaves it as
                ' Nothing, every later read tries again.
                If (_parentAccount Is Nothing) Then
                    Call AccountEngine.GetInstance().GetAccount(_accountId, _parentAccount)
                End If

                Return _parentAccount
            End Get
        End Property
        ''' <summary>
        ''' Reads the Direct Payment Gateways enabled within the Super user's account
        ''' and returns the first enabled Direct Payment Gateway that is supports the
        ''' Credit Card type, otherwise returns nothing
        ''' </summary>
        Public ReadOnly Property PaymentGateway() As DirectPaymentGateway
            Get
                Dim mDirectPaymentGateway As DirectPaymentGateway = Nothing
                Dim mProperty As DirectPaymentGatewayProperty

                ' Gateways come from the parent of the card's owning account. The first enabled
                ' gateway in list order wins. A card type named X looks for a gateway property
                ' named CreditCardTypeX whose value is "true", ignoring case.
                For Each mGateway As DirectPaymentGateway In Me.ParentAccount.Parent.Billing.DirectPaymentGateways
                    If mGateway.Enabled Then
                        mProperty = mGateway.GatewayProperty("CreditCardType" & Me.CardTypeName)
                        If ((Not mProperty Is Nothing) AndAlso (String.Compare(mProperty.Value, "true", True, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
                            mDirectPaymentGateway = mGateway
                            Exit For
                        End If
                    End If
                Next
                ' The gateway is found again on every read and is not cached. No match logs an
                ' error and returns Nothing.
                If (mDirectPaymentGateway Is Nothing) Then
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "PaymentGateway", String.Format("No direct gateway can be found that supports: {0}", Me.CardTypeName))
                End If

                Return mDirectPaymentGateway
            End Get
        End Property
        ''' <summary>
        ''' Returns the card number using the format XXXX **** **** XXXX
        ''' </summary>
        Public ReadOnly Property DisplayCardNumber() As String
            Get
                Return (Me.CardPrefix & " **** **** " & Me.CardSuffix)
            End Get
        End Property
        ''' <summary>
        ''' Gets the unique Id of the Credit Card in the database
        ''' </summary>
        Public ReadOnly Property CreditCardId() As Integer
            Get
                Return _creditCardId
            End Get
        End Property
        ''' <summary>
        ''' Gets or sets the unique Id of the Account that owns this object in the database
        ''' </summary>
        Public Property AccountId() As Integer
            Get
                Return _accountId
            End Get
            Set(ByVal value As Integer)
                If (_accountId <> value) Then
                    _accountId = value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the name of the Credit Card holder
        ''' </summary>
        Public Property CardHolderName() As String
            Get
                Return _cardHolderName
            End Get
            Set(ByVal Value As String)
                ' Unlike the address setters, this setter does no permission check.
                If (Value <> _cardHolderName) Then
                    _cardHolderName = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card number
        ''' </summary>
        Default Friend ReadOnly Property CardNumber(ByVal Decrypt As Boolean) As String
            Get
                Dim mCardNumber As String = _cardNumber
                ' The marker text is never passed to Decrypt. It is returned as is, even when
                ' Decrypt is True.
                If (Decrypt AndAlso (String.Compare(_cardNumber, "!$%NULL%$!", True, System.Globalization.CultureInfo.InvariantCulture) <> 0)) Then
                    mCardNumber = CardEncryption.Decrypt(_cardNumber)
                End If
                Return mCardNumber
            End Get
        End Property

        ''' <summary>
        ''' Gets the Credit Card Prefix (first 4 numbers)
        ''' </summary>
        Public ReadOnly Property CardPrefix() As String
            Get
                Return _cardPrefix
            End Get
        End Property
        ''' <summary>
        ''' Gets the Credit Card Suffix (last 4 numbers)
        ''' </summary>
        Public ReadOnly Property CardSuffix() As String
            Get
                Return _cardSuffix
            End Get
        End Property
        ''' <summary>
        ''' Gets or sets the Credit Card type name
        ''' </summary>
        Public Property CardTypeName() As String
            Get
                Return _cardTypeName
            End Get
            Set(ByVal Value As String)
                ' This setter also does no permission check.
                If (Value <> Me.CardTypeName) Then
                    _cardTypeName = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the Credit Card's friendly name
        ''' </summary>
        Public Property FriendlyName() As String
            Get
                Return _friendlyName
            End Get
            Set(ByVal Value As String)
                ' This comparison is case-sensitive. Without the UpdateCreditCard permission the
                ' new value is dropped silently, with no error. Callers must read the property
                ' back to see whether it changed.
                If ((String.Compare(Value, _friendlyName, False) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _friendlyName = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holders 1st address line
        ''' </summary>
        Public Property HolderAddressLine1() As String
            Get
                Return _holderAddressLine1
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderAddressLine1, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderAddressLine1 = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holders 2nd address line
        ''' </summary>
        Public Property HolderAddressLine2() As String
            Get
                Return _holderAddressLine2
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderAddressLine2, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderAddressLine2 = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holders 3rd address line
        ''' </summary>
        Public Property HolderAddressLine3() As String
            Get
                Return _holderAddressLine3
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderAddressLine3, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderAddressLine3 = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holders town
        ''' </summary>
        Public Property HolderTown() As String
            Get
                Return _holderTown
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderTown, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderTown = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holders county (name)
        ''' </summary>
        Public Property HolderCounty() As String
            Get
                Dim mSelectedCounty As String = String.Empty
                Dim mCountry As Country
                Dim mCounty As County

                ' With no county code, the free-text county is returned. With a code, the name
                ' comes from the geographic settings. If the country itself is not found, the
                ' result is an empty string rather than the free text.
                If (String.IsNullOrEmpty(_holderCountyCode)) Then
                    mSelectedCounty = _holderCounty
                Else
                    mCountry = SystemSetting.GeographicSettings.Countries.Entry(Me.HolderCountryCode)
                    If (Not mCountry Is Nothing) Then
                        mCounty = mCountry.Counties.Entry(_holderCountyCode)
                        If (Not mCounty Is Nothing) Then
                            mSelectedCounty = mCounty.Name
                        Else
                            ' An unknown code falls back to the free-text county.
                            mSelectedCounty = _holderCounty
                        End If
                    End If
                End If

                Return mSelectedCounty
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderCounty, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderCounty = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the county code for the Credit Card holder's address
        ''' </summary>
        Public Property HolderCountyCode() As String
            Get
                Dim mGeoCounty As County = Nothing
                Dim mGeoCountry As Country = Nothing

                ' This lookup is exact and case-sensitive. Once the field holds the marker text,
                ' no further lookups happen.
                If (String.Compare(_holderCountyCode, "!$%NULL%$!", False, System.Globalization.CultureInfo.InvariantCulture) <> 0) Then
                    ' Reading this property validates the stored code against the geographic
                    ' settings on every read. If the country or the county is unknown, the field
                    ' is overwritten with the marker for good. IsDirty is not set, so the change
                    ' is only saved if something else marks the card dirty.
                    mGeoCountry = SystemSetting.GeographicSettings.Countries.Entry(Me.HolderCountryCode)
                    If (mGeoCountry Is Nothing) Then
                        _holderCountyCode = "!$%NULL%$!"
                    Else
                        mGeoCounty = mGeoCountry.Counties.Entry(_holderCountyCode, mGeoCountry.CountryCode)
                        If (mGeoCounty Is Nothing) Then
                            _holderCountyCode = "!$%NULL%$!"
                        End If
                    End If
                End If
                Return _holderCountyCode
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderCountyCode, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderCountyCode = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holder's country
        ''' </summary>
        Public Property HolderCountryCode() As String
            Get
                Return _holderCountryCode
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderCountryCode, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderCountryCode = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the Credit Card holder's postcode
        ''' </summary>
        Public Property HolderPostcode() As String
            Get
                Return _holderPostCode
            End Get
            Set(ByVal Value As String)
                If ((String.Compare(_holderPostCode, Value) <> 0) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _holderPostCode = Value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the month that the Credit Card becomes invalid
        ''' </summary>
        Public Property ExpiryMonth() As Short
            Get
                Return _expiryMonth
            End Get
            Set(ByVal Value As Short)
                ' Months outside 1 to 12 are ignored without error. The value is also ignored
                ' without the UpdateCreditCard permission.
                If ((Value > 0) AndAlso (Value < 13)) Then
                    If ((_expiryMonth <> Value) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                        If (Value <> _expiryMonth) Then
                            _expiryMonth = Value
                            IsDirty = True
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the yaer that the Credit Card becomes invalid
        ''' </summary>
        Public Property ExpiryYear() As Short
            Get
                Return _expiryYear
            End Get
            Set(ByVal Value As Short)
                ' Zero and negative years are ignored without error.
                If ((Value > 0) AndAlso (Value <= Short.MaxValue)) Then
                    If ((_expiryYear <> Value) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                        If (Value <> _expiryYear) Then
                            _expiryYear = Value
                            IsDirty = True
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the expiry date in the format MMYY
        ''' </summary>
        Public ReadOnly Property ExpiryDate() As String
            Get
                Dim mExpiryDate As String = ""
                ' With no expiry month, the result is an empty string even when a year is set.
                If (Me.ExpiryMonth > 0) Then
                    Dim mExpiryYear As Short
                    ' A four-digit year keeps its last two digits. Month 7 with a year ending in
                    ' 31 gives "0731". Years up to 99 are used as they are and padded, so year 5
                    ' gives "05".
                    If (Me.ExpiryYear > 99) Then
                        mExpiryYear = Short.Parse(Me.ExpiryYear.ToString.Substring(Me.ExpiryYear.ToString.Length - 2))
                    Else
                        mExpiryYear = Me.ExpiryYear
                    End If
                    mExpiryDate = Me.ExpiryMonth.ToString("00") & mExpiryYear.ToString("00")
                End If
                Return mExpiryDate
            End Get
        End Property

        ''' <summary>
        ''' Gets the start date in the format MMYY
        ''' </summary>
        Public ReadOnly Property StartDate() As String
            Get
                Dim mStartDate As String = ""
                ' Same MMYY rule as ExpiryDate. A zero start month gives an empty string, which is
                ' how a card with no start date is sent to the gateway.
                If (Me.StartMonth > 0) Then
                    Dim mStartYear As Short
                    If (Me.StartYear > 99) Then
                        mStartYear = Short.Parse(Me.StartYear.ToString.Substring(Me.StartYear.ToString.Length - 2))
                    Else
                        mStartYear = Me.StartYear
                    End If
                    mStartDate = Me.StartMonth.ToString("00") & mStartYear.ToString("00")
                End If
                Return mStartDate
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the month that the Credit Card becomes valid
        ''' </summary>
        Public Property StartMonth() As Short
            Get
                Return _startMonth
            End Get
            Set(ByVal Value As Short)
                ' Months outside 1 to 12 are ignored without error, so a start month can be set
                ' but never cleared back to zero.
                If ((Value > 0) AndAlso (Value < 13)) Then
                    If ((_startMonth <> Value) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                        If (Value <> _startMonth) Then
                            _startMonth = Value
                            IsDirty = True
                        End If
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the year that the Credit Card becomes valid
        ''' </summary>
        Public Property StartYear() As Short
            Get
                Return _startYear
            End Get
            Set(ByVal Value As Short)
                ' Zero and negative years are ignored, so a start year can be set but never
                ' cleared back to zero.
                If ((Value > 0) AndAlso (Value <= Short.MaxValue)) Then
                    If ((_startYear <> Value) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                        If (Value <> _startYear) Then
                            _startYear = Value
                            IsDirty = True
                        End If
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets the Credit Card's issue number
        ''' </summary>
        Public Property IssueNumber() As Short
            Get
                Return _issueNumber
            End Get
            Set(ByVal Value As Short)
                ' Any value, including zero or a negative number, is accepted when it differs and
                ' the permission is held.
                If ((_issueNumber <> Value) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    If (Value <> Me.IssueNumber) Then
                        _issueNumber = Value
                        IsDirty = True
                    End If
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets or sets if the Credit Card is the default Credit Card for the Account that
        ''' owns it
        ''' </summary>
        Public Property IsDefault() As Boolean
            Get
                Return _isDefault
            End Get
            Set(ByVal Value As Boolean)
                If ((_isDefault <> Value) AndAlso (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard"))) Then
                    _isDefault = Value
                    IsDirty = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Gets the count of transaction failures made using this Credit Card
        ''' </summary>
        Public ReadOnly Property ErrorCount() As Byte
            Get
                ' The count is a Byte, so its range is 0 to 255.
                Return _errorCount
            End Get
        End Property
        ''' <summary>
        ''' Returns the object's unique key in the database - must be overridden with the 
        ''' appropriate code in classes that inherit from HelmDataObject
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' An unsaved card has the key "-1", so every unsaved card shares one key in a
                ' collection.
                Return _creditCardId.ToString()
            End Get
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Sets a new Credit Card number (decrypted needed)
        ''' </summary>
        ''' <param name="CardNumber"></param>
        Public Sub SetCardNumber(ByVal CardNumber As String)
            ' A new number is only accepted while the stored number is the marker text. Otherwise
            ' the call does nothing and raises no error. CardNumber must be the plain number; it
            ' is encrypted before storing. CardPrefix and CardSuffix are not updated from it.
            If (String.Compare(_cardNumber, "!$%NULL%$!", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                _cardNumber = CardEncryption.Encrypt(CardNumber)
                IsDirty = True
            End If
        End Sub
        ''' <summary>
        ''' Attempts to determine if the Credit Card details are valid
        ''' </summary>
        ''' <param name="AccountId">The explicit Account Id that the Credit Card belongs to</param>
        ''' <param name="CardTypeName">The Credit Card type name</param>
        ''' <param name="FriendlyName">The Credit Card's friendly name</param>
        ''' <param name="CardNumber">The card number as printed on the credit card; it is encrypted here</param>
        ''' <param name="CardHolderName">The Name of the Credit Card holder</param>
        ''' <param name="HolderAddressLine1">The 1st line of the Credit Card address</param>
        ''' <param name="HolderAddressLine2">The 2nd line of the Credit Card address</param>
        ''' <param name="HolderAddressLine3">The 3rd line of the Credit Card address</param>
        ''' <param name="HolderTown">The town of the Credit Card address</param>
        ''' <param name="HolderCounty">The county of the Credit Card address</param>
        ''' <param name="HolderCountyCode">The county code of the Credit Card address</param>
        ''' <param name="HolderCountryCode">The country code of the Credit Card address</param>
        ''' <param name="HolderPostcode">The postcode of the Credit Card address</param>
        ''' <param name="StartMonth">The month the Credit Card begins</param>
        ''' <param name="StartYear">The year the Credit Card begins</param>
        ''' <param name="ExpiryMonth">The month the Credit Card expires</param>
        ''' <param name="ExpiryYear">The year the Credit Card expires</param>
        ''' <param name="IssueNumber">The Credit Car issue number</param>
        ''' <param name="IsDefault">Indicates if this is the account holders default Credit Card or not</param>
        ''' <param name="CreditCardRef"></param>
        Public Shared Function Validate(ByVal AccountId As Integer, ByVal CardTypeName As String, ByVal FriendlyName As String, ByVal CardNumber As String, _
            ByVal CardHolderName As String, ByVal HolderAddressLine1 As String, ByVal HolderAddressLine2 As String, ByVal HolderAddressLine3 As String, _
          ByVal HolderTown As String, ByVal HolderCounty As String, ByVal HolderCountyCode As String, ByVal HolderCountryCode As String, _
          ByVal HolderPostcode As String, ByVal StartMonth As Short, ByVal StartYear As Short, ByVal ExpiryMonth As Short, _
          ByVal ExpiryYear As Short, ByVal IssueNumber As Short, ByVal IsDefault As Boolean, ByRef CreditCardRef As CreditCard) As Result

            Dim mResult As Result = Nothing
            ' Creation and modification times are the same UTC instant for a card that has not
            ' been saved.
            Dim mNow As DateTime = Date.UtcNow

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ValidateCreditCard", "Attempting to validate a Credit Card.")
            Try
                ' Argument evaluation takes the first and last four characters of CardNumber
                ' before any object exists. So a number shorter than four characters, or Nothing,
                ' throws here and falls into the Catch. CreditCardRef then keeps whatever the
                ' caller passed in. The number is encrypted here, because the constructor
                ' does not encrypt it. The prefix and suffix come from the plain text.
                CreditCardRef = New CreditCard(-1, AccountId, CardTypeName, FriendlyName, CardEncryption.Encrypt(CardNumber), CardNumber.Substring(0, 4), CardNumber.Substring(CardNumber.Length - 4, 4), CardHolderName, _
                       HolderAddressLine1, HolderAddressLine2, HolderAddressLine3, HolderTown, HolderCounty, HolderCountyCode, HolderCountryCode, _
                       HolderPostcode, StartMonth, StartYear, ExpiryMonth, ExpiryYear, IssueNumber, IsDefault, 0, mNow, mNow)
                ' The card is created even when the compulsory field check fails. CreditCardRef is
                ' filled whatever the result is.
                mResult = CreditCardEngine.CheckCompulsoryFields(CreditCardRef)
            Catch mSOLTAVIKException As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ValidateCreditCard", String.Format("The exception {0} occurred while attempting to create a Credit Card.", mSOLTAVIKException.Message))
                mResult = New Result()
                mResult.SetResponse(ResponseStatus.NonFatalError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                mResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Credit Card: {0}.", mSOLTAVIKException.StackTrace)
            End Try

            Return mResult
        End Function
        ''' <summary>
        ''' Gets a populated credit card object to be used by the gateway
        ''' </summary>
        Friend Function GetCreditCardDetails() As CreditCardDetails

            ' An empty verification number is passed. The CardVerificationNumber property is not
            ' used by this overload.
            Return GetCreditCardDetails("")

        End Function
        ''' <summary>
        ''' Gets a populated credit card object to be used by the gateway
        ''' </summary>
        Friend Function GetCreditCardDetails(ByVal CardVerificationNumber As String) As CreditCardDetails

            ' The card number is decrypted here. A card holding the marker text passes that text
            ' on as the number. An issue number of zero is sent as "0".
            Return New CreditCardDetails(Me.CardNumber(True), Me.CardTypeName, Me.ParentAccount.Name, Me.CardHolderName, Me.StartDate, Me.ExpiryDate, Me.IssueNumber.ToString(), _
                CardVerificationNumber, Me.ParentAccount.EmailAddress, Me.HolderAddressLine1, Me.HolderAddressLine2, _
                     Me.HolderAddressLine3, Me.HolderTown, Me.HolderPostcode, Me.HolderCounty, Me.HolderCountryCode)

        End Function
        ''' <summary>
        ''' Writes a Direct Payment Audit entry
        ''' </summary>
        ''' <param name="Value">The value of the transaction</param>
        ''' <param name="TransactionType">The transaction type (Payment, Refund)</param>
        ''' <param name="Status">The status of the transaction (Payment.Refund success, error, fraud)</param>
        Friend Function WriteAuditEntry(ByVal Value As Decimal, ByVal TransactionType As EnumDirectPaymentAuditTransactionType, ByVal Status As EnumDirectPaymentAuditStatus) As Result

            Dim mInvoiceAudit As DirectPaymentAudit = Nothing
            ' The audit object created by the engine is not returned; only the result is.
            Return DirectPaymentAuditEngine.Create(Me.ParentAccount.AccountId, Me, Value, TransactionType, Status, mInvoiceAudit)

        End Function
        ''' <summary>
        ''' Attempts to save the Credit Card
        ''' </summary>
        Public Shadows Function Save() As Result

            Dim mResult As Result = Nothing
            Dim mDirty As Boolean = IsDirty

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Credit Card Id {0}.", _creditCardId))
            ' The passphrase check comes before the base save. With no passphrase, nothing is
            ' written and the base save is never attempted.
            If (SystemSetting.Passphrase.Length = 0) Then
                mResult = New Result()
                mResult.SetResponse(ResponseStatus.NonFatalError, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError")
                mResult.AdvancedErrors = "No passphrase has been set."
            Else
                ' The base save must succeed first. Only then are change and permission checks
                ' made. The permission is only checked when there is something to write, so an
                ' unchanged card reports success without it.
                mResult = MyBase.Save()
                If (mResult.Status = ResponseStatus.Success) Then
                    If (IsDirty OrElse IsNew) Then
                        If (PermissionEngine.GetInstance().CheckPermission("UpdateCreditCard")) Then
                            Try
                                ' The modified time is set before the engine save so that the
                                ' stored row carries it.
                                LastModifiedDateUTC = Date.UtcNow
                                mResult = CreditCardEngine.Save(Me)
                                If (mResult.Status = ResponseStatus.Success) Then
                                    mResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardSuccess")
                                    ' On success the engine result carries the row id. A new card
                                    ' leaves the -1 id behind here, and Key changes with it.
                                    _creditCardId = mResult.GetInteger()
                                End If
                            Catch mSOLTAVIKException As Exception
                                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Credit Card.", mSOLTAVIKException.Message))
                                mResult.SetResponse(ResponseStatus.NonFatalError, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError")
                                mResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Credit Card: {0}.", mSOLTAVIKException.StackTrace)
                            End Try
                        Else
                            ' This log line requires the current thread principal to be a
                            ' UserPrincipal whose identity is a UserIdentity. Any other principal
                            ' makes the cast throw, and this is outside the Try.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Credit Card.", CType(CType(Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                            mResult.SetResponse(ResponseStatus.NonFatalError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Credit Card Id {0}. A save is not required.", _creditCardId))
                        mResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardSuccess", String.Format("friendlyname={0}", _friendlyName))
                    End If
                End If
            End If

            Return mResult
        End Function
        ''' <summary>
        ''' Attempts to delete the Credit Card
        ''' </summary>
        Public Overrides Function Delete() As Result

            Dim mResult As Result = Nothing
            Dim mInnerResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Credit Card Id: {0}.", _creditCardId))
            ' The base delete must succeed before the permission check and the engine delete.
            mResult = MyBase.Delete()
            If (mResult.Status = ResponseStatus.Success) Then
                If (PermissionEngine.GetInstance().CheckPermission("DeleteCreditCard")) Then
                    Try
                        Dim mHasTransactions As Boolean = False
                        If (Not mHasTransactions) Then
                            mInnerResult = CreditCardEngine.Delete(Me)
                            If (mInnerResult.Status = ResponseStatus.Success) Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Credit Card Id: {0}.", _creditCardId))
                                mResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardSuccess", String.Format("friendlyname={0}", _friendlyName))
                                ' The object is only flagged deleted after the engine confirms the
                                ' delete. On failure the engine result is attached as a child for
                                ' detail.
                                IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Credit Card Id: {0}).", _creditCardId))
                                mResult.SetResponse(ResponseStatus.NonFatalError, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("friendlyname={0}", _friendlyName))
                                mResult.AppendChild(mInnerResult)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Credit Card Id as it has active transactions against it: {0}).", _creditCardId))
                            mResult.SetResponse(ResponseStatus.NonFatalError, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("friendlyname={0}", _friendlyName))
                            mResult.AdvancedErrors = "The Credit Card has active transactions against it."
                        End If
                    Catch mSOLTAVIKException As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Credit Card.", mSOLTAVIKException.Message))
                        mResult.SetResponse(ResponseStatus.NonFatalError, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingCreditCardError", String.Format("friendlyname={0}", _friendlyName))
                        mResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Credit Card: {0}.", mSOLTAVIKException.StackTrace)
                    End Try
                Else
                    ' Same cast as in Save. It needs a UserPrincipal with a UserIdentity on the
                    ' current thread, outside any Try.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Credit Card.", CType(CType(Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                    mResult.SetResponse(ResponseStatus.NonFatalError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return mResult
        End Function
#End Region

    End Class
    ''' <summary>
    ''' A collection of Credit Cards
    ''' </summary>
    Public NotInheritable Class CreditCardCollection
        Inherits HelmObjectList(Of CreditCard)

#Region "Scoped Variables"
        Private Const ClassName As String = "CreditCardCollection"
#End Region

#Region "Constructors"
        ''' <summary>
        ''' The default constructor
        ''' </summary>
        Public Sub New()
            MyBase.New()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Gets a CreditCard object from the collection by its position in the list
        ''' </summary>
        ''' <param name="Index">The position in the collection of the CreditCard to retrieve</param>
        ''' <remarks>
        ''' An exception will be thrown if the index value specified is less than zero or greater
        ''' than the number of objects in the collection</remarks>
        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As CreditCard
            Get
                ' An index below zero, or not below Count, throws.
                Return MyBase.Item(Index)
            End Get
        End Property
        ''' <summary>
        ''' Gets a CreditCard object from the collection by its unique Id
        ''' </summary>
        Public Overloads ReadOnly Property Entry(ByVal CreditCardId As Integer) As CreditCard
            Get
                Dim mCreditCard As CreditCard = Nothing
                Dim mResult As Result = Nothing

                Try
                    ' On a cache miss the card is read from the database and added. A card that is
                    ' not found is not cached, so each later miss goes to the database again.
                    If (Not Contains(CreditCardId, mCreditCard)) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Credit Card Id {0} is not in the collection. Attempting to retrieve the Credit Card from the database.", CreditCardId))
                        mResult = CreditCardEngine.GetCreditCard(CreditCardId, mCreditCard)
                        If ((mResult.Status = ResponseStatus.Success) AndAlso (Not mCreditCard Is Nothing)) Then
                            Add(mCreditCard)
                        End If
                    End If
                Catch mSOLTAVIKException As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Credit Card Id {1} from the collection.", mSOLTAVIKException.Message, CreditCardId))
                End Try

                Return mCreditCard
            End Get
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Attempts to retrieve a CreditCard object from the collection by its unique Id
        ''' </summary>
        ''' <param name="CreditCardId">The unique Id of the Credit Card to fetch</param>
        ''' <param name="CreditCardRef">A reference to a CreditCard object that the fetched object 
        ''' can be copied to</param>
        Public Overloads Function Contains(ByVal CreditCardId As Integer, ByRef CreditCardRef As CreditCard) As Boolean
            ' The id is matched as text against each card's Key, so -1 matches unsaved cards.
            Return MyBase.Contains(CreditCardId.ToString(), CreditCardRef)
        End Function
#End Region

    End Class
End Namespace
