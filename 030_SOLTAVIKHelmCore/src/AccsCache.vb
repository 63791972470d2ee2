Imports Microsoft.Practices.EnterpriseLibrary.Caching

''' <summary>
''' Holds the account lists of Helm4DB.AccountsGet in the named Enterprise Library cache, with a
''' reader-writer lock that callers take through LockObj. AccountUpdate calls Invalidate.
''' </summary>
Public Class AccsCache
    Private Const cacheName As String = "AccsCache"
    Private ReadOnly _lockObj As New System.Threading.ReaderWriterLock
    Private ReadOnly _dict As New TCacheManager(Of CacheContainer)(CacheFactory.GetCacheManager(cacheName))

    Public ReadOnly Property LockObj() As System.Threading.ReaderWriterLock
        Get
            Return _lockObj
        End Get
    End Property

    Public ReadOnly Property Dict() As TCacheManager(Of CacheContainer)
        Get
            Return _dict
        End Get
    End Property

    Public Sub Invalidate()
        Using New WriteLock(LockObj, -1)
            Dict.Flush()
        End Using
    End Sub

End Class
