' Stand-in for Helm's base assembly (SOLTAVIK.Base): the base of the core's objects, with its key, its
' state flags and the tags and public property values that templates are filled from.
Imports System.Globalization
Imports System.Reflection

Namespace SOLTAVIK.Base

    ''' <summary>
    ''' An object of the core: a Key that names it in a HelmObjectList, the flags that tell a save what to do
    ''' (IsNew, IsDirty, IsDeleted), and its values by name for templates (CustomTags, GetPublicPropertyValue).
    ''' </summary>
    Public MustInherit Class HelmObjectBase
        Implements IHelmObject

        Private _isNew As Boolean
        Private _isDirty As Boolean
        Private _isDeleted As Boolean

        ''' <summary>Extra tags, made on first use of CustomTags.</summary>
        Protected p_customTags As TagTextValueCollection

        ''' <summary>Names the object in a list; empty unless the class says otherwise.</summary>
        Public Overridable ReadOnly Property Key() As String Implements IHelmObject.Key
            Get
                Return String.Empty
            End Get
        End Property

        Public Property IsNew() As Boolean
            Get
                Return _isNew
            End Get
            Set(ByVal value As Boolean)
                _isNew = value
            End Set
        End Property

        Public Property IsDirty() As Boolean
            Get
                Return _isDirty
            End Get
            Set(ByVal value As Boolean)
                _isDirty = value
            End Set
        End Property

        Public Property IsDeleted() As Boolean Implements IHelmObject.IsDeleted
            Get
                Return _isDeleted
            End Get
            Set(ByVal value As Boolean)
                _isDeleted = value
            End Set
        End Property

        ''' <summary>Tags beside the public properties; the list is made on first use.</summary>
        Public Overridable ReadOnly Property CustomTags() As TagTextValueCollection
            Get
                If p_customTags Is Nothing Then p_customTags = New TagTextValueCollection()
                Return p_customTags
            End Get
        End Property

        ''' <summary>
        ''' The value of a custom tag, or of a public property named by a path ("Role.Name"), formatted with
        ''' Format where the value can be; empty when nothing has that name.
        ''' </summary>
        Public Overridable Function GetPublicPropertyValue(ByVal Name As String, ByVal Format As String) As String
            For Each tag As TagTextValue In CustomTags
                If String.Compare(tag.Tag, Name, True, CultureInfo.InvariantCulture) = 0 Then Return tag.Value
            Next
            Dim value As Object = Me
            For Each part As String In Name.Split("."c)
                If value Is Nothing Then Return String.Empty
                Dim member As PropertyInfo = value.GetType().GetProperty(part, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If member Is Nothing OrElse member.GetIndexParameters().Length <> 0 Then Return String.Empty
                value = member.GetValue(value, Nothing)
            Next
            If value Is Nothing Then Return String.Empty
            If Not String.IsNullOrEmpty(Format) AndAlso TypeOf value Is IFormattable Then
                Return DirectCast(value, IFormattable).ToString(Format, CultureInfo.CurrentCulture)
            End If
            Return value.ToString()
        End Function


    End Class

End Namespace
