' Holds one profile item value for one account and writes changes to it through the ProfileEngine
' singleton. ProfileCollection finds entries by the same ProfileItemId|AccountId string that Key
' builds, and it loads from the engine any entries not yet in its list. Assigning Value marks the
' object dirty when permitted, and Save writes it only when it is dirty or new. Delete removes it
' and flags it deleted. Each operation runs the base class step first and stops there if that step
' does not succeed.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' -----------------------------------------------------------------------------
''' Class	: Profile
''' -----------------------------------------------------------------------------
''' <summary>
''' This class contains an instance of a preference items.
''' </summary>
''' <remarks>
''' This cannot be creatable from clients as the Core Framework is responsible 
''' for managing the Profile objects.
''' </remarks>
''' -----------------------------------------------------------------------------
Public NotInheritable Class Profile
    Inherits HelmDataObject

    Private Const ClassName As String = "Profile"

    ''' <summary>
    ''' The profile item id and account id together identify the record; only _itemValue can change
    ''' after construction.
    ''' </summary>
    Private _profileItemId As Integer
    Private _accountId As Integer
    Private _itemValue As String

    ''' <summary>
    ''' The constructor.
    ''' </summary>
    Friend Sub New( _
        ByVal ProfileItemId As Integer, _
        ByVal AccountId As Integer, _
        ByVal ItemValue As String, _
        ByVal CreationDate As Date, _
        ByVal LastModifiedDate As Date _
    )
        ' Creation and last-modified dates are handed to the base class, so a profile loaded from
        ' storage keeps its recorded timestamps.
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _profileItemId = ProfileItemId
        _accountId = AccountId
        _itemValue = ItemValue
    End Sub

    ''' <summary>
    ''' The ID of the profile item.
    ''' </summary>
    Public ReadOnly Property ProfileItemId() As Integer
        Get
            Return _profileItemId
        End Get
    End Property

    ''' <summary>
    ''' The ID of the account.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' The item value.
    ''' </summary>
    Public Property Value() As String
        Get
            Return _itemValue
        End Get
        Set(ByVal Value As String)
            ' The value changes only when it differs under a case-sensitive, culture-aware
            ' comparison and the caller holds UpdateAccountProfile. Otherwise the assignment is
            ' dropped without any error and IsDirty is left alone.
            If (String.Compare(Value, _itemValue, False) <> 0) AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccountProfile") Then
                _itemValue = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the unique key for this object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Key is the profile item id and the account id joined by a pipe, so item 7 for
            ' account 42 gives 7|42. ProfileCollection.Contains builds the same string to search
            ' its list, so the two must change together.
            Return _profileItemId & "|" & _accountId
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
    Public Overrides Function Save() As Response.Result
        Dim ReturnValue As Response.Result = Nothing
        Dim TempResult As Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Account Profile {0}.", Key))
        ' The base class save runs first and its result is reused as the return value; a
        ' non-success result from it is returned unchanged.
        ReturnValue = MyBase.Save
        If ReturnValue.Status = ResponseStatus.Success Then
            ' Save is gated on UpdateProfileItem, which is not the permission the Value setter
            ' checks, so a caller needs both to change a value and then persist it.
            If PermissionEngine.GetInstance().CheckPermission("UpdateProfileItem") Then
                ' When nothing has changed and the object is not new, no engine call is made and
                ' the result still reports success.
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' The UTC last-modified stamp is set before the engine call so the stored
                        ' record reflects this save; the stamp remains set if the engine fails.
                        LastModifiedDateUTC = DateTime.UtcNow

                        TempResult = ProfileEngine.GetInstance.Save(Me)
                        If TempResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Profile {0}.", Key))
                            ReturnValue.SetResponse(ResponseStatus.Success, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Profile {0}.", Key))
                            ReturnValue.SetResponse(ResponseStatus.Failure, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            ' The engine's result is attached as a child so callers can inspect
                            ' the underlying failure.
                            ReturnValue.AppendChild(TempResult)
                        End If

                    Catch Ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Profile.", Ex.Message))
                        ' An exception becomes a Generic failure with the stack trace in
                        ' AdvancedErrors, so Save returns instead of throwing.
                        ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Profile: {0}.", Ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Profile {0}. A save is not required.", Key))
                    ReturnValue.SetResponse(ResponseStatus.Success, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Profile.", SystemSetting.CurrentLogin.AccountId))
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
    Public Overrides Function [Delete]() As Response.Result
        Dim ReturnValue As Response.Result = Nothing
        Dim TempResult As Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Account Profile {0}.", Key))
        ' The base class delete gates the rest: only a success from it lets the permission check
        ' and the engine call run.
        ReturnValue = MyBase.Delete
        If ReturnValue.Status = ResponseStatus.Success Then
            ' Deleting needs DeleteAccountProfile, a separate permission from those used for
            ' editing and saving.
            If PermissionEngine.GetInstance().CheckPermission("DeleteAccountProfile") Then
                Try
                    TempResult = ProfileEngine.GetInstance.Delete(Me)
                    If TempResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Profile {0}.", Key))
                        ReturnValue.SetResponse(ResponseStatus.Success, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                        ' IsDeleted is set only after the engine reports success.
                        IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Profile {0}.", Key))
                        ' On engine failure only this failure status is returned; unlike in Save,
                        ' the engine's own result is not attached as a child.
                        ReturnValue.SetResponse(ResponseStatus.Failure, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    End If
                Catch Ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Profile.", Ex.Message))
                    ' As in Save, an exception is reported as a Generic failure with the stack
                    ' trace in AdvancedErrors instead of propagating.
                    ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ReturnValue.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Profile: {0}.", Ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Profile.", SystemSetting.CurrentLogin.AccountId))
                ReturnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return ReturnValue
    End Function

End Class
