Option Explicit On
Option Strict On

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base.Enumerators


''' <summary>
''' The Account Property class.
''' </summary>
Public NotInheritable Class AccountProperty : Inherits HelmDataObject
   ' The members defined below are used to store object properties.
   Private Const ClassName As String = "AccountProperty"
   Private _propertyName As String
   Private _propertyType As DataTypeEnum
   Private _propertyValue As String
   Private _accountId As Integer

#Region "Internal Constructors"

   ''' <summary>
   ''' A default constructor.
   ''' </summary>
   Friend Sub New(ByVal propertyName As String, ByVal propertyType As DataTypeEnum, ByVal propertyValue As String, _
   ByVal accountid As Integer, ByVal creationDate As DateTime, ByVal lastModifiedDate As DateTime)
      MyBase.New(creationDate, lastModifiedDate)
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
      _propertyName = propertyName
      _propertyType = propertyType
      _propertyValue = propertyValue
      _accountId = accountid
   End Sub

#End Region
#Region "Public Properties"

   ''' <summary>
   ''' Gets the property name.
   ''' </summary>
   Public ReadOnly Property Name() As String
      Get
         Return _propertyName
      End Get
   End Property

   ''' <summary>
   ''' Gets the property type.
   ''' </summary>
   Public ReadOnly Property Type() As DataTypeEnum
      Get
         Return _propertyType
      End Get
   End Property

   ''' <summary>
   ''' Gets or sets the property value.
   ''' </summary>
   Public Property Value() As String
      Get
         Return _propertyValue
      End Get
      Set(ByVal value As String)
         ' The assignment is dropped without any error if the new value matches the current one
         ' (case-sensitive) or the caller lacks UpdateAccount permission. Only an accepted change
         ' sets IsDirty, so a rejected assignment leaves the stored value and the dirty flag
         ' unchanged.
         If String.Compare(value, _propertyValue, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
            _propertyValue = value
            IsDirty = True
         End If
      End Set
   End Property

   ''' <summary>
   ''' Gets the account id.
   ''' </summary>
   Public ReadOnly Property AccountId() As Integer
      Get
         Return _accountId
      End Get
   End Property

   ''' <summary>
   ''' Gets the key used for account property list entries.
   ''' </summary>
   Public Overrides ReadOnly Property Key() As String
      Get
         ' The list key joins name and account id with a pipe, e.g. "Quota" on account 42 gives
         ' "Quota|42". AccountPropertyCollection.Contains builds the same format, so both must
         ' change together.
         Return String.Concat(_propertyName, "|", _accountId)
      End Get
   End Property

#End Region
#Region "Public Methods"

   ''' <summary>
   ''' Saves an Account Property object into the database.
   ''' </summary>
   Public Overrides Function Save() As Result
      Dim result As Result = Nothing
      Dim saveResult As Result = Nothing

      ' Write a debug log entry declaring intentions.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Account Property {0}.", _propertyName))

      ' Check base class save.
      result = MyBase.Save

      ' If the base save fails, its result is returned unchanged and the permission check never
      ' runs.
      If result.Status = ResponseStatus.Success Then

         ' Does the caller have enough permissions to update the Account Property?
         If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
            ' Only new or changed properties reach the database; otherwise no engine call is made.
            If IsDirty OrElse IsNew Then
               ' The timestamp is set before the engine call, so it stays updated on this object
               ' even when the save fails.
               LastModifiedDateUTC = DateTime.UtcNow

               ' Send the account property to the database engine to be saved.
               saveResult = AccountPropertyEngine.GetInstance().Save(Me)

               If saveResult.Status = ResponseStatus.Success Then
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Account Property {0} for Account Id {1}.", _propertyName, _accountId))
                  result.SetResponse(ResponseStatus.Success, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("accountpropertyname={0}", _propertyName))
               Else
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Account Property {0} for Account Id {1}.", _propertyName, _accountId))
                  result.SetResponse(ResponseStatus.Failure, 38, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountpropertyname={0}", _propertyName))
                  ' The engine result is attached as a child so the caller can see the underlying
                  ' failure beneath the generic AccountError.
                  result.AppendChild(saveResult)
               End If
            Else
               ' Nothing has changed therefore we should just return a successful response.
               Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Account Property {0}. A save is not required.", _propertyName))
               ' This returns the same code as a real save, so callers cannot tell a skipped write
               ' from a completed one.
               result.SetResponse(ResponseStatus.Success, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("accountpropertyname={0}", _propertyName))
            End If
         Else
            ' The log records the logged-in account, not the account that owns the property.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Account Property.", SystemSetting.CurrentLogin.AccountId))
            result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
         End If
      End If

      ' Return a result object.
      Return result
   End Function

   ''' <summary>
   ''' Delete an Account Property from the database.
   ''' </summary>
   Public Overrides Function Delete() As Result
      Dim result As Result = Nothing
      Dim deleteResult As Result = Nothing

      ' Write a log entry declaring our intentions.
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Account Property {0} for Account Id {1}.", _propertyName, _accountId))

      ' Check base class delete.
      result = MyBase.Delete()

      If result.Status = ResponseStatus.Success Then

         ' Does the caller have enough permissions to delete the Account Property?
         If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
            ' Engine exceptions are caught here and turned into a failure result. Save has no such
            ' handler, so exceptions from the engine save propagate to its caller.
            Try
               ' Request a delete from the database.
               deleteResult = AccountPropertyEngine.GetInstance().Delete(Me)
               If deleteResult.Status = ResponseStatus.Success Then
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Account Property (Name {0}, Account Id: {1}).", _propertyName, _accountId))
                  result.SetResponse(ResponseStatus.Success, 23, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("accountpropertyname={0}", _propertyName))
                  ' The object is marked deleted only after the engine reports success. A failure
                  ' or exception leaves IsDeleted unchanged.
                  IsDeleted = True
               Else
                  Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Account Property (Name {0}, Account Id: {1}).", _propertyName, _accountId))
                  result.SetResponse(ResponseStatus.Failure, 24, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountpropertyname={0}", _propertyName))
                  result.AppendChild(deleteResult)
               End If
            Catch ex As Exception
               Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Account Property.", ex.Message))
               result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
               ' The stack trace goes to the caller through AdvancedErrors, while the exception
               ' message is written only to the log.
               result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Account Property: {0}.", ex.StackTrace)
            End Try
         Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Account Property.", SystemSetting.CurrentLogin.AccountId))
            result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
         End If
      End If

      ' Return a result object.
      Return result
   End Function

#End Region
End Class
