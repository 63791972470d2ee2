' Represents one name server entry belonging to a service, identified by name and service id, and
' guards its persistence so that a service is not left without a default name server. The editable
' properties record a change only when the value differs and the caller holds the UpdateNameServer
' permission, and they set IsDirty when they do. Save and Delete first consult the parent
' service's default list, then run the base class step, check a permission, and pass the object to
' NameServerEngine. The parent Service is looked up lazily by service id and cached for later
' checks.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

Public NotInheritable Class NameServer

   Inherits HelmDataObject

   Private Const ClassName As String = "NameServer"
   Private Const ComponentName As String = "SOLTAVIK.Helm.Core.dll"
   Private _name As String
   Private _serviceId As Integer
   Private _ipAddress As String
   Private _isDefault As Boolean
   ''' <summary>
   ''' Cached parent service, filled on first use by ParentService.
   ''' </summary>
   Private _parent As Service = Nothing

   Friend Sub New( _
         ByVal Name As String, ByVal ServiceId As Integer, ByVal IpAddress As String, _
         ByVal IsDefault As Boolean, ByVal CreationDate As DateTime, _
         ByVal LastModifiedDate As DateTime)
      MyBase.New(CreationDate, LastModifiedDate)
      Log.Debug(ComponentName, ClassName, "Constructor", "Creating a new object instance.")
      _name = Name
      _serviceId = ServiceId
      _ipAddress = IpAddress
      _isDefault = IsDefault
   End Sub

   Public ReadOnly Property Name() As String
      Get
         Return _name
      End Get
   End Property

   Public ReadOnly Property ServiceId() As Integer
      Get
         Return _serviceId
      End Get
   End Property

   Public Property IpAddress() As String
      Get
         Return _ipAddress
      End Get
      Set(ByVal Value As String)
         ' Because the value is compared first, assigning the current value leaves IsDirty unset.
         ' A caller without the permission sees the assignment silently ignored rather than an
         ' error.
         If String.Compare(Value, _ipAddress) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateNameServer") Then 'do not remove the IF statements, you need to check for changes only.
            _ipAddress = Value
            IsDirty = True
         End If
      End Set
   End Property

   Public Property IsDefault() As Boolean
      Get
         Return _isDefault
      End Get
      Set(ByVal Value As Boolean)
         If Value <> _isDefault AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateNameServer") Then 'do not remove the IF statements, you need to check for changes only.
            _isDefault = Value
            IsDirty = True
         End If
      End Set
   End Property

   ''' <summary>
   ''' Looks the service up through ServiceEngine only while _parent is Nothing. After a successful
   ''' lookup, every later read reuses the cached object, including the repeated checks in Save and
   ''' Delete.
   ''' </summary>
   Private ReadOnly Property ParentService() As Service
      Get
         If _parent Is Nothing Then
            ServiceEngine.GetService(_serviceId, False, _parent)
         End If
         Return _parent
      End Get
   End Property

   Public Overrides ReadOnly Property Key() As String
      Get
         ' Joins the name and service id with a pipe; for example, name ns1 and service 7 give
         ' "ns1|7". This string is what the default-list checks search for.
         Return String.Concat(_name, "|", _serviceId)
      End Get
   End Property

   Public Overrides Function Save() As Result
      Dim retVal As Result = Nothing
      Dim ServiceResult As Result = Nothing
      Dim NameServerEng As NameServerEngine
      Log.Debug(ComponentName, ClassName, "Save", String.Format("Attempting to save the Name Server {0}.", Key))
      ' Allows the save when another default would remain, when this entry is not a default, or
      ' when it is a default that stays default and has changes. Example: if the defaults hold
      ' only this Key and IsDefault has been changed to False, the first group is false (count 1,
      ' Contains true) and the second fails on IsDefault, so the save is refused with code 4.
      If (ParentService.NameServers.GetDefaults.Count > 1 OrElse Not ParentService.NameServers.GetDefaults.Contains(Key)) OrElse (ParentService.NameServers.GetDefaults.Contains(Key) AndAlso IsDefault AndAlso IsDirty) Then
         retVal = MyBase.Save
         If retVal.Status = ResponseStatus.Success Then
            ' The CreateNameServer permission is checked for updates as well as for new entries.
            If PermissionEngine.GetInstance.CheckPermission("CreateNameServer") Then
               If IsDirty OrElse IsNew Then
                  Try
                     ' The modification time is stamped just before the engine save, so it
                     ' reflects this save rather than the moment the property changed.
                     LastModifiedDateUTC = DateTime.UtcNow
                     NameServerEng = NameServerEngine.GetInstance
                     ServiceResult = NameServerEng.Save(Me)
                     If ServiceResult.Status = ResponseStatus.Success Then
                        Log.Debug(ComponentName, ClassName, "Save", String.Format("Successfully saved Name Server {0}.", Key))
                        retVal.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NameServerSuccess")
                     Else
                        Log.Debug(ComponentName, ClassName, "Save", String.Format("Failed to save Name Server{0}.", Key))
                        retVal.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NameServerError")
                        retVal.AppendChild(ServiceResult)
                     End If
                  Catch ex As Exception
                     Log.Error(ComponentName, ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Name Server.", ex.Message))
                     retVal.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                     retVal.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Name Server: {0}.", ex.StackTrace)
                  End Try
               Else
                  Log.Debug(ComponentName, ClassName, "Save", String.Format("No data has changed for Name Server {0}. A save is not required.", Key))
                  ' Nothing has changed, so no database call is made and success code 12 is
                  ' reported.
                  retVal.SetResponse(ResponseStatus.Success, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
               End If
            Else
               Log.Debug(ComponentName, ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Name Server.", SystemSetting.CurrentLogin.AccountId))
               retVal.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
         End If
      Else
         Log.Debug(ComponentName, ClassName, "Save", String.Format("Unable to save the Name Server {0} as this will result in no Default Name Servers for the Service {1}.", Key, ParentService.ServiceId))
         retVal = New Result
         retVal.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NameServerError")
      End If
      Return retVal
   End Function

   Public Overloads Overrides Function Delete() As Result
      ' The public overload never forces, so it always applies the default-server check.
      Return Me.Delete(False)
   End Function

   Friend Overloads Function Delete(ByVal Force As Boolean) As Result
      Dim retVal As Result = Nothing
      Dim ServiceResult As Result = Nothing
      Dim NameServerEng As NameServerEngine
      Log.Debug(ComponentName, ClassName, "Delete", String.Format("Attempting to delete the Name Server {0}.", Key))
      ' Force skips the check. Otherwise deletion needs more than one default, or exactly one
      ' default that is not this Key. With zero defaults the test is false, so an unforced delete
      ' is refused with code 3.
      If Force OrElse ParentService.NameServers.GetDefaults.Count > 1 OrElse (ParentService.NameServers.GetDefaults.Count = 1 AndAlso Not ParentService.NameServers.GetDefaults.Contains(Key)) Then
         retVal = MyBase.Delete
         If retVal.Status = ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("DeleteNameServer") Then
               Try
                  NameServerEng = NameServerEngine.GetInstance
                  ServiceResult = NameServerEng.Delete(Me)
                  If ServiceResult.Status = ResponseStatus.Success Then
                     Log.Debug(ComponentName, ClassName, "Delete", String.Format("Successfully deleted Name Server {0}.", Key))
                     retVal.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NameServerSuccess")
                     ' IsDeleted is set only after the engine reports success, so a failed delete
                     ' leaves the object usable.
                     IsDeleted = True
                  Else
                     Log.Debug(ComponentName, ClassName, "Delete", String.Format("Failed to delete Name Server {0}.", Key))
                     retVal.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NameServerError")
                  End If
               Catch ex As Exception
                  Log.Error(ComponentName, ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Name Server.", ex.Message))
                  retVal.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                  retVal.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Name Server: {0}.", ex.StackTrace)
               End Try
            Else
               Log.Debug(ComponentName, ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Name Server.", SystemSetting.CurrentLogin.AccountId))
               retVal.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
         End If
      Else
         Log.Debug(ComponentName, ClassName, "Delete", String.Format("Unable to delete Name Server {0} as this will result in no Default Name Servers for the Service {1}.", Key, ParentService.ServiceId))
         retVal = New Result
         retVal.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "NameServerError")
      End If
      Return retVal
   End Function

End Class
