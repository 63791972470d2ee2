Option Strict On
Option Explicit On
Namespace Billing

	''' <summary>
	''' A collection of gateways keyed by their Key string. Entry loads gateways that are not yet in
	''' the collection.
	''' </summary>
	Public Class FormBasedPaymentGatewayCollection
		Inherits SOLTAVIK.Base.HelmObjectList(Of FormBasedPaymentGateway)

		''' <summary>Private const representing the class name for logging and error purposes.</summary>
		Private Const CLASS_NAME As String = "FormBasedPaymentGatewayCollection"

		''' <summary>
		''' New Form Based Payment Gateway Collection().
		''' </summary>
		Public Sub New()
			MyBase.New()
			SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
		End Sub

		''' <summary>
		''' Returns a Form Based Payment Gateway object from the colleciton.
		''' </summary>
		''' <param name="index">Integer indicating the location from which to retrieve the obejct.</param>
		Default Public Shadows ReadOnly Property [Item](ByVal Index As Integer) As FormBasedPaymentGateway
			Get
				' Shadows the base indexer only to return the typed gateway; it is a positional
				' index, not a gateway id.
				Return MyBase.Item(Index)
			End Get
		End Property

		''' <summary>
		'''  Retrieves a specific Form Based Payment Gateway object from the collection.
		''' </summary>
		''' <returns>Returns the specific Form Based Payment Gateway Object.</returns>
		Public ReadOnly Property Entry(ByVal FormBasedPaymentGatewayId As Integer) As SOLTAVIK.Helm.Core.Billing.FormBasedPaymentGateway
			Get
				Dim oReturn As SOLTAVIK.Helm.Core.Billing.FormBasedPaymentGateway = Nothing

				Try
					' A gateway already in the collection is returned without contacting the
					' engine.
					If Not Me.Contains(FormBasedPaymentGatewayId, oReturn) Then
						SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
						String.Format("FormBasedPaymentGateway '{0}' is not in the collection. Attempting to retrieve the FormBasedPaymentGateway from the database.", FormBasedPaymentGatewayId))
						' The engine sets oReturn through ByRef and leaves it Nothing when no
						' gateway has this id.
						SOLTAVIK.Helm.Core.Billing.FormBasedPaymentGatewayEngine.GetInstance.GetFormBasedPaymentGateway(FormBasedPaymentGatewayId, oReturn)

						' Only gateways that were found are cached, so a missing id is queried
						' again on every access.
						If Not oReturn Is Nothing Then Me.Add(oReturn)
					End If
				Catch ex As Exception
					' Exceptions are logged and not rethrown. The caller then gets whatever
					' oReturn held, possibly Nothing, and cannot tell a failure from a missing
					' gateway.
					SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
					String.Format("The exception '{0}' occurred while attempting to retrieve the FormBasedPaymentGateway '{1}' from the collection.", _
					 ex.Message, _
					 FormBasedPaymentGatewayId))
				End Try

				Return oReturn
			End Get
		End Property

		''' <summary>
		''' Determines whether a specific Form Based Payment Gateway object is in this collection
		''' </summary>
		''' <param name="FormBasedPaymentGatewayId">Reference to the Form Based Payment Gateway to be found.</param>
		''' <param name="FormBasedPaymentGatewayRef">Variable to hold the reference to the returned object.</param>
		''' <returns>Booleanvalue denoting if the data is found</returns>
		Public Overloads Function Contains(ByVal FormBasedPaymentGatewayId As Integer, _
		 ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As Boolean
			' The id is converted to text so it matches the Key strings, for example 42 becomes
			' "42".
			Return MyBase.Contains(FormBasedPaymentGatewayId.ToString, FormBasedPaymentGatewayRef)
		End Function

		''' <summary>
		''' Determines whether a specific Form Based Payment Gateway object is in this collection
		''' </summary>
		''' <param name="FormBasedPaymentGatewayRef">Reference to the Form Based Payment Gateway to be found</param>
		''' <returns>Booleanvalue denoting if the data is found</returns>
		Public Overloads Function Contains(ByRef FormBasedPaymentGatewayRef As FormBasedPaymentGateway) As Boolean
			' A Nothing reference raises a NullReferenceException here instead of returning False.
			Return MyBase.Contains(FormBasedPaymentGatewayRef.Key)
		End Function

		''' <summary>
		''' Internal hack to allow contains by Integer.
		''' </summary>
		Friend Overloads Function Contains(ByVal FormBasedPaymentGatewayId As Integer) As Boolean
			' Friend keeps this integer lookup inside the assembly; it matches on the same text
			' key as the public overloads.
			Return MyBase.Contains(FormBasedPaymentGatewayId.ToString)
		End Function
	End Class

End Namespace
