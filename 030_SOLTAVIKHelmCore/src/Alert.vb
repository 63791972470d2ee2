' Sends alerts through notification plugins found by Guid. An Alert is built from three parameter
' collections and keeps only the entries tagged with its own plugin Guid. Send then resets the
' plugin, copies those values onto the plugin's parameters of the same name, initialises the
' plugin and sends, turning each outcome into a Result with a numbered code. AlertCollection sends
' every Alert it holds in order and folds their Results into one tree, so the caller gets a single
' Result for a whole batch.
Option Explicit On

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Notification
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Holds one plugin's share of the parameters. Because the class is Friend, Alerts can only be
''' created inside this assembly.
''' </summary>
Friend NotInheritable Class Alert

#Region " Class Constants "

    Private Const ClassName As String = "Alert"

#End Region


#Region " Private Fields "

    ''' <summary>
    ''' Identifies the plugin in SystemSetting.AvailablePlugins. The three collections below hold
    ''' only entries carrying this same Guid.
    ''' </summary>
    Private _pluginGuid As Guid = Nothing
    Private _sourceParameters As SendPropertyCollection = Nothing
    Private _destinationParameters As ReceivePropertyCollection = Nothing
    Private _messageParameters As MessagePropertyCollection = Nothing

#End Region


#Region " Constructors "

    Friend Sub New(ByVal PluginGuid As Guid, ByVal SourceParameters As SendPropertyCollection, ByVal DestinationParameters As ReceivePropertyCollection, ByVal MessageParameters As MessagePropertyCollection)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _pluginGuid = PluginGuid

        ' New collections are built instead of keeping the caller's, so entries for other plugins
        ' are dropped and later additions to the caller's collections do not show up here. The
        ' entry objects themselves are shared. For example, if three SendProperty items are passed
        ' and one carries this Guid, _sourceParameters ends up with one item.
        _sourceParameters = New SendPropertyCollection()
        For Each sendProp As SendProperty In SourceParameters
            If sendProp.PluginGuid.Equals(_pluginGuid) Then _sourceParameters.Add(sendProp)
        Next

        _destinationParameters = New ReceivePropertyCollection()
        For Each receiveProp As ReceiveProperty In DestinationParameters
            If receiveProp.PluginGuid.Equals(_pluginGuid) Then _destinationParameters.Add(receiveProp)
        Next

        _messageParameters = New MessagePropertyCollection()
        For Each messageProp As MessageProperty In MessageParameters
            If messageProp.PluginGuid.Equals(_pluginGuid) Then _messageParameters.Add(messageProp)
        Next

    End Sub

#End Region


#Region " Internal Methods "

    ''' <summary>
    ''' The code in the Result shows where Send stopped: 1 with NotificationError when the Guid is
    ''' unknown, 2 when Initialize does not succeed, 5 when sending fails, 1 with Generic on an
    ''' exception, and 1 with ActionNotificationTemplateSuccess on success. After an initialisation
    ''' or send failure, the plugin's own Result is appended as a child.
    ''' </summary>
    Friend Function [Send]() As Result
        Dim rtn As New Result
        Dim objNP As NotificationPlugin = Nothing

        Dim rst As New Result()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Attempting to send Alert using Notification Plugin Guid {0}.", _pluginGuid.ToString))

        Try
            objNP = SystemSetting.AvailablePlugins.Item(_pluginGuid)

            If objNP Is Nothing Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Unable to find Notification Plugin Guid {0}. The Alert cannot be sent.", _pluginGuid.ToString))
                rtn.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NotificationError", String.Format("pluginguid={0}", _pluginGuid))
            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Successfully located Notification Plugin Guid {0}. Configuring Alert.", objNP.PluginGuid.ToString))

                'Initialise the plugin to Clear the properties
                objNP.Notification.Reset()

                'Configure the new values
                Dim sp As SOLTAVIK.Notification.Parameters.InitializationParameter
                ' Reset, called just above, clears values left on the plugin by earlier use. Only
                ' names the plugin already defines are set: when Entry returns Nothing for a name,
                ' that property is skipped with no error.
                For Each sendProp As SendProperty In _sourceParameters

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Configuring Source Parameter {0} for Plugin Guid {1}.", sendProp.Name, objNP.PluginGuid.ToString))

                    sp = objNP.Notification.SourceParameters.Entry(sendProp.Name)
                    If Not sp Is Nothing Then
                        objNP.Notification.SourceParameters.Entry(sendProp.Name).Value = sendProp.Value
                    End If

                Next

                Dim rp As SOLTAVIK.Notification.Parameters.InitializationParameter
                For Each receiveProp As ReceiveProperty In _destinationParameters

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Configuring Destination Parameter {0} for Plugin Guid {1}.", receiveProp.Name, objNP.PluginGuid.ToString))

                    rp = objNP.Notification.DestinationParameters.Entry(receiveProp.Name)
                    If Not rp Is Nothing Then
                        objNP.Notification.DestinationParameters.Entry(receiveProp.Name).Value = receiveProp.Value
                    End If

                Next

                Dim dp As SOLTAVIK.Notification.Parameters.InitializationParameter
                ' MessageProperty values go to the plugin's DeliveryParameters, matched by name in
                ' the same way.
                For Each messageProp As MessageProperty In _messageParameters

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Configuring Message Parameter {0} for Plugin Guid {1}.", messageProp.Name, objNP.PluginGuid.ToString))

                    dp = objNP.Notification.DeliveryParameters.Entry(messageProp.Name)
                    If Not dp Is Nothing Then
                        objNP.Notification.DeliveryParameters.Entry(messageProp.Name).Value = messageProp.Value
                    End If

                Next

                ' Initialize must succeed, judged by AllStatus, before Send is tried. A failure
                ' here skips sending and produces code 2.
                rst = objNP.Notification.Initialize()

                If rst.AllStatus = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Successfully initialised the Plugin Guid {0}. Attempting to send the Alert..", objNP.PluginGuid.ToString))

                    rst = objNP.Notification.Send()

                    If rst.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Succesfully sent the Alert from the Plugin Guid {0}.", objNP.PluginGuid.ToString))
                        rtn.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess", String.Format("pluginguid={0}", _pluginGuid))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Failed to send the Alert from the Plugin Guid {0}.", objNP.PluginGuid.ToString))
                        rtn.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError", String.Format("pluginname={0}", objNP.Name))
                        rtn.AppendChild(rst)
                    End If

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("Failed to initialise the Plugin Guid {0}.", objNP.PluginGuid.ToString))

                    ' Reading Name is wrapped so that an exception from it cannot turn the code-2
                    ' reply into the generic one. pluginName then stays Nothing, which
                    ' String.Format writes as an empty value.
                    Dim pluginName As String = Nothing
                    Try
                        pluginName = objNP.Name
                    Catch ex As Exception
                    End Try

                    rtn.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NotificationError", String.Format("pluginname={0}|pluginguid={1}", pluginName, _pluginGuid))
                    rtn.AppendChild(rst)
                End If
            End If

        Catch ex As Exception
            ' Any exception from lookup, configuration, initialisation or sending ends up here.
            ' The message and stack trace go into AdvancedErrors rather than into the response
            ' parameters.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Send", String.Format("The exception {0} occurred while attempting to send an Alert.", ex.Message))
            rtn.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            rtn.AdvancedErrors = String.Format("The following exception occurred while attempting to send an Alert: {0} - {1}.", ex.Message, ex.StackTrace)
        End Try

        Return rtn

    End Function

#End Region

End Class

''' <summary>
''' Holds Alerts in a CollectionBase. Add is Friend, so only this assembly can fill it.
''' </summary>
Public NotInheritable Class AlertCollection : Inherits CollectionBase

#Region " Constants "

    Private Const ClassName As String = "AlertCollection"

#End Region


#Region " Constructors "

    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region


#Region " Methods "

    Friend Overloads Sub Add(ByRef AlertRef As Alert)
        Me.List.Add(AlertRef)
    End Sub

    ''' <summary>
    ''' With no alerts, the result is Success with code 6. Otherwise the first Alert's Result
    ''' becomes the root and each later Result is appended as its child. Every Alert is sent even if
    ''' an earlier one fails. For example, three alerts give a root from the first alert with two
    ''' children.
    ''' </summary>
    Public Function [Send]() As Result
        Dim rtn As Result = Nothing

        If Me.Count = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Send", "There are no Alerts to Send.")
            rtn = New Result
            rtn.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
        Else

            ' For Each casts each stored item to Alert. Add accepts only Alert, so the cast holds
            ' for items added through it.
            For Each objAlert As Alert In Me
                If rtn Is Nothing Then
                    rtn = objAlert.Send()
                Else
                    rtn.AppendChild(objAlert.Send())
                End If
            Next

        End If

        Return rtn

    End Function

#End Region


End Class
