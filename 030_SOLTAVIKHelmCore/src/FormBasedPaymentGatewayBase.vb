''' <summary>
''' An empty class that declares no members of its own.
''' </summary>
Public Class FormBasedPaymentGatewayBase

End Class
