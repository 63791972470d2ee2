' Byte-backed enumerations for the core: cost and recurring-transaction intervals, delete options,
' DNS template record types, DNS zone actions, domain service types and permission types. Many
' members are aliases that take another member's value, so names such as Force and ForceDelete are
' interchangeable in comparisons.
Imports System.Xml.Serialization

Namespace Enumerators

    ''' <summary>
    ''' None is 0, and Days through Years are 1 to 4, the same numbers as in
    ''' RecurringTransactionIntervalEnum.
    ''' </summary>
    Public Enum CostIntervalTypeEnum As Byte
        None = 0
        Days = 1
        Weeks = 2
        Months = 3
        Years = 4
    End Enum

    Public Enum DeleteOptionsEnum As Byte
        DoNotUninstall = 0
        DoUninstall = 1
        ForceDelete = 2
        ' Other names the code uses: without an uninstall on the server, with one, forced.
        None = DoNotUninstall
        AllowReferenceNull = DoNotUninstall
        Uninstall = DoUninstall
        Service = DoUninstall
        CheckDependants = DoUninstall
        Force = ForceDelete
    End Enum

    Public Enum DnsTemplateTypeEnum As Byte
        A = 0
        CNAME = 1
        MX = 2
        TXT = 3
        Host = A
        [Alias] = CNAME
        Text = TXT
    End Enum

    Friend Enum DnsZoneActionEnum As Byte
        Create = 0
        Remove = 1
    End Enum

    Public Enum DomainServiceTypeEnum As Byte
        NameBased = 0
        IPBased = 1
    End Enum

    Friend Enum PermissionTypeEnum As Byte
        Update = 0
        Delete = 1
        Write = Update
    End Enum

    Public Enum RecurringTransactionIntervalEnum As Byte
        Days = 1
        Weeks = 2
        Months = 3
        Years = 4
        Day = Days
        Week = Weeks
        Month = Months
        Year = Years
    End Enum

End Namespace
