' Stand-in for Helm's licensing assembly (SOLTAVIK.Helm.Licensing). No licence can be had here, and none
' is made: every licence check fails and every quantity a licence grants is 0.
Namespace SOLTAVIK.Helm.Licensing

    ''' <summary>The product's licence: refuses.</summary>
    Public NotInheritable Class LicenceEngine

        ''' <summary>The licences a check asks for.</summary>
        Public Enum LicenceTypeEnum
            ''' <summary>The licence of the control server.</summary>
            ControlServer = 0
            ServerLicence = ControlServer
        End Enum

        Private Shared ReadOnly _instance As New LicenceEngine()

        Private Sub New()
        End Sub

        Public Shared Function GetInstance() As LicenceEngine
            Return _instance
        End Function

        ''' <summary>Whether the licence of that type is held: never.</summary>
        Public Function IsValid(ByVal LicenceType As LicenceTypeEnum) As Boolean
            Return False
        End Function

        ''' <summary>A quantity the licence grants (such as MaxDomains): none, "0".</summary>
        Public Function GetProperty(ByVal Name As String) As String
            Return "0"
        End Function

    End Class

End Namespace
