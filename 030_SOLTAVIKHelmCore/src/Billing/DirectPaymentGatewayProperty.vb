Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response


Namespace Billing
	''' <summary>
	''' The <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> class represents a single named property of a direct payment gateway.
	''' </summary>
	Public Class DirectPaymentGatewayProperty
		Inherits HelmDataObject

		''' <summary>
		''' A <seealso cref="System.String">String</seealso> representing the name of this class.
		''' </summary>
		Private Const CLASS_NAME As String = "DirectPaymentGatewayProperty"

		Public Enum enumGatewayPropertyType As Byte
			System = 1
			UserDefined = 2
		End Enum

#Region " Private member variables "

		''' <summary>
		''' The ID of the direct payment gateway that this <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso> belongs to.
		''' </summary>
		Private _DirectPaymentGatewayId As Integer

		''' <summary>
		''' A <seealso cref="String">String</seealso> used to hold the PropertyName in this object.
		''' </summary>
		Private _propertyName As String

		''' <summary>
		''' A <seealso cref="String">String</seealso> used to hold the value related to the PropertyName specified.
		''' </summary>
		Private _value As String


		''' <summary>
		''' A <seealso cref="String">String</seealso> containing the original PropertyName before any changes.
		''' </summary>
		Private _originalPropertyName As String

#End Region

#Region " Public constructors "
		''' <summary>
		''' Creates a new instance of the class.
		''' </summary>
		Public Sub New(ByVal DirectPaymentGatewayId As Integer, ByVal PropertyName As String, ByVal Value As String, ByVal CreationDate As DateTime, _
		 ByVal LastModifiedDate As DateTime)
			' Creation and modification dates are handed to the base class rather than kept here.
			MyBase.New(CreationDate, LastModifiedDate)

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

			_DirectPaymentGatewayId = DirectPaymentGatewayId
			_propertyName = PropertyName
			' _originalPropertyName is set only here, so renaming through PropertyName leaves it
			' holding the name the object was created or loaded with.
			_originalPropertyName = PropertyName
			_value = Value

		End Sub

#End Region

#Region " Public readonly Properties "
		''' <summary>
		''' Returns the ID of the direct payment gateway that this property belongs to.
		''' </summary>
		Public ReadOnly Property DirectPaymentGatewayId() As Integer
			Get
				Return _DirectPaymentGatewayId
			End Get
		End Property

#End Region

#Region " Public read/write Properties "


		''' <summary>
		''' Gets/Sets the PropertyName of this <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso>.
		''' </summary>
		Public Property PropertyName() As String
			Get
				Return _propertyName
			End Get
			Set(ByVal value As String)
				_propertyName = value
			End Set
		End Property


		''' <summary>
		''' Returns the original value for the PropertyName of this object. You cannot change this.
		''' </summary>
		Public ReadOnly Property OriginalPropertyName() As String
			Get
				Return _originalPropertyName
			End Get
		End Property

		''' <summary>
		''' Gets/Sets the value of this <seealso cref="DirectPaymentGatewayProperty">DirectPaymentGatewayProperty</seealso>.
		''' </summary>
		Public Property Value() As String
			Get
				Return _value
			End Get
			Set(ByVal value As String)
				' Only a real change marks the object dirty, so assigning the same value again
				' lets Save skip the database. VB string "=" treats Nothing and "" as equal, so
				' switching between those two is not a change either.
				If Not value = _value Then
					_value = value
					Me.IsDirty = True
				End If
			End Set
		End Property


#End Region

#Region " Public Methods "


		''' <summary>
		''' Never throws. Engine failures and exceptions both come back as a Failure result, with
		''' the engine's result attached as a child or the stack trace in AdvancedErrors.
		''' </summary>
		Public Overrides Function Delete() As Result

			Dim oResult As New Result
			Dim oInternalResult As Result = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the DirectPaymentGatewayProperty '{0}' for DirectGatewayId '{1}'.", _propertyName, _DirectPaymentGatewayId))

			Try

				oInternalResult = DirectPaymentGatewayPropertyEngine.GetInstance.Delete(Me)
				If oInternalResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted DirectPaymentGatewayProperty '{0}'.", _propertyName))
					oResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess", String.Format("PropertyName={0}", _propertyName))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete DirectPaymentGatewayProperty '{0}'.", _propertyName))
					oResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", String.Format("PropertyName={0}", _propertyName))
					' Keeps the engine's own result under this one so the cause of the failure
					' reaches the caller.
					oResult.AppendChild(oInternalResult)
				End If

			Catch ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the DirectPaymentGatewayProperty.", ex.Message))
				oResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
				oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DirectPaymentGatewayProperty: {0}.", ex.StackTrace)
			End Try

			Return oResult

		End Function

		Public Overrides Function Save() As Result

			Dim oResult As New Result
			Dim oInternalResult As Result = Nothing

			Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the DirectPaymentGatewayProperty '{0}' for DirectGatewayId '{1}'.", _propertyName, _DirectPaymentGatewayId))

			' An unchanged, already stored property is not written. It returns Success with code 3
			' instead of 1, so callers can tell a skipped save from a real one.
			If Me.IsDirty OrElse Me.IsNew Then

				Try
					' Stamped before the engine call so the saved data carries the new time. A
					' failed save does not roll this value back.
					LastModifiedDateUTC = System.DateTime.UtcNow

					oInternalResult = DirectPaymentGatewayPropertyEngine.GetInstance.Save(Me)
					If oInternalResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved DirectPaymentGatewayProperty '{0}'.", _propertyName))
						oResult.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewaySuccess", String.Format("PropertyName={0}", _propertyName))
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save DirectPaymentGatewayProperty '{0}'.", _propertyName))
						oResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayError", String.Format("PropertyName={0}", _propertyName))
						oResult.AppendChild(oInternalResult)
					End If

				Catch ex As Exception
					Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the DirectPaymentGatewayProperty.", ex.Message))
					oResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
					oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DirectPaymentGatewayProperty: {0}.", ex.StackTrace)
				End Try

			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for DirectPaymentGatewayProperty '{0}'. A save is not required.", _propertyName))
				oResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
			End If

			Return oResult

		End Function

		''' <summary>
		''' The key is the current PropertyName, not the original one, so after a rename key lookups
		''' match the new name.
		''' </summary>
		Public Overrides ReadOnly Property Key() As String
			Get
				Return PropertyName
			End Get
		End Property


#End Region

	End Class

End Namespace
