Imports SOLTAVIK.Base

''' <summary>
''' This is a sample usage limit in which every property returns a fixed value and nothing is
''' stored.
''' </summary>
Public Class FakePackageLimit
    Inherits SOLTAVIK.Base.HelmObjectBase

#Region "Properties"

    Public Overrides ReadOnly Property Key As String
        Get
            Return "FakeLimit"
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return "SampleLimit"
        End Get
    End Property

    Public ReadOnly Property FriendlyName As String
        Get
            Return "SampleLimitFriendlyName"
        End Get
    End Property

    Public ReadOnly Property IsSystem As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Value As Long
        Get
            Return 12345
        End Get
    End Property

    ''' <summary>
    ''' Value, LimitValue, Usage and the shared figures are all 12345. UsagePercent and
    ''' SharedUsagePercent of 100 therefore agree with usage equal to the limit, though neither
    ''' percentage is computed here.
    ''' </summary>
    Public ReadOnly Property LimitValue As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property ExtendedValue As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property IsExtended As Boolean
        Get
            ' Both this flag and IsUnlimited are False, which describes a plain finite limit.
            Return False
        End Get
    End Property

    Public ReadOnly Property Usage As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property IsUnlimited As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SharedValue As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property SharedUsage As Long
        Get
            Return 12345
        End Get
    End Property

    Public ReadOnly Property UsagePercent As Decimal
        Get
            Return 100
        End Get
    End Property

    Public ReadOnly Property SharedUsagePercent As Decimal
        Get
            Return 100
        End Get
    End Property

    ''' <summary>
    ''' Next Usage Notification Sent Date (UTC)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NextUsageNotificationDateUTC() As Date?
        Get
            ' The UTC and local variants both return Date.Now, so they hold the same local time.
            ' Neither is ever Nothing despite the nullable type.
            Return Date.Now
        End Get
    End Property

    ''' <summary>
    ''' Next Usage Notification Sent Date (Local)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NextUsageNotificationDateLocal() As Date?
        Get
            Return Date.Now
        End Get
    End Property

    ''' <summary>
    ''' Last Usage Notification Sent as percentage
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastUsageNotificationPercent() As Integer
        Get
            ' Nothing converts to 0 for an Integer, so this always reports 0.
            Return Nothing
        End Get
    End Property

#End Region

End Class
