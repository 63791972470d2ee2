Option Explicit On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.Core.Billing.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports System.Xml
Imports System.Text

Namespace Billing
''' <summary>
''' Provides classes to create/query transactions
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class BillingMakePayment

#Region " Declarations "

    ''' <summary>
    ''' Passed as the class name in Log.Debug entries.
    ''' </summary>
    Private Const ClassName As String = "BillingMakePayment"

    ' Properties relating to all Gateways
    Private _vendorEmail As String = ""
    Private _vendorName As String = ""
    Private _order As Order
    Private _transId As String
    Private _accountId As Integer
    Private _parentAccountId As Integer
    Private _orderRef As String = ""
    Private _invoiceRef As String = ""
    Private _AccountFormBasedPaymentGatewayId As Integer
    ''' <summary>
    ''' Each payment method overwrites _amount and _transId, and the form-based ones also overwrite
    ''' _gatewayObj. The public properties therefore describe only the most recent call on this
    ''' instance.
    ''' </summary>
    Private _amount As Decimal
    Private _description As String = ""
    Private _preAuthPaymentRef As String = ""
    Private _orderId As Integer
    Private _currencyObj As CurrencySetting
    Private _loginFirstName As String = ""
    Private _loginSurname As String = ""
    Private _accountName As String = ""
    Private _accountCompanyName As String = ""
    Private _addressLine1 As String = ""
    Private _addressLine2 As String = ""
    Private _addressLine3 As String = ""
    Private _city As String = ""
    Private _county As String = ""
    Private _postcode As String = ""
    Private _countryCode As String = ""
    Private _telNo As String = ""
    Private _email As String = ""
    Private _siteRootURL As String = ""
    Private _callbackURL As String = ""
    ''' <summary>
    ''' Set only by the form-based Pay overloads; CallbackURL reads it.
    ''' </summary>
    Private _gatewayObj As AccountFormBasedPaymentGateway

    'Vars used in Direct Payments
    Private _cardHolderName As String = ""
    Private _cardNumber As String = ""
    Private _cardType As String = ""
    Private _startDate As String = ""
    Private _expiryDate As String = ""
    Private _issueNumber As String = ""

#End Region

#Region " Constructor "

    ''' <summary>
    ''' The constructor takes a login object and an account object, and retrieves all the vars necessary to pass through to the payment
    ''' gateway.
    ''' </summary>
    ''' <param name="LoginObj"></param>
    ''' <param name="AccountObj"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal LoginObj As Login, ByVal AccountObj As Account)
        ' Delegates with an empty site root, so every URL property built from _siteRootURL returns
        ' a relative path.
        Me.New(String.Empty, AccountObj)
    End Sub

    ''' <summary>
    ''' The constructor allows a site root url to be passed which provides the start of the URL in the payment gateway so that the value can be returned to the same site. 
    ''' </summary>
    ''' <param name="SiteRootURL">The URL (i.e. http://www.site.example </param>
    ''' <param name="AccountObj">Account Object</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal SiteRootURL As String, ByVal AccountObj As Account)

        ' Default Singleton objects
        Dim InvoiceObj As Invoice = Nothing
        Dim OrderObj As Order = Nothing

        ' Define Account objects
        Dim VendorAccountObj As SOLTAVIK.Helm.Core.Account
        ' Parent may be Nothing. Vendor name and email then stay "" and ParentAccountId stays 0.
        VendorAccountObj = AccountObj.Parent

        'Populate Vendor details
        If Not VendorAccountObj Is Nothing Then

            _vendorName = VendorAccountObj.Name
            _vendorEmail = VendorAccountObj.EmailAddress

        End If

        'Populate account details
        _accountId = AccountObj.AccountId
        If Not VendorAccountObj Is Nothing Then _parentAccountId = VendorAccountObj.AccountId
        _currencyObj = AccountObj.Billing.Currency

        _accountName = AccountObj.Name
        _accountCompanyName = AccountObj.CompanyName

        ' Only the SiteRootURL constructor fills the login names and the site root.
        _loginFirstName = AccountObj.PrimaryLogin.FirstName
        _loginSurname = AccountObj.PrimaryLogin.LastName

        _addressLine1 = AccountObj.AddressLine1
        _addressLine2 = AccountObj.AddressLine2
        _addressLine3 = AccountObj.AddressLine3
        _county = AccountObj.CountyName
        _postcode = AccountObj.Postcode
        _countryCode = AccountObj.CountryCode
        _county = AccountObj.CountyName
        _city = AccountObj.Town
        _telNo = ""
        _email = AccountObj.EmailAddress

        _siteRootURL = SiteRootURL

    End Sub

    ''' <summary>
    ''' The constructor takes an account object, and retrieves all the vars necessary to pass through to the payment
    ''' gateway.
    ''' </summary>
    ''' <param name="AccountObj">Account Object</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal AccountObj As Account)

        ' Default Singleton objects
        Dim InvoiceObj As Invoice = Nothing
        Dim OrderObj As Order = Nothing

        ' Define Account objects
        Dim VendorAccountObj As SOLTAVIK.Helm.Core.Account
        ' Unlike the SiteRootURL constructor, this one leaves Forenames, Surname and the site root
        ' empty, so placeholders for them expand to nothing.
        VendorAccountObj = AccountObj.Parent

        'Populate Vendor details
        If Not VendorAccountObj Is Nothing Then

            _vendorName = VendorAccountObj.Name
            _vendorEmail = VendorAccountObj.EmailAddress

        End If

        'Populate account details
        _accountId = AccountObj.AccountId
        If Not VendorAccountObj Is Nothing Then _parentAccountId = VendorAccountObj.AccountId
        _currencyObj = AccountObj.Billing.Currency

        _accountName = AccountObj.Name
        _accountCompanyName = AccountObj.CompanyName

        _addressLine1 = AccountObj.AddressLine1
        _addressLine2 = AccountObj.AddressLine2
        _addressLine3 = AccountObj.AddressLine3
        _county = AccountObj.CountyName
        _postcode = AccountObj.Postcode
        _countryCode = AccountObj.CountryCode
        _county = AccountObj.CountyName
        _city = AccountObj.Town
        _telNo = ""
        _email = AccountObj.EmailAddress

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Return the list of available data items that can be used to build
    ''' HTML editor control.
    ''' </summary>
    ''' <returns>List of String</returns>	
    Public Shared Function AvailableDataItems() As List(Of String)

        ' An empty delimiter returns the bare property names.
        Return BillingMakePayment.AvailableDataItems("")

    End Function

    ''' <summary>
    ''' Return list of available data items that can be used
    ''' to build HTML editor control.
    ''' </summary>
    ''' <param name="Delimiter">Delimiter used to separate 
    ''' data item name, so it can be indentified in the HTML
    ''' text.</param>
    ''' <returns>List of String</returns>
    Public Shared Function AvailableDataItems(ByVal Delimiter As String) As List(Of String)

        Dim ReturnList As New List(Of String)
        ' Reflects over this class's own public properties. Only those marked HelmPublicProperty
        ' are listed, so FormBasedPaymentGatewayId and CustomTags never appear in the result.
        Dim PropertyInfoArray() As System.Reflection.PropertyInfo = System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.GetProperties

        Dim CustomAttribute() As Object
        Dim PropertyInfoObj As System.Reflection.PropertyInfo

        For Each PropertyInfoObj In PropertyInfoArray

            ' Get attributes associated with the property
            CustomAttribute = PropertyInfoObj.GetCustomAttributes(GetType(HelmPublicPropertyAttribute), True)

            If CustomAttribute.Length > 0 Then

                ' Add to list
                ReturnList.Add(Delimiter & PropertyInfoObj.Name & Delimiter)

            End If

        Next

        Return ReturnList

    End Function

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Gets a unique invoice reference
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <HelmPublicProperty()> _
    Public ReadOnly Property InvoiceReference() As String
        Get
            Return _invoiceRef
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property CallbackURL() As String
        Get
            ' Only valid after a form-based Pay has stored the gateway in _gatewayObj. Before that
            ' _gatewayObj is Nothing and reading this throws NullReferenceException. No separator
            ' is added between the site root and the gateway's CallbackURL.
            Return _siteRootURL & _
                   _gatewayObj.CallbackURL
        End Get

    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property StatementsURL() As String
        Get
            ' With an empty site root, as the Login/Account and Account-only constructors leave
            ' it, this is a relative path. For account 42 it ends in
            ' "Statements.aspx?AccountId=42".
            Return _siteRootURL & _
                   "/Interface/Billing_Statement/Statements.aspx?AccountId=" & _
                   AccountId
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property ParentAccountId() As Integer
        Get
            Return _parentAccountId
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property OrderRef() As String
        Get
            Return _orderRef
        End Get
    End Property

    <HelmPublicProperty()> _
    Public Property TransactionId() As String
        Get
            Return _transId
        End Get
        Set(ByVal Value As String)
            _transId = Value
        End Set
    End Property

    Public ReadOnly Property FormBasedPaymentGatewayId() As Integer
        Get
            Return _AccountFormBasedPaymentGatewayId
        End Get
    End Property


    <HelmPublicProperty()> _
    Public ReadOnly Property Amount() As String
        Get
            ' Formatted with the thread's current culture, so the decimal separator follows it:
            ' 12.5 becomes "12.50", or "12,50" under a comma culture.
            Return _amount.ToString("0.00")
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AmountWithoutDecimals() As String
        Get
            Dim actualAmount As String = ""
            ' Amount in hundredths as a whole number: 12.34 becomes "1234". Convert.ToInt32 rounds
            ' half to even, so 12.345 gives "1234". It throws OverflowException from about
            ' 21474836.48 upwards.
            actualAmount = Convert.ToInt32(_amount * 100).ToString
            Return actualAmount

        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property ParentAccountName() As String
        Get
            Return _vendorName
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property ParentAccountEmail() As String
        Get
            Return _vendorEmail
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property Forenames() As String
        Get
            Return _loginFirstName
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AccountName() As String
        Get
            Return _accountName
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AccountCompanyName() As String
        Get
            Return _accountCompanyName
        End Get
    End Property


    <HelmPublicProperty()> _
    Public ReadOnly Property Surname() As String
        Get
            Return _loginSurname
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property FullName() As String
        Get
            ' With the Account-only constructor both names are empty, so this returns a single
            ' space.
            Return Me.Forenames & " " & Me.Surname
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AddressLine1() As String
        Get
            Return _addressLine1
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AddressLine2() As String
        Get
            Return _addressLine2
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property AddressLine3() As String
        Get
            Return _addressLine3
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property SingleLineAddress() As String
        Get
            ' Declare variables
            Dim ReturnString As New StringBuilder(_addressLine1)

            ' Build up ReturnString, add carriage return as needed
            If _addressLine2.Length > 0 Then ReturnString.Append(Convert.ToChar(13) & AddressLine2)
            If _addressLine3.Length > 0 Then ReturnString.Append(Convert.ToChar(13) & AddressLine3)

            Return ReturnString.ToString

        End Get
    End Property


    <HelmPublicProperty()> _
    Public ReadOnly Property City() As String
        Get
            Return _city
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property Town() As String
        Get
            ' Town and City both return _city, and State and County both return _county, so a
            ' gateway can use either placeholder name.
            Return _city
        End Get
    End Property


    <HelmPublicProperty()> _
    Public ReadOnly Property County() As String
        Get
            Return _county
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property State() As String
        Get
            Return _county
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property Zip() As String
        Get
            Return _postcode
        End Get
    End Property
    <HelmPublicProperty()> _
    Public ReadOnly Property PostCode() As String
        Get
            Return _postcode
        End Get
    End Property


    <HelmPublicProperty()> _
    Public ReadOnly Property CountryCode() As String
        Get
            Return _countryCode
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property TelNo() As String
        Get
            ' Always empty, because every constructor sets _telNo to "".
            Return _telNo
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property Email() As String
        Get
            Return _email
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property CardHolderName() As String
        Get
            Return _cardHolderName
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property CardNumber() As String
        Get
            Return _cardNumber
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property CardType() As String
        Get
            Return _cardType
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property StartDate() As String
        Get
            Return _startDate
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property ExpiryDate() As String
        Get
            Return _expiryDate
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property IssueNumber() As String
        Get
            Return _issueNumber
        End Get
    End Property

    <HelmPublicProperty()> _
    Public ReadOnly Property DateTimeStamp() As String
        Get
            ' Declare variables
            Dim DateTimeObj As DateTime = DateTime.UtcNow
            Dim dateTimeSpan As TimeSpan

            ' Find out how many seconds have elapsed since the Unix epoch
            Dim UnixEpoch As New DateTime(1970, 1, 1)
            Dim Epoch As Integer

            dateTimeSpan = DateTimeObj - UnixEpoch
            ' Whole seconds from the Unix epoch to the current UTC time. The epoch value has
            ' Unspecified kind, which DateTime subtraction ignores. CInt rounds to the nearest
            ' second, half to even, so the stamp can be up to half a second ahead of the clock.
            Epoch = CInt(dateTimeSpan.TotalSeconds)

            Return Epoch.ToString

        End Get
    End Property

    Public ReadOnly Property CustomTags() As TagTextValueCollection
        Get
            Dim returnList As New TagTextValueCollection
            ' "today" uses the server's local date, unlike DateTimeStamp, which is taken from UTC.
            returnList.Add(New TagTextValue("today", Utility.FormatDisplayDate(Date.Now.Date)))

            Return returnList

        End Get
    End Property

#End Region

#Region " Deferred Methods "

    ''' <summary>
    ''' Loads the direct payment gateway processing dll named in the gateway's config file and creates
    ''' an instance of the class that inherits from DirectPaymentGatewayBase.
    ''' </summary>
    ''' <param name="PaymentGatewayObj">The direct payment gateway</param>
    ''' <param name="SpecialProcessingObj">Returns the gateway processing object</param>
    ''' <returns>Returns a Result containing any error response.</returns>
    ''' <remarks></remarks>
    Private Function LoadProcessingDll(ByVal PaymentGatewayObj As DirectPaymentGateway, ByRef SpecialProcessingObj As DirectPaymentGatewayBase) As Result

        'Declare variables
        Dim ReturnValue As New Result
        ' ReturnValue starts as OK below. SpecialProcessingObj is therefore set exactly when this
        ' method returns OK. Every other path returns FailureError and leaves SpecialProcessingObj
        ' as the caller passed it.
        Dim ConfigPath As String
        Dim EnumDllValue As String = ""

        'Response messages
        ReturnValue.SetResponse(ResponseStatus.OK, _
                      ResponseModuleId.Billing, _
                      "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                      "BillingCreditCardSuccess")

        'Look for extra processing dll
        ConfigPath = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") & "\PaymentGateways\" & PaymentGatewayObj.GatewayGuid & "\config.xml"

        ' The config is read from <InstallationPath>\PaymentGateways\<GatewayGuid>\config.xml.
        ' InstallationPath comes from the registry value, so each gateway has its own folder.
        If IO.File.Exists(ConfigPath) Then

            Dim DocumentObj As New XmlDocument
            DocumentObj.Load(ConfigPath)

            'The xml schema for a config file of a plugin must contain the following:
            ' Node > Must contain a node called '<assembly>' which contains the assembly settings, these are mandatory
            ' Node attributes :
            '   FullyQualifiedName=? : This determines the namespace and classname in dotnet dot seperated ? format
            '   DLLName=? : This is the name of the file that the assembly is located in
            ' e.g.
            '<?xml version="1.0"?>
            '<configuration>
            '  <assembly FullyQualifiedName="SOLTAVIK.Helm.Gateways.Direct.WorldPay.Benelux" DLLName="SOLTAVIK.Helm.Gateways.Direct.WorldPay.Benelux"/>
            '   etc...
            ' </configuration>
            '
            Dim xmlNode As XmlNode = DocumentObj.SelectSingleNode("/configuration/assembly")
            Dim DllFullPath As String = ""

            ' If the assembly node or the FullyQualifiedName attribute is missing, DllFullPath
            ' stays empty. File.Exists reports False for it, so the method ends in the
            ' cannot-locate branch, and that response replaces any set here.
            If Not xmlNode Is Nothing Then

                ' Get the FullyQualifiedName attribute, which is mandatory
                Dim AttrObj As XmlAttribute = xmlNode.Attributes("FullyQualifiedName")

                If Not AttrObj Is Nothing Then

                    EnumDllValue = AttrObj.InnerText

                    ' The DLL file name is the FullyQualifiedName value plus ".dll", in the same
                    ' gateway folder. The DLLName attribute shown in the sample is not read, so
                    ' the file must carry the class's full dotted name.
                    DllFullPath = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") & "\PaymentGateways\" & PaymentGatewayObj.GatewayGuid & "\" & AttrObj.Value & ".dll"

                End If

            Else

                ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                        ResponseModuleId.DirectPayment, _
                                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                        "BillingRegisterCardDetailsError", _
                                        String.Format("Cannot locate Direct Payment Gateway dll={0}", DllFullPath))
                ReturnValue.AdvancedErrors = String.Format("Badly formatted config file:={0}", ConfigPath)

            End If

            If IO.File.Exists(DllFullPath) Then

                Try

                    ' Load dll in memory
                    ' Use LoadFrom rather than LoadFile - LoadFrom searches the .NET path for dependant dlls, i.e. SOLTAVIK.Base.dll
                    Dim AssemblyObj As System.Reflection.Assembly
                    ' LoadFrom keeps the assembly loaded for the life of the AppDomain. A later
                    ' call with the same path reuses it, so a replaced DLL is only picked up after
                    ' the process restarts.
                    AssemblyObj = System.Reflection.Assembly.LoadFrom(DllFullPath)

                    ' Loop thru assembly looking for class that implements DirectPaymentGatewayBase
                    Dim AssemblyTypeArray() As System.Type = AssemblyObj.GetTypes
                    Dim AssemblyTypeObjPlugin As Type = Nothing
                    Dim AssemblyTypeObj As Type

                    ' The first type in GetTypes order that derives from DirectPaymentGatewayBase
                    ' is used, so a gateway DLL should hold only one such class. IsSubclassOf does
                    ' not match the base class itself.
                    For Each AssemblyTypeObj In AssemblyTypeArray

                        ' If found, we have located the processing dll class
                        If AssemblyTypeObj.IsSubclassOf(GetType(DirectPaymentGatewayBase)) Then

                            AssemblyTypeObjPlugin = AssemblyTypeObj
                            Exit For

                        End If

                    Next

                    If Not AssemblyTypeObjPlugin Is Nothing Then

                        ' If found create instance
                        SpecialProcessingObj = CType(Activator.CreateInstance(AssemblyTypeObjPlugin), DirectPaymentGatewayBase)

                    Else
                        ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                        ResponseModuleId.DirectPayment, _
                                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                        "BillingRegisterCardDetailsError")
                        ReturnValue.AdvancedErrors = String.Format("Assembly dll Does not contain a class which inherits from DirectPaymentGatewayBase:={0}", DllFullPath)

                    End If

                Catch ExceptionObj As System.Reflection.TargetInvocationException

                    ' Activator.CreateInstance wraps an exception thrown by the plugin's
                    ' constructor in TargetInvocationException. The inner exception separates a
                    ' licensing refusal from other constructor errors. A licensing refusal is
                    ' UnlicensedProductException, reported under the Licensing module with the
                    ' class name as its message.
                    If Not ExceptionObj.InnerException Is Nothing Then

                        If ExceptionObj.InnerException.GetType Is GetType(Exceptions.UnlicensedProductException) Then

                            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Licensing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingRegisterCardDetailsError", "MESSAGE=" & EnumDllValue)

                        Else
                            ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                            ResponseModuleId.CreditCard, _
                                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                            "BillingRegisterCardDetailsError")
                            ReturnValue.AdvancedErrors = String.Format("direct payment gateway module dll:={0} Msg:={1}", DllFullPath, ExceptionObj.InnerException.Message)

                        End If

                    Else

                        ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                            ResponseModuleId.CreditCard, _
                                            "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                            "BillingRegisterCardDetailsError")
                        ReturnValue.AdvancedErrors = String.Format("direct payment gateway module dll:={0} Msg:={1}", DllFullPath, ExceptionObj.Message)

                    End If

                Catch ExceptionObj As Exception
                    ' Reached for other load errors, for example a bad image from LoadFrom, or a
                    ' ReflectionTypeLoadException from GetTypes when a dependency of the plugin
                    ' cannot be found.
                    ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                        ResponseModuleId.CreditCard, _
                                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                        "BillingRegisterCardDetailsError", _
                                        String.Format("Failed loading additional processing dll={0}", DllFullPath))
                    ReturnValue.AdvancedErrors = String.Format("direct payment gateway module dll:={0} Msg:={1}", DllFullPath, ExceptionObj.Message)
                End Try

            Else

                ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                        ResponseModuleId.PaymentGateway, _
                                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                        "BillingRegisterCardDetailsError")
                ReturnValue.AdvancedErrors = String.Format("Cannot locate direct payment module gateway dll file:={0}", DllFullPath)

            End If

        Else

            ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                    ResponseModuleId.DirectPayment, _
                                    "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                    "BillingRegisterCardDetailsError")
            ReturnValue.AdvancedErrors = String.Format("Cannot locate direct payment gateway module config file:={0}", ConfigPath)

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Part of the 2 stage process for processing a Deferred Payment - First get an authorisation
    ''' for a pending credit card charge.
    ''' </summary>
    ''' <param name="TransCreditObj">The transaction credit of the pending charge</param>
    ''' <returns>Returns a Result containing any error response.</returns>
    ''' <remarks></remarks>
    Public Function AuthoriseDeferredPayment(ByRef TransCreditObj As TransactionCredit) As Result

        ' Declare variables
        Dim ReturnValue As New Result
        Dim CreditCardObj As CreditCard = Nothing
        Dim PaymentGatewayObj As DirectPaymentGateway

        ' Looks up the card stored against the pending credit and asks that card's gateway plugin
        ' to authorise the charge. Each failure path writes a Log.Debug entry and also returns a
        ' FailureError result.
        ReturnValue = CreditCardEngine.GetCreditCard(TransCreditObj.CreditCardId, CreditCardObj)
        PaymentGatewayObj = Nothing

        If ReturnValue.Status = ResponseStatus.OK Then

            ' Get payment gateway
            PaymentGatewayObj = CreditCardObj.PaymentGateway

            If Not PaymentGatewayObj Is Nothing Then

                ' Do not sent an amount as this is a deferred payment which doesn't send the amount to the payment gateway
                ' Just send the authorisation number and the card details which is displayed in the confirmation email from the
                ' payment gateway
                _amount = Nothing

                ' Assign unique transactionId
                _transId = Guid.NewGuid.ToString

                ' At this point _amount is zero, because Nothing on a Decimal is 0. Amount
                ' therefore reads "0.00" and AmountWithoutDecimals "0" during this call. _transId
                ' is a fresh Guid for every call, so a retry never reuses an id.
                Dim SpecialProcessingObj As DirectPaymentGatewayBase = Nothing
                ReturnValue = LoadProcessingDll(PaymentGatewayObj, SpecialProcessingObj)

                If ReturnValue.Status = ResponseStatus.OK Then

                    Dim HashTableObj As New Hashtable
                    Dim DirectPaymentPropertiesObj As New Base.Provider.ProviderData

                    Dim DirectPaymentAuditObj As DirectPaymentAudit = Nothing
                    ' Copy  Credit Card Gateway (Template) properties to Provider object
                    Dim PropertyObj As DirectPaymentGatewayProperty

                    For Each PropertyObj In PaymentGatewayObj.GatewayProperties

                        DirectPaymentPropertiesObj.SetParameter(PropertyObj.PropertyName, PropertyObj.Value)

                    Next

                    ' Load additional properties not stored as part of the Credit Card Gateway (Template) properties
                    DirectPaymentPropertiesObj.SetParameter("TransactionId", _transId)
                    DirectPaymentPropertiesObj.SetParameter("TransCreditPaymentRef", TransCreditObj.PaymentRef)
                    DirectPaymentPropertiesObj.SetParameter("TransCreditAuthNo", TransCreditObj.AuthorisationNumber)
                    DirectPaymentPropertiesObj.SetParameter("Amount", TransCreditObj.Value.ToString("0.00"))

                    ' Call Direct Credit Card processor to execute transaction
                    ReturnValue = SpecialProcessingObj.AuthoriseDeferredPayment(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails, TransCreditObj.GetTransactionDetails)

                    ' On OK the credit object, passed ByRef, gets its PaymentRef replaced. Nothing
                    ' here saves it, so the caller has to call Save for the new reference to
                    ' persist.
                    If ReturnValue.Status = ResponseStatus.OK Then

                        ' If card charge was successful, update the transaction with the new payment ref
                        TransCreditObj.PaymentRef = DirectPaymentPropertiesObj.GetParameter("TransCreditPaymentRef").Value

                    End If

                Else

                    ' As this can be called from a batch job we need to LOG errors
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AuthoriseDeferredPayment", "Could not load the Gateway plugin.")

                    ReturnValue.SetResponse(ResponseStatus.FailureError, _
                                        ResponseModuleId.Plugin, _
                                        "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                        "BillingMakePaymentError")

                End If

            Else

                'Audit failure here
                ' As this can be called from a batch job we need to LOG errors
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AuthoriseDeferredPayment", "The gateway associated with the credit card cannot be retrieved.")

                ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.PaymentGateway, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")

            End If

        Else
            ' As this can be called from a batch job we need to LOG errors
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AuthoriseDeferredPayment", "The origial credit card cannot be retrieved.")

            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.CreditCard, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Part of the 2 stage process for cancelling a Deferred Payment - Deferred payments have previously been authorised
    ''' using a unique authorisation number, now cancel the authorisation
    ''' </summary>
    ''' <param name="CreditCardObj"></param>
    ''' <param name="AccountObj"></param>
    ''' <param name="TransCreditObj"></param>
    ''' <returns>Returns a Result containing any error response.</returns>
    ''' <remarks></remarks>
    Public Function CancelDeferredPayment(ByVal CreditCardObj As CreditCard, _
                                          ByVal AccountObj As Account, _
                                          ByVal TransCreditObj As TransactionCredit) As Result

        ' Declare variables
        Dim ReturnValue As New Result
        Dim PaymentGatewayObj As DirectPaymentGateway = Nothing
        Dim ClientIPAddress As String = ""
        Dim SessionId As String = ""

        ' CreditCardObj is dereferenced straight away and must not be Nothing; its PaymentGateway
        ' selects the plugin that performs the cancellation.
        PaymentGatewayObj = CreditCardObj.PaymentGateway

        If Not PaymentGatewayObj Is Nothing Then

            ' Do not sent an amount as this is a deferred payment which doesn't send the amount to the payment gateway
            ' Just send the authorisation number and the card details which is displayed in the confirmation email from the
            ' payment gateway
            _amount = Nothing

            ' Assign unique transactionId
            _transId = Guid.NewGuid.ToString

            Dim SpecialProcessingObj As DirectPaymentGatewayBase = Nothing
            ReturnValue = LoadProcessingDll(PaymentGatewayObj, SpecialProcessingObj)

            ' If the plugin cannot be loaded, the failure from LoadProcessingDll is returned as it
            ' is, and no audit entry is written.
            If ReturnValue.Status = ResponseStatus.OK Then

                ReturnValue = SpecialProcessingObj.CancelDeferredPayment(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails, TransCreditObj.GetTransactionDetails)

                If ReturnValue.Status = ResponseStatus.OK Then

                    ' Audit success here
                    TransCreditObj.IsCancelled = True
                    ' Save's result replaces the gateway result. A cancellation the gateway
                    ' accepted is reported as failed if the record cannot be saved, while the
                    ' audit entry below is still written as OK.
                    ReturnValue = TransCreditObj.Save
                    CreditCardObj.WriteAuditEntry(TransCreditObj.Value, EnumDirectPaymentAuditTransactionType.CancelDeferredPayment, EnumDirectPaymentAuditStatus.OK)

                Else

                    ' Audit failure here
                    CreditCardObj.WriteAuditEntry(TransCreditObj.Value, EnumDirectPaymentAuditTransactionType.CancelDeferredPayment, EnumDirectPaymentAuditStatus.Failed)

                End If

            End If

        Else

            'Audit failure here
            ' As this can be called from a batch job we need to LOG errors
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CancelDeferredPayment", "The gateway associated with the credit card cannot be retrieved.")

            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.PaymentGateway, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Refunding allows the account owner to request a full or partial refund of a credit card transaction. 
    ''' </summary>
    ''' <param name="CreditCardObj">The credit card used to make the original payment.
    ''' </param>
    ''' <param name="AmountToRefund">Amount to be refunded</param>
    ''' <param name="AccountObj"></param>
    ''' <param name="TransCreditObj">The transaction credit object containing details of the original transaction. We need to pass this to the gateway in order to
    ''' specify which transaction we are attempting to refund.</param>
    ''' <returns>Returns a Result containing any error response.</returns>
    ''' <remarks>NB In most cases, partial refunds will not be possible</remarks>
    Public Function Refund(ByVal CreditCardObj As CreditCard, _
                           ByVal AmountToRefund As Decimal, _
                           ByVal AccountObj As Account, _
                           ByVal TransCreditObj As TransactionCredit) As Result

        ' Declare variables
        Dim ReturnValue As New Result
        Dim PaymentGatewayObj As DirectPaymentGateway = Nothing
        Dim ClientIPAddress As String = ""
        Dim SessionId As String = ""

        PaymentGatewayObj = CreditCardObj.PaymentGateway

        If Not PaymentGatewayObj Is Nothing Then

            'Amount should be set
            If AmountToRefund <= 0 Then
                'Raise an error if amount that is debited is 0 or less
                ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.CreditCard, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Requested amount {0} must be greater than 0", AmountToRefund))
            Else
                _amount = AmountToRefund
                'Assign a unique transactionId
                _transId = Guid.NewGuid.ToString
            End If

            ' A zero or negative AmountToRefund stops here, before any plugin is loaded, so
            ' neither the gateway nor the audit log sees the attempt.
            If ReturnValue.Status = ResponseStatus.OK Then

                Dim SpecialProcessingObj As DirectPaymentGatewayBase = Nothing
                ReturnValue = LoadProcessingDll(PaymentGatewayObj, SpecialProcessingObj)

                If ReturnValue.Status = ResponseStatus.OK Then
                    ReturnValue = SpecialProcessingObj.Refund(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails, TransCreditObj.GetTransactionDetails)

                    If ReturnValue.Status = ResponseStatus.OK Then

                        'Audit success here
                        TransCreditObj.IsRefunded = True
                        ' As with cancellation, the Save result replaces the gateway result. The
                        ' audit entry records the credit's Value rather than AmountToRefund.
                        ReturnValue = TransCreditObj.Save
                        CreditCardObj.WriteAuditEntry(TransCreditObj.Value, EnumDirectPaymentAuditTransactionType.Refund, EnumDirectPaymentAuditStatus.OK)

                    Else
                        'Audit failure here
                        CreditCardObj.WriteAuditEntry(TransCreditObj.Value, EnumDirectPaymentAuditTransactionType.Refund, EnumDirectPaymentAuditStatus.Failed)
                    End If

                End If

            End If

        Else

            'Audit failure here
            ' As this can be called from a batch job we need to LOG errors
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refund", "The gateway associated with the credit card cannot be retrieved.")

            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.PaymentGateway, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")

        End If

        Return ReturnValue

    End Function

#End Region

#Region " Standard Form Based Payment Methods "

    ''' <summary>
    ''' Maps each template property name, except URL in any letter case, to the gateway's stored
    ''' value, or to "unspecified" when the gateway has no value for it. Hashtable.Add throws
    ''' ArgumentException if two template properties share a name.
    ''' </summary>
    Private Function CreateDirectGatewayHashTable(ByVal TemplateUserProperties As DirectPaymentGatewayTemplatePropertyCollection, ByVal GatewayUserProperties As DirectPaymentGatewayPropertyCollection) As Hashtable

        ' Declare variables
        Dim ReturnHashTable As New Hashtable
        Dim PropertyObj As DirectPaymentGatewayProperty = Nothing

        Dim PropertyValue As String = ""

        Dim Template_PropertyObj As DirectPaymentGatewayTemplateProperty
        For Each Template_PropertyObj In TemplateUserProperties

            If Template_PropertyObj.PropertyName.ToUpper <> "URL" Then

                If GatewayUserProperties.Contains(Template_PropertyObj.PropertyName, PropertyObj) = True Then

                    PropertyValue = PropertyObj.Value

                Else

                    PropertyValue = "unspecified"

                End If

                ReturnHashTable.Add(Template_PropertyObj.PropertyName, PropertyValue)

            End If

        Next

        Return ReturnHashTable

    End Function

    ''' <summary>
    ''' Builds a self-submitting HTML form for a hosted payment page. Before that it records a
    ''' FormBasedPaymentGatewayTransaction for AmountToPay, with AutoAllocateMoney False, linked to
    ''' the given invoices and orders. AmountToPay must be above zero. On success TransactionObj,
    ''' URL and PaymentHTML are set.
    ''' </summary>
    Public Function Pay(ByVal PaymentGateway As AccountFormBasedPaymentGateway, ByVal AmountToPay As Decimal, ByVal TransactionDescription As String, ByRef TransactionObj As FormBasedPaymentGatewayTransaction, ByRef PaymentHTML As String, ByRef URL As String, ByRef OrdersRef As OrderCollection, ByRef InvoicesRef As InvoiceCollection) As Result

        Dim ReturnValue As New Result
        Dim ItemResult As Result
        Dim PaymentDoc As New XmlDocument
        Dim xmlNode As XmlElement
        Dim xmlBody As XmlElement
        Dim xmlHead As XmlElement
        Dim xmlHTML As XmlElement
        Dim xmlForm As XmlElement
        Dim xmlNodeAttribute As XmlAttribute
        Dim InvoiceObj As Invoice
        Dim OrderObj As Order
        Dim ValueAsString As String
        Dim FormBasedPaymentGatewayObj As FormBasedPaymentGateway = Nothing
        Dim EngineObj As FormBasedPaymentGatewayEngine = FormBasedPaymentGatewayEngine.GetInstance

        'Get the Payment Gateway object
        Dim arKeys() As String
        Dim PropertiesCollection As AccountFormBasedPaymentGatewayPropertyCollection = PaymentGateway.GatewayProperties
        Dim PropertyObj As AccountFormBasedPaymentGatewayProperty = Nothing

        Dim PaymentRequest As New TagTextValueCollection

        'Save the Gateway Object
        _gatewayObj = PaymentGateway

        ' Zero and negative amounts stop here, before any transaction record exists, so nothing
        ' needs deleting for this case.
        If AmountToPay <= 0 Then
            'Raise an error if amount that is debited is 0 or less
            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.CreditCard, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Requested amount {0} must be greater than 0", AmountToPay))
        End If

        If ReturnValue.Status = ResponseStatus.OK Then
            'Create a transaction object
            ReturnValue = FormBasedPaymentGatewayTransactionEngine.GetInstance.Create(PaymentGateway.AccountFormBasedPaymentGatewayId, Me.AccountId, AmountToPay, TransactionDescription, False, TransactionObj)
        End If

        If ReturnValue.Status = ResponseStatus.OK Then
            'Now fill in the transaction object with the details
            Me.TransactionId = TransactionObj.TransactionId.ToString
            _amount = AmountToPay
            ' A failure to link one invoice or order does not stop the loop; the remaining items
            ' are still added to the transaction.
            For Each InvoiceObj In InvoicesRef
                ItemResult = TransactionObj.AddInvoice(InvoiceObj)
                If ItemResult.Status = ResponseStatus.FailureError Then
                    ReturnValue.AppendChild(ItemResult)
                End If
            Next InvoiceObj

            For Each OrderObj In OrdersRef
                ItemResult = TransactionObj.AddOrder(OrderObj)
                If ItemResult.Status = ResponseStatus.FailureError Then
                    ReturnValue.AppendChild(ItemResult)
                End If
            Next OrderObj

            ReturnValue = EngineObj.GetFormBasedPaymentGateway(PaymentGateway.FormBasedPaymentGatewayId, FormBasedPaymentGatewayObj)
        End If

        If ReturnValue.Status = ResponseStatus.OK Then

            ' TestMode picks the test URL both for the URL returned to the caller and for the form
            ' action below, so the two always agree.
            If Not PaymentGateway.TestMode Then
                URL = FormBasedPaymentGatewayObj.GatewayURL
            Else
                URL = FormBasedPaymentGatewayObj.GatewayTestURL
            End If

            ' The page is built as an XmlDocument rather than by joining strings. Attribute values
            ' taken from account data and gateway settings are therefore escaped (&, <, quotes)
            ' when written out.
            xmlHTML = PaymentDoc.CreateElement("html")
            PaymentDoc.AppendChild(xmlHTML)

            xmlHead = PaymentDoc.CreateElement("head")
            xmlHTML.AppendChild(xmlHead)

            'create body element
            xmlBody = PaymentDoc.CreateElement("body")

            ' create onload attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("onload")
            ' The script finds the form through its name, so the name attribute set below must
            ' stay "frmgateway" or the page will not submit itself on load.
            xmlNodeAttribute.InnerText = "document.frmgateway.submit()"
            xmlBody.Attributes.Append(xmlNodeAttribute)
            xmlHTML.AppendChild(xmlBody)

            ' add form element to body elemnt
            xmlForm = PaymentDoc.CreateElement("form")

            ' create form name attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("name")
            xmlNodeAttribute.InnerText = "frmgateway"
            xmlForm.Attributes.Append(xmlNodeAttribute)

            ' create form id attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("id")
            xmlNodeAttribute.InnerText = "gateway"
            xmlForm.Attributes.Append(xmlNodeAttribute)

            ' create action attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("action")
            If Not PaymentGateway.TestMode Then
                xmlNodeAttribute.InnerText = FormBasedPaymentGatewayObj.GatewayURL
            Else
                xmlNodeAttribute.InnerText = FormBasedPaymentGatewayObj.GatewayTestURL
            End If

            xmlForm.Attributes.Append(xmlNodeAttribute)

            ' create method attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("method")
            xmlNodeAttribute.InnerText = "post"
            xmlForm.Attributes.Append(xmlNodeAttribute)

            'To the body, add form + attributes
            xmlBody.AppendChild(xmlForm)

            'Add the mandatory HIDDEN field 'TransactionID'
            xmlNode = PaymentDoc.CreateElement("input")

            xmlNodeAttribute = PaymentDoc.CreateAttribute("type")
            xmlNodeAttribute.InnerText = "hidden"
            xmlNode.Attributes.Append(xmlNodeAttribute)

            ' The first hidden field carries the id of the transaction record created above, under
            ' the field name the gateway definition gives as TransactionCodeField.
            xmlNodeAttribute = PaymentDoc.CreateAttribute("name")
            xmlNodeAttribute.InnerText = FormBasedPaymentGatewayObj.TransactionCodeField
            xmlNode.Attributes.Append(xmlNodeAttribute)

            xmlNodeAttribute = PaymentDoc.CreateAttribute("value")
            xmlNodeAttribute.InnerText = TransactionObj.TransactionId.ToString
            xmlNode.Attributes.Append(xmlNodeAttribute)

            xmlForm.AppendChild(xmlNode)

            For Each FormBasedPaymentGatewayPropertyObj As FormBasedPaymentGatewayProperty In FormBasedPaymentGatewayObj.GatewayProperties

                'Go through each of the gateway propertylist from the plug-ins table...
                'Add an INPUT NODE with a Type HIDDEN
                xmlNode = PaymentDoc.CreateElement("input")

                xmlNodeAttribute = PaymentDoc.CreateAttribute("type")
                xmlNodeAttribute.InnerText = "hidden"
                xmlNode.Attributes.Append(xmlNodeAttribute)

                xmlNodeAttribute = PaymentDoc.CreateAttribute("name")
                xmlNodeAttribute.InnerText = FormBasedPaymentGatewayPropertyObj.PropertyName
                xmlNode.Attributes.Append(xmlNodeAttribute)

                xmlNodeAttribute = PaymentDoc.CreateAttribute("value")
                If FormBasedPaymentGatewayPropertyObj.PropertyType = FormBasedPaymentGatewayProperty.enumGatewayPropertyType.System Then
                    ' parse default value
                    ValueAsString = ""
                    ' Placeholder expansion: DefaultValue is split on "%". Every second piece
                    ' (indexes 1, 3, 5 and so on) is taken as the name of a property of this class
                    ' and read by reflection. The other pieces are copied as literal text.
                    ' Example: "Inv %InvoiceReference% for %AccountId%" splits into "Inv ",
                    ' "InvoiceReference", " for ", "AccountId", "". It becomes "Inv " +
                    ' InvoiceReference + " for " + the account id, and the trailing empty piece
                    ' adds nothing.
                    arKeys = FormBasedPaymentGatewayPropertyObj.DefaultValue.Split(CChar("%"))
                    For i As Integer = 0 To arKeys.Length - 1
                        If (i + 1) Mod 2 = 0 Then
                            'even member, attempt get property
                            Dim Pi As System.Reflection.PropertyInfo = Me.GetType.GetProperty(arKeys(i))
                            ' A name that matches no public property of this class adds nothing to
                            ' the value, so a misspelt placeholder disappears without an error.
                            ' GetProperty here is case-sensitive and is not limited to properties
                            ' marked HelmPublicProperty.
                            If Not Pi Is Nothing Then
                                Dim oValue As Object = Pi.GetValue(Me, Nothing)
                                ValueAsString &= oValue.ToString
                            End If
                        Else
                            'odd member, treat as literal
                            ValueAsString &= arKeys(i)
                        End If
                    Next
                    xmlNodeAttribute.InnerText = ValueAsString
                Else
                    If PropertiesCollection.Contains(FormBasedPaymentGatewayPropertyObj.PropertyName, PropertyObj) Then
                        xmlNodeAttribute.InnerText = PropertyObj.Value
                    Else
                        xmlNodeAttribute.InnerText = "unspecified"
                    End If
                End If

                xmlNode.Attributes.Append(xmlNodeAttribute)

                xmlForm.AppendChild(xmlNode)
            Next FormBasedPaymentGatewayPropertyObj

            ' When a DLL is required but DllExists is False, this block is skipped and the form is
            ' produced without the plugin step.
            If FormBasedPaymentGatewayObj.DllRequired Then
                If FormBasedPaymentGatewayObj.DllExists Then

                    ' Load dll in memory
                    Dim AssemblyObj As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(FormBasedPaymentGatewayObj.DllPath)

                    ' Loop thru assembly looking for class that implements PaymentGatewayBase
                    Dim AssemblyTypeArray() As System.Type = AssemblyObj.GetTypes
                    Dim AssemblyTypeObjPlugin As Type = Nothing
                    Dim AssemblyTypeObj As Type

                    For Each AssemblyTypeObj In AssemblyTypeArray

                        ' If found, we have located the processing dll class
                        If AssemblyTypeObj.IsSubclassOf(GetType(PaymentGatewayBase)) Then

                            AssemblyTypeObjPlugin = AssemblyTypeObj
                            Exit For

                        End If

                    Next

                    If Not AssemblyTypeObjPlugin Is Nothing Then

                        ' If found create instance
                        Try

                            Dim PaymentGatewayObject As PaymentGatewayBase = CType(Activator.CreateInstance(AssemblyTypeObjPlugin), PaymentGatewayBase)
                            ' The plugin receives the whole document before it is serialised and
                            ' may add or change nodes. A False return fails the payment, and the
                            ' transaction record is then deleted below.
                            If Not PaymentGatewayObject.ConfigurePaymentInstructions(PaymentDoc) Then
                                ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Billing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Failed executing additional process dll={0}", FormBasedPaymentGatewayObj.DllPath))
                            End If

                        Catch ExceptionObj As Exception
                            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Billing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Failed loading additional processing dll={0}", FormBasedPaymentGatewayObj.DllPath))
                            ReturnValue.AdvancedErrors = String.Format("Failed loading additional processing dll {0} - {1}", FormBasedPaymentGatewayObj.DllPath, ExceptionObj.Message)
                        End Try

                    Else
                        ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Billing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("dll missing={0}", FormBasedPaymentGatewayObj.DllPath))
                        ReturnValue.AdvancedErrors = String.Format("Cannot locate class which inherits from PaymentGatewayBase in Dll {0}", FormBasedPaymentGatewayObj.DllPath)
                    End If
                End If
            End If

            If ReturnValue.Status = ResponseStatus.OK Then
                Dim sb As New StringBuilder
                Dim settings As XmlWriterSettings = New XmlWriterSettings()
                ' No XML declaration is written, so the output starts at <html> and can be placed
                ' straight into a page or template. Indentation only affects readability.
                settings.OmitXmlDeclaration = True
                settings.Indent = True
                Dim writer As XmlWriter = XmlWriter.Create(sb, settings)
                PaymentDoc.Save(writer)
                ' Closing the writer flushes it into sb; reading sb before this point could return
                ' incomplete markup.
                writer.Close()

                PaymentHTML = sb.ToString()
            End If
        End If

        ' Any failure after the record was created removes it, so a failed attempt leaves no
        ' pending transaction behind. PaymentHTML is only assigned on success, so on failure the
        ' caller's value is left unchanged.
        If ReturnValue.Status = ResponseStatus.FailureError Then
            If Not TransactionObj Is Nothing Then
                'Remove the transaction if created
                TransactionObj.Delete()
            End If
        End If

        Return (ReturnValue)

    End Function

    ''' <summary>
    ''' Creates and returns a valid HTML form, fully populated with details from the account, login and invoice objects. 
    ''' This form can either be injected into the output stream, or if a template is being used, placed in the template.
    ''' </summary>
    ''' <param name="PaymentGateway"></param>
    ''' <param name="AmountToPay">The amount to be paid.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Pay(ByVal PaymentGateway As AccountFormBasedPaymentGateway, ByVal AmountToPay As Decimal, ByVal TransactionDescription As String, ByRef TransactionObj As FormBasedPaymentGatewayTransaction, ByRef PaymentHTML As String, ByRef URL As String, ByVal AutoAllocateMoney As Boolean) As Result

        ' Same flow as the overload above, except AutoAllocateMoney is passed to the transaction
        ' record and no invoices or orders are linked to it.
        Dim ReturnValue As New Result
        Dim PaymentDoc As New XmlDocument
        Dim xmlNode As XmlElement
        Dim xmlBody As XmlElement
        Dim xmlHead As XmlElement
        Dim xmlHTML As XmlElement
        Dim xmlForm As XmlElement
        Dim xmlNodeAttribute As XmlAttribute
        Dim ValueAsString As String
        Dim FormBasedPaymentGatewayObj As FormBasedPaymentGateway = Nothing
        Dim EngineObj As FormBasedPaymentGatewayEngine = FormBasedPaymentGatewayEngine.GetInstance

        'Get the Payment Gateway object
        Dim arKeys() As String
        Dim PropertiesCollection As AccountFormBasedPaymentGatewayPropertyCollection = PaymentGateway.GatewayProperties
        Dim PropertyObj As AccountFormBasedPaymentGatewayProperty = Nothing

        Dim PaymentRequest As New TagTextValueCollection

        'Save the Gateway Object
        _gatewayObj = PaymentGateway

        If AmountToPay <= 0 Then
            'Raise an error if amount that is debited is 0 or less
            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.CreditCard, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Requested amount {0} must be greater than 0", AmountToPay))
        End If

        If ReturnValue.Status = ResponseStatus.OK Then
            'Create a transaction object
            ReturnValue = FormBasedPaymentGatewayTransactionEngine.GetInstance.Create(PaymentGateway.AccountFormBasedPaymentGatewayId, Me.AccountId, AmountToPay, TransactionDescription, AutoAllocateMoney, TransactionObj)
        End If

        If ReturnValue.Status = ResponseStatus.OK Then
            'Now fill in the transaction object with the details
            Me.TransactionId = TransactionObj.TransactionId.ToString
            _amount = AmountToPay

            ReturnValue = EngineObj.GetFormBasedPaymentGateway(PaymentGateway.FormBasedPaymentGatewayId, FormBasedPaymentGatewayObj)
        End If

        If ReturnValue.Status = ResponseStatus.OK Then

            If Not PaymentGateway.TestMode Then
                URL = FormBasedPaymentGatewayObj.GatewayURL
            Else
                URL = FormBasedPaymentGatewayObj.GatewayTestURL
            End If

            xmlHTML = PaymentDoc.CreateElement("html")
            PaymentDoc.AppendChild(xmlHTML)

            xmlHead = PaymentDoc.CreateElement("head")
            xmlHTML.AppendChild(xmlHead)

            'create body element
            xmlBody = PaymentDoc.CreateElement("body")

            ' create onload attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("onload")
            ' Tied to the form name "frmgateway" set below; change both together.
            xmlNodeAttribute.InnerText = "document.frmgateway.submit()"
            xmlBody.Attributes.Append(xmlNodeAttribute)
            xmlHTML.AppendChild(xmlBody)

            ' add form element to body elemnt
            xmlForm = PaymentDoc.CreateElement("form")

            ' create form name attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("name")
            xmlNodeAttribute.InnerText = "frmgateway"
            xmlForm.Attributes.Append(xmlNodeAttribute)

            ' create form id attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("id")
            xmlNodeAttribute.InnerText = "gateway"
            xmlForm.Attributes.Append(xmlNodeAttribute)

            ' create action attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("action")
            If Not PaymentGateway.TestMode Then
                xmlNodeAttribute.InnerText = FormBasedPaymentGatewayObj.GatewayURL
            Else
                xmlNodeAttribute.InnerText = FormBasedPaymentGatewayObj.GatewayTestURL
            End If

            xmlForm.Attributes.Append(xmlNodeAttribute)

            ' create method attribute
            xmlNodeAttribute = PaymentDoc.CreateAttribute("method")
            xmlNodeAttribute.InnerText = "post"
            xmlForm.Attributes.Append(xmlNodeAttribute)

            'To the body, add form + attributes
            xmlBody.AppendChild(xmlForm)

            'Add the mandatory HIDDEN field 'TransactionID'
            xmlNode = PaymentDoc.CreateElement("input")

            xmlNodeAttribute = PaymentDoc.CreateAttribute("type")
            xmlNodeAttribute.InnerText = "hidden"
            xmlNode.Attributes.Append(xmlNodeAttribute)

            xmlNodeAttribute = PaymentDoc.CreateAttribute("name")
            xmlNodeAttribute.InnerText = FormBasedPaymentGatewayObj.TransactionCodeField
            xmlNode.Attributes.Append(xmlNodeAttribute)

            xmlNodeAttribute = PaymentDoc.CreateAttribute("value")
            xmlNodeAttribute.InnerText = TransactionObj.TransactionId.ToString
            xmlNode.Attributes.Append(xmlNodeAttribute)

            xmlForm.AppendChild(xmlNode)

            For Each FormBasedPaymentGatewayPropertyObj As FormBasedPaymentGatewayProperty In FormBasedPaymentGatewayObj.GatewayProperties

                'Go through each of the gateway propertylist from the plug-ins table...
                'Add an INPUT NODE with a Type HIDDEN
                xmlNode = PaymentDoc.CreateElement("input")

                xmlNodeAttribute = PaymentDoc.CreateAttribute("type")
                xmlNodeAttribute.InnerText = "hidden"
                xmlNode.Attributes.Append(xmlNodeAttribute)

                xmlNodeAttribute = PaymentDoc.CreateAttribute("name")
                xmlNodeAttribute.InnerText = FormBasedPaymentGatewayPropertyObj.PropertyName
                xmlNode.Attributes.Append(xmlNodeAttribute)

                xmlNodeAttribute = PaymentDoc.CreateAttribute("value")
                If FormBasedPaymentGatewayPropertyObj.PropertyType = FormBasedPaymentGatewayProperty.enumGatewayPropertyType.System Then
                    ' parse default value
                    ValueAsString = ""
                    ' Same expansion as in the invoice/order overload. "%" has no escape, so a
                    ' literal percent sign cannot be sent in a System value. "100% off" splits
                    ' into "100" and " off", and " off" is then looked up as a property name and
                    ' dropped.
                    arKeys = FormBasedPaymentGatewayPropertyObj.DefaultValue.Split(CChar("%"))
                    For i As Integer = 0 To arKeys.Length - 1
                        If (i + 1) Mod 2 = 0 Then
                            'even member, attempt get property
                            Dim Pi As System.Reflection.PropertyInfo = Me.GetType.GetProperty(arKeys(i))
                            If Not Pi Is Nothing Then
                                Dim oValue As Object = Pi.GetValue(Me, Nothing)
                                ValueAsString &= oValue.ToString
                            End If
                        Else
                            'odd member, treat as literal
                            ValueAsString &= arKeys(i)
                        End If
                    Next
                    xmlNodeAttribute.InnerText = ValueAsString
                Else
                    If PropertiesCollection.Contains(FormBasedPaymentGatewayPropertyObj.PropertyName, PropertyObj) Then
                        xmlNodeAttribute.InnerText = PropertyObj.Value
                    Else
                        xmlNodeAttribute.InnerText = "unspecified"
                    End If
                End If

                xmlNode.Attributes.Append(xmlNodeAttribute)

                xmlForm.AppendChild(xmlNode)
            Next FormBasedPaymentGatewayPropertyObj

            If FormBasedPaymentGatewayObj.DllRequired Then
                If FormBasedPaymentGatewayObj.DllExists Then

                    ' Load dll in memory
                    Dim AssemblyObj As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(FormBasedPaymentGatewayObj.DllPath)

                    ' Loop thru assembly looking for class that implements PaymentGatewayBase
                    Dim AssemblyTypeArray() As System.Type = AssemblyObj.GetTypes
                    Dim AssemblyTypeObjPlugin As Type = Nothing
                    Dim AssemblyTypeObj As Type

                    For Each AssemblyTypeObj In AssemblyTypeArray

                        ' If found, we have located the processing dll class
                        If AssemblyTypeObj.IsSubclassOf(GetType(PaymentGatewayBase)) Then

                            AssemblyTypeObjPlugin = AssemblyTypeObj
                            Exit For

                        End If

                    Next

                    If Not AssemblyTypeObjPlugin Is Nothing Then

                        ' If found create instance
                        Try

                            Dim PaymentGatewayObject As PaymentGatewayBase = CType(Activator.CreateInstance(AssemblyTypeObjPlugin), PaymentGatewayBase)
                            If Not PaymentGatewayObject.ConfigurePaymentInstructions(PaymentDoc) Then
                                ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Billing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Failed executing additional process dll={0}", FormBasedPaymentGatewayObj.DllPath))
                            End If

                        Catch ExceptionObj As Exception
                            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Billing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("Failed loading additional processing dll={0}", FormBasedPaymentGatewayObj.DllPath))
                            ReturnValue.AdvancedErrors = String.Format("Failed loading additional processing dll {0} - {1}", FormBasedPaymentGatewayObj.DllPath, ExceptionObj.Message)
                        End Try

                    Else
                        ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.Billing, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError", String.Format("dll missing={0}", FormBasedPaymentGatewayObj.DllPath))
                        ReturnValue.AdvancedErrors = String.Format("Cannot locate class which inherits from PaymentGatewayBase in Dll {0}", FormBasedPaymentGatewayObj.DllPath)
                    End If
                End If
            End If

            If ReturnValue.Status = ResponseStatus.OK Then
                Dim sb As New StringBuilder
                Dim settings As XmlWriterSettings = New XmlWriterSettings()
                settings.OmitXmlDeclaration = True
                settings.Indent = True
                Dim writer As XmlWriter = XmlWriter.Create(sb, settings)
                PaymentDoc.Save(writer)
                writer.Close()

                PaymentHTML = sb.ToString()
            End If
        End If

        If ReturnValue.Status = ResponseStatus.FailureError Then
            If Not TransactionObj Is Nothing Then
                'Remove the transaction if created
                TransactionObj.Delete()
            End If
        End If

        Return (ReturnValue)

    End Function

#End Region

#Region " Direct Payment Methods "

    ''' <summary>
    ''' Sends the payment instructions directly to a valid credit card gateway
    ''' </summary>
    ''' <param name="CreditCardObj">The Credit Card object contains information required to contact the gateway. The credit card number from this object
    ''' is also used to process the payment. The Amount used is stored for use when the transaction credit is created/updated.</param>
    ''' <param name="AmountToPay">The amount to be paid.</param>
    ''' <param name="CardVerificationNumber">The Card verification number taken from the credit card</param>
    ''' <returns></returns>
    ''' <remarks>A 3-D Secure process is possible, but this will require a different method to be called initially to query the card suitability for this and return relevant information to be used in the call-back process</remarks>
    Public Function Pay(ByVal CreditCardObj As CreditCard, ByVal AmountToPay As Decimal, ByVal CardVerificationNumber As String, ByVal AccountObj As Account, ByRef OrdersRef As OrderCollection, ByRef InvoicesRef As InvoiceCollection) As Result

        ' Declare variables
        Dim PaymentResponse As New Result
        ' Charges the card through its gateway plugin, either immediately or as a deferred payment
        ' depending on the account's billing rules. It then writes an audit entry, adds a credit
        ' on success and queues the matching notification. AmountToPay must be above zero.
        Dim ReturnValue As New Result
        Dim PaymentGatewayObj As DirectPaymentGateway = Nothing

        Dim AlertQueue As New AlertCollection
        Dim AccountMessageCollectionObj As New AccountMessageCollection

        PaymentGatewayObj = CreditCardObj.PaymentGateway

        If Not PaymentGatewayObj Is Nothing Then

            If AmountToPay <= 0 Then
                'Raise an error if amount that is debited is 0 or less
                ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.CreditCard, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Requested amount {0} must be greater than 0", AmountToPay))
            Else
                _amount = AmountToPay
                'Assign a unique transactionId
                _transId = Guid.NewGuid.ToString
            End If

            If ReturnValue.Status = ResponseStatus.OK Then

                Dim SpecialProcessingObj As DirectPaymentGatewayBase = Nothing
                ReturnValue = LoadProcessingDll(PaymentGatewayObj, SpecialProcessingObj)

                ' If the plugin cannot be loaded, no charge is attempted, no audit entry is
                ' written and no notification is queued; the load failure is returned.
                If ReturnValue.Status = ResponseStatus.OK Then

                    ' gatewayTransDetail is handed to the plugin and then read again for
                    ' PaymentReference and AuthorisationNumber when the credit is added. The
                    ' values the plugin leaves on it are what the credit records.
                    Dim gatewayTransDetail As New TransactionDetails(_transId, _amount, _description, String.Empty, String.Empty)

                    ' IsAuthorisationRequired chooses between ImmediatePayment and
                    ' DeferredPayment. It is asked again with the same arguments to pick the audit
                    ' type, so both must give the same answer for the audit to match the call
                    ' made.
                    If Not AccountObj.Billing.IsAuthorisationRequired(AmountToPay, TransactionCreditPaymentSourceType.Direct) Then
                        ReturnValue = SpecialProcessingObj.ImmediatePayment(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails(CardVerificationNumber), gatewayTransDetail)

                    Else
                        ReturnValue = SpecialProcessingObj.DeferredPayment(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails(CardVerificationNumber), gatewayTransDetail)

                    End If


                    If ReturnValue.Status = ResponseStatus.OK Then

                        'Audit success here
                        If Not AccountObj.Billing.IsAuthorisationRequired(AmountToPay, TransactionCreditPaymentSourceType.Direct) Then
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.ImmediatePayment, EnumDirectPaymentAuditStatus.OK)
                        Else
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.DeferredPayment, EnumDirectPaymentAuditStatus.OK)
                        End If


                    Else

                        'Audit failure here
                        If Not AccountObj.Billing.IsAuthorisationRequired(AmountToPay, TransactionCreditPaymentSourceType.Direct) Then
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.ImmediatePayment, EnumDirectPaymentAuditStatus.Failed)
                        Else
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.DeferredPayment, EnumDirectPaymentAuditStatus.Failed)
                        End If

                    End If

                    'If the payment was successful, then create the credit and invoice for this user (and the vendor)
                    If ReturnValue.Status = ResponseStatus.OK Then

                        'An automatic write off credit is made in order to offset the amount charged with a corresponding negative amount (which is required
                        'in order for the invoice to be processed.

                        'Set the current user to the system service account. We need to do this because the credit transaction can only be generated by a System operator
                        'As this user is unlikely to have the correct permission, we need to force this action
                        CoreEngine.GetInstance.OverridePermissionChecks = True
                        ' The override is switched off straight after AddCredit, so queuing
                        ' notifications and sending alerts run under normal permission checks.
                        ReturnValue = AccountObj.Billing.AddCredit(Description, CreditTypeEnum.Visa, CreditCardObj, AmountToPay, gatewayTransDetail.PaymentReference, _
                                  False, gatewayTransDetail.AuthorisationNumber, CreditCardObj.DisplayCardNumber, TransactionCreditPaymentSourceType.SYSTEM, _
                                  Structures.VoidValue.VoidInteger, OrdersRef, InvoicesRef)
                        CoreEngine.GetInstance.OverridePermissionChecks = False

                        ' The success notification is queued once the gateway call succeeded. It
                        ' does not depend on the result of AddCredit, which is what ReturnValue
                        ' now holds.
                        PaymentResponse = ActionNotificationTemplate.QueueNotifications("DirectPaymentSuccess", _
                                                                                        New CredCardDetails(CreditCardObj.DisplayCardNumber, AmountToPay), _
                                                                                        AccountObj.Parent, _
                                                                                        AccountObj, _
                                                                                        AlertQueue, _
                                                                                        AccountMessageCollectionObj)

                    Else
                        PaymentResponse = ActionNotificationTemplate.QueueNotifications("DirectPaymentFailed", _
                                                                                        New CredCardDetails(CreditCardObj.DisplayCardNumber, AmountToPay), _
                                                                                        AccountObj.Parent, _
                                                                                        AccountObj, _
                                                                                        AlertQueue, _
                                                                                        AccountMessageCollectionObj)


                    End If

                    ' The Send and Save results are appended to ReturnValue rather than assigned
                    ' to it, so the charge and credit outcome stays the returned result. If
                    ' queuing fails, nothing is sent or saved.
                    If PaymentResponse.Status = ResponseStatus.OK Then

                        PaymentResponse = AlertQueue.Send
                        ReturnValue.AppendChild(PaymentResponse)
                        PaymentResponse = AccountMessageCollectionObj.Save
                        ReturnValue.AppendChild(PaymentResponse)

                    Else

                        'Send any error response back to the client - this is usually if the invoice or credit account is not the same
                        'Currency as the account being paid.
                        ReturnValue.AppendChild(PaymentResponse)

                    End If

                End If

            End If

        Else

            'Audit failure here
            ' As this can be called from a batch job we need to LOG errors
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Pay", "The gateway associated with the credit card cannot be retrieved.")

            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.PaymentGateway, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Sends the payment instructions directly to a valid credit card gateway
    ''' </summary>
    ''' <param name="CreditCardObj">The Credit Card object contains information required to contact the gateway. The credit card number from this object
    ''' is also used to process the payment. The Amount used is stored for use when the transaction credit is created/updated.</param>
    ''' <param name="AmountToPay">The amount to be paid.</param>
    ''' <param name="CardVerificationNumber">The Card verification number taken from the credit card</param>
    ''' <returns></returns>
    ''' <remarks>A 3-D Secure process is possible, but this will require a different method to be called initially to query the card suitability for this and return relevant information to be used in the call-back process</remarks>
    Public Function Pay(ByVal CreditCardObj As CreditCard, _
                        ByVal AmountToPay As Decimal, _
                        ByVal CardVerificationNumber As String, _
                        ByVal AccountObj As Account, _
                        ByVal AutoAllocateMoney As Boolean) As Result

        ' Declare variables
        Dim PaymentResponse As New Result
        ' Same flow as the overload above with two differences. The credit is added with
        ' AutoAllocateMoney instead of explicit orders and invoices. The notifications receive
        ' CreditCardObj itself rather than a CredCardDetails built from the display number and
        ' amount.
        Dim ReturnValue As New Result
        Dim PaymentGatewayObj As DirectPaymentGateway = Nothing

        Dim AlertQueue As New AlertCollection
        Dim AccountMessageCollectionObj As New AccountMessageCollection

        PaymentGatewayObj = CreditCardObj.PaymentGateway

        If Not PaymentGatewayObj Is Nothing Then

            If AmountToPay <= 0 Then
                'Raise an error if amount that is debited is 0 or less
                ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.CreditCard, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingSettingError", String.Format("Requested amount {0} must be greater than 0", AmountToPay))
            Else
                _amount = AmountToPay
                'Assign a unique transactionId
                _transId = Guid.NewGuid.ToString
            End If

            If ReturnValue.Status = ResponseStatus.OK Then

                Dim SpecialProcessingObj As DirectPaymentGatewayBase = Nothing
                ReturnValue = LoadProcessingDll(PaymentGatewayObj, SpecialProcessingObj)

                If ReturnValue.Status = ResponseStatus.OK Then

                    Dim gatewayTransDetail As New TransactionDetails(_transId, _amount, _description, String.Empty, String.Empty)

                    If Not AccountObj.Billing.IsAuthorisationRequired(AmountToPay, TransactionCreditPaymentSourceType.Direct) Then
                        ReturnValue = SpecialProcessingObj.ImmediatePayment(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails(CardVerificationNumber), gatewayTransDetail)

                    Else
                        ReturnValue = SpecialProcessingObj.DeferredPayment(PaymentGatewayObj.GetGatewayProperties, CreditCardObj.GetCreditCardDetails(CardVerificationNumber), gatewayTransDetail)

                    End If


                    If ReturnValue.Status = ResponseStatus.OK Then

                        'Audit success here
                        If Not AccountObj.Billing.IsAuthorisationRequired(AmountToPay, TransactionCreditPaymentSourceType.Direct) Then
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.ImmediatePayment, EnumDirectPaymentAuditStatus.OK)
                        Else
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.DeferredPayment, EnumDirectPaymentAuditStatus.OK)
                        End If


                    Else

                        'Audit failure here
                        If Not AccountObj.Billing.IsAuthorisationRequired(AmountToPay, TransactionCreditPaymentSourceType.Direct) Then
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.ImmediatePayment, EnumDirectPaymentAuditStatus.Failed)
                        Else
                            CreditCardObj.WriteAuditEntry(AmountToPay, EnumDirectPaymentAuditTransactionType.DeferredPayment, EnumDirectPaymentAuditStatus.Failed)
                        End If

                    End If

                    'If the payment was successful, then create the credit and invoice for this user (and the vendor)
                    If ReturnValue.Status = ResponseStatus.OK Then

                        'An automatic write off credit is made in order to offset the amount charged with a corresponding negative amount (which is required
                        'in order for the invoice to be processed.

                        'Set the current user to the system service account. We need to do this because the credit transaction can only be generated by a System operator
                        'As this user is unlikely to have the correct permission, we need to force this action
                        CoreEngine.GetInstance.OverridePermissionChecks = True
                        ReturnValue = AccountObj.Billing.AddCredit(Description, CreditTypeEnum.Visa, CreditCardObj, AmountToPay, gatewayTransDetail.PaymentReference, _
                                  False, gatewayTransDetail.AuthorisationNumber, CreditCardObj.DisplayCardNumber, TransactionCreditPaymentSourceType.SYSTEM, _
                                  Structures.VoidValue.VoidInteger, AutoAllocateMoney)
                        ' Reset before the notifications for the same reason as in the overload
                        ' above.
                        CoreEngine.GetInstance.OverridePermissionChecks = False

                        PaymentResponse = ActionNotificationTemplate.QueueNotifications("DirectPaymentSuccess", _
                                                                                        CreditCardObj, _
                                                                                        AccountObj.Parent, _
                                                                                        AccountObj, _
                                                                                        AlertQueue, _
                                                                                        AccountMessageCollectionObj)

                    Else
                        PaymentResponse = ActionNotificationTemplate.QueueNotifications("DirectPaymentFailed", _
                                                                                        CreditCardObj, _
                                                                                        AccountObj.Parent, _
                                                                                        AccountObj, _
                                                                                        AlertQueue, _
                                                                                        AccountMessageCollectionObj)


                    End If

                    If PaymentResponse.Status = ResponseStatus.OK Then

                        PaymentResponse = AlertQueue.Send
                        ReturnValue.AppendChild(PaymentResponse)
                        PaymentResponse = AccountMessageCollectionObj.Save
                        ReturnValue.AppendChild(PaymentResponse)

                    Else

                        'Send any error response back to the client - this is usually if the invoice or credit account is not the same
                        'Currency as the account being paid.
                        ReturnValue.AppendChild(PaymentResponse)

                    End If

                End If

            End If

        Else

            'Audit failure here
            ' As this can be called from a batch job we need to LOG errors
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Pay", "The gateway associated with the credit card cannot be retrieved.")

            ReturnValue.SetResponse(ResponseStatus.FailureError, ResponseModuleId.PaymentGateway, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingMakePaymentError")

        End If

        Return ReturnValue

    End Function


#End Region

End Class
End Namespace
