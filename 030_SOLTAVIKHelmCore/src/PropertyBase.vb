' Holds a named string value on a HelmDataObject. The name is fixed at construction and also
' serves as the Key, while Value can be overridden. Assigning Value sets IsDirty only when the
' text actually changes.
Imports SOLTAVIK.Helm.Diagnostics

Public MustInherit Class PropertyBase
    Inherits HelmDataObject

    Private _propertyName As String
    Private _propertyValue As String

    Private Const ClassName As String = "PropertyBase"

    Protected Sub New(ByVal PropertyName As String, ByVal PropertyValue As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

        MyBase.New(CreationDate, LastModifiedDate)

        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _propertyName = PropertyName
        _propertyValue = PropertyValue

    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _propertyName
        End Get
    End Property

    Public Overridable Property Value() As String
        Get
            Return _propertyValue
        End Get
        Set(ByVal Value As String)

            ' The comparison is case-sensitive and uses the invariant culture, so changing "abc"
            ' to "ABC" marks the object dirty, while assigning the same text again does not.
            If (String.Compare(Value, _propertyValue, False, System.Globalization.CultureInfo.InvariantCulture) <> 0) Then

                _propertyValue = Value

                IsDirty = True

            End If

        End Set
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            Return _propertyName
        End Get
    End Property

End Class
