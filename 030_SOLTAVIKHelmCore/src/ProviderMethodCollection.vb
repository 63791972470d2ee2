' Models the methods a provider exposes and the parameters each method takes, and keeps them in
' typed lists built on HelmObjectList. ProviderMethod adds two requirement flags to ModuleMethod,
' and ProviderMethodCollection looks methods up by numeric id. ProviderMethodParameter stores one
' parameter definition, renders it as XML, tracks edits through Friend setters that raise IsDirty
' only on a real change, and persists itself through ProviderMethodParameterEngine.
' ProviderMethodParameterCollection serves parameters by id, loading and keeping any it does not
' yet hold, and finds them by name. Saving or deleting a parameter runs the base Save or Delete
' first and only reaches the engine when that succeeds.
Option Explicit On

Imports SOLTAVIK.Helm.Diagnostics

Public Class ProviderMethod
    Inherits ModuleMethod

    Private Const ClassName As String = "ProviderMethod"

    ''' <summary>
    ''' Protected rather than private so derived method types can set the two requirement flags; the
    ''' public properties below only read them and this class offers no setter.
    ''' </summary>
    Protected p_isSubDomainListRequired As Boolean
    Protected p_isDomainAliasListRequired As Boolean


    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Friend Sub New( _
      ByVal ProviderMethodId As Integer, _
      ByVal ProviderGuid As System.Guid, _
      ByVal MethodName As String, _
      ByVal FriendlyName As String, _
      ByVal IsReadOnly As Boolean, _
      ByVal IsSubDomainsRequired As Boolean, _
      ByVal IsDomainAliasesRequired As Boolean, _
      ByVal CreationDate As Date, _
      ByVal LastModifiedDate As Date)

        MyBase.New(ProviderMethodId, ProviderGuid, MethodName, FriendlyName, IsReadOnly, CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        p_isSubDomainListRequired = IsSubDomainsRequired
        p_isDomainAliasListRequired = IsDomainAliasesRequired
    End Sub

    Public ReadOnly Property IsSubDomainListRequired() As Boolean
        Get
            Return p_isSubDomainListRequired
        End Get
    End Property

    Public ReadOnly Property IsDomainAliasListRequired() As Boolean
        Get
            Return p_isDomainAliasListRequired
        End Get
    End Property


End Class

''' <summary>
''' Typed list of ProviderMethod; the constructor is Friend, so only code in this assembly can
''' create one.
''' </summary>
Public NotInheritable Class ProviderMethodCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of ProviderMethod)

    Private Const ClassName As String = "ProviderMethodCollection"

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' Shadows the base indexer only to return the ProviderMethod type; the index is passed
    ''' straight to the base list.
    ''' </summary>
    Default Public ReadOnly Overloads Property Item(ByVal Index As Integer) As ProviderMethod
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Converts the id to its decimal text, e.g. 42 becomes "42", and hands it to the base string
    ''' lookup, which fills ProviderMethodRef on a match.
    ''' </summary>
    Overloads Function Contains(ByVal ProviderMethodId As Integer, ByRef ProviderMethodRef As ProviderMethod) As Boolean
        Return Contains(ProviderMethodId.ToString, ProviderMethodRef)
    End Function


End Class

''' <summary>
''' Describes one input of a provider method: its type, validation limits, default and allowed
''' values, with change tracking inherited from HelmDataObject.
''' </summary>
Public Class ProviderMethodParameter
    Inherits HelmDataObject

    Private Const ClassName As String = "ProviderMethodParameter"

    Private _parameterId As Integer
    Private _providerMethodId As Integer
    Private _parameterName As String
    Private _friendlyName As String
    ''' <summary>
    ''' Assigning Nothing to a Guid field gives Guid.Empty, since Guid is a value type.
    ''' </summary>
    Private _referenceGuid As System.Guid = Nothing
    Private _parameterType As String
    Private _regularExpression As System.Text.RegularExpressions.Regex = Nothing
    Private _minimumValue As Integer
    Private _maximumValue As Integer
    Private _defaultValue As String
    ''' <summary>
    ''' Comma-separated list of Name=Value items as parsed by Xml; Values hands it unparsed to
    ''' Provider.GetEnumerator.
    ''' </summary>
    Private _possibleValues As String
    Private _isRequired As Boolean
    ''' <summary>
    ''' Filled on the first read of Values and Nothing until then.
    ''' </summary>
    Private _values As SOLTAVIK.Base.Enumerators.Enumerator = Nothing
    Private _allowTagText As Boolean
    Private _permittedTags As String

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Friend Sub New( _
      ByVal ParameterId As Integer, _
      ByVal ProviderMethodId As Integer, _
      ByVal ParameterName As String, _
      ByVal FriendlyName As String, _
      ByVal ParameterType As String, _
      ByVal ReferenceGuid As System.Guid, _
      ByVal RegularExpression As System.Text.RegularExpressions.Regex, _
      ByVal MinimumValue As Integer, _
      ByVal MaximumValue As Integer, _
      ByVal DefaultValue As String, _
      ByVal PossibleValues As String, _
      ByVal IsRequired As Boolean, _
      ByVal AllowTagText As Boolean, _
      ByVal PermittedTags As String, _
      ByVal CreationDate As Date, _
      ByVal LastModifiedDate As Date)

        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _parameterId = ParameterId
        _providerMethodId = ProviderMethodId
        _parameterName = ParameterName
        _friendlyName = FriendlyName
        _parameterType = ParameterType
        _referenceGuid = ReferenceGuid
        _regularExpression = RegularExpression
        _minimumValue = MinimumValue
        _maximumValue = MaximumValue
        _defaultValue = DefaultValue
        _possibleValues = PossibleValues
        _isRequired = IsRequired
        _allowTagText = AllowTagText
        _permittedTags = PermittedTags

        ' An id of -1 marks a parameter not yet stored, so Save sends it to the engine even when
        ' no setter has made it dirty; any other id counts as existing.
        IsNew = (_parameterId = -1)
    End Sub

    ''' <summary>
    ''' Returns the automatically assigned unique identifier for this parameter.
    ''' </summary>
    ReadOnly Property ParameterId() As Integer
        Get
            Return _parameterId
        End Get
    End Property

    ReadOnly Property ProviderMethodId() As Integer
        Get
            Return _providerMethodId
        End Get
    End Property

    ReadOnly Property Name() As String
        Get
            Return _parameterName
        End Get
    End Property

    ReadOnly Property FriendlyName() As String
        Get
            ' Always returns the translated text; code in this assembly that needs the stored text
            ' calls GetFriendlyName(False).
            Return GetFriendlyName(True)
        End Get
    End Property

    ReadOnly Property Type() As String
        Get
            Return _parameterType
        End Get
    End Property

    ReadOnly Property ReferenceGuid() As System.Guid
        Get
            Return _referenceGuid
        End Get
    End Property

    ReadOnly Property RegularExpression() As System.Text.RegularExpressions.Regex
        Get
            Return _regularExpression
        End Get
    End Property

    ReadOnly Property MinimumValue() As Integer
        Get
            Return _minimumValue
        End Get
    End Property

    ReadOnly Property MaximumValue() As Integer
        Get
            Return _maximumValue
        End Get
    End Property

    ReadOnly Property DefaultValue() As String
        Get
            Return _defaultValue
        End Get
    End Property

    ''' <summary>
    ''' Friend, so outside callers only get this list parsed, through Values or inside the Xml
    ''' output.
    ''' </summary>
    Friend ReadOnly Property PossibleValues() As String
        Get
            Return _possibleValues
        End Get
    End Property

    ReadOnly Property IsRequired() As Boolean
        Get
            Return _isRequired
        End Get
    End Property

    ''' <summary>
    ''' Returns an Enumerator object containing the possible values for is parameter.
    ''' </summary>
    ''' <value>An object that stores the possible selections for this parameter or Nothing.</value>
    ReadOnly Property Values() As SOLTAVIK.Base.Enumerators.Enumerator
        Get
            ' Built once and reused afterwards: later calls to SetType or SetPossibleValues change
            ' the fields but not this cached object.
            If _values Is Nothing Then
                _values = Provider.GetEnumerator(_parameterName, _parameterType, _possibleValues)
            End If
            Return _values
        End Get
    End Property

    ReadOnly Property AllowTagText() As Boolean
        Get
            Return _allowTagText
        End Get
    End Property

    ReadOnly Property PermittedTags() As String
        Get
            Return _permittedTags
        End Get
    End Property

    ''' <summary>
    ''' Gets a literal string used to uniquely identify the instance in a collection.
    ''' </summary>
    Overrides ReadOnly Property Key() As String
        Get
            ' Combines method id and name, e.g. method 12 with parameter Port gives "12|Port", so
            ' different methods may share a parameter name without clashing; the id assigned by
            ' Save is not part of it.
            Return _providerMethodId & "|" & _parameterName
        End Get
    End Property

    ''' <summary>
    ''' Returns the provider's method parameter definition as an XML document.
    ''' </summary>
    Overridable ReadOnly Property Xml() As System.Xml.XmlDocument
        Get
            Dim tempDoc As System.Xml.XmlDocument
            Dim parameterNode As System.Xml.XmlNode
            Dim tempValueNode As System.Xml.XmlNode
            Dim valueNode As System.Xml.XmlNode
            Dim tempValue As String
            Dim valueList() As String
            Dim value As String

            ' A new document is built on every read, so changes a caller makes to it do not touch
            ' this parameter.
            tempDoc = New System.Xml.XmlDocument

            parameterNode = tempDoc.CreateElement("object")

            ' --- Add the attributes.
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("Id")).InnerText = ParameterId.ToString
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("FriendlyName")).InnerText = FriendlyName
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("IsRequired")).InnerText = IsRequired.ToString

            ' A type of "password" in any letter case is reported as "string", so consumers of the
            ' XML see no separate password type; every other type, including ENUM forms, is
            ' written as stored.
            If (String.Compare(Type, "password", True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                parameterNode.Attributes.Append(tempDoc.CreateAttribute("DataType")).InnerText = "string"
            Else
                parameterNode.Attributes.Append(tempDoc.CreateAttribute("DataType")).InnerText = Type
            End If

            ' The Regex attribute is left out entirely when no expression is set rather than
            ' written empty; Regex.ToString yields the pattern text.
            If RegularExpression IsNot Nothing Then
                parameterNode.Attributes.Append(tempDoc.CreateAttribute("Regex")).InnerText = RegularExpression.ToString
            End If

            parameterNode.Attributes.Append(tempDoc.CreateAttribute("MinVal")).InnerText = MinimumValue.ToString
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("MaxVal")).InnerText = MaximumValue.ToString
            ' The default value goes under the attribute name Value, next to the raw comma list,
            ' so readers get both the flat string and the Values children built below.
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("Value")).InnerText = DefaultValue
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("PossibleValues")).InnerText = PossibleValues
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("ShowTagText")).InnerText = AllowTagText.ToString
            parameterNode.Attributes.Append(tempDoc.CreateAttribute("PermittedTags")).InnerText = PermittedTags


            ' --- Add the possible values to the XML
            If String.Compare(PossibleValues, "!$%NULL%$!", False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then

                tempValueNode = tempDoc.CreateElement("Values")

                valueNode = Nothing

                parameterNode.AppendChild(tempValueNode)

                ' Each item must contain '=', since both branches read the part after it, or
                ' Split(...)(1) throws IndexOutOfRangeException. Item "Small=S" gives Name "Small"
                ' and Value "S"; in "a=b=c" the value is "b"; items are not trimmed, so a space
                ' after a comma stays in the name.
                valueList = PossibleValues.Split(","c)

                For Each value In valueList
                    valueNode = tempDoc.CreateElement("Value")
                    tempValueNode.AppendChild(valueNode)

                    ' For ENUM types the Type string carries pipe-separated parts: with Type
                    ' "ENUM|Sec|Res" and item "Low=1", Translate receives ("Res", "Sec", "1") and
                    ' its result becomes Name while Value stays "1". The text before '=' is
                    ' ignored in this branch, and Type needs at least three parts.
                    If Type.StartsWith("ENUM", StringComparison.InvariantCultureIgnoreCase) Then
                        tempValue = SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(Type.Split("|"c)(2), Type.Split("|"c)(1), value.Split("="c)(1))
                        valueNode.Attributes.Append(tempDoc.CreateAttribute("Name")).InnerText = tempValue
                    Else
                        valueNode.Attributes.Append(tempDoc.CreateAttribute("Name")).InnerText = value.Split("="c)(0)
                    End If

                    valueNode.Attributes.Append(tempDoc.CreateAttribute("Value")).InnerText = value.Split("="c)(1)
                Next
            End If

            ' The object element is appended only after all its children are built, making it the
            ' document's single root.
            tempDoc.AppendChild(parameterNode)
            Return tempDoc
        End Get
    End Property

    ''' <summary>
    ''' The TranslationEngine singleton is consulted on every call with Translate set; no translated
    ''' text is kept on the object.
    ''' </summary>
    Friend Function GetFriendlyName(ByVal Translate As Boolean) As String
        Dim tempFriendlyName As String = String.Empty

        If Translate Then
            tempFriendlyName = SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(_friendlyName)
        Else
            tempFriendlyName = _friendlyName
        End If

        Return tempFriendlyName
    End Function

    ''' <summary>
    ''' Each setter assigns and sets IsDirty only when the new value differs, so repeating the
    ''' current value leaves the object clean and Save may skip the engine for it.
    ''' </summary>
    Private Sub SetMethodId(ByVal Value As Integer)
        If Not _providerMethodId = Value Then
            _providerMethodId = Value
            IsDirty = True
        End If
    End Sub

    Private Sub SetParameterId(ByVal Value As Integer)
        If Not _parameterId = Value Then
            _parameterId = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetFriendlyName(ByVal Value As String)
        ' String setters compare case-sensitively with the invariant culture, so a change of
        ' letter case alone counts as an edit.
        If String.Compare(_friendlyName, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _friendlyName = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetReferenceGuid(ByVal Value As System.Guid)
        ' Guid.CompareTo returns 0 only for identical values, so any difference, including to or
        ' from Guid.Empty, marks the object dirty.
        If _referenceGuid.CompareTo(Value) <> 0 Then
            _referenceGuid = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetType(ByVal Value As String)
        If String.Compare(_parameterType, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _parameterType = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetMinimumValue(ByVal Value As Integer)
        If Not _minimumValue = Value Then
            _minimumValue = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetMaximumValue(ByVal Value As Integer)
        If Not _maximumValue = Value Then
            _maximumValue = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetDefaultValue(ByVal Value As String)
        If String.Compare(_defaultValue, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _defaultValue = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetPossibleValues(ByVal Value As String)
        If String.Compare(_possibleValues, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _possibleValues = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetIsRequired(ByVal Value As Boolean)
        If Not _isRequired = Value Then
            _isRequired = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetRegularExpression(ByVal Value As System.Text.RegularExpressions.Regex)
        ' Two Nothing values mean no change and Nothing on one side alone is a change; otherwise
        ' only pattern text is compared, so a Regex with the same pattern but other RegexOptions
        ' is neither stored nor marks the object dirty.
        If Not (_regularExpression Is Nothing AndAlso Value Is Nothing) Then
            If _regularExpression Is Nothing OrElse Value Is Nothing OrElse String.Compare(_regularExpression.ToString, Value.ToString, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                _regularExpression = Value
                IsDirty = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the AllowTagText flag, which Xml writes out as ShowTagText.
    ''' </summary>
    Friend Sub SetEnabledTags(ByVal Value As Boolean)
        If Not _allowTagText = Value Then
            _allowTagText = Value
            IsDirty = True
        End If
    End Sub

    Friend Sub SetPermittedTags(ByVal Value As String)
        If String.Compare(_permittedTags, Value, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _permittedTags = Value
            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Saves this instance to the database.
    ''' </summary>
    Friend Overridable Shadows Function Save() As SOLTAVIK.Helm.Response.Result
        Dim tempResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim saveObject As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Provider Method Parameter {0}.", Key))
        'Update Common properties
        tempResult = MyBase.Save()

        If tempResult.Status = Response.ResponseStatus.Success Then

            Try

                ' The exact-type check means a plain ProviderMethodParameter reaches the engine
                ' when new or dirty, while a derived type reaches it here only when dirty.
                saveObject = (IsDirty OrElse (IsNew AndAlso Me.GetType Is GetType(ProviderMethodParameter)))
                If saveObject Then

                    ' The timestamp is set before the engine call, so the engine receives the
                    ' updated value.
                    LastModifiedDateUTC = System.DateTime.UtcNow

                    tempResult = ProviderMethodParameterEngine.Save(Me)

                    If tempResult.Status = Response.ResponseStatus.Success Then
                        ' The engine's integer result replaces the id, which gives a parameter
                        ' created with id -1 its stored id; Key does not include this id, and
                        ' IsNew and IsDirty are not reset here.
                        _parameterId = tempResult.GetInteger
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Provider Method Parameter {0}.", Key))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Provider Method Paramater {0}.", Key))
                    End If

                End If

            Catch ex As Exception
                ' Exceptions are not rethrown: the result is turned into InternalFailure, the
                ' message is logged and the stack trace is kept in AdvancedErrors for the caller.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Provider Method Paramter.", ex.Message))
                tempResult.SetResponse(Response.ResponseStatus.InternalFailure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                tempResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Provider Method Parameter: {0}.", ex.StackTrace)
            End Try
        End If

        Return tempResult
    End Function

    ''' <summary>
    ''' Deletes this instance from the database.
    ''' </summary>
    Friend Overridable Shadows Function Delete() As SOLTAVIK.Helm.Response.Result
        Dim tempResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim deleteObject As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Provider Method Parameter {0}.", Key))
        ' --- Delete Common properties
        tempResult = MyBase.Delete()

        ' Unlike Save, deletion reaches the engine only for an exact ProviderMethodParameter and
        ' only after the base Delete succeeds; otherwise the base result is returned and IsDeleted
        ' is left as it was.
        deleteObject = (tempResult.Status = Response.ResponseStatus.Success AndAlso Me.GetType Is GetType(ProviderMethodParameter))
        If deleteObject Then

            tempResult = ProviderMethodParameterEngine.Delete(Me)

            If tempResult.Status = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Provider Method Parameter {0}.", Key))
                ' IsDeleted is set only after the engine reports success, so a failed delete
                ' leaves the flag unchanged.
                IsDeleted = True
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Provider Method Parameter {0}.", Key))
            End If

        End If

        Return tempResult
    End Function



End Class

''' <summary>
''' Typed list of parameters; Find builds its filtered copies as instances of this class too.
''' </summary>
Public NotInheritable Class ProviderMethodParameterCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of ProviderMethodParameter)

    Private Const ClassName As String = "ProviderMethodParameterCollection"

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    Overloads ReadOnly Default Property Item(ByVal Index As Integer) As ProviderMethodParameter
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Works as a read-through cache: a hit comes from the list, a miss is loaded through
    ''' ProviderMethodParameterEngine.GetParameter and added, so the next call for that id is served
    ''' from memory.
    ''' </summary>
    Overloads ReadOnly Property Entry(ByVal ParameterId As Integer) As ProviderMethodParameter
        Get
            Dim tempProviderMethodParameter As ProviderMethodParameter = Nothing
            Dim tempResult As SOLTAVIK.Helm.Response.Result = Nothing

            Try
                If Not Contains(ParameterId, tempProviderMethodParameter) Then
                    ' --- Provider Method Parameter is not in the collection. Attempt to retrieve it from the db.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Provider Method Parameter Id {0} is not in the collection. Attempting to retrieve the Provider Method Parameter from the database.", ParameterId))

                    tempResult = ProviderMethodParameterEngine.GetParameter(ParameterId, tempProviderMethodParameter)

                    ' --- If the ProviderMethodParameter is successfully loaded from the database, add it to the collection.
                    If (tempResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success) AndAlso tempProviderMethodParameter IsNot Nothing Then
                        Me.Add(tempProviderMethodParameter)
                    End If
                End If

            Catch ex As Exception
                ' Errors are logged and swallowed, so callers get a returned value instead of an
                ' exception and must check it for Nothing.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Provider Method Parameter Id {1} from the collection.", ex.Message, ParameterId))
            End Try

            ' Nothing when the id is not in the list and the load leaves the reference unset.
            Return tempProviderMethodParameter
        End Get
    End Property

    ''' <summary>
    ''' Checks if a parameter is already in the collection.
    ''' </summary>
    ''' <param name="ParameterId">The identifier of the parameter.</param>
    ''' <param name="ProviderMethodParameterRef">A reference to the provided parameter variable.</param>
    ''' <returns>Boolean</returns>
    Overloads Function Contains(ByVal ParameterId As Integer, ByRef ProviderMethodParameterRef As ProviderMethodParameter) As Boolean
        ' Linear scan in list order that returns the first item with the id; the reference is left
        ' untouched when nothing matches, so callers should pass it in as Nothing.
        Dim i As Integer
        For i = 0 To Me.Count - 1
            If Me(i).ParameterId = ParameterId Then
                ProviderMethodParameterRef = Me(i)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks if a parameter is already in the collection.
    ''' </summary>
    ''' <param name="ParameterName">The name of the parameter.</param>
    ''' <param name="ProviderMethodParametersRef">A reference to the parameter.</param>
    ''' <returns>Boolean</returns>
    Friend Function Find(ByVal ParameterName As String, ByRef ProviderMethodParametersRef As ProviderMethodParameter) As Boolean
        Dim tempCollection As SOLTAVIK.Base.HelmCollectionFilter = New SOLTAVIK.Base.HelmCollectionFilter
        Dim filteredCollection As New ProviderMethodParameterCollection
        Dim parameterFound As Boolean = False

        tempCollection.Criteria.Add(New SOLTAVIK.Base.HelmCollectionFilterCriteria("Name", SOLTAVIK.Base.FilterOperators.EqualTo, ParameterName))
        Me.Filter(tempCollection, filteredCollection)

        ' Exactly one match is required: zero or several parameters with that name both return
        ' False and leave the reference unchanged; matching uses the base Filter with EqualTo on
        ' the Name property.
        If filteredCollection.Count = 1 Then
            parameterFound = True
            ProviderMethodParametersRef = filteredCollection(0)
        End If

        Return parameterFound
    End Function

End Class
