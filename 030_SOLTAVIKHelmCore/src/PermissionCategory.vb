' Models one permission category as a read-only object with an integer id, a name and a
' description. The name and description are stored exactly as given and passed through the shared
' translation engine every time they are read. The creation and last-modified dates are handed to
' the HelmDataObject base.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics

Public NotInheritable Class PermissionCategory
  Inherits HelmDataObject

#Region " Class Member Declarations "
  Private Const ClassName As String = "PermissionCategory"

  Private _categoryId As Integer
  Private _name, _description As String
#End Region

#Region " Constructors "
  ''' <summary>
  ''' Declared Friend, so only code inside this assembly can create categories. The base constructor
  ''' receives the two dates before any field here is set, and the strings are kept untranslated.
  ''' </summary>
  Friend Sub New(ByVal CategoryId As Integer, _
                 ByVal Name As String, _
                 ByVal Description As String, _
                 ByVal CreationDate As Date, _
                 ByVal LastModifiedDate As Date)

    MyBase.new(CreationDate, LastModifiedDate)

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
              "Creating a new object instance.")

    _categoryId = CategoryId
    _name = Name
    _description = Description

  End Sub
#End Region

#Region " IHelmBusinessObject implementation "
  Public ReadOnly Property CategoryId() As Integer
    Get
      Return _categoryId
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return TranslationEngine.GetInstance.Translation.Translate(_name)
    End Get
  End Property

  Public ReadOnly Property Description() As String
    Get
      Return TranslationEngine.GetInstance.Translation.Translate(_description)
    End Get
  End Property
#End Region

#Region " IHelmDataObject implementation "
  ''' <summary>
  ''' The key is the id written as decimal text, so category 7 gives "7". Two categories therefore
  ''' share a key exactly when their ids are equal.
  ''' </summary>
  Public Overrides ReadOnly Property Key() As String
    Get
      Return _categoryId.ToString
    End Get
  End Property
#End Region

End Class
