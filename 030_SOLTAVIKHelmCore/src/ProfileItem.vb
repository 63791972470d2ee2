' Represents one profile item defined under an account and carries it through editing, saving and
' deleting. Setters change a field only when the value differs and the current login holds
' UpdateAccount, and they mark the object dirty when they do. Save sends new or dirty items to
' ProfileItemEngine and takes the stored id back from the engine's response. Delete first refuses
' any item that a customer profile of the parent account still refers to. Both methods start from
' the base class Result and overwrite it with the specific outcome, and the parent account is
' loaded from AccountEngine only when it is first needed.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Xml

Public NotInheritable Class ProfileItem
	Inherits HelmDataObject

#Region " Internal Properties "

	Private Const ClassName As String = "ProfileItem"
	''' <summary>
	''' Holds -1 until the item is stored. The constructor derives IsNew from this value, and Save
	''' replaces it with the id returned by the engine.
	''' </summary>
	Private _profileItemId As Integer
	Private _profileItemName As String
	Private _profileItemDescription As String
	Private _dataType As Base.Enumerators.DataTypeEnum
	Private _isOptional As Boolean
	Private _accountId As Integer
	Private _sortOrder As Integer
	Private _category As String
	''' <summary>
	''' Cache for ParentAccount. The constructor leaves it Nothing, so the account is fetched only
	''' when IsInUse first needs it.
	''' </summary>
	Private _parentAccount As Account = Nothing

#End Region

#Region " Constructors "

	Friend Sub New(ByVal ProfileItemId As Integer, ByVal ProfileItemName As String, ByVal Description As String, ByVal ProfileItemType As Base.Enumerators.DataTypeEnum, ByVal IsOptional As Boolean, ByVal AccountId As Integer, ByVal SortOrder As Integer, ByVal Category As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
		MyBase.New(CreationDate, LastModifiedDate)
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
		_profileItemId = ProfileItemId
		_profileItemName = ProfileItemName
		_profileItemDescription = Description
		_dataType = ProfileItemType
		_isOptional = IsOptional
		_accountId = AccountId
		_sortOrder = SortOrder
		_category = Category

		' An id of -1 marks an item that is not yet stored. For example, New(-1, ...) gives IsNew
		' True, so Save sends the item to the engine even if no property was changed.
		Me.IsNew = (_profileItemId = -1)
	End Sub

#End Region

#Region " Public Properties "

	Public ReadOnly Property ProfileItemId As Integer
		Get
			Return _profileItemId
		End Get
	End Property

	Public Property Name As String
		Get
			Return _profileItemName
		End Get
		Set(ByVal Value As String)
			' A change refused for lack of permission returns silently, so a caller cannot tell a
			' denied change from an unchanged value. The comparison is case-sensitive, so changing
			' only the letter case still counts as a change.
			If (String.Compare(Value, _profileItemName, False) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
				_profileItemName = Value
				Me.IsDirty = True
			End If
		End Set
	End Property

	Public Property Description As String
		Get
			Return _profileItemDescription
		End Get
		Set(ByVal Value As String)
			If (String.Compare(Value, _profileItemDescription, False) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
				_profileItemDescription = Value
				Me.IsDirty = True
			End If
		End Set
	End Property

	Public ReadOnly Property Type As Base.Enumerators.DataTypeEnum
		Get
			Return _dataType
		End Get
	End Property

	Public Property IsOptional As Boolean
		Get
			Return _isOptional
		End Get
		Set(ByVal Value As Boolean)
			If (Value <> _isOptional) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
				_isOptional = Value
				Me.IsDirty = True
			End If
		End Set
	End Property

	Public ReadOnly Property AccountId As Integer
		Get
			Return _accountId
		End Get
	End Property

	Public Property SortOrder As Integer
		Get
			Return _sortOrder
		End Get
		Set(ByVal Value As Integer)
			If (Value <> _sortOrder) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
				_sortOrder = Value
				Me.IsDirty = True
			End If
		End Set
	End Property

	Public Property Category As String
		Get
			Return _category
		End Get
		Set(ByVal Value As String)
			' The two-argument String.Compare is also case-sensitive, which matches the other
			' string setters.
			If (String.Compare(Value, _category) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
				_category = Value
				Me.IsDirty = True
			End If
		End Set
	End Property

#End Region

#Region " Private Properties "

	Private ReadOnly Property ParentAccount As Account
		Get
			' The lookup repeats on each access until it fills the field. Once the field is set,
			' the same Account instance is reused.
			If (_parentAccount Is Nothing) Then
				AccountEngine.GetInstance.GetAccount(_accountId, _parentAccount)
			End If
			Return _parentAccount
		End Get
	End Property

#End Region

#Region " Public Methods "

	''' <summary>
	''' True when any profile of any customer of the parent account carries this item's id. Delete
	''' uses it to refuse removing an item that is still referenced. Each access walks every
	''' customer again, so the cost grows with the number of customers and profiles.
	''' </summary>
	Public ReadOnly Property IsInUse As Boolean
		Get
			Dim blnReturn As Boolean = False

			For Each objCustomer As Account In Me.ParentAccount.Customers
				For Each objProfile As Profile In objCustomer.Profile
					If (objProfile.ProfileItemId = _profileItemId) Then
						blnReturn = True
						Exit For
					End If
				Next
			Next

			Return blnReturn
		End Get
	End Property

#End Region

#Region " Public Overridable Properties "

	''' <summary>
	''' The collection looks items up by this string, which is why ProfileItemCollection.Contains
	''' converts its integer id in the same way.
	''' </summary>
	Public Overrides ReadOnly Property Key As String
		Get
			Return Me.ProfileItemId.ToString()
		End Get
	End Property

	''' <summary>
	''' Builds a new document on every access, holding a single object element whose attributes
	''' describe the item. The description, sort order, category and account id are not written.
	''' </summary>
	Public ReadOnly Property Xml As XmlDocument
		Get
			Dim objDocument As XmlDocument = New XmlDocument
			Dim objRootNode As XmlNode = objDocument.CreateElement("object")

			objRootNode.Attributes.Append(objDocument.CreateAttribute("Id")).InnerText = Me.ProfileItemId.ToString()
			objRootNode.Attributes.Append(objDocument.CreateAttribute("FriendlyName")).InnerText = Me.Name
			' The attribute states the opposite sense of IsOptional: an optional item is written
			' as IsRequired="False".
			objRootNode.Attributes.Append(objDocument.CreateAttribute("IsRequired")).InnerText = (Not Me.IsOptional).ToString
			objRootNode.Attributes.Append(objDocument.CreateAttribute("DataType")).InnerText = Me.Type.ToString

			objDocument.AppendChild(objRootNode)

			Return objDocument
		End Get
	End Property

#End Region

#Region " Public Overridable Methods "

	Public Overrides Function Save() As Result
		Dim objResponse As Result = Nothing
		Dim objInnerResponse As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Profile Item Id {0}.", _profileItemId))
		' The base class outcome gates everything below. If it is not Success, it is returned
		' unchanged.
		objResponse = MyBase.Save()

		If (objResponse.Status = Response.ResponseStatus.Success) Then
			objResponse = MyBase.Save

			If (objResponse.Status = Response.ResponseStatus.Success) Then
				' Saving requires UpdateProfileItem, which is a separate permission from the
				' UpdateAccount one the setters check.
				If PermissionEngine.GetInstance.CheckPermission("UpdateProfileItem") Then
					' An item that is stored and unchanged skips the engine call but still reports
					' success.
					If (Me.IsDirty() OrElse Me.IsNew()) Then
						Try
							objInnerResponse = ProfileItemEngine.GetInstance.Save(Me)

							If (objInnerResponse.Status = ResponseStatus.Success) Then
								'Update the last modified date to the current date/time in UTC.
								LastModifiedDateUTC = DateTime.UtcNow()

								' The engine's integer result is the stored id. For a new item
								' this replaces -1, so the object now refers to its stored record.
								_profileItemId = objInnerResponse.GetInteger
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Profile Item Id {0}.", _profileItemId))
								objResponse.SetResponse(ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
							Else
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Profile Item Id {0}.", _profileItemId))
								objResponse.SetResponse(ResponseStatus.Fail, 20, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
								' The engine's own Result is attached as a child so the caller can
								' see why the store rejected the item.
								objResponse.AppendChild(objInnerResponse)
							End If
						Catch xcp As Exception
							Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Profile Item.", xcp.Message))
							objResponse.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
							' Only the stack trace goes into AdvancedErrors. The exception message
							' appears only in the log entry above.
							objResponse.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Profile Item: {0}.", xcp.StackTrace)
						End Try
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Profile Item Id {0}. A save is not required.", _profileItemId))
						objResponse.SetResponse(ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
					End If
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Profile Item.", SystemSetting.CurrentLogin.AccountId))
					objResponse.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
				End If
			End If
		End If

		Return objResponse
	End Function

	Public Overrides Function Delete() As Result
		Dim objResponse As Result = Nothing
		Dim objInnerResponse As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete Profile Item Id {0}.", _profileItemId))
		objResponse = MyBase.Delete()

		If (objResponse.Status = Response.ResponseStatus.Success) Then
			' Deletion needs both a successful base class outcome and the DeleteProfileItem
			' permission.
			If PermissionEngine.GetInstance.CheckPermission("DeleteProfileItem") Then
				Try
					' The in-use check runs inside the Try. A failure while loading the parent
					' account or walking its customers is therefore reported as a Generic failure
					' instead of being thrown.
					If IsInUse Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Profile Item Id {0} for Account Id {1} as the Profile Item is in use.", _profileItemId, _accountId))
						objResponse.SetResponse(ResponseStatus.Fail, 50, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
					Else
						objInnerResponse = ProfileItemEngine.GetInstance.Delete(Me)

						If (objInnerResponse.Status = ResponseStatus.Success) Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Profile Item Id {0} for Account Id {1}.", _profileItemId, _accountId))
							objResponse.SetResponse(ResponseStatus.Success, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
							' IsDeleted is set only after the engine confirms the removal.
							Me.IsDeleted = True
						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the Profile Item Id {0} for Account Id {1}.", _profileItemId, _accountId))
							objResponse.SetResponse(ResponseStatus.Fail, 21, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
							objResponse.AppendChild(objInnerResponse)
						End If
					End If
				Catch xcp As Exception
					Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Profile Item.", xcp.Message))
					objResponse.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
					objResponse.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Profile Item: {0}.", xcp.StackTrace)
				End Try
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Profile Item.", SystemSetting.CurrentLogin.AccountId))
				objResponse.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
			End If
		End If

		Return objResponse
	End Function

#End Region

End Class
