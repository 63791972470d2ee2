' Stand-in for Helm's payment gateway assembly (SOLTAVIK.Helm.GatewayBase): the base of a form-based payment
' gateway's plug-in (a DLL the core loads from the gateway's folder); none ships here.
Imports System.Collections
Imports System.Xml

Namespace SOLTAVIK.Helm.GatewayBase

    Public MustInherit Class PaymentGatewayBase

        ''' <summary>Adds to or changes the payment form (an html document) before it is shown; False fails
        ''' the payment.</summary>
        Public MustOverride Function ConfigurePaymentInstructions(ByVal PaymentDocument As XmlDocument) As Boolean

        ''' <summary>Checks the gateway's call back (its fields and raw form) against the gateway's settings;
        ''' False, with Message saying why, refuses it.</summary>
        Public MustOverride Function VerifyCallbackParameters(ByVal Url As String, ByVal GatewayProperties As Hashtable, ByVal NameValuePairs As Hashtable, ByVal RequestForm As String, ByRef Message As String) As Boolean

    End Class

End Namespace
