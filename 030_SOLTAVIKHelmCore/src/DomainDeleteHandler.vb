' Broadcasts a domain's deletion to subscriber objects that are named in configuration. The first
' read of Instance builds the singleton, which reads the DomainDeleteSubscribers app setting and
' creates each listed type. Each type that implements DomainDeleteInterface gets the shared
' DomainDeleteEventHolder through Init, so it can attach its own handlers. HandleDeleteDomain then
' raises the holder's event, which calls the attached handlers in turn with the domain.
Imports SOLTAVIK.Helm.Diagnostics

Public Delegate Sub DomainDeleteDelegate(ByVal _domain As Domain)

Public Class DomainDeleteEventHolder
    ''' <summary>
    ''' Multicast delegate of the attached handlers. It is Nothing while none are attached.
    ''' </summary>
    Private _domainDeleteHandlers As DomainDeleteDelegate

    Public Custom Event DomainDeleteHandlers As DomainDeleteDelegate
        AddHandler(ByVal value As DomainDeleteDelegate)
            SyncLock Me
                ' Combine and Remove return new delegates, so the lock keeps concurrent adds and
                ' removes from overwriting each other.
                _domainDeleteHandlers = CType([Delegate].Combine(_domainDeleteHandlers, value), DomainDeleteDelegate)
            End SyncLock
        End AddHandler

        RemoveHandler(ByVal value As DomainDeleteDelegate)
            SyncLock Me
                _domainDeleteHandlers = CType([Delegate].Remove(_domainDeleteHandlers, value), DomainDeleteDelegate)
            End SyncLock
        End RemoveHandler

        RaiseEvent(ByVal _domain As Domain)
            ' Handlers run inside the lock, so other threads that add or remove handlers wait. An
            ' exception in one handler skips the later handlers and reaches the caller.
            SyncLock Me
                If _domainDeleteHandlers IsNot Nothing Then
                    _domainDeleteHandlers.Invoke(_domain)
                End If
            End SyncLock
        End RaiseEvent
    End Event

    Public Sub HandleDeleteDomain(ByVal _domain As Domain)
        RaiseEvent DomainDeleteHandlers(_domain)
    End Sub
End Class

Public Interface DomainDeleteInterface
    Sub Init(ByVal eventHolder As DomainDeleteEventHolder)
End Interface

Public Class DomainDeleteHandler
    Private Shared _instance As DomainDeleteHandler = Nothing
    Private ReadOnly eventHolder As DomainDeleteEventHolder

    Private Sub New()
        eventHolder = New DomainDeleteEventHolder

        Try
            ' The setting holds assembly-qualified type names separated by semicolons, and the
            ' split drops empty entries.
            Dim subscribers As String = System.Configuration.ConfigurationManager.AppSettings("DomainDeleteSubscribers")

            If Not String.IsNullOrEmpty(subscribers) Then
                'exemple of line
                'SOLTAVIK.Notification.PANotification.PAlDomainDelete, SOLTAVIK.Notification
                Dim subscribersFullList() As String = subscribers.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

                For Each subscriber As String In subscribersFullList
                    Try
                        ' With True, GetType throws when the type is missing, and CreateInstance
                        ' needs a parameterless constructor. Either failure is logged, and the
                        ' loop goes on to the next entry.
                        Dim newSubscriber As Object = Activator.CreateInstance(Type.GetType(subscriber, True))
                        If TypeOf newSubscriber Is DomainDeleteInterface Then
                            Dim NewDeleteInterfase As DomainDeleteInterface = CType(newSubscriber, DomainDeleteInterface)
                            NewDeleteInterfase.Init(eventHolder)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", "DomainDeleteHandler", "Constructor", String.Format("Creating or initializing DomainDelete subscriber error. Exception: {0}", ex))
                    End Try
                Next
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", "DomainDeleteHandler", "Constructor", String.Format("Initializing error. Exception: {0}", ex))
        End Try
    End Sub


    Public Shared ReadOnly Property Instance() As DomainDeleteHandler
        Get
            ' The lock on the type object makes sure that concurrent first calls create only one
            ' instance.
            SyncLock GetType(DomainDeleteHandler)
                If _instance Is Nothing Then
                    _instance = New DomainDeleteHandler
                End If
                Return _instance
            End SyncLock
        End Get
    End Property

    Public Sub HandleDeleteDomain(ByVal _domain As Domain)
        eventHolder.HandleDeleteDomain(_domain)
    End Sub
End Class
