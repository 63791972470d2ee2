Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Core.Utils.Generic

Public Class FakeDomain
    Inherits SOLTAVIK.Base.HelmObjectBase

    ''' <summary>
    ''' There is no null check here. CustomTags later reads ParentAccount.Logins(0), so the account
    ''' passed in needs at least one login before tags are requested.
    ''' </summary>
    Sub New(ByVal parentAccount As Account)
        _parentAccount = parentAccount
    End Sub


    Public Overrides ReadOnly Property Key As String
        Get
            Return "FakeDomain"
        End Get
    End Property

    Public Overrides ReadOnly Property CustomTags As TagTextValueCollection
        Get
            ' Tags are added only while p_customTags is Nothing. The primaryuser tags and the
            ' plain owner tags both read the account's first login, so each pair carries the same
            ' value. The currentuser tags read SystemSetting.CurrentLogin, which must be set.
            ' Password values pass through CoreEngine.SymmetricEncryptionLib.Decrypt before they
            ' become tag text.
            If p_customTags Is Nothing Then
                With MyBase.CustomTags
                    .Add(New TagTextValue("owner.primaryuser.password", CoreEngine.SymmetricEncryptionLib.Decrypt(ParentAccount.Logins(0).Password)))
                    .Add(New TagTextValue("owner.primaryuser.emailaddress", ParentAccount.Logins(0).EmailAddress))
                    .Add(New TagTextValue("owner.primaryuser.firstname", ParentAccount.Logins(0).FirstName))
                    .Add(New TagTextValue("owner.primaryuser.lastname", ParentAccount.Logins(0).LastName))
                    .Add(New TagTextValue("owner.primaryuser.username", ParentAccount.Logins(0).Name))
                    .Add(New TagTextValue("owner.currentuser.password", CoreEngine.SymmetricEncryptionLib.Decrypt(SystemSetting.CurrentLogin.Password)))
                    .Add(New TagTextValue("owner.currentuser.emailaddress", SystemSetting.CurrentLogin.EmailAddress))
                    .Add(New TagTextValue("owner.currentuser.firstname", SystemSetting.CurrentLogin.FirstName))
                    .Add(New TagTextValue("owner.currentuser.lastname", SystemSetting.CurrentLogin.LastName))
                    .Add(New TagTextValue("owner.currentuser.username", SystemSetting.CurrentLogin.Name))
                    .Add(New TagTextValue("owner.password", CoreEngine.SymmetricEncryptionLib.Decrypt(ParentAccount.Logins(0).Password)))
                    .Add(New TagTextValue("owner.emailaddress", ParentAccount.Logins(0).EmailAddress))
                    .Add(New TagTextValue("owner.firstname", ParentAccount.Logins(0).FirstName))
                    .Add(New TagTextValue("owner.lastname", ParentAccount.Logins(0).LastName))
                    .Add(New TagTextValue("owner.username", ParentAccount.Logins(0).Name))
                End With
            End If
            Return MyBase.CustomTags
        End Get
    End Property

    ''' <summary>
    ''' Name, Status and the two totals are fixed sample values. Only ParentAccount reflects the
    ''' constructor argument.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return "sampledomain.local"
        End Get
    End Property

    Public ReadOnly Property Status As DomainStatusEnum
        Get
            Return DomainStatusEnum.Active
        End Get
    End Property

    Public ReadOnly Property TotalBandwidth As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property TotalDiskspace As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property ParentAccount As Account
        Get
            Return _parentAccount
        End Get
    End Property

    ''' <summary>
    ''' This is set once in the constructor and never replaced.
    ''' </summary>
    Private ReadOnly _parentAccount As Account

End Class
