Imports System.Threading

''' <summary>
''' For use in a Using block: the constructor takes the reader lock and Dispose releases it, so
''' dispose each instance exactly once. A Nothing locker makes both steps no-ops.
''' </summary>
Public Class ReadLock
    Implements IDisposable

    ''' <summary>
    ''' In milliseconds. On timeout AcquireReaderLock throws, so the constructor fails and no
    ''' release is owed.
    ''' </summary>
    Public Const DefaultTimeout As Integer = 1000
    Private ReadOnly locker As ReaderWriterLock

    ''' <summary>
    ''' Acquires a read lock on the specified ReaderWriterLock.
    ''' </summary>
    Public Sub New(ByVal locker As ReaderWriterLock)
        Me.locker = locker

        If Me.locker IsNot Nothing Then
            Me.locker.AcquireReaderLock(DefaultTimeout)
        End If
    End Sub

    ''' <summary>
    ''' Acquires a read lock on the specified ReaderWriterLock.
    ''' </summary>
    Public Sub New(ByVal locker As ReaderWriterLock, ByVal timeout As Integer)
        Me.locker = locker

        If Me.locker IsNot Nothing Then
            Me.locker.AcquireReaderLock(timeout)
        End If
    End Sub

    ''' <summary>
    ''' Releases the read lock on the specified ReaderWriterLock object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.locker IsNot Nothing Then
            Me.locker.ReleaseReaderLock()
        End If
    End Sub
End Class
