''' <summary>
''' Central table of string keys used when building Result responses: a few constants are file
''' identifiers, and the rest are keys whose values equal their own names, grouped by subject and by
''' success or failure. Country.CreateCounty shows the pattern, passing ErrorTranslationFileName or
''' SuccessTranslationFileName to SetResponse together with keys such as Generic, SecurityError or
''' GeographicalError. GetConstant lets code in this assembly look up a constant by name at run time
''' through reflection, returning an empty string when no such field exists. The class holds no
''' state.
''' </summary>
Public NotInheritable Class TranslationConstants

#Region "Declarations"

    ''' <summary>
    ''' The only file-name constant here written as a readable name rather than an identifier;
    ''' Country.vb does not use it.
    ''' </summary>
    Public Const EnumeratorTranslationFileName As String = "Helm4Enumerators"
    ''' <summary>
    ''' The success and error constants carry the same identifier, so success and failure responses
    ''' name the same file even though callers pick different constants; changing one without the
    ''' other would separate them.
    ''' </summary>
    Public Const SuccessTranslationFileName As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
    Public Const ErrorTranslationFileName As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"

#End Region

#Region "Error Constants"

    ''' <summary>
    ''' Each key's value matches its constant name, which is what makes name lookups work:
    ''' GetConstant("AccountError") returns "AccountError", but if the constant were renamed and its
    ''' string kept, that call would return "".
    ''' </summary>
    Public Const AccountError As String = "AccountError"
    Public Const LoginError As String = "LoginError"
    Public Const AccountRoleError As String = "AccountRoleError"
    Public Const LoginRoleError As String = "LoginRoleError"
    Public Const DatabaseError As String = "DatabaseError"
    Public Const SystemError As String = "SystemError"

    ''' <summary>
    ''' Used by Country.CreateCounty when the login lacks the UpdateGeographicalSettings permission.
    ''' </summary>
    Public Const SecurityError As String = "SecurityError"

    Public Const ServerError As String = "ServerError"
    Public Const ServerExtensionError As String = "ServerExtensionError"
    Public Const ServiceError As String = "ServiceError"
    Public Const ProviderError As String = "ProviderError"
    Public Const ProviderExtensionError As String = "ProviderExtensionError"
    Public Const ServiceExtensionError As String = "ServiceExtensionError"

    Public Const LimitError As String = "LimitError"
    Public Const NetworkError As String = "NetworkError"
    Public Const DomainError As String = "DomainError"
    Public Const PackageError As String = "PackageError"
    Public Const PlanError As String = "PlanError"
    Public Const PlanTemplateError As String = "PlanTemplateError"
    Public Const ResourceError As String = "ResourceError"
    Public Const PluginError As String = "PluginError"
    Public Const InternetProtocolAddressError As String = "InternetProtocolAddressError"
    Public Const ProfileItemError As String = "ProfileItemError"
    Public Const DnsTemplateError As String = "DnsTemplateError"

    Public Const DomainAliasError As String = "DomainAliasError"

    Public Const DomainLimitError As String = "DomainLimitError"

    Public Const DomainPropertyError As String = "DomainPropertyError"

    Public Const ExtraFeatureError As String = "ExtraFeatureError"
    Public Const MessageError As String = "MessageError"

    Public Const PlanLimitError As String = "PlanLimitError"

    Public Const PackageLimitError As String = "PackageLimitError"

    ''' <summary>
    ''' Regions only group the source; a success key placed among the error keys is used like any
    ''' other, because callers and GetConstant reach it by name.
    ''' </summary>
    Public Const NotificationTemplateSuccess As String = "NotificationTemplateSuccess"
    ' Error Constants
    Public Const NotificationError As String = "NotificationError"

    ''' <summary>
    ''' Paired with the error file in Country.CreateCounty for demo-login refusals and unexpected
    ''' exceptions, the failures that belong to no particular subject.
    ''' </summary>
    Public Const Generic As String = "Generic"

#End Region

#Region "Success Constants"

    ''' <summary>
    ''' Success keys mirror the error keys by subject, such as AccountSuccess beside AccountError,
    ''' so most subjects have one key for each outcome.
    ''' </summary>
    Public Const AccountSuccess As String = "AccountSuccess"
    Public Const AccountRoleSuccess As String = "AccountRoleSuccess"
    Public Const LoginSuccess As String = "LoginSuccess"
    Public Const LoginRoleSuccess As String = "LoginRoleSuccess"
    Public Const DomainSuccess As String = "DomainSuccess"
    Public Const SystemSuccess As String = "SystemSuccess"

    Public Const ServerSuccess As String = "ServerSuccess"
    Public Const ServerExtensionSuccess As String = "ServerExtensionSuccess"
    Public Const ServiceSuccess As String = "ServiceSuccess"
    Public Const ServiceExtensionSuccess As String = "ServiceExtensionSuccess"
    Public Const ProviderSuccess As String = "ProviderSuccess"
    Public Const ProviderExtensionSuccess As String = "ProviderExtensionSuccess"
    Public Const DatabaseSuccess As String = "DatabaseSuccess"

    Public Const PackageSuccess As String = "PackageSuccess"
    Public Const PlanSuccess As String = "PlanSuccess"
    Public Const PlanTemplateSuccess As String = "PlanTemplateSuccess"

    Public Const LimitSuccess As String = "LimitSuccess"
    Public Const ResourceSuccess As String = "ResourceSuccess"
    Public Const PluginSuccess As String = "PluginSuccess"
    Public Const InternetProtocolAddressSuccess As String = "InternetProtocolAddressSuccess"
    Public Const ProfileItemSuccess As String = "ProfileItemSuccess"
    Public Const DnsTemplateSuccess As String = "DnsTemplateSuccess"

    Public Const DomainAliasSuccess As String = "DomainAliasSuccess"
    Public Const DomainLimitSuccess As String = "DomainLimitSuccess"
    Public Const DomainPropertySuccess As String = "DomainPropertySuccess"
    Public Const ExtraFeatureSuccess As String = "ExtraFeatureSuccess"
    Public Const MessageSuccess As String = "MessageSuccess"
    Public Const PlanLimitSuccess As String = "PlanLimitSuccess"
    Public Const PackageLimitSuccess As String = "PackageLimitSuccess"

    ''' <summary>
    ''' Country.CreateCounty uses GeographicalError for an empty code, a duplicate and an engine
    ''' failure, and GeographicalSuccess on success; the County pair is not used there.
    ''' </summary>
    Public Const CountySuccess As String = "CountySuccess"
    Public Const CountyError As String = "CountyError"
    Public Const GeographicalSuccess As String = "GeographicalSuccess"
    Public Const GeographicalError As String = "GeographicalError"

    Public Const ServerExtensionMethodSuccess As String = "ServerExtensionMethodSuccess"
    Public Const ServerExtensionMethodError As String = "ServerExtensionMethodError"

    Public Const PasswordResetError As String = "PasswordResetError"
    Public Const PasswordResetSuccess As String = "PasswordResetSuccess"

    Public Const ActionNotificationTemplateSuccess As String = "ActionNotificationTemplateSuccess"

    Public Const NotificationSuccess As String = "NotificationSuccess"

#End Region

#Region "Service Constants"


    Public Const RegistrarSuccess As String = "RegistrarSuccess"
    Public Const RegistrarError As String = "RegistrarError"

#End Region

#Region "Report Constant"

    ''' <summary>
    ''' Report, name server and online service keys each come as a Success and Error pair, the same
    ''' pairing CreateCounty uses when it chooses a key from the engine's status.
    ''' </summary>
    Public Const ReportSuccess As String = "ReportSuccess"
    Public Const ReportError As String = "ReportError"

#End Region

#Region " Gateway Base Service Constants "
    Public Const NameServerSuccess As String = "NameServerSuccess"
    Public Const NameServerError As String = "NameServerError"

#End Region

#Region " General Billing Constants "

    ''' <summary>
    ''' Keys in the billing regions follow the same rule as the rest: each value is the constant's
    ''' own name.
    ''' </summary>
    Public Const BillingGeneral As String = "BillingGeneral"

    ' Billing Translation file
    Public Const BillingTranslationFile As String = "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4"
    ''' <summary>
    ''' The keys below follow a separate file identifier, BillingTranslationFile, whose value
    ''' differs from the one shared by SuccessTranslationFileName and ErrorTranslationFileName; each
    ''' caller decides which file to pass with them.
    ''' </summary>
    Public Const BillingSettingSuccess As String = "BillingSettingSuccess"
    Public Const BillingSettingError As String = "BillingSettingError"

    Public Const BillingSignupSuccess As String = "BillingSignupSuccess"
    Public Const BillingSignupError As String = "BillingSignupError"

    Public Const BillingOrderSuccess As String = "BillingOrderSuccess"
    Public Const BillingOrderError As String = "BillingOrderError"

    Public Const BillingDomainRegistrationSuccess As String = "BillingDomainRegistrationSuccess"
    Public Const BillingDomainRegistrationError As String = "BillingDomainRegistrationError"

    Public Const PlanBillingSuccess As String = "PlanBillingSuccess"
    Public Const PlanBillingError As String = "PlanBillingError"
    Public Const ExtraFeatureBillingSuccess As String = "ExtraFeatureBillingSuccess"
    Public Const ExtraFeatureBillingError As String = "ExtraFeatureBillingError"

    Public Const BillingOrderPlanCostSuccess As String = "BillingOrderPlanCostSuccess"
    Public Const BillingOrderPlanCostError As String = "BillingOrderPlanCostError"


    Public Const BillingTaxSuccess As String = "BillingTaxSuccess"
    Public Const BillingTaxError As String = "BillingTaxError"

    Public Const BillingOrderExtraFeatureCostSuccess As String = "BillingOrderExtraFeatureCostSuccess"
    Public Const BillingOrderExtraFeatureCostError As String = "BillingOrderExtraFeatureCostError"

    Public Const BillingInvoiceSuccess As String = "BillingInvoiceSuccess"
    Public Const BillingInvoiceError As String = "BillingInvoiceError"

    Public Const BillingPlanPromotionSuccess As String = "BillingPlanPromotionSuccess"
    Public Const BillingPlanPromotionError As String = "BillingPlanPromotionError"
    Public Const BillingExtraFeaturePromotionSuccess As String = "BillingExtraFeaturePromotionSuccess"
    Public Const BillingExtraFeaturePromotionError As String = "BillingExtraFeaturePromotionError"

    Public Const BillingVoucherSuccess As String = "BillingVoucherSuccess"
    Public Const BillingVoucherError As String = "BillingVoucherError"

    Public Const BillingAccountSuccess As String = "BillingAccountSuccess"
    Public Const BillingAccountError As String = "BillingAccountError"

    Public Const BillingPromotionSuccess As String = "BillingPromotionSuccess"
    Public Const BillingPromotionError As String = "BillingPromotionError"

    Public Const BillingTransactionSuccess As String = "BillingTransactionSuccess"
    Public Const BillingTransactionError As String = "BillingTransactionError"
    Public Const BillingPlanTransactionSuccess As String = "BillingPlanTransactionSuccess"
    Public Const BillingPlanTransactionError As String = "BillingPlanTransactionError"
    Public Const BillingExtraFeatureTransactionSuccess As String = "BillingExtraFeatureTransactionSuccess"
    Public Const BillingExtraFeatureTransactionError As String = "BillingExtraFeatureTransactionError"

    Public Const BillingFormBasedPaymentGatewaySuccess As String = "BillingFormBasedPaymentGatewaySuccess"
    Public Const BillingFormBasedPaymentGatewayError As String = "BillingFormBasedPaymentGatewayError"

    Public Const BillingFormBasedPaymentGatewayPropertySuccess As String = "BillingFormBasedPaymentGatewayPropertySuccess"
    Public Const BillingFormBasedPaymentGatewayPropertyError As String = "BillingFormBasedPaymentGatewayPropertyError"

    Public Const BillingAccountFormBasedPaymentGatewaySuccess As String = "BillingAccountFormBasedPaymentGatewaySuccess"
    Public Const BillingAccountFormBasedPaymentGatewayError As String = "BillingAccountFormBasedPaymentGatewayError"


    Public Const BillingAccountFormBasedPaymentGatewayPropertySuccess As String = "BillingAccountFormBasedPaymentGatewayPropertySuccess"
    Public Const BillingAccountFormBasedPaymentGatewayPropertyError As String = "BillingAccountFormBasedPaymentGatewayPropertyError"

    ' Billing
    Public Const BillingMakePaymentSuccess As String = "BillingMakePaymentSuccess"
    Public Const BillingMakePaymentError As String = "BillingMakePaymentError"
    Public Const BillingRegisterCardDetailsError As String = "BillingRegisterCardDetailsError"
    Public Const BillingDirectPaymentGatewayError As String = "BillingDirectPaymentGatewayError"

    ''' <summary>
    ''' BillingCreditCard, like BillingGeneral, has no Success or Error suffix, unlike its
    ''' neighbours.
    ''' </summary>
    Public Const BillingCreditCard As String = "BillingCreditCard"
    Public Const BillingCreditCardError As String = "BillingCreditCardError"
    Public Const BillingCreditCardSuccess As String = "BillingCreditCardSuccess"


    Public Const BillingPaymentReminderError As String = "BillingPaymentReminderError"
    Public Const BillingPaymentReminderSuccess As String = "BillingPaymentReminderSuccess"

#End Region

#Region " Domain Registration Service Constants "

    ''' <summary>
    ''' A third file identifier, different from both the core and billing ones, placed at the head
    ''' of the domain registration keys.
    ''' </summary>
    Public Const DomainRegistrationTranslationFile As String = "A3FBE815-F55C-4203-8CAE-F64B666EDC4E"

    Public Const DomainRegistrationPropertySuccess As String = "DomainRegistrationPropertySuccess"
    Public Const DomainRegistrationPropertyError As String = "DomainRegistrationPropertyError"
    Public Const DomainRegistrationRegistrarPropertySuccess As String = "DomainRegistrationRegistrarPropertySuccess"
    Public Const DomainRegistrationRegistrarPropertyError As String = "DomainRegistrationRegistrarPropertyError"

    Public Const DomainRegistrationRegistrarSuccess As String = "DomainRegistrationRegistrarSuccess"
    Public Const DomainRegistrationRegistrarError As String = "DomainRegistrationRegistrarError"

    ' Error Constants
    Public Const ActionNotificationTemplateError As String = "ActionNotificationTemplateError"

    Public Const DomainRegistrationExtSuccess As String = "DomainRegistrationExtSuccess"
    Public Const DomainRegistrationExtError As String = "DomainRegistrationExtError"
    Public Const DomainRegistrationExtPeriodSuccess As String = "DomainRegistrationExtPeriodSuccess"
    Public Const DomainRegistrationExtPeriodError As String = "DomainRegistrationExtPeriodError"
    Public Const DomainRegistrationExtManualPropertySuccess As String = "DomainRegistrationExtManualPropertySuccess"
    Public Const DomainRegistrationExtManualPropertyError As String = "DomainRegistrationExtManualPropertyError"

    ''' <summary>
    ''' The plain domain registration pair follows the Ext, Property and Registrar variants; each
    ''' variant is a distinct string, so a caller must pass the exact variant it means.
    ''' </summary>
    Public Const DomainRegistrationSuccess As String = "DomainRegistrationSuccess"
    Public Const DomainRegistrationError As String = "DomainRegistrationError"

#End Region

#Region " Template Constants "

    Public Const NotificationTemplateError As String = "NotificationTemplateError"

#End Region

#Region " Billing Constants "

    ''' <summary>
    ''' A second billing region; because it is in the same class, its names share one namespace with
    ''' the region above, and the language rejects any name repeated anywhere in the class.
    ''' </summary>
    Public Const BillingDirectPaymentAuditSuccess As String = "BillingDirectPaymentAuditSuccess"
    Public Const BillingDirectPaymentAuditError As String = "BillingDirectPaymentAuditError"

    Public Const BillingDeferredPaymentTypeSuccess As String = "BillingDeferredPaymentTypeSuccess"
    Public Const BillingDeferredPaymentTypeError As String = "BillingDeferredPaymentTypeError"

    Public Const BillingDeferredPaymentStatusSuccess As String = "BillingDeferredPaymentStatusSuccess"
    Public Const BillingDeferredPaymentStatusError As String = "BillingDeferredPaymentStatusError"

    Public Const BillingDeferredPaymentSuccess As String = "BillingDeferredPaymentSuccess"
    Public Const BillingDeferredPaymentError As String = "BillingDeferredPaymentError"

#End Region

#Region "Provider Types"

    ''' <summary>
    ''' Unlike the message keys, this value is a pipe-separated string rather than a copy of its
    ''' name, so GetConstant("ProviderTypeNone", GetType(TranslationConstants)) returns
    ''' "Helm4|ProviderTypes|0".
    ''' </summary>
    Public Const ProviderTypeNone As String = "Helm4|ProviderTypes|0"

#End Region

#Region "File Server Services"

    Public Const OnlineServiceSuccess As String = "OnlineServiceSuccess"
    Public Const OnlineServiceError As String = "OnlineServiceError"

#End Region

#Region "Overrides"

    ''' <summary>
    ''' GetField with only a name finds public fields, Const fields included, and matches
    ''' case-sensitively, so GetConstant("Generic", GetType(TranslationConstants)) returns "Generic"
    ''' while "generic" returns "". ThisType lets the same routine read constants declared on other
    ''' classes.
    ''' </summary>
    Friend Shared Function GetConstant(ByVal ConstantName As String, ByVal ThisType As Type) As String
        ' ThisType must not be Nothing, since GetField is called on it directly and would throw
        ' NullReferenceException.
        Dim m_pt As System.Reflection.FieldInfo = ThisType.GetField(ConstantName)
        Dim m_ConstValue As String = ""
        ' A missing field leaves the initial empty string, so callers cannot tell an unknown name
        ' apart from a constant whose value is empty.
        If Not m_pt Is Nothing Then
            ' Nothing is passed as the target because Const fields are Shared; CStr turns a
            ' non-string constant into text, so an Integer constant 3 would come back as "3".
            m_ConstValue = CStr(m_pt.GetValue(Nothing))
        End If

        Return (m_ConstValue)

    End Function
#End Region

End Class
