' Represents one named value stored for an account, plugin, category and item, and persists
' changes to it through PluginDataEngine. PluginDataItem builds its own Key plus a property name
' to look entries up in its PluginDataProperties list, so the Key format here must stay in step
' with PluginDataItem.Key. Changing PropertyValue marks the object dirty, and Save then writes it
' only when it is dirty or new. Delete removes it and flags it deleted. Both Save and Delete first
' run the base class step, then require the UpdateAccount permission before calling the engine.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System
Imports System.Collections
Imports SOLTAVIK.Helm.Security
Imports System.Globalization

''' -----------------------------------------------------------------------------
''' Class	: PluginDataProperty
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains an instance of a plugin data item property.
''' </summary>
''' <remarks>
''' This cannot be creatable from clients as the Core Framework is responsible 
''' for managing the Plugin objects.
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class PluginDataProperty
    Inherits HelmDataObject

    Private Const CLASS_NAME As String = "PluginDataProperty"

    ''' <summary>
    ''' The first five fields identify the property and together make up Key; only _propertyValue
    ''' can change after construction, through the PropertyValue setter.
    ''' </summary>
    Private _accountId As Integer
    Private _guid As Guid = Guid.Empty
    Private _categoryName As String
    Private _itemName As String
    Private _propertyName As String
    Private _propertyValue As String

    ''' <summary>
    ''' The default constructor.
    ''' </summary>
    Friend Sub New(ByVal AccountId As Integer, ByVal PluginGuid As Guid, ByVal CategoryName As String, ByVal ItemName As String, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        ' Creation and last-modified dates are handed to the base class, so an object built from
        ' stored data carries its recorded timestamps.
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _accountId = AccountId
        _guid = PluginGuid
        _categoryName = CategoryName
        _itemName = ItemName
        _propertyName = PropertyName
        _propertyValue = PropertyValue
    End Sub


    ''' <summary>
    ''' The account identifier.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' The plugin identifier.
    ''' </summary>
    Public ReadOnly Property PluginGuid() As Guid
        Get
            Return _guid
        End Get
    End Property

    ''' <summary>
    ''' The name of the property category.
    ''' </summary>
    Public ReadOnly Property CategoryName() As String
        Get
            Return _categoryName
        End Get
    End Property

    ''' <summary>
    ''' The name of the item.
    ''' </summary>
    Public ReadOnly Property ItemName() As String
        Get
            Return _itemName
        End Get
    End Property

    ''' <summary>
    ''' The name of the property.
    ''' </summary>
    Public ReadOnly Property PropertyName() As String
        Get
            Return _propertyName
        End Get
    End Property

    ''' <summary>
    ''' The value of the property.
    ''' </summary>
    Public Property PropertyValue() As String
        Get
            Return _propertyValue
        End Get
        Set(ByVal Value As String)
            ' The value changes only when it differs under a case-sensitive comparison in the
            ' invariant culture and the caller holds UpdateAccount. Otherwise the assignment is
            ' dropped with no error, so setting the same text, or setting without permission,
            ' leaves IsDirty as it was.
            If (String.Compare(Value, _propertyValue, False, CultureInfo.InvariantCulture) <> 0) AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                _propertyValue = Value
                ' Marking the object dirty is what makes Save send it to PluginDataEngine instead
                ' of reporting that no save is required.
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the unique key for this object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Key joins the account id, the upper-cased GUID, the category, the item and the
            ' property name with pipes. For account 42, category General, item Main and property
            ' Color it reads 42|<GUID in upper case>|General|Main|Color. PluginDataItem looks
            ' properties up by its own Key plus a pipe and the name, which yields this same
            ' string, so the two formats must change together.
            Return _accountId.ToString() & "|" & _guid.ToString().ToUpper() & "|" & _categoryName & "|" & _itemName & "|" & _propertyName
        End Get
    End Property


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves the current instance.
    ''' </summary>
    ''' <returns>
    ''' An instance of the Result class, containing the result of the operation.
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Save() As Result
        Dim ReturnValue As Response.Result = Nothing
        Dim TempResult As Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Plugin Data Property {0}.", Key))
        ' The base class save runs first and its result becomes the returned object; if that
        ' result is not a success, it is returned untouched and nothing below runs.
        ReturnValue = MyBase.Save()
        If ReturnValue.Status = ResponseStatus.Success Then
            ' Without UpdateAccount the save is refused with a SecurityError response, even when
            ' the object has unsaved changes.
            If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                ' An object that is neither dirty nor new skips the engine call entirely and still
                ' reports success.
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' The last-modified stamp is set in UTC before the engine call so the
                        ' stored record carries the time of this save; the stamp stays changed
                        ' even if the engine then fails.
                        LastModifiedDateUTC = DateTime.UtcNow
                        ' The whole object goes to the engine, which reads the identifying
                        ' properties and the value from it.
                        TempResult = PluginDataEngine.Save(Me)
                        If TempResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Plugin Data Property {0}.", Key))
                            ReturnValue.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Plugin Data Property {0}.", Key))
                            ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginError")
                            ' The engine's own result is attached as a child so the caller can see
                            ' why the write failed.
                            ReturnValue.AppendChild(TempResult)
                        End If

                    Catch Ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Plugin Data Property {1}.", Ex.Message, Key))
                        ' An exception becomes a Generic failure on the same result object, with
                        ' the stack trace placed in AdvancedErrors, so Save returns a failure
                        ' instead of throwing.
                        ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plugin Data Property {0}: {1}.", Key, Ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Plugin Data Property {0}. A save is not required.", Key))
                    ReturnValue.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Plugin Data Property.", SystemSetting.CurrentLogin.AccountId))
                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnValue
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the current instance.
    ''' </summary>
    ''' <returns>
    ''' An instance of the Result class, containing the result of the operation.
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Delete() As Result
        Dim ReturnValue As Response.Result = Nothing
        Dim TempResult As Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Plugin Data Property {0}.", Key))
        ' As in Save, the base class delete acts as a gate: a non-success result from it is
        ' returned as it is and the engine is not called.
        ReturnValue = MyBase.Delete()
        If ReturnValue.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                Try
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Plugin Data Property {0} from the database.", Key))

                    ' Delete does not look at IsDirty or IsNew; once the permission check passes,
                    ' it always asks the engine to remove the record.
                    TempResult = PluginDataEngine.Delete(Me)
                    If TempResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Plugin Data Property {0}.", Key))
                        ReturnValue.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginSuccess")
                        ' IsDeleted is set only after the engine reports success, so a failed or
                        ' thrown delete leaves the flag as it was.
                        IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Plugin Data Property {0}.", Key))
                        ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PluginError")
                        ' PluginDataItem.Delete calls this method for each of its properties. It
                        ' stops at the first failure and collects this result as a child of its
                        ' own.
                        ReturnValue.AppendChild(TempResult)
                    End If

                Catch Ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Plugin Data Property {1}.", Ex.Message, Key))
                    ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Plugin Data Property {0}: {1}.", Key, Ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Plugin Data Property.", SystemSetting.CurrentLogin.AccountId))
                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnValue
    End Function

End Class
