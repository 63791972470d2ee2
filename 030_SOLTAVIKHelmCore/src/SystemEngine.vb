Imports SOLTAVIK.Notification
Imports SOLTAVIK.Notification.Interface
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Managers system related information and functions
''' </summary>
Friend NotInheritable Class SystemEngine
    Private Shared _engine As SystemEngine
    Private Const ClassName As String = "SystemEngine"

    'Variables for the system settings & components
    Private _notificationSystem As Messaging = Nothing

#Region " Constructors "

    ''' <summary>
    ''' Prevent Creation
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Factory method to always return the same instance
    ''' </summary>
    Friend Shared Function GetInstance() As SystemEngine
        If _engine Is Nothing Then
            _engine = New SystemEngine
        End If
        Return _engine
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' A collection of available notification plugins.
    ''' </summary>
    Friend ReadOnly Property AvailablePlugins() As NotificationPluginCollection
        Get
            If _notificationSystem Is Nothing Then
                _notificationSystem = New Messaging
            End If
            Return _notificationSystem.AvailablePlugIns
        End Get
    End Property

#End Region

End Class 'SystemEngine
