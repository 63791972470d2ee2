#Region " Imports "

Imports System.Xml

Imports SOLTAVIK
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Response

#End Region

Namespace DomainRegistration

   ''' <summary>
   ''' One field of a domain registration template. It holds the field's name, label, type, limits,
   ''' default value and required flag. It can save, delete and export itself, and it is keyed by
   ''' PropertyName.
   ''' </summary>
   Public Class DomainRegistrationTemplateProperty
      Inherits HelmDataObject

#Region " Class Constants "

      'Holds the name of this class for use in logging statments et al.
      Private Const CLASS_NAME As String = "DomainRegistrationTemplateProperty"

#End Region

#Region " Class Member Variables "

      Private _propertyName As String

      Private _friendlyName As String

      Private _propertyType As String

      Private _dataType As String

      Private _regularExpression As String

      Private _minimumValue As Integer

      Private _maximumValue As Integer

      Private _defaultValue As String

      Private _required As Boolean

      ''' <summary>
      ''' The group is held by name as a plain string, not as a reference to a group object.
      ''' </summary>
      Private _checkboxGroup As String

      Private _DomainRegistrationExtId As Integer

      Private _originalPropertyName As String

      Private _propertyValues As Base.Enumerators.Enumerator

      Private _isTransferProperty As Boolean

#End Region

#Region " Class Property Declarations "

      ''' <summary>
      ''' This constructor sets the DomainRegistration id but no checkbox group, so CheckboxGroup
      ''' starts as Nothing.
      ''' </summary>
      Public Sub New(ByVal DomainRegistrationExtId As Integer, ByVal PropertyName As String, ByVal FriendlyName As String, ByVal PropertyType As String, ByVal DataType As String, ByVal RegularExpression As String, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal DefaultValue As String, ByVal Required As Boolean, ByVal IsTransferProperty As Boolean)
         MyBase.New(DateTime.Now, DateTime.Now)

         SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

         _DomainRegistrationExtId = DomainRegistrationExtId
         _propertyName = PropertyName
         _friendlyName = FriendlyName
         _propertyType = PropertyType
         _dataType = DataType
         _regularExpression = RegularExpression
         _minimumValue = MinimumValue
         _maximumValue = MaximumValue
         _defaultValue = DefaultValue
         _required = Required
         ' The original name is captured once here, and the PropertyName setter never changes it.
         ' Comparing the two later shows whether the property was renamed after it was loaded.
         _originalPropertyName = PropertyName
         _isTransferProperty = IsTransferProperty
         CheckPropertyType()

      End Sub

      ''' <summary>
      ''' This constructor takes a checkbox group but no DomainRegistration id, so
      ''' DomainRegistrationExtId stays 0 for objects built this way.
      ''' </summary>
      Public Sub New(ByVal PropertyName As String, ByVal FriendlyName As String, ByVal PropertyType As String, ByVal DataType As String, ByVal RegularExpression As String, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal DefaultValue As String, ByVal Required As Boolean, ByVal CheckboxGroup As String, ByVal IsTransferProperty As Boolean)
         MyBase.New(DateTime.Now, DateTime.Now)

         SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

         _propertyName = PropertyName
         _friendlyName = FriendlyName
         _propertyType = PropertyType
         _dataType = DataType
         _regularExpression = RegularExpression
         _minimumValue = MinimumValue
         _maximumValue = MaximumValue
         _defaultValue = DefaultValue
         _required = Required
         _checkboxGroup = CheckboxGroup
         ' Same capture as in the other constructor; renaming through PropertyName leaves this
         ' value untouched.
         _originalPropertyName = PropertyName
         _isTransferProperty = IsTransferProperty
         CheckPropertyType()

      End Sub

      ''' <summary>
      ''' Only the exact strings "1" and "2" are mapped. Any other value, including "SYSTEM", "USER"
      ''' or text in another case, is kept as given. Both constructors and the PropertyType setter
      ''' call this, so a stored type is never left as "1" or "2".
      ''' </summary>
      Private Sub CheckPropertyType()
         'Here we convert a numeric property type (1 or 2) into its name (SYSTEM or USER).
         If _propertyType = "1" Then
            _propertyType = "SYSTEM"
         ElseIf _propertyType = "2" Then
            _propertyType = "USER"
         End If

      End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the DomainRegistration Id to which this property belongs to
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property DomainRegistrationExtId() As Integer
         Get
            Return _DomainRegistrationExtId
         End Get
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the checkbox group this property belongs to.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property CheckboxGroup() As String
         Get
            Return _checkboxGroup
         End Get
         Set(ByVal Value As String)
            _checkboxGroup = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the property name
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property PropertyName() As String
         Get
            Return _propertyName
         End Get
         Set(ByVal Value As String)
            _propertyName = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the friendly name for this property. Translated.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property FriendlyName() As String
         Get
            ' Always the translated label. Use GetFriendlyName(False) for the stored text.
            Return GetFriendlyName(True)
         End Get
      End Property

      ''' -----------------------------------------------------------------------------
      ''' <summary>
      ''' Gets the property type number.
      ''' </summary>
      ''' <remarks>
      ''' </remarks>
      ''' -----------------------------------------------------------------------------
      Friend ReadOnly Property PropertyTypeNo() As Short
         Get
            ' Anything other than "USER" in any case counts as a system property, including empty
            ' or unknown type strings. For example, "2" becomes "USER" on assignment and then
            ' reads back here as 2.
            If _propertyType.ToUpper = "USER" Then
               'This is a user property
               Return 2
            Else
               'This is a system property
               Return 1

            End If
         End Get
      End Property

      ''' -----------------------------------------------------------------------------
      ''' <summary>
      ''' Gets and sets the property type.Only can be System or User
      ''' </summary>
      ''' <remarks>
      ''' </remarks>
      ''' -----------------------------------------------------------------------------
      Public Property PropertyType() As String
         Get
            Return _propertyType
         End Get
         Set(ByVal Value As String)

            ' The raw value is stored first and then normalised, so "1" or "2" is never visible
            ' after assignment.
            _propertyType = Value
            'Check to make sure property type is correct
            CheckPropertyType()
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the data type for this property.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property DataType() As String
         Get
            Return _dataType
         End Get
         Set(ByVal Value As String)
            _dataType = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the regular expression string.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property RegularExpression() As String
         Get
            Return _regularExpression
         End Get
         Set(ByVal Value As String)
            _regularExpression = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the minimum value. Used in conjunction with DataType property.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property MinimumValue() As Integer
         Get
            Return _minimumValue
         End Get
         Set(ByVal Value As Integer)
            _minimumValue = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the maximum value. Used in conjunction with DataType property.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property MaximumValue() As Integer
         Get
            Return _maximumValue
         End Get
         Set(ByVal Value As Integer)
            _maximumValue = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the default value for this property.
		''' 	Keep in mind that checkbox fields will return a weird value because the
		''' 	checkboxes are converted into Y/N checkboxes. What we need to do here is
		''' 	simply check to see if we have a Y or N value; if we do then we'll need
		''' 	to convert the default value to true or false (depends?).
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property DefaultValue() As String
         Get
            ' Only the first character of a BOOLEAN default counts. "Y" or "T" in either case
            ' gives "true" and anything else gives "false", so "Yes" and "true" become "true"
            ' while "No", "0" and "X" become "false". An empty default is returned as it is.
            If DataType = "BOOLEAN" AndAlso Not String.IsNullOrEmpty(_defaultValue) Then
               Dim _val As String = _defaultValue.Substring(0, 1).ToUpper
               If _val = "Y" OrElse _val = "T" Then
                  'Yes or true
                  Return "true"
               Else
                  'No or false
                  Return "false"
               End If
            Else
               'Return whatever value we have in here
               Return _defaultValue

            End If
         End Get
         Set(ByVal Value As String)
            _defaultValue = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the required value for this property. Default is Optional. Else,
		'''  set to Required by Y.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property Required() As Boolean
         Get
            Return _required
         End Get
         Set(ByVal Value As Boolean)
            _required = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the original property name. This value is used to discern if the property
		''' in question is new or if we're updating. For more info, see
		''' DomainRegistrationTemplateEngine.CheckPropertyName().
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property OriginalPropertyName() As String
         Get
            Return _originalPropertyName
         End Get
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets all possible values for this property.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property PropertyValues() As Base.Enumerators.Enumerator
         Get
            ' The value list is created on first read, so this property never returns Nothing, and
            ' every instance shares the same "RegProp" argument.
            If _propertyValues Is Nothing Then _
                _propertyValues = New Base.Enumerators.Enumerator("RegProp")

            Return _propertyValues
         End Get
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a unique key for this object instance.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Overrides ReadOnly Property Key() As String
         Get
            ' The key follows PropertyName, so renaming a property also changes the key by which
            ' the lists find it.
            Return PropertyName
         End Get
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Exports this object in an XML string.
		''' </summary>
		''' <value></value>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property Xml() As XmlDocument
         Get
            ' A new XmlDocument is built on every read, so changes to the returned document never
            ' flow back into this object, and two reads give two separate documents.
            Dim _node As Xml.XmlNode
            Dim _xml As New Xml.XmlDocument

            _node = _xml.CreateElement("object")

            'Attributes must appear in a particular order
            _node.Attributes.Append(_xml.CreateAttribute("Id")).InnerText = Me.PropertyName
            _node.Attributes.Append(_xml.CreateAttribute("FriendlyName")).InnerText = Me.FriendlyName
            ' Boolean.ToString writes "True" or "False" with a capital letter. This differs from
            ' the lower-case "true"/"false" that the Value attribute carries for BOOLEAN fields.
            _node.Attributes.Append(_xml.CreateAttribute("IsRequired")).InnerText = Me.Required.ToString
            _node.Attributes.Append(_xml.CreateAttribute("DataType")).InnerText = Me.DataType

            ' Regex is left out only when it is Nothing. An empty string still writes an empty
            ' Regex attribute, so readers must handle both a missing and an empty value.
            If Not Me.RegularExpression Is Nothing Then _
                _node.Attributes.Append(_xml.CreateAttribute("Regex")).InnerText = Me.RegularExpression.ToString

            _node.Attributes.Append(_xml.CreateAttribute("MinVal")).InnerText = Me.MinimumValue.ToString
            _node.Attributes.Append(_xml.CreateAttribute("MaxVal")).InnerText = Me.MaximumValue.ToString
            ' Value goes through the DefaultValue getter rather than the field, so BOOLEAN
            ' defaults are exported already reduced to "true" or "false".
            _node.Attributes.Append(_xml.CreateAttribute("Value")).InnerText = Me.DefaultValue

            ' The data type is upper-cased before comparing, so "Dropdown" and "dropdown" also
            ' export their values. Reading PropertyValues here creates the empty list if none was
            ' set.
            If Me.DataType.ToUpper = "DROPDOWN" Then
               ' Add property values if this is a dropdown
               Me.PropertyValues.XmlValues(, _node)

            End If

            ' The element is attached only after all attributes and child values are in place, and
            ' it becomes the single root of the document.
            _xml.AppendChild(_node)

            Return _xml
         End Get
      End Property

      ''' -----------------------------------------------------------------------------
      ''' <summary>
      ''' Available property types.
      ''' </summary>
      ''' <remarks>
      ''' </remarks>
      ''' -----------------------------------------------------------------------------
      Public Shared ReadOnly Property AvailablePropertyTypes() As String()
         Get
            ' A VB array bound is the upper index, so (5) gives six slots, 0 to 5. A new array is
            ' returned on each read, so callers may change it without affecting anyone else.
            Dim _propertyTypes(5) As String

            _propertyTypes(0) = "String"
            _propertyTypes(1) = "Integer"
            _propertyTypes(2) = "Decimal"
            _propertyTypes(3) = "Boolean"
            _propertyTypes(4) = "Password"
            _propertyTypes(5) = "Constant"

            Return _propertyTypes
         End Get
      End Property

      ''' -----------------------------------------------------------------------------
      ''' <summary>
      ''' When True, used for domain transfers. When False, it's no longer used.
      ''' </summary>
      ''' <value>True/False</value>
      ''' <remarks>Required</remarks>
      ''' -----------------------------------------------------------------------------
      Public Property IsTransferProperty() As Boolean
         Get
            Return _isTransferProperty
         End Get
         Set(ByVal Value As Boolean)
            _isTransferProperty = Value
         End Set
      End Property

#End Region

#Region " Class Method Declarations "

      ''' -----------------------------------------------------------------------------
      ''' <summary>
      ''' Gets the translated friendly name.
      ''' </summary>
      ''' <param name="Translate"></param>
      ''' <returns>
      ''' </returns>
      ''' <remarks>
      ''' </remarks>
      ''' -----------------------------------------------------------------------------
      Friend Function GetFriendlyName(ByVal Translate As Boolean) As String

         ' This local shadows the field of the same name, which is why the field is reached
         ' through Me below.
         Dim _friendlyName As String = String.Empty

         If Translate Then
            ' Translation is applied on every call and the result is not cached. The stored name
            ' itself never changes.
            _friendlyName = Base.TranslationEngine.GetInstance.Translation. _
                Translate(Me._friendlyName)
         Else
            ' With Translate False the stored, untranslated name is returned, for example when the
            ' raw value must be saved.
            _friendlyName = Me._friendlyName
         End If

         Return _friendlyName

      End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Deletes the object's record from the DB.
		''' </summary>
		''' -----------------------------------------------------------------------------
      Public Overrides Function Delete() As Response.Result

         Dim _result As New Response.Result
         Dim _r As Response.Result = Nothing

         SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
             String.Format("Attempting to Delete the DomainRegistrationTemplateProperty '{0}' for DomainRegistration '{1}'.", Me._propertyName, Me._DomainRegistrationExtId))

         Try

            ' The engine result is wrapped rather than returned directly. A failure nests it as a
            ' child, and an exception is caught and reported as a Generic failure.
            _r = DomainRegistrationTemplateEngine.GetInstance.Delete(Me)

            If _r.Status = Response.ResponseStatus.Success Then

               SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                   String.Format("Successfully deleted DomainRegistrationTemplateProperty '{0}'.", Me._propertyName))

               _result.SetResponse(Helm.Response.ResponseStatus.Success, _
                   1, _
                   "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
                   "DomainRegistrationPropertySuccess", _
                   String.Format("PropertyName={0}", Me._propertyName))

            Else

               SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                   String.Format("Failed to delete DomainRegistrationTemplateProperty '{0}'.", Me._propertyName))

               _result.SetResponse(Helm.Response.ResponseStatus.Failure, _
                   1, _
                   "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
                   "DomainRegistrationPropertyError", _
                   String.Format("PropertyName={0}", Me._propertyName))
               ' Nesting keeps the engine's detailed failure under the summary failure for the
               ' caller.
               _result.AppendChild(_r)

            End If

         Catch ex As Exception

            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                String.Format("The exception {0} occurred while attempting to delete the DomainRegistrationTemplateProperty.", ex.Message))

            _result.SetResponse(Helm.Response.ResponseStatus.Failure, _
                1, _
                "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")

            ' Only the stack trace is stored here; the exception message goes to the error log
            ' only.
            _result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DomainRegistrationTemplateProperty: {0}.", ex.StackTrace)

         End Try

         Return _result

      End Function

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Saves the object to the DB.
		''' </summary>
		''' -----------------------------------------------------------------------------
      Public Overrides Function Save() As Response.Result

         Dim _Result As New Response.Result
         Dim _r As Response.Result = Nothing

         SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
             String.Format("Attempting to save the DomainRegistrationTemplateProperty '{0}' for Registrar '{1}'.", Me._propertyName, Me._DomainRegistrationExtId))

         ' A clean object that is already stored is not sent to the engine. It reports Success
         ' with code 3 instead of the code 1 used after a real save, which lets callers tell a
         ' skipped save from a performed one.
         If Not Me.IsDirty AndAlso Not Me.IsNew Then
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                   String.Format("No data has changed for DomainRegistrationTemplateProperty '{0}'. A save is not required.", Me._propertyName))

            _Result.SetResponse(Response.ResponseStatus.Success, 3, _
                  "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")

         Else

            Try

               ' The timestamp is set before the engine is called so the saved record carries it.
               ' It is set even when the save then fails or throws, so it does not prove the
               ' record was stored.
               Me.LastModifiedDateUTC = DateTime.UtcNow

               ' Every outcome of the engine call, including exceptions, is turned into a Result,
               ' so callers must check Status because this method does not throw for engine
               ' failures.
               _r = DomainRegistrationTemplateEngine.GetInstance.Save(Me)

               If _r.Status = Response.ResponseStatus.Success Then

                  SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                      String.Format("Successfully saved DomainRegistrationTemplateProperty '{0}'.", Me._propertyName))

                  _Result.SetResponse(Helm.Response.ResponseStatus.Success, _
                      1, _
                      "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
                      "DomainRegistrationPropertySuccess", _
                      String.Format("PropertyName={0}", Me._propertyName))

               Else

                  SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                      String.Format("Failed to save DomainRegistrationTemplateProperty '{0}'.", Me._propertyName))

                  _Result.SetResponse(Helm.Response.ResponseStatus.Failure, _
                      1, _
                      "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", _
                      "DomainRegistrationPropertyError", _
                      String.Format("PropertyName={0}", Me._propertyName))
                  ' On failure the engine's own result is nested under this one, so callers keep
                  ' the detailed cause as well as the summary.
                  _Result.AppendChild(_r)

               End If

            Catch ex As Exception

               SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                  String.Format("The exception {0} occurred while attempting to save the DomainRegistrationTemplateProperty.", ex.Message))

               _Result.SetResponse(Helm.Response.ResponseStatus.Failure, _
                  1, _
                  "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")

               ' Only the stack trace goes into AdvancedErrors. The exception message appears only
               ' in the error log above.
               _Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DomainRegistrationTemplateProperty: {0}.", ex.StackTrace)


            End Try
         End If

         Return _Result

      End Function

#End Region

   End Class

   ''' <summary>
   ''' A named checkbox group used by template properties, with translated label and selection
   ''' flags. It is keyed by Name.
   ''' </summary>
   Public Class DomainRegistrationTemplateCheckboxGroup
      Inherits HelmDataObject

#Region " Class Constants "

      'Holds the name of this class for use in logging statments et al.
      Private Const CLASS_NAME As String = "DomainRegistrationTemplateCheckboxGroup"

#End Region

#Region " Class Member Variables "

      Private _name As String

      Private _friendlyName As String

      Private _inverseSelection As Boolean

      Private _isSelected As Boolean

#End Region

#Region " Class Property Declarations "

      Public Sub New(ByVal Name As String, ByVal FriendlyName As String, ByVal InverseSelection As Boolean, ByVal IsSelected As Boolean)
         MyBase.New(DateTime.Now, DateTime.Now)

         SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

         _name = Name
         _friendlyName = FriendlyName
         _inverseSelection = InverseSelection
         _isSelected = IsSelected

      End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the checkbox group's name 
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property Name() As String
         Get
            Return _name
         End Get
         Set(ByVal Value As String)
            _name = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the friendly name of this checkbox group. Translated.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property FriendlyName() As String
         Get
            ' Always the translated label. Use GetFriendlyName(False) for the stored text.
            Return GetFriendlyName(True)
         End Get
      End Property

		' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the inverse selection value for properties in this group.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property InverseSelection() As Boolean
         Get
            Return _inverseSelection
         End Get
         Set(ByVal Value As Boolean)
            _inverseSelection = Value
         End Set
      End Property

		' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets and sets the selection value for properties in this group.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Property IsSelected() As Boolean
         Get
            Return _isSelected
         End Get
         Set(ByVal Value As Boolean)
            _isSelected = Value
         End Set
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a unique key for this object instance.
		''' </summary>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Public Overrides ReadOnly Property Key() As String
         Get
            ' The group's key is its Name, so renaming a group changes how the list finds it.
            Return Name
         End Get
      End Property

#End Region

#Region " Class Method Declarations "

		' -----------------------------------------------------------------------------
		''' <summary>
		''' Gets the translated friendly name.
		''' </summary>
		''' <param name="Translate"></param>
		''' <returns>
		''' </returns>
		''' <remarks>
		''' </remarks>
		''' -----------------------------------------------------------------------------
      Friend Function GetFriendlyName(ByVal Translate As Boolean) As String

         ' This local shadows the field of the same name, which is why the field is reached
         ' through Me below.
         Dim _friendlyName As String = String.Empty

         If Translate Then
            _friendlyName = Base.TranslationEngine.GetInstance.Translation. _
                Translate(Me._friendlyName)
         Else
            ' With Translate False the stored, untranslated name is returned.
            _friendlyName = Me._friendlyName
         End If

         Return _friendlyName

      End Function

#End Region

   End Class

   '-----------------------------------------------------------------------------
   ' Class:    DomainRegistrationTemplatePropertyCollection
   ' 
   '-----------------------------------------------------------------------------
   Public Class DomainRegistrationTemplatePropertyCollection
      Inherits Base.HelmObjectList(Of DomainRegistrationTemplateProperty)

#Region " Class Constants "

      'Holds the name of this class for use in logging statments et al.
      Private Const CLASS_NAME As String = "DomainRegistrationTemplatePropertyCollection"

#End Region

#Region " Class Property Declarations "

		''' <summary>
		''' Constructor 
		''' </summary>
		''' <remarks>
		''' </remarks>
      Public Sub New()

         Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
             "Creating a new object instance.")

      End Sub

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a DomainRegistrationTemplateProperty instance from the list at index.
		''' </summary>
		''' <remarks>This collection is the property of DomainRegistrationTemplateEngine.</remarks>
		''' -----------------------------------------------------------------------------
      Default Public Overloads ReadOnly Property Item( _
              ByVal Index As Integer) _
              As DomainRegistrationTemplateProperty
         Get
            Return MyBase.Item(Index)
         End Get
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a DomainRegistrationTemplateProperty instance from the list with propertyName
		''' </summary>
		''' <remarks>This collection is the property of DomainRegistrationTemplateEngine.</remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property Entry( _
              ByVal PropertyName As String) As DomainRegistrationTemplateProperty
         Get

            ' This stays Nothing unless Contains assigns it, so Entry returns Nothing for a
            ' missing name.
            Dim _DomainRegistrationTemplateProperty As DomainRegistrationTemplateProperty = Nothing

            Try

               ' A missing name is only logged at debug level and not treated as an error, so
               ' callers must check the result for Nothing.
               If Not Contains(PropertyName, _DomainRegistrationTemplateProperty) Then _
                  Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
                      String.Format("DomainRegistrationTemplateProperty '{0}' is not in the collection.", PropertyName))

            Catch ex As Exception

               ' Exceptions during lookup are logged and swallowed, and the caller again receives
               ' Nothing.
               Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
                      String.Format("The exception '{0}' occurred while attempting to retrieve the DomainRegistrationTemplateProperty '{1}' from the collection.", ex.Message, PropertyName))

            End Try

            Return _DomainRegistrationTemplateProperty

         End Get
      End Property

      '-----------------------------------------------------------------------------
      ' Method: Contains()
      ' 
      '-----------------------------------------------------------------------------
      ''' <summary>
      ''' Returns true if the object is in the collection, false if not.
      ''' </summary>
      ''' <param name="DomainRegistrationTemplatePropertyRef">The DomainRegistrationTemplateProperty object.</param>
      ''' <returns></returns>
      Public Overloads Function Contains( _
              ByVal PropertyName As String, _
              ByRef DomainRegistrationTemplatePropertyRef As DomainRegistrationTemplateProperty) As Boolean

         ' Call base object to check for existence
         Return MyBase.Contains(PropertyName, DomainRegistrationTemplatePropertyRef)

      End Function

      '-----------------------------------------------------------------------------
      ' Method: Contains()
      ' 
      '-----------------------------------------------------------------------------
      ''' <summary>
      ''' Returns true if the object is in the collection, false if not.
      ''' </summary>
      ''' <param name="DomainRegistrationTemplatePropertyRef">The DomainRegistrationTemplateProperty object.</param>
      ''' <returns></returns>
      Public Overloads Function Contains( _
              ByRef DomainRegistrationTemplatePropertyRef As DomainRegistrationTemplateProperty) As Boolean

         ' Membership is decided by Key, which is the PropertyName. A different object with the
         ' same name counts as contained. The ByRef argument is never reassigned here.
         Return MyBase.Contains(DomainRegistrationTemplatePropertyRef.Key)

      End Function
#End Region

   End Class

   '-----------------------------------------------------------------------------
   ' Class:    DomainRegistrationTemplateCheckboxGroupCollection
   ' 
   '-----------------------------------------------------------------------------
   Public Class DomainRegistrationTemplateCheckboxGroupCollection
      Inherits Base.HelmObjectList(Of DomainRegistrationTemplateCheckboxGroup)

#Region " Class Constants "

      'Holds the name of this class for use in logging statments et al.
      Private Const CLASS_NAME As String = "DomainRegistrationTemplateCheckboxGroupCollection"

#End Region

#Region " Class Property Declarations "

		''' <summary>
		''' Constructor 
		''' </summary>
		''' <remarks>
		''' </remarks>
      Public Sub New()

         Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
             "Creating a new object instance.")

      End Sub
		' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a DomainRegistrationTemplateCheckboxGroup instance from the list at index.
		''' </summary>
		''' <remarks>This collection is the property of DomainRegistrationTemplateEngine.</remarks>
		''' -----------------------------------------------------------------------------
      Default Public Overloads ReadOnly Property Item( _
              ByVal Index As Integer) _
              As DomainRegistrationTemplateCheckboxGroup
         Get
            Return MyBase.Item(Index)
         End Get
      End Property

		''' -----------------------------------------------------------------------------
		''' <summary>
		''' Retrieves a DomainRegistrationTemplateCheckboxGroup instance from the list with propertyName
		''' </summary>
		''' <remarks>This collection is the property of DomainRegistrationTemplateEngine.</remarks>
		''' -----------------------------------------------------------------------------
      Public ReadOnly Property Entry( _
              ByVal PropertyName As String) As DomainRegistrationTemplateCheckboxGroup
         Get

            ' This stays Nothing unless Contains assigns it, so Entry returns Nothing for a
            ' missing name.
            Dim _DomainRegistrationTemplateCheckboxGroup As DomainRegistrationTemplateCheckboxGroup = Nothing

            Try

               ' A missing name is only logged at debug level, so callers must check the result
               ' for Nothing.
               If Not Contains(PropertyName, _DomainRegistrationTemplateCheckboxGroup) Then _
                  Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
                      String.Format("DomainRegistrationTemplateCheckboxGroup '{0}' is not in the collection.", PropertyName))

            Catch ex As Exception

               ' Exceptions during lookup are logged and swallowed, and the caller receives
               ' Nothing.
               Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Entry", _
                      String.Format("The exception '{0}' occurred while attempting to retrieve the DomainRegistrationTemplateCheckboxGroup '{1}' from the collection.", ex.Message, PropertyName))

            End Try

            Return _DomainRegistrationTemplateCheckboxGroup

         End Get
      End Property

		''' -----------------------------------------------------------------------------
      ''' <exclude/>
      ''' <summary>
      ''' Returns true if the object is in the collection, false if not.
      ''' </summary>
      ''' <param name="DomainRegistrationTemplateCheckboxGroupRef">The DomainRegistrationTemplateCheckboxGroup object.</param>
      ''' <returns></returns>
      ''' -----------------------------------------------------------------------------
      Public Overloads Function Contains( _
              ByVal PropertyName As String, _
              ByRef DomainRegistrationTemplateCheckboxGroupRef As DomainRegistrationTemplateCheckboxGroup) As Boolean

         ' Call base object to check for existence
         Return MyBase.Contains(PropertyName, DomainRegistrationTemplateCheckboxGroupRef)

      End Function

		''' -----------------------------------------------------------------------------
      ''' <exclude/>
      ''' <summary>
      ''' Returns true if the object is in the collection, false if not.
      ''' </summary>
      ''' <param name="DomainRegistrationTemplateCheckboxGroupRef">The DomainRegistrationTemplateCheckboxGroup object.</param>
      ''' <returns></returns>
      ''' -----------------------------------------------------------------------------
      Public Overloads Function Contains( _
              ByRef DomainRegistrationTemplateCheckboxGroupRef As DomainRegistrationTemplateCheckboxGroup) As Boolean

         ' Membership is decided by Key, which is the group Name. The ByRef argument is never
         ' reassigned here.
         Return MyBase.Contains(DomainRegistrationTemplateCheckboxGroupRef.Key)

      End Function
#End Region

   End Class

End Namespace
