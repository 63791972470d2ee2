Imports System.IO
Imports System.Net

Namespace GeoRecords
	''' <summary>
	''' Represents a collection of GeoRecord objects
	''' </summary>
    Public Class GeoRecordsList
        Implements IEnumerable(Of GeoRecord)

#Region "Constructors"
        ''' <summary>
        '''	Initializes new instance of GeoRecordsList class, uses fileName to parse geographic data file
        '''	</summary>
        ''' <param name="fileName">Full path to geograohpic database file</param>
        ''' <remarks>
        '''	Loads csv-formed database file into a List container and sorts it's items
        '''	</remarks>
        Public Sub New(fileName As String)
            ' FileShare.ReadWrite lets the file be opened even while another process holds it open
            ' for writing.
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr As New StreamReader(fs)
                    Dim line As String = sr.ReadLine()

                    While line IsNot Nothing
                        ' Splitting on both the quote and the comma with RemoveEmptyEntries strips
                        ' the quoting. For example, the line "100","200","AA","AAA","Sample"
                        ' yields 100, 200, AA, AAA and Sample. Empty fields disappear as well, so
                        ' later columns shift left.
                        Dim items As String() = line.Split(New Char() {ControlChars.Quote, ","c}, StringSplitOptions.RemoveEmptyEntries)

                        Dim rangeStart As UInteger
                        Dim rangeEnd As UInteger

                        ' Lines with fewer than three items, or with bounds that are not unsigned
                        ' integers, are skipped and counted in ParseErrorLines. No exception is
                        ' raised for them.
                        If items.Length < 3 OrElse Not UInteger.TryParse(items(0), rangeStart) OrElse Not UInteger.TryParse(items(1), rangeEnd) Then
                            m_parseErrorLines += 1UI
                        Else
                            Dim countryShort As String

                            ' Columns four to six are optional and become Nothing when the line
                            ' ends early.
                            If items.Length >= 4 Then
                                countryShort = items(3)
                            Else
                                countryShort = Nothing
                            End If

                            Dim countryFull As String

                            If items.Length >= 5 Then
                                countryFull = items(4)
                            Else
                                countryFull = Nothing
                            End If

                            Dim comment As String

                            If items.Length >= 6 Then
                                comment = items(5)
                            Else
                                comment = Nothing
                            End If

                            Dim rec As New GeoRecord(rangeStart, rangeEnd, items(2), countryShort, countryFull, comment)

                            m_records.Add(rec)
                        End If

                        line = sr.ReadLine()
                    End While
                End Using
            End Using

            ' Sorting with GeoRecord.CompareTo puts the ranges in ascending order, which the
            ' binary search in FindByIP requires.
            m_records.Sort()
        End Sub

#End Region

#Region "Methods"
        Public Function FindByIP(address As String) As GeoRecord
            ' IPAddress.Parse throws a FormatException for text that is not an address.
            Dim ipAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(address)

            Dim nIpAddress As Integer = System.BitConverter.ToInt32(System.BitConverter.GetBytes(CUInt(ipAddress.Address)), 0)

            Dim hostIp As Integer = System.Net.IPAddress.NetworkToHostOrder(nIpAddress)

            Dim ipAddressNumeric As UInteger = System.BitConverter.ToUInt32(System.BitConverter.GetBytes(hostIp), 0)

            ' A record spanning just this address serves as the search key, and FindComparer
            ' identifies it by reference.
            Dim recDummy As New GeoRecord(ipAddressNumeric, ipAddressNumeric, Nothing, Nothing, Nothing, Nothing)

            Dim index As Integer = m_records.BinarySearch(recDummy, New FindComparer(recDummy))

            ' A negative index means no range holds the address, and Nothing is returned.
            If index >= 0 Then
                Return m_records(index)
            End If

            Return Nothing
        End Function
#End Region

#Region "IEnumerable<GeoRecord> Members"
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Both enumerators walk the list in the ascending order set by the constructor's sort.
            Return m_records.GetEnumerator()
        End Function

        Public Function GetEnumerator2() As IEnumerator(Of GeoRecord) Implements IEnumerable(Of GeoRecord).GetEnumerator
            Return m_records.GetEnumerator()
        End Function

#End Region

#Region "Variables"
        ''' <summary>
        ''' This count is incremented by the constructor and never reset.
        ''' </summary>
        Private m_parseErrorLines As UInteger = 0
        Private ReadOnly m_records As List(Of GeoRecord) = New List(Of GeoRecord)()
#End Region

#Region "Properties"
        Public ReadOnly Property ParseErrorLines As UInteger
            Get
                Return m_parseErrorLines
            End Get
        End Property

#End Region

#Region "Nested Classes"
		''' <summary>
		''' Represents comparision logic required to find concrete IP address in the geographic database
		''' </summary>
		Private Class FindComparer : Implements IComparer(Of GeoRecord)
			''' <summary>
			''' The search key is kept so that Compare can tell which argument is the key.
			''' </summary>
			Public Sub New(ByVal dummyRecord As GeoRecord)
				m_dummyRecord = dummyRecord
			End Sub


			Public Function Compare(current As GeoRecord, dummy As GeoRecord) As Integer Implements IComparer(Of GeoRecord).Compare
				If Object.Equals(m_dummyRecord, current) Then
					Utils.Generic.Swap((dummy), (current))
				End If

				' The second argument must be the key record. It is compared by reference, since
				' GeoRecord does not override Equals, and any other call throws.
				If Not Object.Equals(m_dummyRecord, dummy) Then
					Throw New Exception("Incorrect Comparer usage")
				End If

				' The result is positive when the address is below the current range, negative
				' when above it, and zero when inside it. With ranges 0..99, 100..199 and
				' 200..299, address 150 matches the middle range at once. Address 50 gets 1 from
				' the middle range, and the search moves to the lower half.
				Dim ipAddress As UInteger = m_dummyRecord.Start

				If ipAddress < current.Start Then
					Return 1
				ElseIf ipAddress > current.[End] Then
					Return -1
				Else
					Return 0
				End If
			End Function


			Private ReadOnly m_dummyRecord As GeoRecord
		End Class
#End Region
    End Class
End Namespace
