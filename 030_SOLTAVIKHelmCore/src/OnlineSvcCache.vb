' Pairs a cache manager, looked up by name from the Enterprise Library caching configuration, with
' a reader-writer lock that callers reach through LockObj, while Invalidate empties the cache
' inside a write lock on that object.
Imports Microsoft.Practices.EnterpriseLibrary.Caching

Public Class OnlineSvcCache
    Private Const cacheName As String = "OnlineSvcCache"

#Region " Fields "
    Private ReadOnly _lockObj As New System.Threading.ReaderWriterLock
    Private ReadOnly _dict As New TCacheManager(Of CacheContainer)(CacheFactory.GetCacheManager(cacheName))
#End Region

#Region " Properties "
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
#End Region


#Region " Methods "
    ''' <summary>
    ''' Flush clears every entry at once rather than removing single keys.
    ''' </summary>
    Public Sub Invalidate()
        Using New WriteLock(LockObj, -1)
            Dict.Flush()
        End Using
    End Sub
#End Region

End Class
