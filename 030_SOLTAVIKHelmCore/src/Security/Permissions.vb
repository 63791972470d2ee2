' Defines a fixed set of named string constants, one for each operation that can be permitted,
' grouped in regions by the entity they act on. Most regions hold a Create, Update and Delete
' trio. A few regions hold a single action, or add a fourth action to the trio. Each value is the
' constant's words joined in Pascal case without separators, so UPDATE_PLAN_FEE holds
' "UpdatePlanFee". The class has no fields, methods or state. Const members are implicitly Shared,
' so they are read through the type name and need no instance.
Namespace Security
  ''' <summary>
  ''' NotInheritable, so no type can derive from it. Because every member is a Const, its value is
  ''' copied into each caller when that caller is compiled. Editing a string here reaches other
  ''' assemblies only after they are rebuilt.
  ''' </summary>
  Public NotInheritable Class Permissions

#Region "Login"
    ''' <summary>
    ''' The Login trio shows the layout every CRUD group repeats: the verb comes first, then the
    ''' entity name, with nothing between them.
    ''' </summary>
    Public Const CREATE_LOGIN As String = "CreateLogin"
    Public Const UPDATE_LOGIN As String = "UpdateLogin"
    Public Const DELETE_LOGIN As String = "DeleteLogin"
#End Region

#Region "LoginRole"
    ''' <summary>
    ''' These values start with the same letters as the Login ones. An exact comparison keeps
    ''' "CreateLogin" and "CreateLoginRole" apart, but a prefix or contains test would not.
    ''' </summary>
    Public Const CREATE_LOGINROLE As String = "CreateLoginRole"
    Public Const UPDATE_LOGINROLE As String = "UpdateLoginRole"
    Public Const DELETE_LOGINROLE As String = "DeleteLoginRole"
#End Region

#Region "Account"
    Public Const CREATE_ACCOUNT As String = "CreateAccount"
    Public Const UPDATE_ACCOUNT As String = "UpdateAccount"
    Public Const DELETE_ACCOUNT As String = "DeleteAccount"
#End Region

#Region "AccountRole"
    Public Const CREATE_ACCOUNTROLE As String = "CreateAccountRole"
    Public Const UPDATE_ACCOUNTROLE As String = "UpdateAccountRole"
    Public Const DELETE_ACCOUNTROLE As String = "DeleteAccountRole"
#End Region

#Region "Account Profile"
    ''' <summary>
    ''' The constant names put an underscore between ACCOUNT and PROFILE, while the values drop it.
    ''' The underscores in a name are only spelling and never appear in the text.
    ''' </summary>
    Public Const CREATE_ACCOUNT_PROFILE As String = "CreateAccountProfile"
    Public Const UPDATE_ACCOUNT_PROFILE As String = "UpdateAccountProfile"
    Public Const DELETE_ACCOUNT_PROFILE As String = "DeleteAccountProfile"
#End Region

#Region "ProfileItem"
    ''' <summary>
    ''' Profile items get their own trio, separate from the account-profile trio above, even though
    ''' both values contain the word "Profile".
    ''' </summary>
    Public Const CREATE_PROFILE_ITEM As String = "CreateProfileItem"
    Public Const UPDATE_PROFILE_ITEM As String = "UpdateProfileItem"
    Public Const DELETE_PROFILE_ITEM As String = "DeleteProfileItem"
#End Region

#Region "ChooseServices"
    ''' <summary>
    ''' A lone action with no create, update or delete variants. Its value is the two-word verb
    ''' phrase itself.
    ''' </summary>
    Public Const CHOOSE_SERVICES As String = "ChooseServices"
#End Region

#Region "Server"
    Public Const CREATE_SERVER As String = "CreateServer"
    Public Const UPDATE_SERVER As String = "UpdateServer"
    Public Const DELETE_SERVER As String = "DeleteServer"
#End Region

#Region "Service"
    Public Const CREATE_SERVICE As String = "CreateService"
    Public Const UPDATE_SERVICE As String = "UpdateService"
    Public Const DELETE_SERVICE As String = "DeleteService"
#End Region

#Region "Resource"
    Public Const CREATE_RESOURCE As String = "CreateResource"
    Public Const UPDATE_RESOURCE As String = "UpdateResource"
    Public Const DELETE_RESOURCE As String = "DeleteResource"
#End Region

#Region "Plan Template"
    ''' <summary>
    ''' Plan Template and Plan are distinct groups. "CreatePlanTemplate" and "CreatePlan" differ
    ''' only by the trailing word.
    ''' </summary>
    Public Const CREATE_PLAN_TEMPLATE As String = "CreatePlanTemplate"
    Public Const UPDATE_PLAN_TEMPLATE As String = "UpdatePlanTemplate"
    Public Const DELETE_PLAN_TEMPLATE As String = "DeletePlanTemplate"
#End Region

#Region "Plan"
    Public Const CREATE_PLAN As String = "CreatePlan"
    Public Const UPDATE_PLAN As String = "UpdatePlan"
    Public Const DELETE_PLAN As String = "DeletePlan"
#End Region

#Region "Plan Fee"
    Public Const CREATE_PLAN_FEE As String = "CreatePlanFee"
    Public Const UPDATE_PLAN_FEE As String = "UpdatePlanFee"
    Public Const DELETE_PLAN_FEE As String = "DeletePlanFee"
#End Region

#Region "Package"
    Public Const CREATE_PACKAGE As String = "CreatePackage"
    Public Const UPDATE_PACKAGE As String = "UpdatePackage"
    Public Const DELETE_PACKAGE As String = "DeletePackage"

    ''' <summary>
    ''' Package is the only region in this span that adds a fourth constant to its trio. The value
    ''' follows the same rule: verb, then entity, then the thing acted on, giving
    ''' "OverridePackageResource".
    ''' </summary>
    Public Const OVERRIDE_PACKAGE_RESOURCE As String = "OverridePackageResource"
#End Region

#Region "ExtraFeature"
    Public Const CREATE_EXTRA_FEATURE As String = "CreateExtraFeature"
    Public Const UPDATE_EXTRA_FEATURE As String = "UpdateExtraFeature"
    Public Const DELETE_EXTRA_FEATURE As String = "DeleteExtraFeature"
#End Region

#Region "ExtraFeatuteFee"
    ''' <summary>
    ''' The fee values join both entity words directly, so the create action reads
    ''' "CreateExtraFeatureFee". This stays distinct from "CreateExtraFeature" only under an exact
    ''' comparison.
    ''' </summary>
    Public Const CREATE_EXTRA_FEATURE_FEE As String = "CreateExtraFeatureFee"
    Public Const UPDATE_EXTRA_FEATURE_FEE As String = "UpdateExtraFeatureFee"
    Public Const DELETE_EXTRA_FEATURE_FEE As String = "DeleteExtraFeatureFee"
#End Region

#Region "PackageExtraFeature"
    Public Const CREATE_PACKAGE_EXTRA_FEATURE As String = "CreatePackageExtraFeature"
    Public Const UPDATE_PACKAGE_EXTRA_FEATURE As String = "UpdatePackageExtraFeature"
    Public Const DELETE_PACKAGE_EXTRA_FEATURE As String = "DeletePackageExtraFeature"
#End Region

#Region "IPAddress"
    ''' <summary>
    ''' These values spell the entity "IpAddress" with a lowercase p.
    ''' ALLOW_SELECT_IP_BASED_ADDRESSES further down uses an uppercase "IP", so any case-sensitive
    ''' comparison must match the exact casing shown.
    ''' </summary>
    Public Const CREATE_IPADDRESS As String = "CreateIpAddress"
    Public Const UPDATE_IPADDRESS As String = "UpdateIpAddress"
    Public Const DELETE_IPADDRESS As String = "DeleteIpAddress"
#End Region

#Region "Message"
    Public Const CREATE_MESSAGE As String = "CreateMessage"
    Public Const UPDATE_MESSAGE As String = "UpdateMessage"
    Public Const DELETE_MESSAGE As String = "DeleteMessage"
#End Region

#Region "Report"
    Public Const CREATE_REPORT As String = "CreateReport"
    Public Const UPDATE_REPORT As String = "UpdateReport"
    Public Const DELETE_REPORT As String = "DeleteReport"
#End Region

#Region "Promotion"
    Public Const CREATE_PROMOTION As String = "CreatePromotion"
    Public Const UPDATE_PROMOTION As String = "UpdatePromotion"
    Public Const DELETE_PROMOTION As String = "DeletePromotion"
#End Region

#Region "Voucher"
    Public Const CREATE_VOUCHER As String = "CreateVoucher"
    Public Const UPDATE_VOUCHER As String = "UpdateVoucher"
    Public Const DELETE_VOUCHER As String = "DeleteVoucher"
#End Region

#Region "Transaction Credit"
    ''' <summary>
    ''' Credit transactions here and debit transactions further down are separate trios.
    ''' "CreateTransactionCredit" and "CreateTransactionDebit" share everything but the last word.
    ''' </summary>
    Public Const CREATE_TRANSACTION_CREDIT As String = "CreateTransactionCredit"
    Public Const UPDATE_TRANSACTION_CREDIT As String = "UpdateTransactionCredit"
    Public Const DELETE_TRANSACTION_CREDIT As String = "DeleteTransactionCredit"
#End Region

#Region "Credit Card"
    Public Const CREATE_CREDIT_CARD As String = "CreateCreditCard"
    Public Const UPDATE_CREDIT_CARD As String = "UpdateCreditCard"
    Public Const DELETE_CREDIT_CARD As String = "DeleteCreditCard"
#End Region

#Region "Deferred Payment"
    ''' <summary>
    ''' Deferred payments, their types and their statuses form three trios with the stem
    ''' "DeferredPayment". For example, "UpdateDeferredPayment", "UpdateDeferredPaymentType" and
    ''' "UpdateDeferredPaymentStatus" differ only by their suffix.
    ''' </summary>
    Public Const CREATE_DEFERRED_PAYMENT As String = "CreateDeferredPayment"
    Public Const UPDATE_DEFERRED_PAYMENT As String = "UpdateDeferredPayment"
    Public Const DELETE_DEFERRED_PAYMENT As String = "DeleteDeferredPayment"
#End Region

#Region "Deferred Payment Type"
    Public Const CREATE_DEFERRED_PAYMENT_TYPE As String = "CreateDeferredPaymentType"
    Public Const UPDATE_DEFERRED_PAYMENT_TYPE As String = "UpdateDeferredPaymentType"
    Public Const DELETE_DEFERRED_PAYMENT_TYPE As String = "DeleteDeferredPaymentType"
#End Region

#Region "Deferred Payment Status"
    Public Const CREATE_DEFERRED_PAYMENT_STATUS As String = "CreateDeferredPaymentStatus"
    Public Const UPDATE_DEFERRED_PAYMENT_STATUS As String = "UpdateDeferredPaymentStatus"
    Public Const DELETE_DEFERRED_PAYMENT_STATUS As String = "DeleteDeferredPaymentStatus"
#End Region

#Region "Payment Reminder"
    Public Const CREATE_PAYMENT_REMINDER As String = "CreatePaymentReminder"
    Public Const UPDATE_PAYMENT_REMINDER As String = "UpdatePaymentReminder"
    Public Const DELETE_PAYMENT_REMINDER As String = "DeletePaymentReminder"
#End Region

#Region "Recurring Transaction"
    ''' <summary>
    ''' "RecurringTransaction" is its own entity. Its values do not overlap the credit or debit
    ''' transaction strings.
    ''' </summary>
    Public Const CREATE_RECURRING_TRANSACTION As String = "CreateRecurringTransaction"
    Public Const UPDATE_RECURRING_TRANSACTION As String = "UpdateRecurringTransaction"
    Public Const DELETE_RECURRING_TRANSACTION As String = "DeleteRecurringTransaction"
#End Region

#Region "AccountNote"
    Public Const CREATE_ACCOUNT_NOTE As String = "CreateAccountNote"
    Public Const UPDATE_ACCOUNT_NOTE As String = "UpdateAccountNote"
    Public Const DELETE_ACCOUNT_NOTE As String = "DeleteAccountNote"
#End Region

#Region "DnsTemplate"
    ''' <summary>
    ''' From here through SubDomain, each region is a plain trio whose values follow the
    ''' verb-plus-entity rule with no extra constants.
    ''' </summary>
    Public Const CREATE_DNS_TEMPLATE As String = "CreateDnsTemplate"
    Public Const UPDATE_DNS_TEMPLATE As String = "UpdateDnsTemplate"
    Public Const DELETE_DNS_TEMPLATE As String = "DeleteDnsTemplate"
#End Region

#Region "DomainAlias"
    Public Const CREATE_DOMAIN_ALIAS As String = "CreateDomainAlias"
    Public Const UPDATE_DOMAIN_ALIAS As String = "UpdateDomainAlias"
    Public Const DELETE_DOMAIN_ALIAS As String = "DeleteDomainAlias"
#End Region

#Region "ExtraFeatureLimit"
    Public Const CREATE_EXTRA_FEATURE_LIMIT As String = "CreateExtraFeatureLimit"
    Public Const UPDATE_EXTRA_FEATURE_LIMIT As String = "UpdateExtraFeatureLimit"
    Public Const DELETE_EXTRA_FEATURE_LIMIT As String = "DeleteExtraFeatureLimit"
#End Region

#Region "NameServer"
    Public Const CREATE_NAME_SERVER As String = "CreateNameServer"
    Public Const UPDATE_NAME_SERVER As String = "UpdateNameServer"
    Public Const DELETE_NAME_SERVER As String = "DeleteNameServer"
#End Region

#Region "ProvisioningMethod"
    Public Const CREATE_PROVISIONING_METHOD As String = "CreateProvisioningMethod"
    Public Const UPDATE_PROVISIONING_METHOD As String = "UpdateProvisioningMethod"
    Public Const DELETE_PROVISIONING_METHOD As String = "DeleteProvisioningMethod"
#End Region

#Region "ScheduledTask"
    Public Const CREATE_SCHEDULED_TASK As String = "CreateScheduledTask"
    Public Const UPDATE_SCHEDULED_TASK As String = "UpdateScheduledTask"
    Public Const DELETE_SCHEDULED_TASK As String = "DeleteScheduledTask"
#End Region

#Region "SubDomain"
    Public Const CREATE_SUB_DOMAIN As String = "CreateSubDomain"
    Public Const UPDATE_SUB_DOMAIN As String = "UpdateSubDomain"
    Public Const DELETE_SUB_DOMAIN As String = "DeleteSubDomain"
#End Region

#Region "Send Notification"
    ''' <summary>
    ''' A single action with no trio. Its value is "SendNotification", built from the verb and the
    ''' object like the others.
    ''' </summary>
    Public Const SEND_NOTIFICATION As String = "SendNotification"
#End Region

#Region "Transaction Debit"
    ''' <summary>
    ''' Debit counterpart to the credit trio above, built the same way.
    ''' </summary>
    Public Const CREATE_TRANSACTION_DEBIT As String = "CreateTransactionDebit"
    Public Const UPDATE_TRANSACTION_DEBIT As String = "UpdateTransactionDebit"
    Public Const DELETE_TRANSACTION_DEBIT As String = "DeleteTransactionDebit"
#End Region

#Region "Update Credit Days"
    ''' <summary>
    ''' Only an update action exists for credit days, with no create or delete constant beside it.
    ''' </summary>
    Public Const UPDATE_CREDIT_DAYS As String = "UpdateCreditDays"
#End Region

#Region "Notification Template"
    ''' <summary>
    ''' Notification templates and action notification templates are separate trios. The second
    ''' value simply puts "Action" in front of the first entity name.
    ''' </summary>
    Public Const CREATE_NOTIFICATION_TEMPLATE As String = "CreateNotificationTemplate"
    Public Const UPDATE_NOTIFICATION_TEMPLATE As String = "UpdateNotificationTemplate"
    Public Const DELETE_NOTIFICATION_TEMPLATE As String = "DeleteNotificationTemplate"
#End Region

#Region "ActionNotificationTemplate"
    Public Const CREATE_ACTION_NOTIFICATION_TEMPLATE As String = "CreateActionNotificationTemplate"
    Public Const UPDATE_ACTION_NOTIFICATION_TEMPLATE As String = "UpdateActionNotificationTemplate"
    Public Const DELETE_ACTION_NOTIFICATION_TEMPLATE As String = "DeleteActionNotificationTemplate"
#End Region

#Region "Child Account"
    ''' <summary>
    ''' Child accounts have their own trio. "CreateChildAccount" does not equal "CreateAccount"
    ''' under an exact comparison.
    ''' </summary>
    Public Const CREATE_CHILD_ACCOUNT As String = "CreateChildAccount"
    Public Const UPDATE_CHILD_ACCOUNT As String = "UpdateChildAccount"
    Public Const DELETE_CHILD_ACCOUNT As String = "DeleteChildAccount"
#End Region

#Region "Reseller Permissions"
    ''' <summary>
    ''' This region holds two update-only constants for settings rather than an entity trio. Its
    ''' values are "UpdateGeographicalSettings" and "UpdateCustomerBillingSettings".
    ''' </summary>
    Public Const UPDATE_GEOGRAPHICAL_SETTINGS As String = "UpdateGeographicalSettings"
    Public Const UPDATE_CUSTOMER_BILLING_SETTINGS As String = "UpdateCustomerBillingSettings"
#End Region

#Region "Registrar"
    Public Const CREATE_REGISTRAR As String = "CreateRegistrar"
    Public Const UPDATE_REGISTRAR As String = "UpdateRegistrar"
    Public Const DELETE_REGISTRAR As String = "DeleteRegistrar"
#End Region

#Region "DomainRegistrationExt"
    Public Const CREATE_DOMAIN_REGISTRATION_EXT As String = "CreateDomainRegistrationExt"
    Public Const UPDATE_DOMAIN_REGISTRATION_EXT As String = "UpdateDomainRegistrationExt"
    Public Const DELETE_DOMAIN_REGISTRATION_EXT As String = "DeleteDomainRegistrationExt"
#End Region

#Region "DomainRegistrationExtPeriod"
    ''' <summary>
    ''' The period trio extends the registration-extension stem by one word. This gives the longest
    ''' values in the class, such as "DeleteDomainRegistrationExtPeriod".
    ''' </summary>
    Public Const CREATE_DOMAIN_REGISTRATION_EXT_PERIOD As String = "CreateDomainRegistrationExtPeriod"
    Public Const UPDATE_DOMAIN_REGISTRATION_EXT_PERIOD As String = "UpdateDomainRegistrationExtPeriod"
    Public Const DELETE_DOMAIN_REGISTRATION_EXT_PERIOD As String = "DeleteDomainRegistrationExtPeriod"
#End Region

#Region "Allow Select IP Based Addresses"
    ''' <summary>
    ''' Unlike the IpAddress trio, this value keeps "IP" in capitals: "AllowSelectIPBasedAddresses".
    ''' </summary>
    Public Const ALLOW_SELECT_IP_BASED_ADDRESSES As String = "AllowSelectIPBasedAddresses"
#End Region

#Region "Payment Gateway Property"
    ''' <summary>
    ''' The property trio is declared before the gateway trio. Each property value is the gateway
    ''' value with "Property" appended.
    ''' </summary>
    Public Const CREATE_PAYMENT_GATEWAY_PROPERTY As String = "CreatePaymentGatewayProperty"
    Public Const UPDATE_PAYMENT_GATEWAY_PROPERTY As String = "UpdatePaymentGatewayProperty"
    Public Const DELETE_PAYMENT_GATEWAY_PROPERTY As String = "DeletePaymentGatewayProperty"
#End Region

#Region "Payment Gateway"
    Public Const CREATE_PAYMENT_GATEWAY As String = "CreatePaymentGateway"
    Public Const UPDATE_PAYMENT_GATEWAY As String = "UpdatePaymentGateway"
    Public Const DELETE_PAYMENT_GATEWAY As String = "DeletePaymentGateway"
#End Region

#Region "OnlineService"
    Public Const CREATE_ONLINE_SERVICE As String = "CreateOnlineService"
    Public Const UPDATE_ONLINE_SERVICE As String = "UpdateOnlineService"
    Public Const DELETE_ONLINE_SERVICE As String = "DeleteOnlineService"
    ''' <summary>
    ''' A fourth OnlineService action. Its value ends in "ServiceServices" because the entity name
    ''' and the updated items are joined directly.
    ''' </summary>
    Public Const UPDATE_ONLINE_SERVICE_SERVICES As String = "UpdateOnlineServiceServices"
#End Region

#Region "View Advanced Error Messages"
    ''' <summary>
    ''' A single view action and the last constant in the class. Its value is the phrase in Pascal
    ''' case, "ViewAdvancedErrorMessages".
    ''' </summary>
    Public Const VIEW_ADVANCED_ERROR_MESSAGES As String = "ViewAdvancedErrorMessages"
#End Region
  End Class
End Namespace
