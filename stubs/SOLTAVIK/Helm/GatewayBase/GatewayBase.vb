' Stand-in for Helm's payment gateway assembly (SOLTAVIK.Helm.GatewayBase): the name it logs under.
Namespace SOLTAVIK.Helm.GatewayBase

    Public Module GatewayBase
        Public Const ModuleName As String = "SOLTAVIK.Helm.GatewayBase.dll"
    End Module

End Namespace
