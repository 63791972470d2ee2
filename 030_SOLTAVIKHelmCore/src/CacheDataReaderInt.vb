' Wraps one IDataReader so several consumers, each holding its own row cursor that starts at -1,
' can walk the same result set. The first consumer reads the live reader under _syncObj, and Item
' records every value it fetches in cache, one entry per row. When that consumer calls Close, the
' row count is fixed in _fieldCount. From then on Read and Item are served from the cache instead
' of the reader.
Imports System.Threading
Imports System.Threading.Interlocked
Imports SOLTAVIK.Language

Public Class CacheDataReaderInt
    Implements IDisposable

    ''' <summary>
    ''' Holds the values fetched for one row, by ordinal in Array and by column name in Dict; a
    ''' value never fetched while the reader was live is absent.
    ''' </summary>
    Class CacheEntry
        Private ReadOnly _array As New List(Of Object)
        Public ReadOnly Property Array() As List(Of Object)
            Get
                Return Me._array
            End Get
        End Property
        Private ReadOnly _dict As New Dictionary(Of String, Object)
        Public ReadOnly Property Dict() As Dictionary(Of String, Object)
            Get
                Return Me._dict
            End Get
        End Property
    End Class

    Public Sub New(ByVal dataReader As IDataReader)
        Me._dataReader = dataReader
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Exchange swaps in Nothing atomically, so if Dispose runs more than once, only the call
        ' that obtained the reader disposes it.
        Dim dr As IDataReader = Exchange(Of IDataReader)(Me._dataReader, Nothing)
        If dr IsNot Nothing Then dr.Dispose()
    End Sub



    ''' <summary>
    ''' Only the first caller with a started cursor wins CompareExchange and fixes _fieldCount to
    ''' that cursor; e.g. three rows plus a final False Read leave the cursor at 3, so 3 rows. That
    ''' caller also closes the reader and releases the lock its first Read left held.
    ''' </summary>
    Public Sub Close(ByRef field As Integer)
        If field <> -1 Then
            ' The column count is captured before the reader closes because FieldCount answers
            ' from it afterwards.
            If Me._columnCount = -1 Then Me._columnCount = Me._dataReader.FieldCount
            Dim ret As Integer = CompareExchange(Me._fieldCount, field, -1)
            System.Threading.Thread.MemoryBarrier()
            ' Resetting the caller's cursor lets it replay from row 0 and makes a repeated Close
            ' do nothing.
            field = -1
            If ret = -1 Then
                Me._dataReader.Close()
                System.Threading.Monitor.Exit(Me._syncObj)
            End If
        End If
    End Sub

    Public Function Read(ByRef field As Integer) As Boolean
        If Me._fieldCount = -1 Then
            Using lck As New AutoCriSection(Me._syncObj)
                System.Threading.Thread.MemoryBarrier()
                ' Rechecked under the lock, since another caller may have closed between the outer
                ' test and acquiring it.
                If Me._fieldCount = -1 Then
                    Dim ret As Boolean
                    Try
                        ret = Me._dataReader.Read()
                    Catch ex As Exception
                        Throw New Exception(String.Format("Reading closed reader. field={0}, fieldCound={1}", field, Me._fieldCount), ex)
                    End Try
                    ' On a caller's first Read the lock is left held past the Using block, so
                    ' other callers wait until Close calls Monitor.Exit.
                    If field = -1 Then
                        lck.AutoExit = False
                    End If
                    ' The cursor advances even when Read returns False, which is why it equals the
                    ' row count at Close.
                    field += 1
                    Return ret
                Else
                    lck.Exit()
                    If Me._fieldCount > 0 AndAlso field < Me._fieldCount - 1 Then
                        field += 1
                        Return True
                    End If
                    Return False
                End If
            End Using
        End If


        ' Replay from cache: with _fieldCount 3, a fresh cursor goes to 0, 1 and 2 returning True,
        ' then returns False at 2.
        If Me._fieldCount > 0 AndAlso field < Me._fieldCount - 1 Then
            field += 1
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property FieldCount() As Integer
        Get
            If Me._fieldCount <> -1 Then
                Return Me._columnCount
            End If
            Return Me._dataReader.FieldCount
        End Get
    End Property

    Public ReadOnly Property Item(ByVal field As Integer, ByVal i As Integer) As Object
        Get
            If Me._fieldCount = -1 Then
                Dim o As Object = Me._dataReader(i)
                ' An entry is appended only when field is the next index, so rows must be visited
                ' in order.
                If Me.cache.Count = field Then
                    Me.cache.Add(New CacheEntry)
                End If
                ' Pads with Nothing so ordinal i can be stored even if lower ordinals were never
                ' read.
                While Me.cache(field).Array.Count <= i
                    Me.cache(field).Array.Add(Nothing)
                End While
                Me.cache(field).Array.Item(i) = o
                Return o
            End If
            Return Me.cache(field).Array.Item(i)
        End Get
    End Property
    Public ReadOnly Property Item(ByVal field As Integer, ByVal name As String) As Object
        Get
            If Me._fieldCount = -1 Then
                Dim o As Object = Me._dataReader(name)
                If Me.cache.Count = field Then
                    Me.cache.Add(New CacheEntry)
                End If
                Me.cache(field).Dict.Item(name) = o
                Return o
            End If
            ' After close only names fetched while live exist; Dictionary's indexer throws
            ' KeyNotFoundException for any other name.
            Return Me.cache(field).Dict.Item(name)
        End Get
    End Property
    Public ReadOnly Property RecordsAffected() As Integer
        Get
            If Me._recordsAffected = -1 Then
                Me._recordsAffected = Me._dataReader.RecordsAffected
            End If
            Return Me._recordsAffected
        End Get
    End Property

    Private _dataReader As IDataReader
    Private _fieldCount As Integer = -1
    Private _columnCount As Integer = -1
    Private _recordsAffected As Integer = -1
    Private _syncObj As New Object
    Private cache As New List(Of CacheEntry)
End Class
