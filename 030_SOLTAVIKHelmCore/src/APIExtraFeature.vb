' Holds one extra-feature record as fourteen strings, each set once through the full constructor
' and read back through a matching read-only property. No field is parsed or checked, so
' quantities, fees, flags and dates keep whatever text the caller passed, and Nothing stays
' Nothing. The XmlType attribute gives the type the XML name Record, the same name APIUser uses.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Xml.Schema


<System.Xml.Serialization.XmlType("Record")> _
Public Class APIExtraFeature

    ''' <summary>
    ''' Every field is a plain String, so quantities, fees and interval counts are held as text and
    ''' must be parsed by any code that calculates with them.
    ''' </summary>
    Private _ExtraFeatureId As String
    Private _PlanId As String
    Private _LimitPropertyId As String
    Private _FeatureDescription As String
    Private _FeatureQuantity As String
    Private _SetupFee As String
    Private _RecurringFee As String
    Private _RecurrenceInterval As String
    Private _RecurrenceIntervalType As String
    Private _SharedFeature As String
    Private _Active As String
    ''' <summary>
    ''' The last-modified value is kept in whatever date format the caller supplied, with no
    ''' conversion to a date type.
    ''' </summary>
    Private _LastModified As String
    Private _HasNotification As String
    Private _ResellerAccountNumber As String

    ''' <summary>
    ''' Leaves every field Nothing; a public parameterless constructor is also what XmlSerializer
    ''' needs in order to create an instance.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies each argument into the field of the same name with no conversion; since no property
    ''' has a setter and the fields are private, this is the only way to give an instance its
    ''' values.
    ''' </summary>
    Public Sub New( _
        ByVal ExtraFeatureId As String, ByVal PlanId As String, ByVal LimitPropertyId As String, _
        ByVal FeatureDescription As String, ByVal FeatureQuantity As String, ByVal SetupFee As String, _
        ByVal RecurringFee As String, ByVal RecurrenceInterval As String, ByVal RecurrenceIntervalType As String, _
        ByVal SharedFeature As String, ByVal Active As String, ByVal LastModified As String, _
        ByVal HasNotification As String, ByVal ResellerAccountNumber As String)

        _ExtraFeatureId = ExtraFeatureId
        _PlanId = PlanId
        _LimitPropertyId = LimitPropertyId
        _FeatureDescription = FeatureDescription
        _FeatureQuantity = FeatureQuantity
        _SetupFee = SetupFee
        _RecurringFee = RecurringFee
        _RecurrenceInterval = RecurrenceInterval
        _RecurrenceIntervalType = RecurrenceIntervalType
        _SharedFeature = SharedFeature
        _Active = Active
        _LastModified = LastModified
        _HasNotification = HasNotification
        _ResellerAccountNumber = ResellerAccountNumber

    End Sub

    ''' <summary>
    ''' Each property below only returns its field, so the values stay exactly as constructed for
    ''' the life of the object.
    ''' </summary>
    Public ReadOnly Property ExtraFeatureId() As String
        Get
            Return _ExtraFeatureId
        End Get
    End Property

    Public ReadOnly Property PlanId() As String
        Get
            Return _PlanId
        End Get
    End Property

    Public ReadOnly Property LimitPropertyId() As String
        Get
            Return _LimitPropertyId
        End Get
    End Property

    Public ReadOnly Property FeatureDescription() As String
        Get
            Return _FeatureDescription
        End Get
    End Property

    Public ReadOnly Property FeatureQuantity() As String
        Get
            Return _FeatureQuantity
        End Get
    End Property

    Public ReadOnly Property SetupFee() As String
        Get
            Return _SetupFee
        End Get
    End Property

    Public ReadOnly Property RecurringFee() As String
        Get
            Return _RecurringFee
        End Get
    End Property

    Public ReadOnly Property RecurrenceInterval() As String
        Get
            Return _RecurrenceInterval
        End Get
    End Property

    Public ReadOnly Property RecurrenceIntervalType() As String
        Get
            Return _RecurrenceIntervalType
        End Get
    End Property

    Public ReadOnly Property SharedFeature() As String
        Get
            Return _SharedFeature
        End Get
    End Property

    Public ReadOnly Property Active() As String
        Get
            Return _Active
        End Get
    End Property

    Public ReadOnly Property LastModified() As String
        Get
            Return _LastModified
        End Get
    End Property

    Public ReadOnly Property HasNotification() As String
        Get
            Return _HasNotification
        End Get
    End Property

    Public ReadOnly Property ResellerAccountNumber() As String
        Get
            Return _ResellerAccountNumber
        End Get
    End Property

End Class
