' Wraps an Enterprise Library CacheManager so values go in as T and come back cast to T with
' DirectCast, delegating every operation to the wrapped manager.
Imports Microsoft.Practices.EnterpriseLibrary.Caching

Public Class TCacheManager(Of T)
	Implements IDisposable

	Private _manager As CacheManager

	Public Sub New(ByVal manager As CacheManager)
		_manager = manager
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Return _manager.Count
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal key As String) As T
		Get
			' DirectCast throws InvalidCastException if the value stored under the key is not a T.
			Return DirectCast(_manager(key), T)
		End Get
	End Property

	Public Sub Add(ByVal key As String, ByVal value As T)
		_manager.Add(key, value)
	End Sub

	Public Sub Add(ByVal key As String, ByVal value As T, ByVal scavengingPriority As CacheItemPriority, ByVal refreshAction As ICacheItemRefreshAction, ByVal ParamArray expirations() As ICacheItemExpiration)
		_manager.Add(key, value, scavengingPriority, refreshAction, expirations)
	End Sub

	Public Function Contains(ByVal key As String) As Boolean
		Return _manager.Contains(key)
	End Function

	Public Sub Flush()
		_manager.Flush()
	End Sub

	Public Function GetData(ByVal key As String) As T
		Return DirectCast(_manager.GetData(key), T)
	End Function

	Public Sub Remove(ByVal key As String)
		_manager.Remove(key)
	End Sub

	''' <summary>
	''' Clearing the reference after disposing makes a second Dispose do nothing; this object
	''' disposes the wrapped manager it was given.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose
		If _manager IsNot Nothing Then
			_manager.Dispose()
			_manager = Nothing
		End If
	End Sub

End Class
