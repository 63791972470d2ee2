' Represents a provider method parameter as configured on one plan template provision. It adds the
' provision id and a per-provision value to the inherited parameter definition. Empty values are
' held internally as the sentinel string "!$%NULL%$!", which Value hides from callers while
' GetValue and SetValue expose the raw stored text. Save and Delete run the base class operation
' first and only then call PlanTemplateProvisionParameterEngine; Save also validates the value
' against the inherited type, pattern and range. Xml renders the definition, the value and any
' list of allowed choices.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Language
Imports System.Globalization

Public NotInheritable Class PlanTemplateProvisionParameter
	Inherits ProviderMethodParameter

	' Private class constants.
	Private Const ClassName As String = "PlanTemplateProvisionParameter"

	' Control properties.
	Private _provisionId As Integer
	''' <summary>
	''' This field holds either real text or the empty-value sentinel. Assigning through Value never
	''' stores an empty string.
	''' </summary>
	Private _parameterValue As String

	'''' <summary>
	'''' Constructor. This overloaded constructor should be invoked only
	'''' from the PlanTemplateProvisionEngine.
	'''' </summary>
	Friend Sub New _
	(
		ByVal ProvisionId As Integer,
		ByVal ParameterId As Integer,
		ByVal ProviderMethodId As Integer,
		ByVal ParameterName As String,
		ByVal FriendlyName As String,
		ByVal ParameterType As String,
		ByVal ReferenceGuid As Guid,
		ByVal RegularExpression As Regex,
		ByVal MinimumValue As Integer,
		ByVal MaximumValue As Integer,
		ByVal DefaultValue As String,
		ByVal PossibleValues As String,
		ByVal IsRequired As Boolean,
		ByVal AllowTagText As Boolean,
		ByVal PermittedTags As String,
		ByVal ParameterValue As String,
		ByVal CreationDate As DateTime,
		ByVal LastModifiedDate As DateTime
	)
		' Everything except the provision id and the value goes to the inherited definition.
		MyBase.New _
			 (
				  ParameterId,
				  ProviderMethodId,
				  ParameterName,
				  FriendlyName,
				  ParameterType,
				  ReferenceGuid,
				  RegularExpression,
				  MinimumValue,
				  MaximumValue,
				  DefaultValue,
				  PossibleValues,
				  IsRequired,
				  AllowTagText,
				  PermittedTags,
				  CreationDate,
				  LastModifiedDate
			 )
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
		_provisionId = ProvisionId
		' The value is stored raw, with no permission check and no change to IsDirty.
		_parameterValue = ParameterValue
	End Sub


	'''' <summary>
	'''' Gets the Plan Template Provision Id.
	'''' </summary>
	Public ReadOnly Property ProvisionId() As Integer
		Get
			Return _provisionId
		End Get
	End Property

	'''' <summary>
	'''' Gets and sets the Value.
	'''' </summary>
	Public Property Value() As String
		Get
			Dim rv As String = String.Empty
			' The comparison is case-sensitive, so only the exact sentinel maps to an empty
			' string.
			If String.Compare(_parameterValue, "!$%NULL%$!") <> 0 Then
				rv = _parameterValue
			End If
			Return rv
		End Get
		Set(ByVal value As String)
			' A change is applied only when the text differs case-sensitively and the
			' UpdatePlanTemplate permission check passes. Otherwise the assignment is ignored and
			' IsDirty stays as it was.
			If (String.Compare(value, _parameterValue, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdatePlanTemplate")) Then
				' An empty string is stored as the sentinel, so reading Value afterwards returns
				' an empty string again.
				If value.Length = 0 Then
					_parameterValue = "!$%NULL%$!"
				Else
					_parameterValue = value
				End If

				IsDirty = True
			End If
		End Set
	End Property

	'''' <summary>
	'''' Gets the key for the collection.
	'''' </summary>
	Public Overrides ReadOnly Property Key() As String
		Get
			' Provision 5 with parameter 12 yields "5|12", the same form the collection builds
			' when searching by key.
			Return String.Concat(_provisionId, "|", ParameterId)
		End Get
	End Property

	'''' <summary>
	'''' Gets an XmlDocument object.
	'''' </summary>
	Public Overrides ReadOnly Property Xml() As XmlDocument
		Get
			Dim XmlDoc As New XmlDocument
			Dim self As XmlNode = XmlDoc.CreateElement("object")
			self.Attributes.Append(XmlDoc.CreateAttribute("Id")).InnerText = ParameterId.ToString()
			self.Attributes.Append(XmlDoc.CreateAttribute("FriendlyName")).InnerText = FriendlyName
			self.Attributes.Append(XmlDoc.CreateAttribute("IsRequired")).InnerText = IsRequired.ToString()
			' Password parameters are advertised as plain strings.
			If String.Compare(Type, "password", True, CultureInfo.InvariantCulture) = 0 Then
				self.Attributes.Append(XmlDoc.CreateAttribute("DataType")).InnerText = "string"
			Else
				self.Attributes.Append(XmlDoc.CreateAttribute("DataType")).InnerText = Type
			End If

			If RegularExpression IsNot Nothing Then
				self.Attributes.Append(XmlDoc.CreateAttribute("Regex")).InnerText = RegularExpression.ToString()
			End If

			self.Attributes.Append(XmlDoc.CreateAttribute("MinVal")).InnerText = MinimumValue.ToString()
			self.Attributes.Append(XmlDoc.CreateAttribute("MaxVal")).InnerText = MaximumValue.ToString()
			self.Attributes.Append(XmlDoc.CreateAttribute("Value")).InnerText = Value
			self.Attributes.Append(XmlDoc.CreateAttribute("PossibleValues")).InnerText = PossibleValues
			self.Attributes.Append(XmlDoc.CreateAttribute("ShowTagText")).InnerText = AllowTagText.ToString()
			self.Attributes.Append(XmlDoc.CreateAttribute("PermittedTags")).InnerText = PermittedTags
			' The sentinel in PossibleValues means there is no choice list. Otherwise the text is
			' read as comma-separated name=value pairs; for example, "Low=1,High=2" gives two
			' Value nodes named Low and High with values 1 and 2.
			If String.Compare(PossibleValues, "!$%NULL%$!", False, CultureInfo.InvariantCulture) <> 0 Then
				Dim parentNode As XmlNode = XmlDoc.CreateElement("Values")
				Dim subNode As XmlNode = Nothing
				self.AppendChild(parentNode)
				Dim possibleValuesStr As String
				For Each possibleValuesStr In PossibleValues.Split(","c)
					subNode = XmlDoc.CreateElement("Value")
					parentNode.AppendChild(subNode)
					If Type.StartsWith("ENUM", StringComparison.InvariantCultureIgnoreCase) Then
						' For ENUM types the display name is translated instead, using the third
						' and second "|"-separated parts of Type and the pair's value. Type must
						' therefore contain at least three parts.
						Dim translatedDesc As String = TranslationEngine.GetInstance().Translation.Translate((Type.Split("|"c)(2)), (Type.Split("|"c)(1)), possibleValuesStr.Split("="c)(1))
						subNode.Attributes.Append(XmlDoc.CreateAttribute("Name")).InnerText = translatedDesc
					Else
						subNode.Attributes.Append(XmlDoc.CreateAttribute("Name")).InnerText = possibleValuesStr.Split("="c)(0)
					End If
					subNode.Attributes.Append(XmlDoc.CreateAttribute("Value")).InnerText = possibleValuesStr.Split("="c)(1)
				Next
			End If
			XmlDoc.AppendChild(self)
			Return XmlDoc
		End Get
	End Property

	'''' <summary>
	'''' Gets the Plan Template Provision Parameter value.
	'''' </summary>
	Friend Function GetValue() As String
		' Returns the raw stored text, including the sentinel, unlike Value.
		Return _parameterValue
	End Function

	'''' <summary>
	'''' Sets the Plan Template Provision Parameter value.
	'''' </summary>
	Friend Sub SetValue(ByVal Value As String)
		' Bypasses the permission check, the sentinel mapping and the dirty flag.
		_parameterValue = Value
	End Sub

	'''' <summary>
	'''' Saves the Plan Template Provision Parameter.
	'''' </summary>
	Friend Overrides Function Save() As Result
		Dim result As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Plan Template Provision Parameter {0}.", Key))

		' The inherited save runs first. If it fails, its Result is returned and the provision
		' value is never saved.
		result = MyBase.Save()

		If result.Status = ResponseStatus.Success Then
			If (IsDirty OrElse IsNew) Then
				' Validation uses Value, so a stored sentinel is checked as an empty string.
				' LastModifiedDateUTC is stamped only after the check passes.
				If Utility.CheckValue(Type, RegularExpression, MinimumValue, MaximumValue, AllowTagText, Value) Then
					LastModifiedDateUTC = DateTime.UtcNow()
					result = PlanTemplateProvisionParameterEngine.Save(Me)
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Plan Template Provision Parameter {0} value is invalid.", Name))
					' A failed check overwrites the base Result with code 35 in the
					' PlanTemplateError category, naming the parameter.
					result.SetResponse(1, 35, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError", String.Format("parametername={0}", Name))
				End If
			End If
		End If

		Return result
	End Function

	'''' <summary>
	'''' Deletes the Plan Template Provision Parameter.
	'''' </summary>
	Friend Overrides Function Delete() As Result
		Dim result As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Template Provision Parameter {0}.", Key))

		result = MyBase.Delete()

		If result.Status = ResponseStatus.Success Then
			result = PlanTemplateProvisionParameterEngine.Delete(Me)

			If result.Status = ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Template Provision Parameter {0}.", Key))
				' IsDeleted is set only after both the base delete and the engine delete succeed.
				IsDeleted = True
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Template Provision Parameter {0}.", Key))
			End If
		End If

		Return result
	End Function

End Class
