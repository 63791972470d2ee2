' Holds one property of a service: its metadata, its value, and the rules used to check that
' value. Values of the "password" type are kept encrypted in the base class and decrypted on read.
' Values of "ENUM" types are parsed into an enumerator on demand, and that enumerator is shared
' through a central registry. Public setters need the "UpdateService" permission, while Friend
' setters only compare and mark the object dirty. Save and Delete first run the base-class
' version, then check permission, and only then call ServicePropertyEngine, so a base failure or a
' missing permission stops the call before any persistence.
Imports System.Text.RegularExpressions
Imports System.Xml

Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Base

''' <summary>
''' Represents a service property and provides methods for manipulation.
''' </summary>
''' <remarks>This is a public class. It contains public and internal properties and methods.</remarks>
Public NotInheritable Class ServiceProperty : Inherits PropertyBase

#Region "Class Constants"

    ''' <summary>
    ''' Passed as the class argument to every Log call, so log entries from this type can be
    ''' filtered by source.
    ''' </summary>
    Private Const ClassName As String = "ServiceProperty"

#End Region

#Region " Class Member Declarations "

    Private _serviceId As Integer
    Private _friendlyName As String
    Private _propertyType As String
    ''' <summary>
    ''' Nothing means the property has no pattern; Xml then omits the Regex attribute, and
    ''' SetRegularExpression treats two Nothing values as unchanged.
    ''' </summary>
    Private _regularExpression As Regex = Nothing
    Private _minValue As Integer
    Private _maxValue As Integer
    Private _sortOrder As Integer

    Private _isPublic As Boolean = False
    Private _possibleValues As String
    Private _isRequired As Boolean = False
    ''' <summary>
    ''' Lazy cache filled by the Values property on first read for ENUM types; it stays Nothing for
    ''' any other type.
    ''' </summary>
    Private _values As Base.Enumerators.Enumerator = Nothing
    Private _allowTagText As Boolean = False
    Private _permittedTags As String
    ''' <summary>
    ''' Set for new instances and by every Value assignment; while it is False, Save skips
    ''' Base.Utility.CheckValue, so a value loaded and never reassigned is saved without being
    ''' validated again.
    ''' </summary>
    Private _isValidationRequired As Boolean = False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ServiceProperty" /> class.
    ''' </summary>
    ''' <param name="PropertyName">The name of the property.</param>
    ''' <param name="ServiceId">The ID of the service.</param>
    ''' <param name="FriendlyName">The friendly name of the property.</param>
    ''' <param name="PropertyType">The type of the property.</param>
    ''' <param name="IsPublic">A value indicating whether the property is public.</param>
    ''' <param name="RegularExpression">A <see cref="System.Text.RegularExpressions.Regex" /> object representing the
    ''' regular expression for validation of the property.</param>
    ''' <param name="MinValue">The minimum value.</param>
    ''' <param name="MaxValue">The maximum value.</param>
    ''' <param name="SortOrder">The sort order in which the properties appear for the associated service.</param>
    ''' <param name="PropertyValue">The value of the property.</param>
    ''' <param name="IsRequired">A value indicating whether the property is required.</param>
    ''' <param name="AllowTagText">A value indicating whether tags are allowed in text.</param>
    ''' <param name="PermittedTags">The list of permitted tags.</param>
    ''' <param name="CreationDate">The creation date of the service property.</param>
    ''' <param name="LastModifiedDate">The last modified date of the service property.</param>
    Friend Sub New(ByVal PropertyName As String, _
                   ByVal ServiceId As Integer, _
                   ByVal FriendlyName As String, _
                   ByVal PropertyType As String, _
                   ByVal IsPublic As Boolean, _
                   ByVal RegularExpression As Regex, _
                   ByVal MinValue As Integer, _
                   ByVal MaxValue As Integer, _
                   ByVal SortOrder As Integer, _
                   ByVal PropertyValue As String, _
                   ByVal PossibleValues As String, _
                   ByVal IsRequired As Boolean, _
                   ByVal AllowTagText As Boolean, _
                   ByVal PermittedTags As String, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        ' PropertyValue goes straight to the base class and skips the encrypting Value setter, so
        ' for a password type the caller must pass the stored, already-encrypted form for the
        ' getter to decrypt correctly.
        MyBase.New(PropertyName, PropertyValue, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _serviceId = ServiceId
        _friendlyName = FriendlyName
        _propertyType = PropertyType
        _regularExpression = RegularExpression
        _minValue = MinValue
        _maxValue = MaxValue
        _sortOrder = SortOrder

        _isPublic = IsPublic
        _possibleValues = PossibleValues
        _isRequired = IsRequired
        _allowTagText = AllowTagText
        _permittedTags = PermittedTags

        ' IsNew comes from the base class; a new object is therefore validated on its first save
        ' even if Value was never assigned.
        If Me.IsNew Then _isValidationRequired = True

    End Sub

#End Region

#Region " Class Property Declarations "

    ''' <summary>
    ''' Gets the Service Id.
    ''' </summary>
    Public ReadOnly Property ServiceId() As Integer
        Get
            Return _serviceId
        End Get
    End Property

    ''' <summary>
    ''' Gets the friendly name.
    ''' </summary>
    Public ReadOnly Property FriendlyName(ByVal Translate As Boolean) As String
        Get
            ' With Translate True this calls the parameterless FriendlyName, which returns the
            ' translated text; with False it returns the raw stored text.
            If Translate Then Return Me.FriendlyName Else Return _friendlyName
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the friendly name.
    ''' </summary>
    Public Property FriendlyName() As String
        Get
            Return TranslationEngine.GetInstance.Translation.Translate(_friendlyName)
        End Get
        Set(ByVal Value As String)
            ' The comparison is case-sensitive and against the raw, untranslated text. If the text
            ' is unchanged or the permission check fails, the assignment is silently ignored:
            ' nothing is thrown and IsDirty stays as it was.
            If (String.Compare(Value, _friendlyName, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateService")) Then

                _friendlyName = Value
                Me.IsDirty = True

            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the type.
    ''' </summary>
    Public ReadOnly Property Type() As String
        Get
            Return _propertyType
        End Get
    End Property

    ''' <summary>
    ''' Gets the regular expression.
    ''' </summary>
    Public ReadOnly Property RegularExpression() As Regex
        Get
            Return _regularExpression
        End Get
    End Property

    ''' <summary>
    ''' Gets the minimum value.
    ''' </summary>
    Public ReadOnly Property MinimumValue() As Integer
        Get
            Return _minValue
        End Get
    End Property

    ''' <summary>
    ''' Gets the maximum value.
    ''' </summary>
    Public ReadOnly Property MaximumValue() As Integer
        Get
            Return _maxValue
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the sort order.
    ''' </summary>
    ''' <remarks>This property determines the order in which the properties appear in the UI for a given service.</remarks>
    Public Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
        Set(ByVal value As Integer)
            ' Same guard as FriendlyName: an unchanged value or a failed "UpdateService" check
            ' leaves the field and IsDirty untouched.
            If (value <> _sortOrder AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateService")) Then

                _sortOrder = value
                Me.IsDirty = True

            End If
        End Set
    End Property

    Public ReadOnly Property IsPublic() As Boolean
        Get
            Return _isPublic
        End Get
    End Property

    Public ReadOnly Property PossibleValues() As String
        Get
            Return _possibleValues
        End Get
    End Property

    Public ReadOnly Property IsRequired() As Boolean
        Get
            Return _isRequired
        End Get
    End Property

    Public ReadOnly Property Values() As Base.Enumerators.Enumerator
        Get
            ' The enumerator is built only once, and only when the type starts with "ENUM" in any
            ' letter case; for other types this returns Nothing.
            If (_values Is Nothing AndAlso _propertyType.StartsWith("ENUM", True, Nothing)) Then

                ' Contains fills _values from the shared registry when an enumerator is registered
                ' under this property's Name, so parsing happens only when none exists yet.
                If Not CoreEngine.GetInstance.Enumerators.Contains(Me.Name, _values) Then

                    ' The type is expected to have at least three '|' pieces: piece 1 names the
                    ' enumerator and piece 2 prefixes each value key.
                    Dim splitType() As String = _propertyType.Split("|".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    ' Splitting on both ',' and '=' flattens pairs; for example "Red=1,Blue=2"
                    ' becomes Red,1,Blue,2. Empty pieces are dropped and pairing is by position,
                    ' so every entry needs both a name and a non-empty value.
                    Dim splitPossibleValues() As String = _possibleValues.Split(",=".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    Dim index As Integer

                    _values = New Base.Enumerators.Enumerator(splitType(1))

                    ' Walks the flattened list in pairs. With type "ENUM|A|B", the pair Red,1
                    ' becomes a value named "Red" with key "B|A|1" and value "1".
                    For index = 0 To splitPossibleValues.Length - 1 Step 2
                        _values.Values.Add(New Base.Enumerators.EnumeratorValue(splitPossibleValues(index), String.Concat(splitType(2), "|", splitType(1), "|", splitPossibleValues(index + 1)), splitPossibleValues(index + 1)))
                    Next

                    ' Registering the new enumerator lets later reads on this or other instances
                    ' reuse it instead of parsing again.
                    CoreEngine.GetInstance.Enumerators.Add(_values)

                End If

            End If

            Return _values

        End Get
    End Property

    ''' <summary>
    ''' Gets or set the value.
    ''' </summary>
    ''' <remarks>Property values are returned decrypted. The valued will automatically be encrypted between the data and business layers.</remarks>
    Public Overrides Property Value() As String
        Get

            Dim service_property_value As String = String.Empty

            ' An empty stored value returns String.Empty without calling Decrypt.
            If (MyBase.Value.Length <> 0) Then

                ' The type check ignores case, so "Password" and "PASSWORD" are decrypted too.
                If (String.Compare(_propertyType, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then service_property_value = CoreEngine.SymmetricEncryptionLib.Decrypt(MyBase.Value) Else service_property_value = MyBase.Value

            End If

            Return service_property_value

        End Get
        Set(ByVal Value As String)

            ' Password values are masked in the log, while other values are logged as given.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Value", String.Format("Setting the value '{0}' to the service property '{1}'", If(String.Compare(_propertyType, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0, "********", Value), Name))

            ' Encrypting here keeps the base class holding ciphertext for password types; that is
            ' what GetValue and persistence see.
            If (String.Compare(_propertyType, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then MyBase.Value = CoreEngine.SymmetricEncryptionLib.Encrypt(Value) Else MyBase.Value = Value
            ' Every assignment, even one of the same text, makes the next Save run validation.
            _isValidationRequired = True

        End Set
    End Property

    ''' <summary>
    ''' Gets a value indicating whether tag text is allowed in text.
    ''' </summary>
    Public ReadOnly Property AllowTagText() As Boolean
        Get
            Return _allowTagText
        End Get
    End Property

    ''' <summary>
    ''' Gets the permitted tags.
    ''' </summary>
    Public ReadOnly Property PermittedTags() As String
        Get
            Return _permittedTags
        End Get
    End Property

    ''' <summary>
    ''' Gets the key of the service property.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key has the form "Name|ServiceId", for example "Color|12", the same shape
            ' ServicePropertyCollection.Contains builds for lookups.
            Return Name + "|" + _serviceId.ToString
        End Get
    End Property

    ''' <summary>
    ''' Gets the XML representation of the property.
    ''' </summary>
    Public ReadOnly Property Xml() As XmlDocument
        Get

            ' Builds a new document on every read: one "object" root element whose attributes
            ' describe the property, plus an optional "Values" child listing the possible values.
            Dim xmlClusters As String
            Dim xmlDoc As XmlDocument = New XmlDocument
            Dim parentDescriptor As XmlNode = xmlDoc.CreateElement("object")
            Dim xmlValues As XmlNode
            Dim descriptor As XmlNode

            Dim attribute As String
            Dim index As Integer
            Dim separator() As Char
            Dim separatorNamespace() As Char
            Dim separatorValue() As Char
            Dim descriptorCollection() As String

            With parentDescriptor

                .Attributes.Append(xmlDoc.CreateAttribute("Id")).InnerText = Name
                ' Uses the translated friendly name, not the stored text.
                .Attributes.Append(xmlDoc.CreateAttribute("FriendlyName")).InnerText = Me.FriendlyName
                .Attributes.Append(xmlDoc.CreateAttribute("IsRequired")).InnerText = Me.IsRequired.ToString
                .Attributes.Append(xmlDoc.CreateAttribute("DataType")).InnerText = Me.Type

                If (Not Me.RegularExpression Is Nothing) Then .Attributes.Append(xmlDoc.CreateAttribute("Regex")).InnerText = Me.RegularExpression.ToString
                .Attributes.Append(xmlDoc.CreateAttribute("MinVal")).InnerText = Me.MinimumValue.ToString
                .Attributes.Append(xmlDoc.CreateAttribute("MaxVal")).InnerText = Me.MaximumValue.ToString
                ' Value is read through the overridden getter, so a password type is written in
                ' decrypted form.
                .Attributes.Append(xmlDoc.CreateAttribute("Value")).InnerText = Me.Value
                .Attributes.Append(xmlDoc.CreateAttribute("PossibleValues")).InnerText = Me.PossibleValues
                .Attributes.Append(xmlDoc.CreateAttribute("ShowTagText")).InnerText = Me.AllowTagText.ToString
                .Attributes.Append(xmlDoc.CreateAttribute("PermittedTags")).InnerText = Me.PermittedTags

                ' When PossibleValues equals this marker string, no Values element is emitted.
                If (PossibleValues <> "!$%NULL%$!") Then

                    xmlValues = xmlDoc.CreateElement("Values")
                    parentDescriptor.AppendChild(xmlValues)
                    ' Splits only on ','; each entry is then split on '='. For example
                    ' "Red=1,Blue=2" gives the entries "Red=1" and "Blue=2".
                    descriptorCollection = PossibleValues.Split(","c)

                    For index = 0 To descriptorCollection.Length - 1

                        attribute = descriptorCollection(index)
                        descriptor = xmlDoc.CreateElement("Value")
                        xmlValues.AppendChild(descriptor)

                        ' Unlike the '|' splits below, this type check is case-insensitive through
                        ' ToUpper.
                        If Type.ToUpper.StartsWith("ENUM") Then

                            separator = "|".ToCharArray
                            separatorNamespace = "|".ToCharArray
                            separatorValue = "=".ToCharArray
                            ' For ENUM types the display name is a translation lookup built from
                            ' type pieces 2 and 1 and the part after '='. With type "ENUM|A|B" and
                            ' entry "Red=1", it calls Translate("B", "A", "1").
                            xmlClusters = TranslationEngine.GetInstance.Translation.Translate(Type.Split(separator)(2), Type.Split(separatorNamespace)(1), attribute.Split(separatorValue)(1))
                            descriptor.Attributes.Append(xmlDoc.CreateAttribute("Name")).InnerText = xmlClusters

                        Else

                            separatorValue = "=".ToCharArray
                            ' For other types the Name attribute is the raw text before '=', so
                            ' "Red=1" gives "Red".
                            descriptor.Attributes.Append(xmlDoc.CreateAttribute("Name")).InnerText = attribute.Split(separatorValue)(0)

                        End If

                        separatorValue = "=".ToCharArray
                        ' The Value attribute is always the text after the first '='; each entry
                        ' therefore needs an '=' or indexing element 1 throws.
                        descriptor.Attributes.Append(xmlDoc.CreateAttribute("Value")).InnerText = attribute.Split(separatorValue)(1)

                    Next

                End If

            End With

            xmlDoc.AppendChild(parentDescriptor)

            Return xmlDoc

        End Get
    End Property

    ''' <summary>
    ''' The Friend setters below make no permission check; each one sets IsDirty only when the new
    ''' value differs from the current one.
    ''' </summary>
    Friend Sub SetIsPublic(ByVal Value As Boolean)
        If _isPublic <> Value Then
            _isPublic = Value
            Me.IsDirty = True
        End If
    End Sub

    Friend Sub SetIsRequired(ByVal Value As Boolean)
        If _isRequired <> Value Then
            _isRequired = Value
            Me.IsDirty = True
        End If
    End Sub

    Friend Sub SetMaximumValue(ByVal Value As Integer)
        If _maxValue <> Value Then
            _maxValue = Value
            Me.IsDirty = True
        End If
    End Sub

    Friend Sub SetMinimumValue(ByVal Value As Integer)
        If _minValue <> Value Then
            _minValue = Value
            Me.IsDirty = True
        End If
    End Sub

    Friend Sub SetPossibleValues(ByVal Value As String)
        ' The comparison is case-sensitive, so a change of letter case alone counts as a change
        ' and marks the object dirty.
        If String.Compare(_possibleValues, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _possibleValues = Value
            Me.IsDirty = True
        End If
    End Sub

    Friend Sub SetRegularExpression(ByVal Value As Regex)
        ' Two regexes count as equal when both are Nothing or when their pattern text matches;
        ' RegexOptions are not compared, so a change of options alone does not mark the object
        ' dirty.
        If Not ((_regularExpression Is Nothing AndAlso Value Is Nothing) OrElse _
               (Not _regularExpression Is Nothing AndAlso Not Value Is Nothing AndAlso String.Compare(_regularExpression.ToString, Value.ToString, False, System.Globalization.CultureInfo.InvariantCulture) = 0)) Then
            _regularExpression = Value
            Me.IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Changing the type re-encodes the stored value so that the Value getter decrypts exactly when
    ''' the type is password. Moving from "text" to "password" encrypts the current value, and
    ''' moving from "password" to "text" decrypts it.
    ''' </summary>
    Friend Sub SetType(ByVal Value As String)
        If String.Compare(_propertyType, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then

            ' The new type is tested first; the old type is checked only when the new type is not
            ' password.
            If String.Compare(Value, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                MyBase.Value = CoreEngine.SymmetricEncryptionLib.Encrypt(MyBase.Value)
            ElseIf String.Compare(_propertyType, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                MyBase.Value = CoreEngine.SymmetricEncryptionLib.Decrypt(MyBase.Value)
            End If

            _propertyType = Value
            Me.IsDirty = True

        End If
    End Sub

    ''' <summary>
    ''' Writes the field exposed as AllowTagText.
    ''' </summary>
    Friend Sub SetEnabledTags(ByVal Value As Boolean)
        If _allowTagText <> Value Then
            _allowTagText = Value
            Me.IsDirty = True
        End If
    End Sub

    Friend Sub SetPermittedTags(ByVal Value As String)
        If String.Compare(_permittedTags, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _permittedTags = Value
            Me.IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Gets the true value of the property, otherwise the base value will be encrypted.
    ''' </summary>
    ''' <returns>The true value of the property.</returns>
    ''' <remarks>This method should not be used.</remarks>
    Friend Function GetValue() As String
        ' Returns the stored form, which is ciphertext for password types, unlike the Value
        ' property.
        Return MyBase.Value
    End Function

#End Region

#Region " Core Functionality "

    ''' <summary>
    ''' Saves the instance of the <see cref="ServiceProperty" /> object.
    ''' </summary>
    Public Overrides Function Save() As Response.Result

        Dim result As Result = Nothing
        Dim result_task As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Service Property {0}.", Me.Key))
        ' The base-class Save runs first, and its Result object is reused and overwritten on every
        ' later path, so a base failure is returned unchanged.
        result = MyBase.Save

        If result.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("UpdateService") Then
                ' With no change and no new instance nothing is persisted, but success is still
                ' reported to the caller.
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' Validation runs on the decrypted Value, together with the type, regex,
                        ' bounds and tag setting, and only when a new instance or a Value
                        ' assignment requested it.
                        If Not _isValidationRequired OrElse Base.Utility.CheckValue(Me.Type, Me.RegularExpression, Me.MinimumValue, Me.MaximumValue, Me.AllowTagText, Me.Value) Then
                            ' The timestamp is set before the engine call, so it stays updated in
                            ' memory even if the engine save fails.
                            Me.LastModifiedDateUTC = DateTime.UtcNow
                            result_task = ServicePropertyEngine.Save(Me)

                            If result_task.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Service Property {0}.", Me.Key))
                                result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Service Property {0}.", Me.Key))
                                result.SetResponse(ResponseStatus.Error, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                                ' The engine's result is attached as a child so that its detail
                                ' travels with the error response.
                                result.AppendChild(result_task)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Service Property {0} value {1} is invalid.", Me.Name, If(String.Compare(_propertyType, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0, "********", Me.Value)))
                            ' The property name is passed as a substitution argument so the error
                            ' response can identify which property failed.
                            result.SetResponse(ResponseStatus.Error, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError", String.Format("servicepropertyname={0}", Me.Name))
                        End If
                    Catch ex As Exception
                        ' The exception message goes to the log, while the stack trace goes into
                        ' AdvancedErrors on the result.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Service Property.", ex.Message))
                        result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Service Property: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Service Property {0}. A save is not required.", Me.Key))

                    'Even though nothing saved we should return a successful response
                    result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Service Property.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return result

    End Function

    Public Overrides Function Delete() As Result

        Dim result As Result = Nothing
        Dim taskResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Service Property {0}.", Me.Key))
        ' As in Save, the base result gates everything else, and any failure in it is returned as
        ' is.
        result = MyBase.Delete

        If (result.Status = ResponseStatus.Success) Then
            ' Deleting needs the same "UpdateService" permission that saving does.
            If PermissionEngine.GetInstance.CheckPermission("UpdateService") Then
                Try
                    taskResult = ServicePropertyEngine.Delete(Me)
                    If taskResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Property {0}.", Me.Key))
                        result.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
                        ' IsDeleted is set only after the engine reports success, so a failed or
                        ' throwing delete leaves the object unmarked.
                        IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Property {0}.", Me.Key))
                        result.SetResponse(ResponseStatus.Error, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Service Property.", ex.Message))
                    result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Service Property: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Service Property.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return result

    End Function

#End Region

End Class
