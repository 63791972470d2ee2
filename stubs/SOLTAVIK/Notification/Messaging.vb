' Stand-in for Helm's notification assembly (SOLTAVIK.Notification): the notification plug-ins (mail and
' the like) the core sends alerts and messages through. Helm's plug-ins can't be had, so Messaging finds
' none: every send then reports a missing plug-in, as the core does when a plug-in is not installed.
Imports System.Collections.Generic
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Notification.Parameters

Namespace SOLTAVIK.Notification.Parameters

    ''' <summary>A setting a plug-in needs before it sends: its name, value and whether it must be given.</summary>
    Public Class InitializationParameter
        Inherits Global.SOLTAVIK.Base.HelmObjectBase

        Private ReadOnly _name As String
        Private _value As String
        Private ReadOnly _isRequired As Boolean

        Public Sub New(ByVal Name As String, ByVal Value As String, ByVal IsRequired As Boolean)
            _name = Name
            _value = Value
            _isRequired = IsRequired
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = value
            End Set
        End Property

        Public ReadOnly Property IsRequired() As Boolean
            Get
                Return _isRequired
            End Get
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                Return _name
            End Get
        End Property

    End Class

    ''' <summary>A plug-in's settings, found by name.</summary>
    Public Class InitializationParameterCollection
        Inherits Global.SOLTAVIK.Base.HelmObjectList(Of InitializationParameter)
    End Class

End Namespace

Namespace SOLTAVIK.Notification.[Interface]

    ''' <summary>What a notification plug-in does: takes its settings, checks them, sends.</summary>
    Public Interface INotification
        ReadOnly Property SourceParameters() As InitializationParameterCollection
        ReadOnly Property DestinationParameters() As InitializationParameterCollection
        ReadOnly Property DeliveryParameters() As InitializationParameterCollection
        ''' <summary>Clears the values set for the last send.</summary>
        Sub Reset()
        Function Initialize() As Result
        Function Send() As Result
    End Interface

End Namespace

Namespace SOLTAVIK.Notification

    ''' <summary>An installed plug-in: its GUID, its name and the plug-in itself.</summary>
    Public Class NotificationPlugin

        Private ReadOnly _pluginGuid As Guid
        Private ReadOnly _name As String
        Private ReadOnly _notification As [Interface].INotification

        Public Sub New(ByVal PluginGuid As Guid, ByVal Name As String, ByVal Notification As [Interface].INotification)
            _pluginGuid = PluginGuid
            _name = Name
            _notification = Notification
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property PluginGuid() As Guid
            Get
                Return _pluginGuid
            End Get
        End Property

        Public ReadOnly Property Notification() As [Interface].INotification
            Get
                Return _notification
            End Get
        End Property

    End Class

    ''' <summary>The installed plug-ins by GUID.</summary>
    Public Class NotificationPluginCollection
        Inherits List(Of NotificationPlugin)

        ''' <summary>The plug-in of that GUID, or Nothing.</summary>
        Public Overloads ReadOnly Property Item(ByVal PluginGuid As Guid) As NotificationPlugin
            Get
                Return Find(Function(p) p.PluginGuid = PluginGuid)
            End Get
        End Property

    End Class

    ''' <summary>The notification system: knows the installed plug-ins (none here).</summary>
    Public Class Messaging

        Private ReadOnly _plugins As New NotificationPluginCollection()

        Public ReadOnly Property AvailablePlugIns() As NotificationPluginCollection
            Get
                Return _plugins
            End Get
        End Property

    End Class

End Namespace
