Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Core.DomainRegistration.Enumerators

Public Class FakeDomainRegistration
    Inherits SOLTAVIK.Helm.Core.HelmDataObject

#Region "Constructors"
    ''' <summary>
    ''' The current time is passed twice to the HelmDataObject constructor. The account is kept for
    ''' the fee tags, and the object is flagged as not new.
    ''' </summary>
    Public Sub New(ByVal acc As Account)
        MyBase.New(Date.Now, Date.Now)
        _account = acc
        Me.IsNew = False
    End Sub
#End Region

#Region "Properties"

    Friend ReadOnly Property ParentAccount As Account
        Get
            Return _account
        End Get
    End Property

    Public Overrides ReadOnly Property Key As String
        Get
            Return "FakeDomainRegistration"
        End Get
    End Property

    Public Overrides ReadOnly Property CustomTags() As TagTextValueCollection
        Get
            ' The registrationperiod tag is always added. The three fee tags are added only when
            ' ParentAccount.HasParent is True, and each is formatted by the account's
            ' Billing.FormatCurrency with the currency-symbol setting. Every read of
            ' DomainRegistrationExtensionPeriod builds a fresh object, so this block constructs
            ' two period objects and one extension object.
            If p_customTags Is Nothing Then
                With MyBase.CustomTags
                    .Add(New TagTextValue("registrationperiod", DomainRegistrationExtensionPeriod.Years.ToString))
                    If ParentAccount.HasParent Then
                        .Add(New TagTextValue("registrationfee", ParentAccount.Billing.FormatCurrency(DomainRegistrationExtensionPeriod.RegistrationFee, SOLTAVIK.Helm.Core.Billing.BillingSettingsEnum.CurrencySymbol).ToString))
                        .Add(New TagTextValue("registrationrenewalfee", ParentAccount.Billing.FormatCurrency(DomainRegistrationExtensionPeriod.RenewalFee, SOLTAVIK.Helm.Core.Billing.BillingSettingsEnum.CurrencySymbol).ToString))
                        .Add(New TagTextValue("transferfee", ParentAccount.Billing.FormatCurrency(DomainRegistrationExtension.TransferFee, SOLTAVIK.Helm.Core.Billing.BillingSettingsEnum.CurrencySymbol).ToString))
                    End If
                End With
            End If
            Return MyBase.CustomTags
        End Get
    End Property

    ''' <summary>
    ''' Gets the sampleChildAccountName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ChildAccountName() As String
        Get
            Return "SampleChildAccountName"
        End Get
    End Property

    Public ReadOnly Property IsRootRegistrarAccount As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DomainRegistrationExtensionPeriod As SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationExtPeriod
        Get
            ' A new instance with fixed arguments and Date.Now timestamps is created on each read,
            ' so two reads never return the same object.
            Return New SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationExtPeriod(0, 0, 0, 2000, False, False, Date.Now, Date.Now, 123.45D, 123.45D, Date.Now, Date.Now)
        End Get
    End Property

    Public ReadOnly Property DomainRegistrationExtensionRenewalPeriod As SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationExtPeriod
        Get
            ' This always returns Nothing, so code reading this property must handle a null
            ' period.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DomainRegistrationExtension As SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationExt
        Get
            ' Like the period property, this is built anew on every read. The transfer fee tag
            ' takes its TransferFee from here.
            Return New SOLTAVIK.Helm.Core.DomainRegistration.DomainRegistrationExt(0, 0, 0, "extension", False, False, 0, Date.Now, Date.Now, 123.45D, Date.Now, Date.Now)
        End Get
    End Property

    Public ReadOnly Property Status As DomainRegistrationStatusEnum
        Get
            Return DomainRegistrationStatusEnum.Active
        End Get
    End Property

    Public ReadOnly Property IsAutoRenewed As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property DomainName As String
        Get
            Return "sampledomain.local"
        End Get
    End Property

    Public ReadOnly Property ExtraInfo As String
        Get
            Return "SampleExtraInfo"
        End Get
    End Property

    Public ReadOnly Property ExtensionName As String
        Get
            Return "SampleExtension"
        End Get
    End Property

    Public ReadOnly Property RegistrationDate As Date?
        Get
            ' The type is nullable, but the value is never Nothing. Each read returns Date.Now, so
            ' two reads a moment apart differ.
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property ExpiryDate As Date?
        Get
            Return Date.Now
        End Get
    End Property

    Public ReadOnly Property RenewalDate As Date?
        Get
            Return Date.Now
        End Get
    End Property
#End Region


#Region "Variables"
    ''' <summary>
    ''' This is set in the constructor and read through ParentAccount.
    ''' </summary>
    Private _account As Account
#End Region
End Class
