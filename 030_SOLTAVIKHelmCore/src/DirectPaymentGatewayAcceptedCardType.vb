' Declares three empty classes for accepted card types, their collection and an engine, each with
' only a parameterless constructor.
Imports System.Diagnostics

Public Class DirectPaymentGatewayAcceptedCardType

		<DebuggerNonUserCodeAttribute()> _
		Public Sub New()
		End Sub

End Class

Public Class DirectPaymentGatewayAcceptedCardTypeCollection

		<DebuggerNonUserCodeAttribute()> _
		Public Sub New()
		End Sub

End Class

Public Class DirectPaymentGatewayAcceptedCardTypeEngine

		<DebuggerNonUserCodeAttribute()> _
		Public Sub New()
		End Sub

End Class
