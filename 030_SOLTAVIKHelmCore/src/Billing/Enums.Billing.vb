Namespace Billing

    ' Do not renumber between 0 and 3 - the numbers are used in the helm database - TransactionDebitStatus (changing numbers will break the system)
    Public Enum OrderStatus As Byte
        Active = 0
        AwaitingPayment = 1
        ToComplete = 2
        Invoiced = 3
        [New] = Active
    End Enum


#Region " Currency Enumerators "

    Public Enum CurrencySymbolPositionEnum As Byte
        Beginning = 0
        [End] = 1
    End Enum

    ''' <summary>
    ''' Each member's value equals its number of decimal places, e.g. Two = 2.
    ''' </summary>
    Public Enum CurrencyDecimalPlacesEnum As Byte
        Zero = 0
        One = 1
        Two = 2
        Three = 3
        Four = 4
    End Enum


#End Region

#Region " Settings Enumerators "

    ''' <summary>
    ''' Same values as CurrencySymbolPositionEnum: Beginning 0, End 1.
    ''' </summary>
    Public Enum BalanceSymbolPositionEnum As Byte
        Beginning = 0
        [End] = 1
    End Enum


    ' Parent = parent balance shows ONLY top level balance amount (it will not sum the balances from each parent).  
    ' e.g. Reseller > Reseller 1 > Reseller 2 > Reseller 3
    ' If someone that belongs to Reseller 3 logs in, our balance amount will be shown as Reseller balance amount.
    Public Enum BillingSettingsEnum As Byte
        ''' <summary>
        ''' My shows the logged-in account's own balance. Parent shows the top-level balance
        ''' described above.
        ''' </summary>
        My = 0
        Parent = 1
        ' Other names the code uses for the account's own settings and its parent's.
        SubscriberSettings = My
        Account = My
        CurrencySymbol = My
        ShowCurrencySymbol = My
        FormattedString = My
        DoNotInclude = My
        ParentSettings = Parent
    End Enum


#End Region

End Namespace
