Namespace DomainRegistration

	''' <summary>
	''' Describes a registrar template property.
	''' </summary>
	Public Class RegistrarTemplateProperty
		Inherits HelmDataObject

#Region "Constant"
		Private Const CLASS_NAME As String = "RegistrarTemplateProperty"
#End Region

		Private _RegistrarTemplateGuid As String
		Private _propertyName As String
		Private _friendlyName As String
		Private _propertyType As String
		Private _dataType As String
		Private _regularExpression As String
		Private _minimumValue As Integer
		Private _maximumValue As Integer
		Private _defaultValue As String
		Private _required As Boolean
		Private _originalPropertyName As String
		Private _showTagText As Boolean

		Private _propertyValues As New Base.Enumerators.Enumerator("propertyvalues")

		''' <summary>
		''' Creates a new RegistrarTemplateProperty object.
		''' </summary>
		''' <param name="RegistrarTemplateGuid">The ID of the Registrar template this property describes</param>
		''' <param name="PropertyName">The name of the property</param>
		Public Sub New( _
		  ByVal RegistrarTemplateGuid As String, _
		  ByVal PropertyName As String, _
		  ByVal FriendlyName As String, _
		  ByVal PropertyType As String, _
		  ByVal DataType As String, _
		  ByVal RegularExpression As String, _
		  ByVal MinimumValue As Integer, _
		  ByVal MaximumValue As Integer, _
		  ByVal DefaultValue As String, _
		  ByVal Required As Boolean)

			' Both base timestamps use local time here, not UTC.
			MyBase.New(System.DateTime.Now, System.DateTime.Now)

			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

			_RegistrarTemplateGuid = RegistrarTemplateGuid
			_propertyName = PropertyName
			_friendlyName = FriendlyName
			_propertyType = PropertyType
			_dataType = DataType
			_regularExpression = RegularExpression
			_minimumValue = MinimumValue
			_maximumValue = MaximumValue
			_defaultValue = DefaultValue
			_required = Required
			' This keeps the name given at construction. The PropertyName setter does not touch
			' it, so after a rename it still holds the earlier name.
			_originalPropertyName = PropertyName

		End Sub

		''' <summary>
		''' The Registrar Template this information is related to.
		''' </summary>
		Public ReadOnly Property RegistrarTemplateGuid() As String
			Get
				Return _RegistrarTemplateGuid
			End Get
		End Property

		''' <summary>
		''' The name of the property
		''' </summary>
		Public Property PropertyName() As String
			Get
				Return _propertyName
			End Get
			Set(ByVal Value As String)
				_propertyName = Value
			End Set
		End Property


		''' <summary>
		''' The user-friendly name of the property.
		''' </summary>
		Public Property FriendlyName() As String
			Get
				Return _friendlyName
			End Get
			Set(ByVal Value As String)
				_friendlyName = Value
			End Set
		End Property

		''' <summary>
		''' The property type.
		''' </summary>
		Public Property PropertyType() As String
			Get
				Return _propertyType
			End Get
			Set(ByVal Value As String)
				_propertyType = Value
			End Set
		End Property

		''' <summary>
		''' The data type of the item.
		''' </summary>
		Public Property DataType() As String
			Get
				Return _dataType
			End Get
			Set(ByVal Value As String)
				_dataType = Value
			End Set
		End Property

		''' <summary>
		''' A regular expression to validate the data against.
		''' </summary>
		Public Property RegularExpression() As String
			Get
				Return _regularExpression
			End Get
			Set(ByVal Value As String)
				_regularExpression = Value
			End Set
		End Property

		''' <summary>
		''' The minimum value of the property.
		''' </summary>
		Public Property MinimumValue() As Integer
			Get
				Return _minimumValue
			End Get
			Set(ByVal Value As Integer)
				_minimumValue = Value
			End Set
		End Property

		''' <summary>
		''' The maximum value of the property.
		''' </summary>
		Public Property MaximumValue() As Integer
			Get
				Return _maximumValue
			End Get
			Set(ByVal Value As Integer)
				_maximumValue = Value
			End Set
		End Property

		''' <summary>
		''' The default value of the property
		''' </summary>
		Public Property DefaultValue() As String
			Get

				' This test requires DataType to be exactly "BOOLEAN" in upper case. A default of
				' Nothing is returned unchanged, as an empty one is.
				If DataType = "BOOLEAN" AndAlso Not String.IsNullOrEmpty(_defaultValue) Then
					' Only the first character counts, in any case: "Yes" and "true" give "true",
					' while "no" or "1" give "false". An empty value is returned unchanged.
					Select Case _defaultValue.Substring(0, 1).ToUpper
						Case "Y", "T"
							Return "true"
						Case Else
							Return "false"
					End Select
				Else
					Return _defaultValue
				End If
			End Get
			Set(ByVal Value As String)
				_defaultValue = Value
			End Set
		End Property

		''' <summary>
		''' A collection of values that can be selected by the property.
		''' </summary>
		''' <remarks>This is not saved to the database.</remarks>
		Public ReadOnly Property PropertyValues() As SOLTAVIK.Base.Enumerators.Enumerator
			Get
				Return _propertyValues
			End Get
		End Property

		''' <summary>
		''' Specifies whether the property is required.
		''' </summary>
		Public Property Required() As Boolean
			Get
				Return _required
			End Get
			Set(ByVal Value As Boolean)
				_required = Value
			End Set
		End Property

		''' <summary>
		''' Used to track the original property name to seamlessly rename properties (due to the database allowing rename).
		''' </summary>
		''' <remarks>This is not persisted.</remarks>
		Public ReadOnly Property OriginalPropertyName() As String
			Get
				Return _originalPropertyName
			End Get
		End Property

		''' <summary>
		''' The key follows the current PropertyName, so renaming a property also changes how a
		''' collection finds it.
		''' </summary>
		Public Overrides ReadOnly Property Key() As String
			Get
				Return Me.PropertyName
			End Get
		End Property

		''' <summary>
		''' If true, the control property text will be displayed on the tag properties.
		''' </summary>
		Public Property ShowTagText() As Boolean
			Get
				Return _showTagText
			End Get
			Set(ByVal Value As Boolean)
				_showTagText = Value
			End Set
		End Property


		''' <summary>
		''' Provides XML describing the object.
		''' </summary>
		Public ReadOnly Property Xml() As System.Xml.XmlDocument
			Get
				' Each read builds a new document, so changes made to a returned document do not
				' carry over.
				Dim myXml As System.Xml.XmlDocument = New System.Xml.XmlDocument
				Dim node As System.Xml.XmlNode

				node = myXml.CreateElement("object")

				' The control ID is the property name with "ctl" in front, so "Country" becomes
				' "ctlCountry".
				node.Attributes.Append(myXml.CreateAttribute("Id")).InnerText = "ctl" & _propertyName
				node.Attributes.Append(myXml.CreateAttribute("FriendlyName")).InnerText = _friendlyName
				' Boolean.ToString writes "True" or "False", with a capital first letter.
				node.Attributes.Append(myXml.CreateAttribute("IsRequired")).InnerText = _required.ToString
				node.Attributes.Append(myXml.CreateAttribute("DataType")).InnerText = _dataType

				' The Regex attribute is omitted entirely when no expression is set. An empty
				' string is still written.
				If Not _regularExpression Is Nothing Then
					node.Attributes.Append(myXml.CreateAttribute("Regex")).InnerText = _regularExpression.ToString
				End If

				node.Attributes.Append(myXml.CreateAttribute("MinVal")).InnerText = _minimumValue.ToString
				node.Attributes.Append(myXml.CreateAttribute("MaxVal")).InnerText = _maximumValue.ToString
				' This uses the DefaultValue property, so boolean defaults come out as "true" or
				' "false" rather than as stored. It also inherits that getter's requirement that
				' the value is not Nothing.
				node.Attributes.Append(myXml.CreateAttribute("Value")).InnerText = DefaultValue

				' The selectable values are attached to the node before the node is added to the
				' document.
				Me.PropertyValues.XmlValues(node)

				myXml.AppendChild(node)

				Return myXml

			End Get
		End Property

	End Class

	''' <summary>
	''' Used as a container for RegistrarTemplateProperty objects
	''' </summary>
	Public Class RegistrarTemplatePropertyCollection
		Inherits Base.HelmObjectList(Of RegistrarTemplateProperty)

#Region "Constants"
		Private Const CLASS_NAME As String = "RegistrarTemplatePropertyCollection"
#End Region

		''' <summary>
		''' Creates a new RegistrarTemplatePropertyCollection instance.
		''' </summary>
		Public Sub New()
			Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

		End Sub

		''' <summary>
		''' Default indexer to access the items in the collection by integer index.  Throws an
		''' exception if the index is outside of the bounds of the collection.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal Index As Integer) As RegistrarTemplateProperty
			Get

				Return MyBase.Item(Index)

			End Get
		End Property

		''' <summary>
		''' Provides access to an item in the collection via the item's Key (case sensentive).
		''' </summary>
		''' <param name="PropertyName">The property name to search for.</param>
		''' <remarks>If the item does not exist, a null (nothing) will be returned.</remarks>
		Friend ReadOnly Property Entry(ByVal PropertyName As String) As RegistrarTemplateProperty
			Get

				' This stays Nothing when the name is absent or the lookup throws.
				Dim RegistrarTemplateProperty As RegistrarTemplateProperty = Nothing

				Try

					If Not Contains(PropertyName, RegistrarTemplateProperty) Then

						Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("RegistrarTemplateProperty '{0}' is not in the collection.", PropertyName))

					End If

				Catch ex As Exception

					' Exceptions are logged and not rethrown, so callers see only a Nothing
					' return.
					Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", String.Format("The exception '{0}' occurred while attempting to retrieve the RegistrarTemplateProperty '{1}' from the collection.", ex.Message, PropertyName))

				End Try

				Return RegistrarTemplateProperty

			End Get
		End Property

		''' <summary>
		''' Tests for the presence of the RegistrarTemplateProperty in the collection.
		''' </summary>
		''' <param name="PropertyName">The property name to search for.</param>
		''' <param name="RegistrarTemplatePropertyRef">A reference to the RegistrarTemplateProperty by property name.  Nothing will 
		''' be returned if the property name does not exist in the collection.</param>
		''' <returns>Returns true if the collection contains the search term, false otherwise.</returns>
		Public Overloads Function Contains(ByVal PropertyName As String, ByRef RegistrarTemplatePropertyRef As RegistrarTemplateProperty) As Boolean

			Return MyBase.Contains(PropertyName, RegistrarTemplatePropertyRef)

		End Function

		''' <summary>
		''' Tests for the presence of the RegistrarTemplateProperty in the collection.
		''' </summary>
		''' <param name="RegistrarTemplatePropertyRef">A reference to the RegistrarTemplateProperty whose key is searched for.</param>
		''' <returns>Returns true if the collection contains the search term, false otherwise.</returns>
		Public Overloads Function Contains(ByRef RegistrarTemplatePropertyRef As RegistrarTemplateProperty) As Boolean

			' Only the key is used for the search, and the reference passed in is not reassigned.
			Return MyBase.Contains(RegistrarTemplatePropertyRef.Key)

		End Function

	End Class

End Namespace
