Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Wrapper class for <see cref="SOLTAVIK.Registry.Database.GetParameter(Integer, Integer, Integer)" />
''' </summary>
Public NotInheritable Class ServiceMethodParameter
    Inherits ProviderMethodParameter

    'Constants
    Private Const ClassName As String = "ServiceMethodParameter"

    'Variables and objects
    Private _serviceId As Integer

    ''' <summary>
    '''  Creates a new instance of the object using the Service Method Parameter properties specified.
    ''' </summary>
    ''' <param name="ServiceId">The service identifier.</param>
    ''' <param name="ProviderMethodId">The provider method identifier.</param>
    ''' <param name="ParameterId">The method parameter identifier.</param>
    ''' <param name="ParameterName">The method parameter name.</param>
    ''' <param name="FriendlyName">The friendly name of the method parameter.</param>
    ''' <param name="ParameterType">The type of method parameter.</param>
    ''' <param name="ReferenceGuid">A unique identity which can be used to reference the method parameter.</param>
    ''' <param name="RegularExpression">A regular expression which defines the valid values of the method parameter.</param>
    ''' <param name="MinimumValue">The integer value which defines the minimum value of the method parameter.</param>
    ''' <param name="MaximumValue">The integer value which defines the maximum value of the method parameter.</param>
    ''' <param name="DefaultValue">The default value of the method parameter.</param>
    ''' <param name="PossibleValues">A comma separated list of values which represent the available menu items for a drop down list or string representation of an enumeration (i.e. "Bold,Regular,Italic,Strikethrough").</param>
    ''' <param name="IsRequired">Determines whether the parameter is required.</param>
    ''' <param name="AllowTagText">Determines whether the given parameter allows tag text as a legal value.</param>
    ''' <param name="PermittedTags">This is a feature for future release and is currently unused.</param>
    ''' <param name="CreationDateUTC">The UTC date and time the Service Method Parameter was created.</param>
    ''' <param name="LastModifiedDateUTC">The UTC date and time the Service Method Parameter was last modified.</param>
    Friend Sub New(ByVal ServiceId As Integer, _
                     ByVal ProviderMethodId As Integer, _
                     ByVal ParameterId As Integer, _
                     ByVal ParameterName As String, _
                     ByVal FriendlyName As String, _
                     ByVal ParameterType As String, _
                     ByVal ReferenceGuid As Guid, _
                     ByVal RegularExpression As Text.RegularExpressions.Regex, _
                     ByVal MinimumValue As Integer, _
                     ByVal MaximumValue As Integer, _
                     ByVal DefaultValue As String, _
                     ByVal PossibleValues As String, _
                     ByVal IsRequired As Boolean, _
                     ByVal AllowTagText As Boolean, _
                     ByVal PermittedTags As String, _
                     ByVal CreationDateUTC As Date, _
                     ByVal LastModifiedDateUTC As Date)

        'Call the base class constructor to initialise the base properties.
        MyBase.New(ParameterId, ProviderMethodId, ParameterName, FriendlyName, ParameterType, ReferenceGuid, RegularExpression, MinimumValue, MaximumValue, DefaultValue, PossibleValues, IsRequired, AllowTagText, PermittedTags, CreationDateUTC, LastModifiedDateUTC)

        'Debugging information
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        'Initialise the object.
        _serviceId = ServiceId

    End Sub

#Region "Properties"
    ''' <summary>
    ''' Gets the service id.
    ''' </summary>
    ''' <value>The service id.</value>
    Friend ReadOnly Property ServiceId() As Integer
        Get
            Return _serviceId
        End Get
    End Property

    ''' <summary>
    ''' Gets the XML representation of the <see cref="ServiceMethodParameter" /> object.
    ''' </summary>
    ''' <remarks>
    ''' To be imported in a HelmCore.Screen object.
    ''' </remarks>
    Public Shadows ReadOnly Property Xml() As System.Xml.XmlDocument
        Get
            ' A new document is built on every read, so edits to the returned XML never affect
            ' this object.
            Dim objNode As System.Xml.XmlNode
            Dim objXmlDocument As New System.Xml.XmlDocument
            Dim objEnumerateString As String

            objNode = objXmlDocument.CreateElement("object")
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("Id")).InnerText = ParameterId.ToString
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("FriendlyName")).InnerText = FriendlyName
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("IsRequired")).InnerText = IsRequired.ToString

            objNode.Attributes.Append(objXmlDocument.CreateAttribute("DataType")).InnerText = Type

            ' The Regex attribute is left out entirely when no expression is set, while the
            ' other attributes are always written.
            If RegularExpression IsNot Nothing Then objNode.Attributes.Append(objXmlDocument.CreateAttribute("Regex")).InnerText = RegularExpression.ToString
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("MinVal")).Innertext = MinimumValue.ToString
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("MaxVal")).InnerText = MaximumValue.ToString
            ' The Value attribute carries DefaultValue as the initial value shown on the
            ' screen.
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("Value")).InnerText = DefaultValue
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("PossibleValues")).InnerText = PossibleValues
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("ShowTagText")).InnerText = AllowTagText.ToString
            objNode.Attributes.Append(objXmlDocument.CreateAttribute("PermittedTags")).InnerText = PermittedTags

            ' This sentinel, compared case-sensitively, means there are no possible values and
            ' no Values element is written. Any other string, including an empty one, is split
            ' below, and its items must each contain "=".
            If String.Compare(PossibleValues, "!$%NULL%$!", False, Globalization.CultureInfo.InvariantCulture) <> 0 Then
                Dim objPossibleValuesNode As System.Xml.XmlNode = objXmlDocument.CreateElement("Values")
                Dim objSmallNode As System.Xml.XmlNode = Nothing

                objNode.AppendChild(objPossibleValuesNode)

                ' Items are split on commas with no trimming. " Bold=1" keeps its leading
                ' space in the name, and an empty list yields one empty item that fails the
                ' "=" lookup.
                For Each objEnumerateString In PossibleValues.Split(",")
                    objSmallNode = objXmlDocument.CreateElement("Value")
                    objPossibleValuesNode.AppendChild(objSmallNode)

                    ' The prefix check ignores case, so "enum|..." and "Enum|..." are handled
                    ' the same way.
                    If Me.Type.StartsWith("ENUM", StringComparison.InvariantCultureIgnoreCase) Then
                        ' For ENUM types, Type must have at least three parts separated by
                        ' "|", or indexing throws IndexOutOfRangeException. Parts 2 and 1 go
                        ' to the translator with the text after "=", so the displayed name is
                        ' translated from the value and the text before "=" is ignored.
                        Dim strTranslated As String = TranslationEngine.GetInstance.Translation.Translate(Me.Type.Split("|")(2), Me.Type.Split("|")(1), objEnumerateString.Split("=")(1))
                        objSmallNode.Attributes.Append(objXmlDocument.CreateAttribute("Name")).InnerText = strTranslated
                    Else
                        ' For non-enum types the name is the text before "=".
                        ' "Bold=1,Italic=2" gives Name "Bold" Value "1" and Name "Italic"
                        ' Value "2".
                        objSmallNode.Attributes.Append(objXmlDocument.CreateAttribute("Name")).InnerText = objEnumerateString.Split("=")(0)
                    End If

                    ' Only the text between the first and second "=" is kept. For "a=b=c" the
                    ' Value is "b". An item with no "=" throws IndexOutOfRangeException here
                    ' or in the name lookup above.
                    objSmallNode.Attributes.Append(objXmlDocument.CreateAttribute("Value")).InnerText = objEnumerateString.Split("=")(1)
                Next
            End If

            ' The object element becomes the single root, after all of its attributes and
            ' children have been added.
            objXmlDocument.AppendChild(objNode)
            Return objXmlDocument
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Saves this instance of <see cref="SOLTAVIK.Helm.Core.ServiceMethodParameter" /> to the underlying database.
    ''' </summary>
    ''' <returns>
    ''' This method will return a <see cref="Response.Result" /> class containing a number of properties which define the state of the Save operation.
    ''' If the save operation <see cref="Response.IResponse.Status">succeeds</see> then the <see cref="Response.Result.Value">value of the result</see> will be set as the boolean true else it will be set as false.
    ''' </returns>
    Friend Overrides Function Save() As Response.Result
        Dim objResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Service Method Parameter {0}.", Me.Key))

        ' The base save must succeed before this class writes anything. On failure the base
        ' result is returned unchanged.
        objResult = MyBase.Save()
        If objResult.Status = Response.ResponseStatus.Success Then

            ' A parameter that is neither dirty nor new is not written to storage, and the
            ' base result is returned.
            If Me.IsDirty Or Me.IsNew Then
                ' The timestamp is set before the engine save so that the stored row carries
                ' it. It stays changed in memory even if the engine save fails.
                Me.LastModifiedDateUTC = Date.UtcNow
                objResult = ServiceMethodParameterEngine.GetInstance().Save(Me)
            End If
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Marks this instance of <see cref="SOLTAVIK.Helm.Core.ServiceMethodParameter" /> for deletion from the underlying database.
    ''' </summary>
    ''' <returns>
    ''' This method will return a <see cref="Response.Result" /> class containing a number of properties which define the state of the Delete operation.
    ''' If the delete operation <see cref="Response.IResponse.Status">succeeds</see> then the <see cref="Response.Result.Value">value of the result</see> will be set as the boolean true else it will be set as false.
    ''' </returns>
    Friend Overrides Function Delete() As Response.Result
        Dim objResult As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Service Method Parameter {0}.", Me.Key))

        ' The base delete must succeed before the engine is asked to remove the record.
        ' Otherwise its failing result is returned.
        objResult = MyBase.Delete()
        If objResult.Status = Response.ResponseStatus.Success Then

            objResult = ServiceMethodParameterEngine.GetInstance().Delete(Me)
            If objResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                'Mark the object as deleted so it is removed from the collection at the driver-level.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Method Parameter {0}.", Me.Key))
                Me.IsDeleted = True
            Else
                ' On failure IsDeleted stays False, so the parameter remains in the collection
                ' and the engine's failing result is returned.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Method Parameter {0}.", Me.Key))
            End If
        End If

        Return objResult
    End Function
#End Region

End Class

''' <summary>
''' Collection class for <see cref="ServiceMethodParameter" />.
''' </summary>
Public NotInheritable Class ServiceMethodParameterCollection
    Inherits HelmObjectList(Of ServiceMethodParameter)

    'Constants
    Private Const ClassName As String = "ServiceMethodParameterCollection"

    ''' <summary>
    ''' Creates a new instance of <see cref="ServiceMethodParameterCollection" />.
    ''' </summary>
    Friend Sub New()

        'Debugging information
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

#Region "Properties"
    ''' <summary>
    ''' Gets the <see cref="ServiceMethodParameter" /> object at the specified index of the <see cref="ServiceMethodParameterCollection" />.
    ''' </summary>
    ''' <param name="Index">The index.</param>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As ServiceMethodParameter
        Get
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Gets a <see cref="ServiceMethodParameter" /> object from the collection. If the record is not in cache then it will be added to the collection.
    ''' </summary>
    ''' <param name="ServiceId">The unique service id.</param>
    ''' <param name="ProviderMethodId">The unique provider method id.</param>
    ''' <param name="ParameterId">The unique parameter id.</param>
    ''' <value>The <see cref="ServiceMethodParameter" /> object.</value>
    Public ReadOnly Property Entry(ByVal ServiceId As Integer, _
                                   ByVal ProviderMethodId As Integer, _
                                   ByVal ParameterId As Integer) As ServiceMethodParameter
        Get
            Dim objServiceMethodParameter As ServiceMethodParameter = Nothing

            Try
                ' The cache is searched by ParameterId alone. ServiceId and ProviderMethodId
                ' are used only when loading from storage, so a cached entry with the same
                ' parameter id is returned whatever the other two ids are.
                If Not Contains(ParameterId, objServiceMethodParameter) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Service Method Parameter (ServiceId: {0}, ProviderMethodId: {1}, ParameterId: {2}) is not in the collection. Attempting to retrieve the Service Method Parameter from the database.", ServiceId, ProviderMethodId, ParameterId))
                    ' The loaded parameter comes back through the by-reference argument, which
                    ' stays as set by the engine call.
                    ServiceMethodParameterEngine.GetInstance.GetParameter(ServiceId, ProviderMethodId, ParameterId, objServiceMethodParameter)
                End If
            Catch ex As Exception
                ' Exceptions are logged and not rethrown, so callers must check the returned
                ' reference for Nothing rather than expect an exception.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Service Method Parameter (ServiceId: {1}, ProviderMethodId: {2}, ParameterId: {3}) from the collection.", ex.Message, ServiceId, ProviderMethodId, ParameterId))
            End Try

            Return objServiceMethodParameter
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Determines whether the <see cref="ServiceMethodParameterCollection" /> contains the specified <see cref="ServiceMethodParameter" />.
    ''' </summary>
    ''' <param name="ParameterId">The parameter id.</param>
    ''' <param name="ServiceMethodParameterRef">The service method parameter.</param>
    ''' <returns>
    ''' <c>true</c> if the <see cref="ServiceMethodParameterCollection" /> contains the specified <see cref="ServiceMethodParameter" />; otherwise, <c>false</c>.
    ''' </returns>
    Public Overloads Function Contains(ByVal ParameterId As Integer, _
                                       ByRef ServiceMethodParameterRef As ServiceMethodParameter) As Boolean
        ' Entries are keyed by provider method id and parameter name, so the id is compared
        ' item by item.
        Dim i As Integer
        For i = 0 To Me.Count - 1
            If Me(i).ParameterId = ParameterId Then
                ServiceMethodParameterRef = Me(i)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Find a particular method parameter from the parameter collection.
    ''' </summary>
    ''' <param name="ParameterName">Name of the parameter.</param>
    ''' <param name="ServiceMethodParameterRef">The reference to the method parameter which is populated when the method parameter is found.</param>
    ''' <returns>True if exactly a single service method is found otherwise false.</returns>
    Friend Overloads Function Find(ByVal ParameterName As String, _
                                   ByRef ServiceMethodParameterRef As ServiceMethodParameter) As Boolean
        Dim objFilter As New HelmCollectionFilter
        ' Matches are collected into a separate temporary collection, so this collection is
        ' not altered by the filter.
        Dim objCollection As New ServiceMethodParameterCollection
        Dim blnFound As Boolean = False

        ' Parameters are matched on their Name against ParameterName using an Equals filter.
        objFilter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Equals, ParameterName))

        Filter(objFilter, objCollection)

        ' Both zero matches and duplicate names return False and leave
        ' ServiceMethodParameterRef unchanged.
        If objCollection.Count = 1 Then
            blnFound = True
            'Return the object back to the caller.
            ServiceMethodParameterRef = objCollection(0)
        End If

        Return blnFound
    End Function
#End Region
End Class
