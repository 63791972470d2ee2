Imports System.Xml.Serialization

#Region " Business Item Enumerators "

''' <summary>
''' Each backup type is its base type plus 1000, e.g. Web 1 becomes Web_Backup 1001. That is why
''' this enum is Integer-based, since a Byte tops out at 255.
''' </summary>
Public Enum ProviderTypeEnum As Integer
    None = 0
    Web = 1
    Mail = 2
    DNS = 3
    FTP = 4
    Database = 5
    Statistics = 6

    Web_Backup = 1001
    Mail_Backup = 1002
    DNS_Backup = 1003

    Extension = 200

    Other = 255
    Reseller = 7
End Enum

Public Enum DomainStatusEnum As Byte
    ''' <summary>
    ''' The domain is active
    ''' </summary>
    ''' <remarks></remarks>
    Active = 0

    ''' <summary>
    ''' The domain is disabled
    ''' </summary>
    ''' <remarks></remarks>
    Disabled = 1

    ''' <summary>
    ''' Then domain is parked - it doesn't belong to any login
    ''' </summary>
    ''' <remarks></remarks>
    Parked = 2
End Enum

''' <summary>
''' Reached means approaching the limit, not over it. Exceeded means over usage.
''' </summary>
Public Enum LimitCheckEnum As Byte
    ''' <summary>
    ''' Approaching limit
    ''' </summary>
    ''' <remarks></remarks>
    Reached = 0

    ''' <summary>
    ''' Over usage
    ''' </summary>
    ''' <remarks></remarks>
    Exceeded = 1
End Enum


Public Enum NotificationType As Byte
    Overusage = 0
    UserCreation = 1
    AccountCreation = 2
End Enum

#End Region


#Region " Login / Password Enumerators "

Public Enum LoginModeEnum As Byte
    Standard = 0
    AccountOnly = 1
    UniqueLogin = 2 ' both administrator and designer login is the same as account login/password
    ' Login names unique within an account, or across the system.
    MiscOnly = Standard
    EmailOnly = UniqueLogin
End Enum

Public Enum LoginStatusEnum As Byte
    Active = 0
    Disabled = 1
    Suspended = 2
End Enum

#End Region

#Region "Reports"

''' <summary>
''' Last30Days is a rolling window, while LastCalendarMonth is the previous full month.
''' </summary>
Public Enum BandwidthCalculationEnum As Byte
    Last30Days = 0
    LastCalendarMonth = 1
    ' Other names the code uses for the two settings.
    Rolling = Last30Days
    Rolling30Days = Last30Days
    Rolling30DayPeriod = Last30Days
    Monthly = LastCalendarMonth
    MonthToDate = LastCalendarMonth
    CalendarMonth = LastCalendarMonth
End Enum

Public Enum BandwidthBytesInOutEnum As Byte
    BytesIn = 0
    BytesOut = 1
    Both = 2
    [In] = BytesIn
    [Out] = BytesOut
    Total = Both
End Enum

#End Region

#Region "Messages Related Enumerators"
''' <summary>
''' Values are not ordered by urgency: Normal 0 sits below Low 1, so don't compare them
''' numerically.
''' </summary>
Public Enum MessagePriorityLevelEnum As Byte
    Normal = 0
    Low = 1
    High = 2
End Enum

Public Enum MessageDeliveryOptionsEnum As Byte
    Individual = 0
    AllChildren = 1
End Enum

Public Enum MessagePropertyTypeEnum As Byte
    SendOption = 0
    ReceiveOption = 1
    DefaultReceiveOption = 2
    ' Other names the code uses: a plugin's source parameters are its send options, its
    ' destination parameters its receive options.
    SendProperty = SendOption
    SourceProperty = SendOption
    ReceiveProperty = ReceiveOption
    DestinationProperty = ReceiveOption
    DefaultReceiveProperty = DefaultReceiveOption
End Enum

Public Enum MessageTypeEnum As Byte
    Information = 0
    Alert = 1
    Reminder = 2
    Unread = Information
End Enum

#End Region
