' Represents a provider method parameter tied to one server extension, adding the extension GUID,
' version and server id to the base ProviderMethodParameter. Xml renders the parameter and its
' possible values as an XmlDocument and translates the names of enum values. Save and Delete run
' the base operation first and call ServerExtensionMethodParameterEngine only afterwards, so the
' engine step is skipped whenever the base step fails.
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.Xml

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics.Log
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security.Audit
Imports Logging = SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Language

Public NotInheritable Class ServerExtensionMethodParameter
    Inherits ProviderMethodParameter

#Region "Class Level Variables"
    Private Const ClassName As String = "ServerExtensionMethodParameter"
    Private _extensionGuid As Guid = Nothing
    Private _extensionVersion As String
    Private _serverId As Integer
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Passes every shared field to the base constructor and keeps only the extension GUID, version
    ''' and server id locally. These three have no setters, so they stay fixed for the life of the
    ''' object.
    ''' </summary>
    Friend Sub New(ByVal ParameterId As Integer, ByVal ProviderMethodId As Integer, ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Integer, ByVal ParameterName As String, ByVal ParameterFriendlyName As String, ByVal ParameterType As String, ByVal ReferenceGuid As Guid, ByVal RegularExpression As Regex, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal DefaultValue As String, ByVal PossibleValues As String, ByVal IsRequired As Boolean, ByVal AllowTagText As Boolean, ByVal PermittedTags As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(ParameterId, ProviderMethodId, ParameterName, ParameterFriendlyName, ParameterType, ReferenceGuid, RegularExpression, MinimumValue, MaximumValue, DefaultValue, PossibleValues, IsRequired, AllowTagText, PermittedTags, CreationDate, LastModifiedDate)
        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _extensionGuid = ExtensionGuid
        _extensionVersion = ExtensionVersion
        _serverId = ServerId
    End Sub
#End Region

#Region "Public Properties"
    Public ReadOnly Property ExtensionGuid() As Guid
        Get
            Return _extensionGuid
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return _extensionVersion
        End Get
    End Property

    Public ReadOnly Property ServerId() As Integer
        Get
            Return _serverId
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Xml, so the result depends on the declared type of the variable: a
    ''' reference typed as ProviderMethodParameter gets the base version. Builds one object element
    ''' whose attributes mirror the properties, and the Regex attribute is added only when a regular
    ''' expression is set.
    ''' </summary>
    Public Shadows ReadOnly Property Xml() As XmlDocument
        Get
            Dim doc As XmlDocument = New XmlDocument
            Dim element, valuesElement, valueElement As XmlNode
            Dim translatedValue, possibleValue As String

            ' Object
            element = doc.CreateElement("object")
            ' Attributes
            element.Attributes.Append(doc.CreateAttribute("Id")).InnerText = ParameterId.ToString
            element.Attributes.Append(doc.CreateAttribute("FriendlyName")).InnerText = FriendlyName
            element.Attributes.Append(doc.CreateAttribute("IsRequired")).InnerText = IsRequired.ToString
            element.Attributes.Append(doc.CreateAttribute("DataType")).InnerText = Type
            If Not RegularExpression Is Nothing Then element.Attributes.Append(doc.CreateAttribute("Regex")).InnerText = RegularExpression.ToString
            element.Attributes.Append(doc.CreateAttribute("MinVal")).InnerText = MinimumValue.ToString
            element.Attributes.Append(doc.CreateAttribute("MaxVal")).InnerText = MaximumValue.ToString
            element.Attributes.Append(doc.CreateAttribute("Value")).InnerText = DefaultValue
            element.Attributes.Append(doc.CreateAttribute("PossibleValues")).InnerText = PossibleValues
            element.Attributes.Append(doc.CreateAttribute("ShowTagText")).InnerText = AllowTagText.ToString
            element.Attributes.Append(doc.CreateAttribute("PermittedTags")).InnerText = PermittedTags
            ' Children, if any.
            If String.Compare(PossibleValues, "!$%NULL%$!", False, Globalization.CultureInfo.InvariantCulture) <> 0 Then
                valuesElement = doc.CreateElement("Values")
                valueElement = Nothing
                ' Append to parent.
                element.AppendChild(valuesElement)
                For Each possibleValue In PossibleValues.Split(","c)
                    valueElement = doc.CreateElement("Value")
                    ' Append to parent.
                    valuesElement.AppendChild(valueElement)

                    ' For ENUM types the Name comes from translating the text after the equals
                    ' sign, using the second and third pipe-separated parts of Type. With Type
                    ' "ENUM|A|B" and the entry "Low=1", the call is Translate("B", "A", "1"). Type
                    ' must have at least three parts, or the index throws.
                    If Type.StartsWith("ENUM", StringComparison.InvariantCultureIgnoreCase) Then
                        translatedValue = TranslationEngine.GetInstance().Translation.Translate(Type.Split("|"c)(2), Type.Split("|"c)(1), possibleValue.Split("="c)(1))
                        valueElement.Attributes.Append(doc.CreateAttribute("Name")).InnerText = translatedValue
                    Else
                        ' The value is the first item in the split, where = is used as the divider.
                        valueElement.Attributes.Append(doc.CreateAttribute("Name")).InnerText = possibleValue.Split("="c)(0)
                    End If

                    ' Value always takes the text between the first and second equals signs; for
                    ' "a=b=c" it is "b" and the rest is dropped.
                    valueElement.Attributes.Append(doc.CreateAttribute("Value")).InnerText = possibleValue.Split("="c)(1)
                Next
            End If

            ' Append to parent.
            doc.AppendChild(element)

            Return doc
        End Get
    End Property
#End Region

#Region "Friend Methods"
    ''' <summary>
    ''' Shadows the base Save. The base Save runs first, and only when it succeeds and the object
    ''' still reports IsNew is the extension-specific record written through the engine. A base
    ''' failure is returned as it is.
    ''' </summary>
    Friend Shadows Function Save() As Result
        Dim methodResult As Result = Nothing

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Server Extension Paramter {0}.", MyBase.Key))

        methodResult = MyBase.Save

        If methodResult.Status = ResponseStatus.Success Then
            If IsNew Then
                Try
                    ' Update last modified date.
                    LastModifiedDateUTC = DateTime.UtcNow

                    ' The engine's Result replaces the base one, so the caller sees the outcome of
                    ' the last step taken.
                    methodResult = ServerExtensionMethodParameterEngine.Save(Me)

                    If methodResult.Status = ResponseStatus.Success Then
                        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Server Extension Method Parameter {0}.", MyBase.Key))
                    Else
                        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Server Extension Method Parameter {0}.", MyBase.Key))
                    End If
                Catch ex As Exception
                    [Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Server Extension Method Parameter.", ex.Message))
                    ' Set the response.
                    methodResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    methodResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Server Extension Method Parameter: {0}.", ex.StackTrace)
                End Try
            End If
        End If

        Return methodResult
    End Function

    ''' <summary>
    ''' Deletes through the base first, and the engine delete runs only when that succeeds.
    ''' IsDeleted is set only when both steps succeed; otherwise the Result of the failing step is
    ''' returned.
    ''' </summary>
    Friend Overrides Function Delete() As Result
        Dim methodResult As Result = Nothing

        [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Server Extension Method Parameter {0}.", MyBase.Key))

        methodResult = MyBase.Delete

        If methodResult.Status = ResponseStatus.Success Then
            methodResult = ServerExtensionMethodParameterEngine.Delete(Me)

            If methodResult.Status = ResponseStatus.Success Then
                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Server Extension Method Parameter {0}.", MyBase.Key))
                IsDeleted = True
            Else
                [Debug]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Server Extension Method Parameter {0}.", MyBase.Key))
            End If
        End If

        Return methodResult
    End Function
#End Region
End Class
