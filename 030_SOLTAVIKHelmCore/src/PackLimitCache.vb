' Wraps the cache configured under the name "PackLimitCache" in a typed TCacheManager and pairs it
' with a ReaderWriterLock that callers reach through LockObj. Invalidate flushes every entry while
' holding the writer lock, so callers that read under the same lock wait until the flush
' completes.
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports System.Threading

Public Class PackLimitCache
    Private Const cacheName As String = "PackLimitCache"
    Private ReadOnly _lockObj As ReaderWriterLock
    Private ReadOnly _dict As TCacheManager(Of CacheContainer)

    Sub New()
        Me._lockObj = New ReaderWriterLock()
        Me._dict = New TCacheManager(Of CacheContainer)(CacheFactory.GetCacheManager(cacheName))
    End Sub

    Public ReadOnly Property LockObj As ReaderWriterLock
        Get
            Return Me._lockObj
        End Get
    End Property

    Public ReadOnly Property Dict As TCacheManager(Of CacheContainer)
        Get
            Return Me._dict
        End Get
    End Property

    Public Sub Invalidate()
        Using New WriteLock(Me.LockObj, -1)
            Me.Dict.Flush()
        End Using
    End Sub

End Class
