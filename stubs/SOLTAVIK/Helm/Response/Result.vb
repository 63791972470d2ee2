' Stand-in for Helm's response assembly (SOLTAVIK.Helm.Response): a Response that also carries the
' operation's values (one unnamed value, more under names), written to and read back from XML.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml

Namespace SOLTAVIK.Helm.Response

    ''' <summary>
    ''' A response with values. The Set* methods store the unnamed value; named values ("cache", "limits",
    ''' "CachingDocument") come with a result read back from XML. The Get* properties read the unnamed or a
    ''' named value, converted to their type, or the type's empty value when none is stored.
    ''' </summary>
    Public Class Result
        Inherits Response

        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

#Region " Values "

        Private Sub SetValue(ByVal Name As String, ByVal Value As Object)
            _values(If(Name, String.Empty)) = Value
        End Sub

        Private Function GetValue(ByVal Name As String) As Object
            Dim value As Object = Nothing
            _values.TryGetValue(If(Name, String.Empty), value)
            Return value
        End Function

        Public Sub SetString(ByVal Value As String)
            SetValue(String.Empty, Value)
        End Sub

        Public Sub SetInteger(ByVal Value As Integer)
            SetValue(String.Empty, Value)
        End Sub

        Public Sub SetLong(ByVal Value As Long)
            SetValue(String.Empty, Value)
        End Sub

        Public Sub SetBoolean(ByVal Value As Boolean)
            SetValue(String.Empty, Value)
        End Sub

        Public Sub SetDecimal(ByVal Value As Decimal)
            SetValue(String.Empty, Value)
        End Sub

        ''' <summary>Stores any object (a collection, a byte array, an XML document).</summary>
        Public Sub SetResult(ByVal Value As Object)
            SetValue(String.Empty, Value)
        End Sub

        Public ReadOnly Property GetString() As String
            Get
                Return GetString(String.Empty)
            End Get
        End Property

        Public ReadOnly Property GetString(ByVal Name As String) As String
            Get
                Dim value As Object = GetValue(Name)
                If value Is Nothing Then Return String.Empty
                If TypeOf value Is XmlDocument Then Return DirectCast(value, XmlDocument).OuterXml
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property GetInteger() As Integer
            Get
                Dim value As Object = GetValue(String.Empty)
                If value Is Nothing Then Return 0
                Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property GetLong() As Long
            Get
                Dim value As Object = GetValue(String.Empty)
                If value Is Nothing Then Return 0
                Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property GetBoolean() As Boolean
            Get
                Return GetBoolean(String.Empty)
            End Get
        End Property

        Public ReadOnly Property GetBoolean(ByVal Name As String) As Boolean
            Get
                Dim value As Object = GetValue(Name)
                If value Is Nothing Then Return False
                Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property GetDecimal() As Decimal
            Get
                Dim value As Object = GetValue(String.Empty)
                If value Is Nothing Then Return 0D
                Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property GetDouble() As Double
            Get
                Dim value As Object = GetValue(String.Empty)
                If value Is Nothing Then Return 0.0
                Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>The value as bytes: a byte array as it is, an XML document or text as UTF-8.</summary>
        Public ReadOnly Property GetBytes() As Byte()
            Get
                Dim value As Object = GetValue(String.Empty)
                If value Is Nothing Then Return Nothing
                If TypeOf value Is Byte() Then Return DirectCast(value, Byte())
                If TypeOf value Is XmlDocument Then Return ConvertXmlToByteArray(DirectCast(value, XmlDocument))
                Return Encoding.UTF8.GetBytes(GetString(String.Empty))
            End Get
        End Property

        ''' <summary>The unnamed value as an XML document (from a document, bytes or text), or Nothing.</summary>
        Public ReadOnly Property GetXml() As XmlDocument
            Get
                Return GetXml(String.Empty)
            End Get
        End Property

        ''' <summary>The value as an XML document (from a document, bytes or text), or Nothing.</summary>
        Public ReadOnly Property GetXml(ByVal Name As String) As XmlDocument
            Get
                Dim value As Object = GetValue(Name)
                If value Is Nothing Then Return Nothing
                If TypeOf value Is XmlDocument Then Return DirectCast(value, XmlDocument)
                If TypeOf value Is Byte() Then Return ConvertByteArrayToXml(DirectCast(value, Byte()))
                Dim document As New XmlDocument()
                document.LoadXml(GetString(Name))
                Return document
            End Get
        End Property

        Public ReadOnly Property GetResult() As Object
            Get
                Return GetValue(String.Empty)
            End Get
        End Property

        ''' <summary>The value as stored, or Nothing.</summary>
        Public ReadOnly Property GetResult(ByVal Name As String) As Object
            Get
                Return GetValue(Name)
            End Get
        End Property

#End Region

#Region " Conversions "

        Public Shared Function ConvertByteArrayToXml(ByVal Data As Byte()) As XmlDocument
            If Data Is Nothing Then Return Nothing
            Dim document As New XmlDocument()
            Using stream As New MemoryStream(Data)
                document.Load(stream)
            End Using
            Return document
        End Function

        Public Shared Function ConvertXmlToByteArray(ByVal Document As XmlDocument) As Byte()
            If Document Is Nothing Then Return Nothing
            Using stream As New MemoryStream()
                Document.Save(stream)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>Serializes a serializable object to bytes.</summary>
        Public Shared Function ConvertToByteArray(ByVal Value As Object) As Byte()
            If Value Is Nothing Then Return Nothing
            Using stream As New MemoryStream()
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(stream, Value)
                Return stream.ToArray()
            End Using
        End Function

#End Region

#Region " XML "

        ''' <summary>
        ''' Writes the result with its values and children as a document:
        ''' &lt;result key=".."&gt;&lt;status/&gt;&lt;status_code/&gt;&lt;translation_file/&gt;&lt;translation_category/&gt;
        ''' &lt;translation_variables/&gt;&lt;advanced_errors/&gt;&lt;value name=".." type=".."/&gt;...&lt;result/&gt;...&lt;/result&gt;.
        ''' Values that are neither numbers, flags, text, bytes nor XML (a provider's collections) are left out.
        ''' </summary>
        Public Shared Function SerializeResultToXml(ByVal ResultRef As Result) As XmlDocument
            Dim document As New XmlDocument()
            document.AppendChild(WriteResult(document, ResultRef))
            Return document
        End Function

        Private Shared Function WriteResult(ByVal Document As XmlDocument, ByVal ResultRef As Result) As XmlElement
            Dim element As XmlElement = Document.CreateElement("result")
            element.SetAttribute("key", ResultRef.Key)
            AddText(element, "status", CInt(ResultRef.Status).ToString(CultureInfo.InvariantCulture))
            AddText(element, "status_code", ResultRef.StatusCode.ToString(CultureInfo.InvariantCulture))
            AddText(element, "translation_file", ResultRef.TranslationFile)
            AddText(element, "translation_category", ResultRef.TranslationCategory)
            AddText(element, "translation_variables", ResultRef.TranslationVariables)
            AddText(element, "advanced_errors", ResultRef.AdvancedErrors)
            For Each entry As KeyValuePair(Of String, Object) In ResultRef._values
                Dim valueElement As XmlElement = WriteValue(Document, entry.Value)
                If valueElement IsNot Nothing Then
                    valueElement.SetAttribute("name", entry.Key)
                    element.AppendChild(valueElement)
                End If
            Next
            For Each child As Result In ResultRef.Children
                element.AppendChild(WriteResult(Document, child))
            Next
            Return element
        End Function

        Private Shared Sub AddText(ByVal Parent As XmlElement, ByVal Name As String, ByVal Text As String)
            Parent.AppendChild(Parent.OwnerDocument.CreateElement(Name)).InnerText = Text
        End Sub

        Private Shared Function WriteValue(ByVal Document As XmlDocument, ByVal Value As Object) As XmlElement
            Dim element As XmlElement = Document.CreateElement("value")
            If Value Is Nothing Then
                element.SetAttribute("type", "null")
            ElseIf TypeOf Value Is String OrElse TypeOf Value Is Integer OrElse TypeOf Value Is Long OrElse TypeOf Value Is Boolean OrElse TypeOf Value Is Decimal OrElse TypeOf Value Is Double Then
                element.SetAttribute("type", Value.GetType().FullName)
                element.InnerText = Convert.ToString(Value, CultureInfo.InvariantCulture)
            ElseIf TypeOf Value Is Byte() Then
                element.SetAttribute("type", "bytes")
                element.InnerText = Convert.ToBase64String(DirectCast(Value, Byte()))
            ElseIf TypeOf Value Is XmlDocument Then
                element.SetAttribute("type", "xml")
                element.InnerText = DirectCast(Value, XmlDocument).OuterXml
            Else
                Return Nothing
            End If
            Return element
        End Function

        ''' <summary>Reads a result written by SerializeResultToXml.</summary>
        Public Shared Function DeserializeResultFromXml(ByVal Node As XmlNode) As Result
            Dim result As New Result()
            Dim keyAttribute As XmlAttribute = Node.Attributes("key")
            If keyAttribute IsNot Nothing Then result.Key = keyAttribute.Value
            For Each child As XmlNode In Node.ChildNodes
                Select Case child.Name
                    Case "status"
                        result.Status = CType(Integer.Parse(child.InnerText, CultureInfo.InvariantCulture), ResponseStatus)
                    Case "status_code"
                        result.StatusCode = Integer.Parse(child.InnerText, CultureInfo.InvariantCulture)
                    Case "translation_file"
                        result.TranslationFile = child.InnerText
                    Case "translation_category"
                        result.TranslationCategory = child.InnerText
                    Case "translation_variables"
                        result.TranslationVariables = child.InnerText
                    Case "advanced_errors"
                        result.AdvancedErrors = child.InnerText
                    Case "value"
                        result.SetValue(child.Attributes("name").Value, ReadValue(child.Attributes("type").Value, child.InnerText))
                    Case "result"
                        result.AppendChild(DeserializeResultFromXml(child))
                End Select
            Next
            Return result
        End Function

        Private Shared Function ReadValue(ByVal TypeName As String, ByVal Text As String) As Object
            Select Case TypeName
                Case "null"
                    Return Nothing
                Case "bytes"
                    Return Convert.FromBase64String(Text)
                Case "xml"
                    Dim document As New XmlDocument()
                    document.LoadXml(Text)
                    Return document
                Case Else
                    Return Convert.ChangeType(Text, Type.GetType(TypeName, True), CultureInfo.InvariantCulture)
            End Select
        End Function

#End Region

    End Class

End Namespace
