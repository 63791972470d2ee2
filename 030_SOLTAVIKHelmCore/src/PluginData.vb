' Represents one account's stored data for one plugin as a three-level tree of categories, items
' and properties, each level loaded lazily through PluginDataEngine. Each level is found by a
' pipe-joined key that extends the parent's Key with the child's name, so the category key built
' here matches PluginDataCategory.Key. SetProperty checks permission first, then walks the tree,
' creating any missing category or item in memory, and saves only the property. The read methods
' walk the same path but never create or save anything, returning empty collections, Nothing or an
' unsaved default property instead.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Base

Public NotInheritable Class PluginData
    Inherits HelmObjectBase

    '   This class defines an plugin data object.

#Region " Properties "

    Private Const CLASS_NAME As String = "PluginData"

#End Region

    '   Public class variables.
#Region " Constructors "

    ''' <summary>
    ''' Only the account id and plugin Guid are stored here; no categories are read until Categories
    ''' is first used.
    ''' </summary>
    Friend Sub New( _
                ByVal AccountId As Integer, _
                ByVal PluginGuid As Guid _
    )

        MyBase.New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
            "Creating a new object instance.")

        _accountId = AccountId
        _guid = PluginGuid

    End Sub

#End Region

    '   Constructors.
#Region " Public Instance Methods "

    Public ReadOnly Property Categories() As PluginDataCategories
        Get
            ' The first read fills the cached collection from PluginDataEngine, and later reads
            ' call Clean on that same instance instead of loading it again.
            If _categories Is Nothing Then

                _categories = New PluginDataCategories()
                PluginDataEngine.GetCategories(_accountId, _guid, _categories)

            Else
                _categories.Clean()
            End If

            Return _categories
        End Get
    End Property

#End Region

    '   Public instance methods.
#Region " Public Instance Properties "

    Public Overrides ReadOnly Property Key() As String
        Get
            ' For account 42 this gives "42|" followed by the Guid's hyphenated text in upper
            ' case; Guid.ToString yields lower-case hex, so the upper-casing fixes the form of
            ' every key derived from this one.
            Return String.Concat(_accountId, "|", _guid.ToString().ToUpper())
        End Get
    End Property

#End Region

    '   Public instance properties.
#Region " Private Instance Variables "

    Private _accountId As Integer
    Private _guid As New Guid
    Private _categories As PluginDataCategories = Nothing

#End Region

    '   Private instance variables.
#Region " Public Instance Methods "

    ''' <summary>
    ''' The returned Result comes from the property's Save when it runs, or is an error Result when
    ''' permission is denied or any step throws.
    ''' </summary>
    Public Function SetProperty( _
                ByVal CategoryName As String, _
                ByVal ItemName As String, _
                ByVal PropertyName As String, _
                ByVal PropertyValue As String _
    ) As Result

        Dim dataCategory As PluginDataCategory = Nothing
        Dim dataItem As PluginDataItem = Nothing
        Dim dataProperty As PluginDataProperty = Nothing

        Dim setResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", _
            String.Format("Attempting to set a Plugin Data Property for Plugin Data {0}.", _
                    Key))

        ' The permission is checked for the current login, and nothing is created, changed or
        ' saved when it is refused.
        If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then

            Try

                ' Attempt to retrieve the Plugin Data Category.
                If Not Categories.Contains(String.Concat(Key, "|", CategoryName), dataCategory) Then

                    ' Reading Categories in the test above is what fills _categories, so the field
                    ' is set before Add runs here; this new category lives only in the cache,
                    ' since just the property is saved below.
                    dataCategory = New PluginDataCategory(_accountId, _guid, CategoryName)
                    _categories.Add(dataCategory)

                End If

                ' Attempt to retrieve the Plugin Data Item.
                If Not dataCategory.Items.Contains(String.Concat(dataCategory.Key, "|", ItemName), dataItem) Then

                    ' The Items property used in the test above has already loaded the category's
                    ' items, so this Add goes into the loaded collection.
                    dataItem = New PluginDataItem(_accountId, _guid, CategoryName, ItemName)
                    dataCategory.Items.Add(dataItem)

                End If

                ' Attempt to retrieve the Plugin Data Property.
                If dataItem.Properties.Contains(String.Concat(dataItem.Key, "|", PropertyName), dataProperty) Then

                    ' Property already exists, simply update the value.
                    dataProperty.PropertyValue = PropertyValue

                Else

                    ' Property does not exist, create one.
                    dataProperty = New PluginDataProperty(_accountId, _guid, _
                        CategoryName, ItemName, PropertyName, PropertyValue, _
                        DateTime.UtcNow, DateTime.UtcNow)
                    ' A property built here gets the same UTC moment for both timestamps, while an
                    ' existing property keeps its object and has only its value replaced.
                    dataProperty.IsNew = True
                    dataItem.Properties.Add(dataProperty)

                End If

                ' Save runs on both paths, new or updated, and any exception from it or from the
                ' lookups above falls into the Catch below.
                setResult = dataProperty.Save()

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", _
                    String.Format("The exception {0} occurred while attempting to set a " & _
                            "Plugin Data Property for Plugin Data {1}.", _
                        ex.Message, Key))

                setResult = New Result()
                setResult.SetResponse(ResponseStatus.ResponseError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace goes into AdvancedErrors, while the log line above records only
                ' the exception message.
                setResult.AdvancedErrors = String.Format("The following exception occurred while " & _
                    "attempting to set a Plugin Data Property for Plugin Data " & _
                    "{0}: {1}.", Key, ex.StackTrace)

            End Try

        Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", _
                String.Format("The Account Id: {0} has insufficient permissions to set a " & _
                        "Plugin Data Property.", SystemSetting.CurrentLogin.AccountId))

            ' A refused call gets a SecurityError response, and the cached tree is left exactly as
            ' it was.
            setResult = New Result()
            setResult.SetResponse(ResponseStatus.ResponseError, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

        End If

        Return setResult

    End Function

    ''' <summary>
    ''' Missing levels are not created, so the in-memory tree stays unchanged; if any level is
    ''' absent, the caller gets a new property holding DefaultValue, marked IsNew, attached to no
    ''' collection and not saved, so the result is never Nothing.
    ''' </summary>
    Public Function GetProperty( _
                ByVal CategoryName As String, _
                ByVal ItemName As String, _
                ByVal PropertyName As String, _
                ByVal DefaultValue As String _
    ) As PluginDataProperty

        Dim dataCategory As PluginDataCategory = Nothing
        Dim dataItem As PluginDataItem = Nothing
        Dim dataProperty As PluginDataProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperty", _
            String.Format("Attempting to retrieve the Plugin Data Property " & _
                    "(Category Name: {0}, Item Name: {1}, Property Name: {2}, Default Value: {3}) " & _
                    "for Plugin Data {4}.", CategoryName, ItemName, PropertyName, DefaultValue, Key))

        ' Category reads through Categories, so the first lookup on this object triggers the load
        ' from PluginDataEngine.
        dataCategory = Category(CategoryName)

        If Not dataCategory Is Nothing Then

            dataItem = dataCategory.Item(ItemName)

            If Not dataItem Is Nothing Then

                dataProperty = dataItem.Property(PropertyName)

            End If

        End If

        If dataProperty Is Nothing Then

            dataProperty = New PluginDataProperty(_accountId, _guid, _
                CategoryName, ItemName, PropertyName, DefaultValue, DateTime.UtcNow, DateTime.UtcNow)
            dataProperty.IsNew = True

        End If

        Return dataProperty

    End Function

    Public Function GetProperty( _
                ByVal CategoryName As String, _
                ByVal ItemName As String, _
                ByVal PropertyName As String _
     ) As PluginDataProperty
        ' With no default given, a missing property comes back with String.Empty as its value.
        Return GetProperty(CategoryName, ItemName, PropertyName, String.Empty)
    End Function

    Public Function GetProperties( _
                ByVal CategoryName As String, _
                ByVal ItemName As String _
    ) As PluginDataProperties

        Dim dataCategory As PluginDataCategory = Nothing
        Dim dataItem As PluginDataItem = Nothing
        Dim dataProperties As New PluginDataProperties()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetProperties", _
            String.Format("Attempting to retrieve the Plugin Data Properties " & _
                    "(Category Name: {0}, Item Name: {1}) for Plugin Data {2}.", _
                    CategoryName, ItemName, Key))

        dataCategory = Category(CategoryName)

        If Not dataCategory Is Nothing Then

            dataItem = dataCategory.Item(ItemName)

            If Not dataItem Is Nothing Then

                ' When found, this is the item's own cached collection rather than a copy;
                ' otherwise the empty collection made above is returned, so a missing item looks
                ' the same as one with no properties.
                dataProperties = dataItem.Properties

            End If

        End If

        Return dataProperties

    End Function

    Public Function GetItems( _
                ByVal CategoryName As String _
    ) As PluginDataItems

        Dim dataCategory As PluginDataCategory = Nothing
        Dim dataItems As New PluginDataItems()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItems", _
            String.Format("Attempting to retrieve the Plugin Data Items " & _
                    "(Category Name: {0}) for Plugin Data {1}.", CategoryName, Key))

        dataCategory = Category(CategoryName)

        If Not dataCategory Is Nothing Then

            ' As in GetProperties, a found category hands back its cached Items collection, and a
            ' missing one yields the fresh empty collection.
            dataItems = dataCategory.Items

        End If

        Return dataItems

    End Function

    Public Function GetItem( _
                ByVal CategoryName As String, _
                ByVal ItemName As String _
    ) As PluginDataItem

        Dim dataCategory As PluginDataCategory = Nothing
        Dim dataItem As PluginDataItem = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetItem", _
            String.Format("Attempting to retrieve the Plugin Data Item " & _
                    "(Category Name: {0}, Item Name: {1}) for Plugin Data {2}.", _
                    CategoryName, ItemName, Key))

        dataCategory = Category(CategoryName)

        If Not dataCategory Is Nothing Then

            dataItem = dataCategory.Item(ItemName)

        End If

        ' Unlike GetProperty, a missing category or item gives Nothing here, not a default object.
        Return dataItem

    End Function

    Public Function Category(ByVal Name As String) As PluginDataCategory
        ' For account 42 and name "Display", the key is "42|", then the upper-case Guid, then
        ' "|Display", which is the same string PluginDataCategory.Key builds.
        Return Categories.Entry(String.Concat(Key, "|", Name))
    End Function

#End Region

End Class
