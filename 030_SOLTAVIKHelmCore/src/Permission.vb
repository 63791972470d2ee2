Imports SOLTAVIK.Helm.Diagnostics

''' <remarks>
''' This class represents a permission.
''' </remarks>
Public NotInheritable Class Permission
    Inherits HelmDataObject

    ' The name of this class, for logging purposes.
    Private Const ClassName As String = "Permission"

    ''' <summary>
    ''' Every field except _category is set once in the constructor; the category is filled in
    ''' later, on demand.
    ''' </summary>
    Private _permissionId As Integer
    Private _name As String
    Private _friendlyName As String
    Private _description As String
    Private _categoryId As Integer
    Private _category As PermissionCategory = Nothing

    ''' <summary>
    ''' The constructor for this class.
    ''' </summary>
    Friend Sub New(ByVal PermissionId As Integer, ByVal Name As String, _
            ByVal FriendlyName As String, ByVal Description As String, _
            ByVal CategoryId As Integer, ByVal CreationDate As DateTime, _
            ByVal LastModifiedDate As DateTime)
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", _
            "Creating a new object instance.")

        _permissionId = PermissionId
        _name = Name
        _friendlyName = FriendlyName
        _description = Description
        _categoryId = CategoryId
    End Sub

    ''' <summary>
    ''' This property gets the permission's id.
    ''' </summary>
    Public ReadOnly Property PermissionId() As Integer
        Get
            Return _permissionId
        End Get
    End Property

    ''' <summary>
    ''' This property gets the permission's name.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' This property gets the permission's friendly name.
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            ' The stored value is passed through the translation engine on every read rather
            ' than stored translated, so each call reflects the engine's state at that time.
            Return SOLTAVIK.Base.TranslationEngine.GetInstance.Translation.Translate(_friendlyName)
        End Get
    End Property

    ''' <summary>
    ''' This property gets the permission's description.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            ' This follows the same per-read translation rule as FriendlyName.
            Return SOLTAVIK.Base.TranslationEngine.GetInstance.Translation.Translate(_description)
        End Get
    End Property

    ''' <summary>
    ''' This property gets the permission's category id.
    ''' </summary>
    Public ReadOnly Property CategoryId() As Integer
        Get
            Return _categoryId
        End Get
    End Property

    ''' <summary>
    ''' This property gets the permission category.
    ''' </summary>
    Public ReadOnly Property Category() As PermissionCategory
        Get
            ' The category is loaded on first access only. If the lookup leaves it Nothing,
            ' every later access tries the lookup again.
            If (_category Is Nothing) Then
                PermissionEngine.GetInstance.GetCategory(_categoryId, _category)
            End If
            Return _category
        End Get
    End Property

    ''' <summary>
    ''' This property gets the unique key for this object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the id as text; for example, id 42 gives "42".
            Return _permissionId.ToString()
        End Get
    End Property
End Class
