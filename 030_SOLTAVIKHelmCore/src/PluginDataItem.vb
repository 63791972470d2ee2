Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System

''' -----------------------------------------------------------------------------
''' Class	: PluginDataItem
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains an instance of a plugin data item.
''' </summary>
''' <remarks>
''' This cannot be creatable from clients as the Core Framework is responsible 
''' for managing the Plugin objects.
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PluginDataItem
    Inherits HelmObjectBase

    ''' <summary>
    ''' Passed as the class name in every log entry this class writes.
    ''' </summary>
    Private Const CLASS_NAME As String = "PluginDataItem"

    Private _accountId As Integer
    Private _guid As Guid = Guid.Empty
    Private _categoryName As String
    Private _itemName As String
    Private _properties As PluginDataProperties = Nothing

    ''' <summary>
    ''' The default constructor.
    ''' </summary>
    Friend Sub New(ByVal AccountId As Integer, ByVal PluginGuid As Guid, ByVal CategoryName As String, ByVal ItemName As String)
        MyBase.New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _accountId = AccountId
        _guid = PluginGuid
        _categoryName = CategoryName
        _itemName = ItemName
    End Sub

    ''' <summary>
    ''' The name of the item.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _itemName
        End Get
    End Property

    ''' <summary>
    ''' The properties for the item.
    ''' </summary>
    Public ReadOnly Property Properties() As PluginDataProperties
        Get
            ' The property set is loaded from the data engine only on the first read. Later
            ' reads keep the same list instance and call Clean on it instead of going back to
            ' the engine.
            If _properties Is Nothing Then
                _properties = New PluginDataProperties()
                PluginDataEngine.GetProperties(_accountId, _guid, _categoryName, _itemName, _properties)
            Else
                _properties.Clean()
            End If
            Return _properties
        End Get
    End Property


    ''' <summary>
    ''' Returns the unique key for this object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key joins the account, the uppercased plugin GUID, the category and the item
            ' with "|", for example 42|<GUID in upper case>|Mail|Box1. PluginDataProperty.Key
            ' extends this same format with the property name, so the two must be changed
            ' together.
            Return _accountId.ToString() & "|" & _guid.ToString().ToUpper() & "|" & _categoryName & "|" & _itemName
        End Get
    End Property

    ''' <summary>
    ''' Returns a property for the specified key.
    ''' </summary>
    ''' <param name="Name">The key to return.</param>
    Public Function [Property](ByVal Name As String) As PluginDataProperty
        ' The lookup key is this item's Key plus "|" and the property name, which matches the
        ' Key built by PluginDataProperty.
        Return Properties.Entry(Key & "|" & Name)
    End Function

    ''' <summary>
    ''' Returns the property value for the specified key.
    ''' </summary>
    ''' <param name="Name">The name of the key to return.</param>
    Public Function GetPropertyValue(ByVal Name As String) As String
        ' An absent property and a property stored with an empty value both return
        ' String.Empty, so callers cannot tell them apart.
        GetPropertyValue = String.Empty
        Dim [Property] As PluginDataProperty
        [Property] = Properties.Entry(Key & "|" & Name)
        If Not [Property] Is Nothing Then
            GetPropertyValue = [Property].PropertyValue
        End If
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the item/property set.
    ''' </summary>
    ''' <returns>
    ''' An instance of the Result class, containing the result of the operation.
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Function [Delete]() As Result
        Dim ReturnValue As Response.Result = New Response.Result()
        Dim TempResult As Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Properties for Plugin Data Item {0}.", Key))

        ' Without the UpdateAccount permission no property is touched, and a security failure
        ' is returned.
        If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
            Try
                Dim [Property] As PluginDataProperty
                ' Reading Properties here loads the set from the engine if it was not loaded
                ' yet. Deletion stops at the first failing property, and properties deleted
                ' before it stay deleted. With no properties the loop does nothing and the
                ' result is success.
                For Each [Property] In Properties
                    TempResult = [Property].Delete()
                    If TempResult.Status = ResponseStatus.Failure Then
                        ReturnValue.AppendChild(TempResult)
                        Exit For
                    End If
                Next
                If ReturnValue.AllStatus = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted the Properties for Plugin Data Item {0}.", Key))
                    ReturnValue.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete the Properties for Plugin Data Item {0}.", Key))
                    ReturnValue.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginError")
                End If

            Catch Ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Properties for Plugin Data Item {1}.", Ex.Message, Key))
                ' A fresh result is created here, so any failure child appended in the loop is
                ' dropped from what is returned.
                ReturnValue = New Response.Result()
                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Properties for Plugin Data Item {0}: {1}.", Key, Ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete the Properties for the Plugin Data Item {1}.", SystemSetting.CurrentLogin.AccountId, Key))
            ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
        Return ReturnValue
    End Function

End Class
