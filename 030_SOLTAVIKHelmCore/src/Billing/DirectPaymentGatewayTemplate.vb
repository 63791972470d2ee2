' Describes one direct payment gateway template: an identifying GUID, gateway and DLL names,
' pre-authorisation capability flags, and several property collections that start empty. Instances
' are built already marked as existing records and expose read-only metadata. Card-type entries
' are looked up in the card-type collection by a prefixed, case-insensitive property name.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base


Namespace Billing
Public Class DirectPaymentGatewayTemplate 
  Inherits HelmDataObject

#Region " Private Variables "
  Private Const CLASS_NAME As String = "DirectPaymentGatewayTemplate"

  '//Indexed by Key
  Private _paymentGatewayTemplateGuid As String
  Private _gatewayName As String
  Private _dllName As String
  Private _supportsPreAuth As Boolean
  Private _supportsCancelPreAuth As Boolean

  '//Properties passed from the engine to enable us to collect
  ' user not user data.
  Private _directPaymentGatewayTemplateUserProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  Private _directPaymentGatewayTemplateNormalPaymentProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  Private _directPaymentGatewayTemplatePreAuthProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  Private _directPaymentGatewayTemplateAuthoriseProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  Private _directPaymentGatewayTemplateCreditRefundProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  Private _directPaymentGatewayTemplateCancelProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  Private _directPaymentGatewayCardRegistrationProperties As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
  ''' <summary>
  ''' Every collection is created along with the object, so the accessor methods return an empty
  ''' collection rather than Nothing until entries are added.
  ''' </summary>
  Private _directPaymentGatewayTemplateCardTypes As DirectPaymentGatewayTemplatePropertyCollection = New DirectPaymentGatewayTemplatePropertyCollection
#End Region

#Region " Construction "
  ''' <summary>
  ''' Both base dates are set to the local current time, unlike the UTC stamps used for gateway
  ''' properties. The GUID is stored uppercased, so Key and PaymentGatewayTemplateGuid return the
  ''' same form whatever casing was passed in; a Nothing GUID would throw on ToUpper.
  ''' </summary>
  Public Sub New(ByVal PaymentGatewayTemplateGuid As String, ByVal GatewayName As String, ByVal DllName As String, ByVal SupportsPreAuth As Boolean, ByVal SupportsCancelPreAuth As Boolean)
    MyBase.New(Date.Now, Date.Now)
    Log.Debug(LOG_HEADER_NAME, CLASS_NAME, _
              "New", _
              "Creating a new object instance.")

    _paymentGatewayTemplateGuid = PaymentGatewayTemplateGuid.ToUpper
    _gatewayName = GatewayName
    _dllName = DllName
    _supportsPreAuth = SupportsPreAuth
    _supportsCancelPreAuth = SupportsCancelPreAuth

    ' Templates are marked as existing records rather than new ones.
    IsNew = False
  End Sub

#End Region

#Region "Public Properties"
  Public ReadOnly Property PaymentGatewayTemplateGuid() As String
    Get
      Return _paymentGatewayTemplateGuid.ToUpper
    End Get
  End Property

  Public ReadOnly Property GatewayName() As String
    Get
      Return _gatewayName
    End Get
  End Property

  Public ReadOnly Property DllName() As String
    Get
      Return _dllName
    End Get
  End Property

  Public ReadOnly Property SupportsPreAuth() As Boolean
    Get
      Return _supportsPreAuth
    End Get
  End Property

  Public ReadOnly Property SupportsCancelPreAuth() As Boolean
    Get
      Return _supportsCancelPreAuth
    End Get
  End Property

  ''' <summary>
  ''' Returns the stored GUID, already uppercased in the constructor; input "ab12" comes back as
  ''' "AB12".
  ''' </summary>
  Public Overrides ReadOnly Property Key() As String
    Get
      Return _paymentGatewayTemplateGuid
    End Get
  End Property
#End Region

#Region "Public Methods"

  Public Function UserProperties() As DirectPaymentGatewayTemplatePropertyCollection
    Return _directPaymentGatewayTemplateUserProperties
  End Function

  Public Function TemplateCardTypes() As DirectPaymentGatewayTemplatePropertyCollection

    Return _directPaymentGatewayTemplateCardTypes

  End Function

  ''' <summary>
  ''' Prefixes the name with CreditCardType and compares case-insensitively with the invariant
  ''' culture, so "visa" matches a property named CreditCardTypeVisa. The loop does not stop at a
  ''' match, so the last duplicate wins. Nothing is returned when no name matches.
  ''' </summary>
  Public Function TemplateCardType(ByVal CardTypeName As String) As DirectPaymentGatewayTemplateProperty

    Dim searchName As String = "CreditCardType" & CardTypeName
    Dim item As DirectPaymentGatewayTemplateProperty = Nothing
    For Each cardType As DirectPaymentGatewayTemplateProperty In TemplateCardTypes()
      If String.Compare(cardType.PropertyName, searchName, True, _
               System.Globalization.CultureInfo.InvariantCulture) = 0 Then
        item = cardType
      End If
    Next
    Return item

  End Function

#End Region
End Class
End Namespace
