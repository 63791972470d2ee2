' Holds a ReaderWriterLock's writer lock from construction until Dispose, for use in a Using
' block. A Nothing lock makes both steps do nothing.
Imports System.Threading

Public Class WriteLock
    Implements IDisposable

    Public Const DefaultTimeout As Integer = 1000
    Private ReadOnly locker As ReaderWriterLock

    Public Sub New(ByVal locker As ReaderWriterLock)
        Me.locker = locker

        If Me.locker IsNot Nothing Then
            ' This throws if the lock is not granted within 1000 milliseconds.
            Me.locker.AcquireWriterLock(WriteLock.DefaultTimeout)
        End If
    End Sub

    Public Sub New(ByVal locker As ReaderWriterLock, ByVal timeout As Integer)
        Me.locker = locker

        If Me.locker IsNot Nothing Then
            Me.locker.AcquireWriterLock(timeout)
        End If
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        If locker IsNot Nothing Then
            locker.ReleaseWriterLock()
        End If
    End Sub

#End Region

End Class
