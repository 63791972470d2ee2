' Pairs a plugin's Guid with the initialization parameters for delivering a notification through
' that plugin, and stores such pairs in a hashtable keyed by the Guid's uppercase text. Add and
' the default Entry property each turn the Guid into the same uppercase string, so a notification
' is found by the same Guid it was registered with regardless of letter case.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Notification.Interface
Imports SOLTAVIK.Notification.Parameters

Public NotInheritable Class Notification

    '*************************************************************************
    '*	Class Scope Variables
    '*************************************************************************
    Const ClassName As String = "Notification"

    Private _pluginGuid As Guid = New Guid() 'This is the Guid of the Plugin FrontEnd
    Private _deliveryParameters As InitializationParameterCollection = Nothing 'These are the parameter names and values to initialize the Plugin's GetNotificationInitializationParameters()

    '*************************************************************************
    '*	Constructors/Finalizers
    '*************************************************************************

    Public Sub New(ByVal PluginGuid As Guid, ByVal Parameters As InitializationParameterCollection)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _pluginGuid = PluginGuid
        _deliveryParameters = Parameters

    End Sub

#Region "Instance Properties"

    '*************************************************************************
    '*  Instance Properties (Public Methods Only)
    '*************************************************************************

    ReadOnly Property Parameters() As InitializationParameterCollection
        Get
            Return _deliveryParameters
        End Get
    End Property

    ReadOnly Property Key() As String
        Get
            ' Guid.ToString() produces lowercase hex in hyphenated form, and uppercasing it gives
            ' one canonical key. NotificationCollection depends on this exact form for both
            ' storing and lookup.
            Return _pluginGuid.ToString().ToUpper()
        End Get
    End Property

#End Region

End Class

''' <summary>
''' A Hashtable whose keys are Notification.Key strings and whose values are the Notification
''' objects.
''' </summary>
Public NotInheritable Class NotificationCollection
    Inherits Hashtable

    '*************************************************************************
    '*	Class Scope Variables
    '*************************************************************************

    Const ClassName As String = "NotificationCollection"

    '*************************************************************************
    '*	Constructors/Finalizers
    '*************************************************************************

    Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

    '*************************************************************************
    '*  Instance Methods (Public Methods Only)
    '*************************************************************************

    Shadows Sub Add(ByVal NotificationObj As Notification)

        ' Hashtable.Add throws ArgumentException when the key already exists, so a second
        ' notification for the same plugin Guid cannot be added this way.
        MyBase.Add(NotificationObj.Key, NotificationObj)

    End Sub

#Region "Notification Interface"

    ''' <summary>
    ''' Shadows the base Item as the default property, so a collection indexed by a Guid returns a
    ''' Notification.
    ''' </summary>
    Default Shadows ReadOnly Property Entry(ByVal PluginGuid As Guid) As Notification
        Get

            ' The Guid is uppercased in the same way as Notification.Key so lookups match stored
            ' keys. Hashtable returns Nothing for a missing key, so an unregistered Guid yields
            ' Nothing and no exception.
            Return MyBase.Item(PluginGuid.ToString().ToUpper())

        End Get
    End Property

#End Region

End Class
