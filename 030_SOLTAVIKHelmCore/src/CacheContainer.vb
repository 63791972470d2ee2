''' <summary>
''' Class used by CacheIntegration layer to contain a retVal and cacheDataReader
''' </summary>
Public Class CacheContainer

    ''' <summary>
    ''' Both fields are set only in the constructor and never change afterwards. The reader may be
    ''' Nothing if the caller passes Nothing.
    ''' </summary>
    Private ReadOnly _cacheDataReader As CacheDataReaderInt
    Private ReadOnly _retVal As Integer

    ''' <summary>
    ''' Initialize the class
    ''' </summary>
    Public Sub New(ByVal cacheDataReader As CacheDataReaderInt, ByVal retVal As Integer)
        _cacheDataReader = cacheDataReader
        _retVal = retVal
    End Sub

    ''' <summary>
    ''' The cache (or DB) data reader
    ''' </summary>
    Public ReadOnly Property CacheDataReader() As CacheDataReaderInt
        Get
            Return _cacheDataReader
        End Get
    End Property

    ''' <summary>
    ''' The retVal
    ''' </summary>
    Public ReadOnly Property RetVal() As Integer
        Get
            Return _retVal
        End Get
    End Property

End Class
