Option Strict On
Option Explicit On
Imports SOLTAVIK
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics.Log
Namespace Billing

	''' <summary>
	''' Custom class that represents a FormBasedPayment gateway that integrates with HTTP/S based gateway.
	''' </summary>
	Public Class FormBasedPaymentGateway
		Inherits HelmDataObject

		''' <summary>Private const representing the class name for logging and error purposes.</summary>
		Private Const CLASS_NAME As String = "FormBasedPaymentGateway"

		' Member Variables
		Private _formBasedPaymentGatewayId As Integer
		Private _gatewayName As String
		Private _SuccessField As String
		Private _SuccessValue As String
		Private _gatewayURL As String
		Private _GatewayTestURL As String
		Private _transCodeField As String
		Private _gatewayType As String
		Private _accountId As Integer
		Private _plugInGuid As String
		Private _dllRequired As Boolean
		Private _ReturnedPaymentRefField As String

		''' <summary>
		''' New Form Based Payment Gateway Object
		''' </summary>
		''' <param name="AccountId">AccountId which owns the data</param>
		''' <param name="FormBasedPaymentGatewayId">Database Id of the Gateway.</param>
		''' <param name="GatewayName">String value representing the name.</param>
		''' <param name="GatewayURL">String value representing the URL for the payment gateway.</param>
		''' <param name="GatewayTestURL">String value representing the URL used for testing transactions.</param>
		''' <param name="SuccessField">String value representing the field name used for success validations.</param>
		''' <param name="SuccessValue">String value representing the value used for success validations.</param>
		''' <param name="TransactionCodeField">String value representing the transactioncode field used.</param>
		''' <param name="CreationDate">Date the data was created.</param>
		''' <param name="GatewayType">string value representing the gateway type (ie. GET/POST)</param>
		''' <param name="LastModifiedDate">Last Modified Date of the Data.</param>
		Public Sub New(ByVal AccountId As Integer, _
		ByVal FormBasedPaymentGatewayId As Integer, _
		ByVal GatewayName As String, _
		ByVal GatewayURL As String, _
		ByVal GatewayTestURL As String, _
		ByVal SuccessField As String, _
		ByVal SuccessValue As String, _
		ByVal TransactionCodeField As String, _
		ByVal GatewayType As String, _
		ByVal PlugInGuid As String, _
		ByVal DllRequired As Boolean, _
		ByVal ReturnedPaymentRefField As String, _
		ByVal CreationDate As Date, _
		ByVal LastModifiedDate As Date)
			MyBase.New(CreationDate, LastModifiedDate)
			SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

			_formBasedPaymentGatewayId = FormBasedPaymentGatewayId
			_gatewayName = GatewayName
			_SuccessField = SuccessField
			_SuccessValue = SuccessValue
			_gatewayURL = GatewayURL
			_GatewayTestURL = GatewayTestURL
			_transCodeField = TransactionCodeField
			_gatewayType = GatewayType
			_accountId = AccountId
			_plugInGuid = PlugInGuid
			_dllRequired = DllRequired
			_ReturnedPaymentRefField = ReturnedPaymentRefField

			' A gateway whose id is -1 counts as new; Save treats it as needing a write even when
			' nothing is dirty.
			IsNew = (_formBasedPaymentGatewayId = -1)
		End Sub

		''' <summary>
		''' Indicates if this Form Based Payment Gateway has been flagged as System. If it is
		''' true then it cannot be edited, deleted or seen by anyone but the reseller.
		''' </summary>
		Public ReadOnly Property IsSystem() As Boolean
			Get
				' An owner account id equal to this constant marks the gateway as System. Save
				' always refuses a System gateway, and Delete never removes one.
				Return _accountId = Structures.VoidValue.VoidInteger
			End Get
		End Property

		''' <summary>
		''' Gets the Form Based Payment Gateway Id
		''' </summary>
		Public ReadOnly Property FormBasedPaymentGatewayId() As Integer
			Get
				Return _formBasedPaymentGatewayId
			End Get
		End Property

		''' <summary>
		''' Gets or Sets the name representing the Form Based Payment Gateway.
		''' </summary>
		''' <value>String value representing the name of the Form Based Payment Gateway.</value>
		Public Property Name() As String
			Get
				Return _gatewayName
			End Get
			Set(ByVal Value As String)
				' VB string comparison treats Nothing and "" as equal, so switching between them
				' does not set IsDirty. The same applies to every string setter below.
				If Value <> _gatewayName Then
					_gatewayName = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the value representing the Transaction Code Field of the Form Based Payment Gateway.
		''' </summary>
		Public Property TransactionCodeField() As String
			Get
				Return _transCodeField
			End Get
			Set(ByVal Value As String)
				If Value <> _transCodeField Then
					_transCodeField = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the value representing the Success Field of the Form Based Payment Gateway.
		''' </summary>
		Public Property SuccessField() As String
			Get
				Return _SuccessField
			End Get
			Set(ByVal Value As String)
				If Value <> _SuccessField Then
					_SuccessField = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the value representing the Success Value of the Form Based Payment Gateway.
		''' </summary>
		Public Property SuccessValue() As String
			Get
				Return _SuccessValue
			End Get
			Set(ByVal Value As String)
				If Value <> _SuccessValue Then
					_SuccessValue = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the LIVE URL of the Form Based Payment Gateway.
		''' </summary>
		''' <value>String value representing the URL of the Form Based Payment Gateway.</value>
		Public Property GatewayURL() As String
			Get
				Return _gatewayURL
			End Get
			Set(ByVal Value As String)
				If Value <> _gatewayURL Then
					_gatewayURL = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the TEST URL of the Form Based Payment Gateway.
		''' </summary>
		Public Property GatewayTestURL() As String
			Get
				Return _GatewayTestURL
			End Get
			Set(ByVal Value As String)
				If Value <> _GatewayTestURL Then
					_GatewayTestURL = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the string value representing the transaction type
		''' </summary>
		''' <value>String value representing the gateway type (ie. GET/POST).</value>
		Public Property GatewayType() As String
			Get
				Return _gatewayType
			End Get
			Set(ByVal Value As String)
				If Value <> _gatewayType Then
					_gatewayType = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the assoicated Id of the Account that owns this Form Based Payment Gateway.
		''' </summary>
		Public Property AccountId() As Integer
			Get
				Return _accountId
			End Get
			Set(ByVal Value As Integer)
				_accountId = Value
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the name of the field that returns the payment reference.
		''' </summary>
		Public Property ReturnedPaymentRefField() As String
			Get
				Return _ReturnedPaymentRefField
			End Get
			Set(ByVal Value As String)
				If Value <> _ReturnedPaymentRefField Then
					_ReturnedPaymentRefField = Value
					IsDirty = True
				End If
			End Set
		End Property


		''' <summary>
		''' Gets or Sets the plugin guid for the gateway.
		''' </summary>
		Public Property PlugInGuid() As String
			Get
				Return _plugInGuid
			End Get
			Set(ByVal Value As String)
				' Besides being stored, this value names the subfolder DllPath searches, so
				' changing it changes which DLL is found.
				If Value <> _plugInGuid Then
					_plugInGuid = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Gets or Sets the boolean value representing if a DLL is required for the payment gateway.
		''' </summary>
		''' <remarks>The DLL is looked up in the FormBasedPaymentGateways folder of the installation path,
		'''  in a subfolder named after the PlugInGuid.</remarks>
		Public Property DllRequired() As Boolean
			Get
				Return _dllRequired
			End Get
			Set(ByVal Value As Boolean)
				If Value <> _dllRequired Then
					_dllRequired = Value
					IsDirty = True
				End If
			End Set
		End Property

		''' <summary>
		''' Indicates if the DLL for the specific Gateway exists.
		''' </summary>
		''' <value>Boolean value indicating whether the DLL of the payment gateway exists.</value>
		Public ReadOnly Property DllExists() As Boolean
			Get
				' DllPath returns an empty string when no DLL is found, and File.Exists returns
				' False for an empty path.
				Return System.IO.File.Exists(DllPath)
			End Get
		End Property

		''' <summary>
		''' Gets the path for the gateway DLL.
		''' </summary>
		Public ReadOnly Property DllPath() As String
			Get
				' With InstallationPath "C:\Panel" and PlugInGuid "abc", this gives
				' "C:\Panel\FormBasedPaymentGateways\abc". An empty PlugInGuid leaves the
				' FormBasedPaymentGateways folder itself.
				Dim strPath As String = SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") _
					& "\FormBasedPaymentGateways\" & Me.PlugInGuid

				If System.IO.Directory.Exists(strPath) Then
					' Only the top folder is searched, not subfolders.
					Dim strFiles() As String = System.IO.Directory.GetFiles(strPath, "*.dll")

					' When several DLLs are present, only the first one GetFiles returns is used.
					If strFiles.Length > 0 Then
						Return strFiles(0)
					Else
						Return String.Empty
					End If
				End If
				Return String.Empty
			End Get
		End Property

		''' <summary>
		''' Overrides the Key property and returns the Form Based Payment Gateway Id.
		''' </summary>
		''' <value>Id of the Form Based Payment Gateway object.</value>
		Public Overrides ReadOnly Property Key() As String
			Get
				' Collections look gateways up by this string, so an unsaved gateway has the key
				' "-1" until Save assigns its database id.
				Return _formBasedPaymentGatewayId.ToString
			End Get
		End Property

		''' <summary>
		''' Creates a FormBasedPaymentGatewayProperty object.
		''' </summary>
		''' <param name="FriendlyName">Friendly name of the ConnectorProperty.</param>
		''' <param name="PropertyType">PropertyType of the ConnectorProperty.</param>
		''' <param name="DataType">Indicates the search type to use for the ConnectorProperty.</param>
		''' <param name="DefaultValue">DefaultValue of the ConnectorProperty.</param>
		''' <param name="Required">Indicates whether the ConnectorProperty is required when creating a service.</param>
		''' <param name="DisplayOrder">Display Order to use when configuring a service with the Service Gateway.</param>
		''' <param name="FormBasedPaymentGatewayPropertyRef">A reference to a FormBasedPaymentGatewayProperty object.</param>
		''' <returns>Result object indicating the status of the property creation.</returns>
		Public Function CreateProperty(ByVal PropertyName As String, _
		ByVal FriendlyName As String, _
		ByVal PropertyType As FormBasedPaymentGatewayProperty.enumGatewayPropertyType, _
		ByVal DataType As String, _
		ByVal RegularExpression As String, _
		ByVal MinimumValue As Integer, _
		ByVal MaximumValue As Integer, _
		ByVal DefaultValue As String, _
		ByVal Required As Boolean, _
		ByVal DisplayOrder As Integer, _
		ByRef FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty) As SOLTAVIK.Helm.Response.Result
			Dim oReturn As New SOLTAVIK.Helm.Response.Result
			Dim oResult As SOLTAVIK.Helm.Response.Result = Nothing

			SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateProperty", String.Format("Attempting create a FormBasedPaymentGatewayTemplateProperty for Account Id {0}.", _accountId))

			' The demo check runs before the permission check, so a demo login always gets the
			' Generic error even if it holds the permission.
			If (CoreEngine.GetInstance.IsCurrentLoginDemo) Then
				SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateProperty", "The current Login is for Demonstration only. A FormBasedPaymentGatewayTemplateProperty cannot be created.")
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			ElseIf Not SOLTAVIK.Helm.Core.PermissionEngine.GetInstance.CheckPermission("CreatePaymentGatewayProperty") Then
				SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateProperty", String.Format("The Account Id: {0} has insufficient permissions to create a FormBasedPaymentGatewayTemplateProperty.", CType(CType(System.Threading.Thread.CurrentPrincipal, SOLTAVIK.Helm.Core.UserPrincipal).Identity, SOLTAVIK.Helm.Core.UserIdentity).CurrentLogin.AccountId))
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
			Else
				' The engine fills FormBasedPaymentGatewayPropertyRef through ByRef; it is only
				' read below when the engine reports success.
				oResult = FormBasedPaymentGatewayPropertyEngine.GetInstance.Create(Me.FormBasedPaymentGatewayId, PropertyName, FriendlyName, PropertyType, DataType, RegularExpression, MinimumValue, MaximumValue, DefaultValue, Required, DisplayOrder, FormBasedPaymentGatewayPropertyRef)

				' Return a failure...
				If oResult.Status <> SOLTAVIK.Helm.Response.ResponseStatus.Success Then
					SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateProperty", String.Format("Failed to create FormBasedPaymentGatewayTemplateProperty {0} for Account Id {1}.", PropertyName, _accountId))
					oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertyError")
					' The engine's own result is attached as a child so callers can see the
					' underlying cause.
					oReturn.AppendChild(oResult)
					' Return a success
				Else
					SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateProperty", String.Format("Successfully created FormBasedPaymentGatewayTemplateProperty {0} for Account Id {1}.", PropertyName, _accountId))
					oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayPropertySuccess")
					Me.GatewayProperties.Add(FormBasedPaymentGatewayPropertyRef)
				End If
			End If
			Return oReturn
		End Function

		''' <summary>
		''' Commits the changes for the Form Based Payment Gateway object to the database.
		''' </summary>
		''' <returns>Returns a result object indicating the status of the save request.</returns>
		Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
			Dim oReturn As New SOLTAVIK.Helm.Response.Result

			SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the FormBasedPaymentGateway '{0}' for Gateway '{1}'.", _formBasedPaymentGatewayId, _gatewayName))

			' The base class check runs first; its failure is returned unchanged, before any
			' permission or change checks.
			oReturn = MyBase.Save

			If oReturn.Status <> SOLTAVIK.Helm.Response.ResponseStatus.Success Then Return oReturn

			' The caller needs UpdatePaymentGateway, the gateway must not be System, and its owner
			' must be the current login's parent account or one of that account's customers.
			If Not SOLTAVIK.Helm.Core.PermissionEngine.GetInstance.CheckPermission("UpdatePaymentGateway") _
			OrElse Me.IsSystem _
			OrElse (Me.AccountId <> SOLTAVIK.Helm.Core.SystemSetting.CurrentLogin.ParentAccount.AccountId _
			AndAlso Not SOLTAVIK.Helm.Core.SystemSetting.CurrentLogin.ParentAccount.Customers(True).Contains(Me.AccountId)) Then
				SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to update a Form Based Payment Gateway.", SystemSetting.CurrentLogin.AccountId))
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
				Return oReturn
			End If

			' This check comes after the permission check, so an unauthorised caller gets a
			' security error even when nothing has changed.
			If Not (Me.IsDirty OrElse Me.IsNew) Then
				SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for FormBasedPaymentGateway '{0}'. A save is not required.", _formBasedPaymentGatewayId))
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
				Return oReturn
			End If

			Try
				' The timestamp is set before the engine call so the stored record carries it. It
				' stays changed even if the engine save fails.
				Me.LastModifiedDateUTC = Date.UtcNow
				oReturn = SOLTAVIK.Helm.Core.Billing.FormBasedPaymentGatewayEngine.GetInstance.Save(Me)
				If (oReturn.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success) Then
					' The engine returns the stored id. For a new gateway this replaces -1, which
					' also changes Key.
					_formBasedPaymentGatewayId = oReturn.GetInteger
					SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved FormBasedPaymentGateway '{0}'.", _formBasedPaymentGatewayId))
					oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 6, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
				Else
					SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save FormBasedPaymentGateway '{0}'.", _formBasedPaymentGatewayId))
				End If
			Catch ex As Exception
				SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the FormBasedPaymentGateway.", ex.Message))
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
				' The message and stack trace go only to AdvancedErrors; the standard response
				' carries the Generic code.
				oReturn.AdvancedErrors = String.Format("The following exception occurred while attempting to save the FormBasedPaymentGateway: {0}: {1}.", _
				 ex.Message, _
				 ex.StackTrace)
			End Try

			Return oReturn
		End Function

		''' <summary>
		''' Commits the deletion of the object to the database.
		''' </summary>
		''' <returns>Returns a result object indicating the status of the delete request.</returns>
		Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
			Dim oReturn As New SOLTAVIK.Helm.Response.Result
			Dim oResult As SOLTAVIK.Helm.Response.Result = Nothing

			SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the FormBasedPaymentGateway for FormBasedGatewayId '{0}'.", _formBasedPaymentGatewayId))

			' As in Save, a failed base check is returned before permissions are evaluated.
			oReturn = MyBase.Delete

			If oReturn.Status <> SOLTAVIK.Helm.Response.ResponseStatus.Success Then Return oReturn

			' A System gateway passes this check only when the login's parent account has no
			' parent. Even then it is refused in the Else branch below, with a billing error
			' instead of a SecurityError.
			If Not SOLTAVIK.Helm.Core.PermissionEngine.GetInstance.CheckPermission("DeletePaymentGateway") _
			OrElse Not ((Me.IsSystem AndAlso Not SystemSetting.CurrentLogin.ParentAccount.HasParent) _
			OrElse Not Me.IsSystem) Then
				SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Form Based Payment Gateway.", SystemSetting.CurrentLogin.AccountId))
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
				Return oReturn
			End If

			' A System gateway never reaches the engine.
			If Not Me.IsSystem Then
				Try
					oResult = FormBasedPaymentGatewayEngine.GetInstance.Delete(Me)

					If oResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
						SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted FormBasedPaymentGateway '{0}'.", _formBasedPaymentGatewayId))
						oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess")
					Else
						SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete FormBasedPaymentGateway '{0}'.", _formBasedPaymentGatewayId))
						oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
						oReturn.AppendChild(oResult)
					End If

				Catch ex As Exception
					SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the FormBasedPaymentGateway.", ex.Message))
					oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
					oReturn.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the FormBasedPaymentGateway: {0}.", _
					 ex.StackTrace)
				End Try
			Else
				SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete FormBasedPaymentGateway '{0}' as it is System.", _formBasedPaymentGatewayId))
				oReturn.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failed, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError")
				oReturn.AdvancedErrors = "Failed to delete the template as it is a System template."
			End If

			Return oReturn
		End Function

		''' <summary>
		''' Retrieves a collection of properties associatedt to the gateway.
		''' </summary>
		''' <returns>Returns FormBasedPaymentGatewayProperty collection.</returns>
		Public Function GatewayProperties() As FormBasedPaymentGatewayPropertyCollection
			' A new collection is built and loaded from the engine on every call. Callers that
			' reuse the properties should keep the returned collection instead of calling again.
			Dim oReturn As New FormBasedPaymentGatewayPropertyCollection(Me.FormBasedPaymentGatewayId)

			SOLTAVIK.Helm.Core.Billing.FormBasedPaymentGatewayPropertyEngine.GetInstance.GetFormBasedPaymentGatewayProperties(Me.FormBasedPaymentGatewayId, _
			oReturn)

			Return oReturn
		End Function

		''' <summary>
		''' Retrieves a the form based gateway property providing the reference of the object.
		''' </summary>
		''' <returns>The FormBasedPaymentGatewayProperty object; otherwise, null.</returns>
		Public Function GatewayProperty(ByVal PropertyName As String) As FormBasedPaymentGatewayProperty
			Dim FormBasedPaymentGatewayPropertyRef As FormBasedPaymentGatewayProperty = Nothing

			' The lookup is by property name. When nothing matches, the reference stays Nothing
			' and Nothing is returned.
			Me.GatewayProperties.Contains(PropertyName, FormBasedPaymentGatewayPropertyRef)

			Return FormBasedPaymentGatewayPropertyRef
		End Function

	End Class

End Namespace
