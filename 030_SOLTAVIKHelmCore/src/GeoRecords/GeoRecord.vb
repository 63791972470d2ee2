Namespace GeoRecords
    ''' <summary>
    ''' Represents a single record in geographic database
    ''' </summary>
    Public Class GeoRecord
        Implements IComparable(Of GeoRecord)

        ''' <summary>
        ''' All fields are set once in the constructor and never change afterwards.
        ''' </summary>
        Private ReadOnly m_comment As String
        Private ReadOnly m_countryCode As String
        Private ReadOnly m_countryFull As String
        Private ReadOnly m_countryShort As String
        Private ReadOnly m_end As UInteger
        Private ReadOnly m_start As UInteger

        Public Sub New(start As UInteger, [end] As UInteger, countryCode As String, countryShort As String, countryFull As String, comment As String)
            ' Reversed bounds go through Utils.Generic.Swap before they are stored. The lookup in
            ' GeoRecordsList treats Start as the lower bound and End as the upper bound.
            If start > [end] Then
                Utils.Generic.Swap(start, [end])
            End If

            m_start = start
            m_end = [end]

            m_countryCode = countryCode
            m_countryShort = countryShort
            m_countryFull = countryFull
            m_comment = comment
        End Sub

#Region "IComparable<GeoRecord> Members"

        Public Function CompareTo(other As GeoRecord) As Integer Implements IComparable(Of GeoRecord).CompareTo
            ' Records are ordered by comparing this record's End with the other record's Start.
            ' For ranges 10..20 and 30..40, the first compares 20 with 30 and sorts earlier. This
            ' ordering matches position only when ranges do not overlap, and a Nothing argument
            ' fails on other.Start.
            Return m_end.CompareTo(other.Start)
        End Function

#End Region

        Public ReadOnly Property Comment As String
            Get
                Return m_comment
            End Get
        End Property

        Public ReadOnly Property CountryCode As String
            Get
                Return m_countryCode
            End Get
        End Property

        Public ReadOnly Property CountryFull As String
            Get
                Return m_countryFull
            End Get
        End Property

        Public ReadOnly Property CountryShort As String
            Get
                Return m_countryShort
            End Get
        End Property

        Public ReadOnly Property [End] As UInteger
            Get
                Return m_end
            End Get
        End Property

        Public ReadOnly Property Start As UInteger
            Get
                Return m_start
            End Get
        End Property
    End Class

End Namespace
