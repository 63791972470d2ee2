Imports SOLTAVIK.Base
Imports SOLTAVIK.Language
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports System.Xml

''' <summary>
''' A report parameter whose Xml form tells the user interface how to label, type and validate its
''' input.
''' </summary>
Public NotInheritable Class ReportProperty
   Inherits PropertyBase

#Region "Private Class Members"

   ' The name of the report property.
   Private _propertyName As String

   ' The friendly name of the report property.
   Private _friendlyName As String

   ' Type type of this report property.
   Private _type As String

   ' A flag that indicated whether this report property is required or not.
   Private _isRequired As Boolean

   ' The regular expression that the value of this report property needs to adhere to.
   Private _regularExpression As String

   ' The name of this class used in logging.
   Private Const CLASS_NAME As String = "ReportProperty"
#End Region

#Region "Class Constructor"

   Public Sub New(ByVal PropertyName As String, ByVal FriendlyName As String, ByVal Type As String, ByVal PropertyValue As String, ByVal RegularExpression As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
      ' Name and Value are kept by PropertyBase; Xml reads them back through Me.Name and Me.Value.
      MyBase.New(PropertyName, PropertyValue, CreationDate, LastModifiedDate)
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
            "Creating a new object instance.")

      _propertyName = PropertyName
      _friendlyName = FriendlyName
      _type = Type
      _regularExpression = RegularExpression

   End Sub

#End Region

#Region "Class Properies"

   ''' <summary>
   ''' The property name.
   ''' </summary>
   ''' <value>A String containing the current property name.</value>
   ''' <remarks></remarks>
   Public ReadOnly Property FriendlyName() As String
      Get
         Return _friendlyName
      End Get
   End Property

   ''' <summary>
   ''' The property type.
   ''' </summary>
   ''' <value>A Type value indicating the type of this property.</value>
   ''' <remarks></remarks>
   Public ReadOnly Property Type() As String
      Get
         Return _type
      End Get
   End Property

   ''' <summary>
   ''' The IsRequired flag.
   ''' </summary>
   ''' <value>A flag that indicated whether or not this report is required as
   ''' to how the Report behaves.</value>
   Public ReadOnly Property IsRequired() As Boolean
      Get
         Return _isRequired
      End Get
   End Property

   ''' <summary>
   ''' The regular expression that needs to be used to validate the
   ''' value of this report property.
   ''' </summary>
   ''' <value>The regular expression that needs to be used to validate the
   ''' value of this report property.</value>
   ''' <remarks></remarks>
   Public ReadOnly Property RegularExpression() As String
      Get
         Return _regularExpression
      End Get
   End Property

   ''' <summary>
   ''' An XML document describing this ReportProperty object.
   ''' </summary>
   ''' <value>An XmlDocument containing the XML description of this 
   ''' ReportProperty object.</value>
   ''' <remarks></remarks>
   Public ReadOnly Property Xml() As XmlDocument
      Get
         ' A new document is built on every read, so changing the returned document does not
         ' change this property.
         Dim Doc As XmlDocument = New XmlDocument
         Dim Obj As XmlNode

         Obj = Doc.CreateElement("object")
         Obj.Attributes.Append(Doc.CreateAttribute("Id")).InnerText = Me.Name
         ' FriendlyName is used as the translation key, so the label shown follows the current
         ' translation.
         Obj.Attributes.Append(Doc.CreateAttribute("FriendlyName")).InnerText = _
               TranslationEngine.GetInstance.Translation.Translate(Me.FriendlyName)
         ' Boolean.ToString writes "True" or "False".
         Obj.Attributes.Append(Doc.CreateAttribute("IsRequired")).InnerText = Me.IsRequired.ToString()
         Obj.Attributes.Append(Doc.CreateAttribute("DataType")).InnerText = Me.Type
         ' The Regex attribute is left out only when RegularExpression is Nothing; an empty string
         ' still writes an empty attribute.
         If Not Me.RegularExpression Is Nothing Then
            Obj.Attributes.Append(Doc.CreateAttribute("Regex")).InnerText = Me.RegularExpression.ToString()
         End If
         Obj.Attributes.Append(Doc.CreateAttribute("Value")).InnerText = Me.Value
         Doc.AppendChild(Obj)
         Return Doc
      End Get
   End Property

#End Region

End Class
