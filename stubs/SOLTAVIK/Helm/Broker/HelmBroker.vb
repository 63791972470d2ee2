' Stand-in for Helm's broker (SOLTAVIK.Helm.Broker), which carries the core's tasks to the agents on the
' other servers and brings back their results. It commands other machines and is not rebuilt: every task
' fails, as when its server cannot be reached.
Imports System.Xml
Imports SOLTAVIK.Helm.Response

Namespace SOLTAVIK.Helm.Broker

    Public Class HelmBroker

        ''' <summary>
        ''' Runs the tasks of a broker_command document. Here none runs: the result fails and holds one
        ''' failed child per command, keyed by the command's Key.
        ''' </summary>
        Public Function Execute(ByVal Tasks As XmlDocument) As Result
            Dim result As New Result()
            result.SetResponse(ResponseStatus.Failure, 1, String.Empty, "BrokerError")
            result.AdvancedErrors = "No broker runs here: tasks for other servers are not carried out."
            If Tasks IsNot Nothing Then
                For Each machine As XmlElement In Tasks.SelectNodes("//machine")
                    For Each command As XmlElement In machine.SelectNodes("command")
                        Dim child As New Result()
                        child.Key = command.GetAttribute("Key")
                        child.SetResponse(ResponseStatus.Failure, 1, String.Empty, "BrokerError", String.Format("command={0}|server={1}", command.GetAttribute("Name"), machine.GetAttribute("Destination")))
                        result.AppendChild(child)
                    Next
                Next
            End If
            Return result
        End Function

    End Class

End Namespace
