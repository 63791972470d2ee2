Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

Imports SOLTAVIK.Helm.Response
Imports System.Collections.ObjectModel


Namespace Billing
	''' <summary>
	''' The <seealso cref="DirectPaymentGatewayPropertyCollection">DirectPaymentGatewayPropertyCollection</seealso> class contains a collection of  <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> classes.
	''' </summary>
	Public Class DirectPaymentGatewayPropertyCollection
		Inherits HelmObjectList(Of DirectPaymentGatewayProperty)

#Region " Private Member Variables "
		''' <summary>
		''' The ID of the direct payment gateway whose properties this collection holds.
		''' </summary>
		Private _DirectPaymentGatewayId As Integer

		''' <summary>
		''' A <seealso cref="String">String</seealso> representing the name of this class.
		''' </summary>
		Private Const CLASS_NAME As String = "DirectPaymentGatewayPropertyCollection"

#End Region

#Region " Public Constructors "
		''' <summary>
		''' Creates a new instance of a direct payment gateway property collection.
		''' </summary>
		Friend Sub New(ByVal DirectPaymentGatewayId As Integer)
			MyBase.New()

			' Used only by Create to tie new properties to this gateway; Entry takes the gateway
			' ID as its own argument.
			_DirectPaymentGatewayId = DirectPaymentGatewayId

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

		End Sub

#End Region

#Region " Public Methods "
		''' <summary>
		''' Gets a <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> object from the collection.
		''' </summary>
		''' <param name="Index">The index of the desired <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> in the collection.</param>
		Default Public ReadOnly Property Item(ByVal Index As Integer) As DirectPaymentGatewayProperty
			Get
				Return MyBase.Item(Index)
			End Get
		End Property

		''' <summary>
		''' Returns a <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> object for modification.
		''' </summary>
		''' <param name="DirectPaymentGatewayId">The ID of the direct payment gateway that the <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> belongs to.</param>
		''' <param name="PropertyName">The name of the desired <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> in the collection.</param>
		Friend Overloads ReadOnly Property Entry(ByVal DirectPaymentGatewayId As Integer, ByVal PropertyName As String) As DirectPaymentGatewayProperty
			Get
				Dim oDirectPaymentGatewayProperty As DirectPaymentGatewayProperty = Nothing

				Try
					'Check to see if the property is already loaded in the collection.
					If Not Contains(PropertyName, oDirectPaymentGatewayProperty) Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("DirectPaymentGatewayProperty '{0}' is not in the collection. Attempting to retrieve the DirectPaymentGatewayProperty from the database.", DirectPaymentGatewayId))

						'Try to fetch the object from the database.
						DirectPaymentGatewayPropertyEngine.GetInstance.GetDirectPaymentGatewayProperty(DirectPaymentGatewayId, PropertyName, oDirectPaymentGatewayProperty)

						'Add the object into the collection.
						If Not oDirectPaymentGatewayProperty Is Nothing Then
							MyBase.Add(oDirectPaymentGatewayProperty)
						End If
					End If

				Catch ex As Exception
					' Exceptions are logged and not rethrown. The property returned is Nothing
					' when the database has no match, or when the exception came before the fetch
					' set it.
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the DirectPaymentGatewayProperty '{1}' from the collection.", ex.Message, DirectPaymentGatewayId))
				End Try

				Return oDirectPaymentGatewayProperty

			End Get
		End Property

		''' <summary>
		''' Creates a new <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> object and adds it into the collection.
		''' </summary>
		''' <param name="PropertyName">The name of the <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso>.</param>
		''' <param name="Value">The value of the DirectPaymentGatewayProperty.</param>
		''' <param name="DirectPaymentGatewayPropertyRef">If the method is successful, then this object will be returned.</param>
		Public Function Create(ByVal PropertyName As String, ByVal Value As String, ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Result
			' The collection changes only when the engine reports Success. On failure nothing is
			' added, whatever the engine left in DirectPaymentGatewayPropertyRef.
			Dim oResult As Result = DirectPaymentGatewayPropertyEngine.GetInstance.Create(_DirectPaymentGatewayId, PropertyName, Value, DirectPaymentGatewayPropertyRef)

			If oResult.Status = ResponseStatus.Success Then
				MyBase.Add(DirectPaymentGatewayPropertyRef)
			End If

			Return oResult
		End Function

		''' <summary>
		''' Delete an <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> from the collection.
		''' </summary>
		''' <param name="PropertyName">The name of the desired <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso>.</param>
		Public Function Delete(ByVal PropertyName As String) As Result
			Dim oDirectPaymentGatewayProperty As DirectPaymentGatewayProperty
			Dim oResult As Result = Nothing

			oDirectPaymentGatewayProperty = Nothing
			' Only properties already held in memory can be deleted. A name not loaded gives a
			' bare Failure with no response code, and the database is not queried.
			If Contains(PropertyName, oDirectPaymentGatewayProperty) Then
				oResult = oDirectPaymentGatewayProperty.Delete
			Else
				oResult = New Result
				oResult.Status = ResponseStatus.Failure
			End If

			Return oResult
		End Function

		''' <summary>
		''' Returns whether or not a property is contained within the collection.
		''' </summary>
		''' <param name="PropertyName">The <seealso cref="DirectPaymentGatewayProperty">PropertyName</seealso> of the desired DirectPaymentGatewayProperty within the collection.</param>
		''' <param name="DirectPaymentGatewayPropertyRef">If the property is contained in the collection, this returns a reference.</param>
		Public Overloads Function Contains(ByVal PropertyName As String, ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Boolean
			' Keys are the current PropertyName of each object, so a renamed property is found
			' only under its new name.
			Return MyBase.Contains(PropertyName, DirectPaymentGatewayPropertyRef)
		End Function

		''' <summary>
		''' Returns whether or not a DirectPaymentGatewayProperty is contained within the collection.
		''' </summary>
		''' <param name="DirectPaymentGatewayPropertyRef">The <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> whose key is looked up in the collection.</param>
		Public Overloads Function Contains(ByRef DirectPaymentGatewayPropertyRef As DirectPaymentGatewayProperty) As Boolean
			' Looks up the property's current key, its PropertyName. Passing Nothing throws a
			' NullReferenceException on .Key.
			Return MyBase.Contains(DirectPaymentGatewayPropertyRef.Key)
		End Function

		''' <summary>
		''' Returns whether or not a DirectPaymentGatewayPropertyId is contained within the collection.
		''' </summary>
		''' <param name="DirectPaymentGatewayPropertyId">The <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayPropertyId</seealso> of the desired DirectPaymentGatewayProperty within the collection.</param>
		Friend Overloads Function Contains(ByVal DirectPaymentGatewayPropertyId As Integer) As Boolean
			' The ID is matched as text against the keys, so 42 looks for the key "42".
			Return MyBase.Contains(DirectPaymentGatewayPropertyId.ToString)
		End Function


#End Region

	End Class

End Namespace
