Namespace Enumerators
    Public Enum AccountStatusEnum As Byte
        Active = 0
        Suspended = 1
        Cancelled = 2
        Disabled = Suspended
        Deleted = Cancelled
    End Enum

    Public Enum DistributionTypeEnum As Byte
        Random = 0
        Count = 1
        ProviderLoadIndex = 2
        LowestOnlineServiceCount = Count
        LoadIndex = ProviderLoadIndex
    End Enum

    Public Enum AuthorisationSettingEnum As Byte
        None = 0
        First = 1
        All = 2
        AllAboveMaximumAuthorisedAmount = 3
        ' Other names the code uses: until the first authorised credit, always, above the
        ' maximum authorised amount.
        NotRequiredAtSignup = First
        Required = All
        NotRequiredForFirstMonthlyCharges = AllAboveMaximumAuthorisedAmount
    End Enum

    ''' <summary>
    ''' Me is bracketed because it is a keyword.
    ''' </summary>
    Friend Enum AccountPerspectiveEnum As Byte
        [Me] = 0
        Customer = 1
    End Enum


    ''' <summary>
    ''' Values are powers of two, so they can be combined, e.g. Self Or Parent = 6. There is no
    ''' Flags attribute, so ToString of a combination prints the number.
    ''' </summary>
    Public Enum ActionNotificationEnum As Byte
        Item = 1      ' Accepts only Account Items
        Self = 2      ' send notification to conected Account
        Parent = 4    ' Notify Parent of Account Asset
        AllParents = 8  ' send to all grandparents to which reseller belongs
        ImmediateChild = 16 ' Notify Immediate Children of Account Asset (exclude client/enduser)
        AllChildren = 32 ' send to all grandchildren to which reseller belongs
        SelfFromParent = 64 ' send to Account going TProvisionAction comming from parent
    End Enum

End Namespace
