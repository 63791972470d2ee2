' Stand-in for Enterprise Library's caching block (Microsoft.Practices.EnterpriseLibrary.Caching), which no
' package registry serves: the named caches of the Helm core, kept in .NET's System.Runtime.Caching.MemoryCache.
Imports System.Collections.Generic
Imports System.Runtime.Caching
Imports Microsoft.Practices.EnterpriseLibrary.Caching.Expirations

Namespace Microsoft.Practices.EnterpriseLibrary.Caching

    ''' <summary>How readily an item is dropped when memory runs short; MemoryCache drops every item alike.</summary>
    Public Enum CacheItemPriority
        Normal = 2
    End Enum

    ''' <summary>Puts a fresh value back when an item leaves the cache; the core passes none, and this
    ''' stand-in calls none.</summary>
    Public Interface ICacheItemRefreshAction
    End Interface

    ''' <summary>A rule that ends an item's life (here AbsoluteTime, the one the core uses).</summary>
    Public Interface ICacheItemExpiration
    End Interface

    ''' <summary>Hands out the named cache managers; one manager per name for the whole process.</summary>
    Public NotInheritable Class CacheFactory

        Private Shared ReadOnly _managers As New Dictionary(Of String, CacheManager)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Public Shared Function GetCacheManager(ByVal cacheManagerName As String) As CacheManager
            SyncLock _managers
                Dim manager As CacheManager = Nothing
                If Not _managers.TryGetValue(cacheManagerName, manager) OrElse manager.IsDisposed Then
                    manager = New CacheManager(cacheManagerName)
                    _managers(cacheManagerName) = manager
                End If
                Return manager
            End SyncLock
        End Function

    End Class

    ''' <summary>A named cache over a MemoryCache of its own.</summary>
    Public Class CacheManager
        Implements IDisposable

        Private _cache As MemoryCache

        Public Sub New(ByVal name As String)
            _cache = New MemoryCache(name)
        End Sub

        Friend ReadOnly Property IsDisposed() As Boolean
            Get
                Return _cache Is Nothing
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return CInt(_cache.GetCount())
            End Get
        End Property

        ''' <summary>The item stored under the key, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As Object
            Get
                Return GetData(key)
            End Get
        End Property

        ''' <summary>Stores the value under the key for good (normal priority, no expiration); a value
        ''' already under the key is replaced.</summary>
        Public Sub Add(ByVal key As String, ByVal value As Object)
            Add(key, value, CacheItemPriority.Normal, Nothing)
        End Sub

        Public Sub Add(ByVal key As String, ByVal value As Object, ByVal scavengingPriority As CacheItemPriority, ByVal refreshAction As ICacheItemRefreshAction, ByVal ParamArray expirations() As ICacheItemExpiration)
            Dim policy As New CacheItemPolicy()
            If expirations IsNot Nothing Then
                For Each expiration As ICacheItemExpiration In expirations
                    Dim absolute As AbsoluteTime = TryCast(expiration, AbsoluteTime)
                    If absolute IsNot Nothing Then policy.AbsoluteExpiration = absolute.Expiration
                Next
            End If
            _cache.Set(key, value, policy)
        End Sub

        Public Function Contains(ByVal key As String) As Boolean
            Return _cache.Contains(key)
        End Function

        Public Function GetData(ByVal key As String) As Object
            Return _cache.Get(key)
        End Function

        Public Sub Remove(ByVal key As String)
            _cache.Remove(key)
        End Sub

        ''' <summary>Drops every item.</summary>
        Public Sub Flush()
            For Each key As String In _cache.Select(Function(entry) entry.Key).ToList()
                _cache.Remove(key)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _cache IsNot Nothing Then
                _cache.Dispose()
                _cache = Nothing
            End If
        End Sub

    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Caching.Expirations

    ''' <summary>Ends the item's life a span after this rule is made (the core makes it as it adds the item).</summary>
    Public Class AbsoluteTime
        Implements ICacheItemExpiration

        Private ReadOnly _expiration As DateTimeOffset

        Public Sub New(ByVal timeFromNow As TimeSpan)
            _expiration = DateTimeOffset.UtcNow.Add(timeFromNow)
        End Sub

        Friend ReadOnly Property Expiration() As DateTimeOffset
            Get
                Return _expiration
            End Get
        End Property

    End Class

End Namespace
