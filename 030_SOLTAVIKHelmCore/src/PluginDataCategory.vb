' Represents one named category within an account's plugin data and holds that category's items,
' which are loaded lazily from PluginDataEngine. Its Key extends the parent's account-and-plugin
' key with the category name. Item extends that key once more with an item name to look up an
' entry in the loaded items.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base

Public NotInheritable Class PluginDataCategory
    Inherits HelmObjectBase

    '   This class defines a plugin Data category object.
#Region " Properties "

    Private Const CLASS_NAME As String = "PluginDataCategory"

#End Region

    '   Public class variables.
#Region " Constructors "

    Friend Sub New( _
                ByVal AccountId As Integer, _
                ByVal PluginGuid As Guid, _
                ByVal CategoryName As String _
    )

        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
            "Creating a new object instance.")

        _accountId = AccountId
        _guid = PluginGuid
        _name = CategoryName

    End Sub

#End Region

    '   Constructors.
#Region " Public Instance Methods "

    Public ReadOnly Property Items() As PluginDataItems
        Get

            ' The first read loads the items for this account, plugin and category name, and later
            ' reads call Clean on the cached collection instead.
            If _items Is Nothing Then

                _items = New PluginDataItems()
                PluginDataEngine.GetItems(_accountId, _guid, _name, _items)

            Else

                _items.Clean()

            End If

            Return _items

        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get

            ' For account 42 and category "Display", this yields "42|", the upper-case Guid, then
            ' "|Display".
            Return String.Concat(_accountId, "|", _guid.ToString().ToUpper(), "|", _name)

        End Get
    End Property

#End Region

    '   Public instance methods.
#Region " Private Instance Variables "

    Private _accountId As Integer
    Private _guid As New Guid
    Private _name As String
    Private _items As PluginDataItems = Nothing

#End Region

    '   Private instance variables.
#Region " Public Instance Methods "

    Public Function Item(ByVal Name As String) As PluginDataItem
        ' Going through Items means the first lookup loads the category's items before searching
        ' them by the extended key.
        Return Items.Entry(String.Concat(Key, "|", Name))
    End Function

#End Region

End Class
