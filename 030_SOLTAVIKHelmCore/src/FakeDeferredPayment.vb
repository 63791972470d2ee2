Imports SOLTAVIK.Base

Public Class FakeDeferredPayment
    Inherits SOLTAVIK.Base.HelmObjectBase


    Public Sub New()
        Me.IsNew = False
    End Sub

    Public Overrides ReadOnly Property Key() As String
        Get
            Return "FakeDefferedPayment"
        End Get
    End Property

    ''' <summary>
    ''' The "today" tag is added only while p_customTags is Nothing. It goes in through the base
    ''' property and holds the current date at that moment, formatted by Utility.FormatDisplayDate.
    ''' The base collection is then returned.
    ''' </summary>
    Public Overrides ReadOnly Property CustomTags() As Base.TagTextValueCollection
        Get
            If p_customTags Is Nothing Then
                With MyBase.CustomTags
                    .Add(New TagTextValue("today", Utility.FormatDisplayDate(Date.Now.Date)))
                End With
            End If
            Return MyBase.CustomTags
        End Get
    End Property

    ''' <summary>
    ''' Every value on this object is a fixed sample. Nothing is read from stored payment data.
    ''' </summary>
    Public ReadOnly Property Amount As Decimal
        Get
            Return 123.45D
        End Get
    End Property

    Public ReadOnly Property FormattedAmount As String
        Get
            ' This is a literal and is not derived from Amount, so changing one value leaves the
            ' other as it is.
            Return "123.45"
        End Get
    End Property

    Public ReadOnly Property PaymentRef As String
        Get
            Return "SamplePaymentRef"
        End Get
    End Property

    Public ReadOnly Property Notes As String
        Get
            Return "SampleNotes"
        End Get
    End Property

    Public ReadOnly Property Paid As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Completed As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property TypeDescription As String
        Get
            Return "SampleTypeDescription"
        End Get
    End Property

    Public ReadOnly Property StatusDescription As String
        Get
            Return "SampleStatusDescription"
        End Get
    End Property
End Class
