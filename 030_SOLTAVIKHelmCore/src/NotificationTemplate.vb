Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' An object which defines a notification template.  A notification template serves as an outline defining basic notification attributes.
''' </summary>
''' <remarks></remarks>
Public Class NotificationTemplate
    Inherits HelmDataObject

#Region " Class-level Declarations "

    ''' <summary>Defines the name of this class for use in logging.</summary>
    Const ClassName As String = "NotificationTemplate"

    Dim _templateId As Integer 'The ID of this notification template.
    Dim _internalSubject As String 'The subject to use when sending this notification to an account other than via email.
    Dim _internalMessage As String 'The message to use when sending this notification to an account other than via email.
    Dim _isSendInternal As Boolean
    Dim _isEnabled As Boolean
    ''' <summary>
    ''' Stays Nothing until MessageProperties is first read.
    ''' </summary>
    Dim _messageProperties As MessagePropertyCollection = Nothing

#End Region

#Region " Constructor "
    ''' <summary>
    ''' Creates a new instance of a NotificationTemplate object using the supplied values.
    ''' </summary>
    ''' <param name="TemplateId_Param"></param>
    ''' <param name="InternalSubject_Param"></param>
    ''' <param name="InternalMessage_Param"></param>
    ''' <param name="SendInternal_Param"></param>
    ''' <param name="Enabled_Param"></param>
    ''' <param name="CreationDate_Param"></param>
    ''' <param name="LastModifiedDate_Param"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal TemplateId_Param As Integer, ByVal InternalSubject_Param As String, ByVal InternalMessage_Param As String, ByVal SendInternal_Param As Boolean, ByVal Enabled_Param As Boolean, ByVal CreationDate_Param As DateTime, ByVal LastModifiedDate_Param As DateTime)
        ' A TemplateId of -1 marks an unsaved template. IsNew is derived from it below, and
        ' Save later replaces it with the id the engine returns.
        MyBase.New(CreationDate_Param, LastModifiedDate_Param)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        'Set the class values using the supplied values.
        _templateId = TemplateId_Param
        _internalSubject = InternalSubject_Param
        _internalMessage = InternalMessage_Param
        _isSendInternal = SendInternal_Param
        _isEnabled = Enabled_Param

        'Set the new flag accordingly.
        IsNew = (_templateId = -1)
    End Sub

#End Region

#Region " Properties "

#Region " Public Value Properties "
    Public ReadOnly Property TemplateId() As Integer
        Get
            Return _templateId
        End Get
    End Property

    Public Property InternalSubject() As String
        Get
            Return (_internalSubject)
        End Get
        Set(ByVal value As String)
            ' String.Compare treats Nothing and "" as different, so assigning "" over Nothing
            ' marks the template dirty. Permission is checked only when the value differs.
            ' Without UpdateNotificationTemplate the assignment is dropped silently and
            ' IsDirty stays as it was.
            If String.Compare(value, _internalSubject) <> 0 _
               AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then
                _internalSubject = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property InternalMessage() As String
        Get
            Return (_internalMessage)
        End Get
        Set(ByVal value As String)
            ' Same rule as InternalSubject: a change without permission is ignored with no
            ' error, and Nothing differs from "".
            If String.Compare(value, _internalMessage) <> 0 _
               AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then
                _internalMessage = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property IsSendInternal() As Boolean
        Get
            Return (_isSendInternal)
        End Get
        Set(ByVal value As Boolean)
            ' Without the permission the new value is ignored with no error, and the getter
            ' keeps returning the old one.
            If value <> _isSendInternal _
               AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then
                _isSendInternal = value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property IsEnabled() As Boolean
        Get
            Return (_isEnabled)
        End Get
        Set(ByVal value As Boolean)
            ' Same silent-ignore rule as the other setters; an unchanged value never reaches
            ' the permission check.
            If value <> _isEnabled _
               AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then
                _isEnabled = value
                IsDirty = True
            End If
        End Set
    End Property

#End Region

#Region " Public Reference Properties "
    ''' <summary>
    ''' Overrides the base Key() property.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the id as text, so it reads "-1" until a new template is saved.
            Return (_templateId.ToString)
        End Get
    End Property

    ''' <summary>
    ''' Gets the collection of MessageProperty items related to this NotificationTemplate instance.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MessageProperties() As MessagePropertyCollection
        Get
            ' Properties are loaded from MessagePropertyEngine on the first read only. Later
            ' reads return the same collection and call Clean on it each time, including every
            ' pass of the loop in Delete.
            If _messageProperties Is Nothing Then
                _messageProperties = New MessagePropertyCollection
                MessagePropertyEngine.GetInstance.GetProperties(_templateId, _messageProperties)
            Else
                _messageProperties.Clean()
            End If
            Return (_messageProperties)
        End Get
    End Property
#End Region

#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Generates a preview of a Notification Template
    ''' </summary>
    ''' <param name="MessagePluginRef">Message Plugin to update property within</param>
    ''' <param name="PropertyName">Property Name of Property to preview for the Notification Template Property</param>
    ''' <returns>Preview value of a Notification Template Property</returns>
    ''' <remarks></remarks>
    Public Function Preview(ByRef MessagePluginRef As MessagePlugin, ByVal PropertyName As String) As String
        Dim PreviewText As String = String.Empty
        Dim ReferenceMessageProperties As MessageProperty = Nothing
        ' MessagePluginRef must not be Nothing; it is dereferenced for this log line.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Preview", String.Format("Attempting to Preview the Notification Template Id {0} Message Plugin Guid {1}.", _templateId, MessagePluginRef.PluginGuid.ToString.ToUpper))

        If MessageProperties.Contains(PropertyName, MessagePluginRef.PluginGuid, _templateId, ReferenceMessageProperties) Then
        End If
        Return (PreviewText)
    End Function


    ''' <summary>
    ''' Sets a Message Property for the Notification Template and returns the result.
    ''' </summary>
    ''' <param name="MessagePluginRef">Message Plugin to update property within</param>
    ''' <param name="PropertyName">Property Name of Property to update for the Notification Template Property</param>
    ''' <param name="PropertyValue">Value to update the Notification Template Property</param>
    ''' <returns>Updated Status</returns>
    ''' <remarks></remarks>
    Public Function SetProperty(ByVal PropertyName As String, _
                            ByRef MessagePluginRef As MessagePlugin, _
                            ByVal PropertyValue As String) As Result
        Dim ReturnResult = New Result
        Dim ReturnResponse As Result = Nothing
        Dim ReferenceMessageProperties As MessageProperty = Nothing
        Dim ReturnStatus As Boolean = False
        ' MessagePluginRef is dereferenced here, before any Try, so passing Nothing throws out
        ' of SetProperty instead of returning an error Result.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to set the Message Property {0} for Message Plugin Guid {1} against Template Id {2}.", PropertyName, MessagePluginRef.PluginGuid.ToString.ToUpper, _templateId))

        'Check security Demo.

        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", "The current Login is for Demonstration only. A Notification Property cannot be set.")
            ' The demo check comes first, so a demo login gets response code 5 even when it
            ' holds UpdateNotificationTemplate.
            ReturnResult.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then

            Try
                ' A property is matched on name, plugin GUID and this template's id together,
                ' so the same name under another plugin is a separate entry.
                If MessageProperties.Contains(PropertyName, MessagePluginRef.PluginGuid, _templateId, ReferenceMessageProperties) Then
                    ' VB's = operator treats Nothing as equal to an empty string, so both
                    ' Nothing and "" delete the stored property.
                    If PropertyValue = String.Empty Then
                        'Where the SetValue is Blank/Primary property not set, cascade delete.

                        ReturnResponse = ReferenceMessageProperties.Delete
                        If ReturnResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully deleted the Message Property {0}", PropertyName))
                            ReturnStatus = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to delete the Message Property {0}", PropertyName))
                            ReturnStatus = False
                            ReturnResult.AppendChild(ReturnResponse)
                        End If
                    Else
                        'Primary Property Set - Confirm the Current Setting.
                        If String.Compare(PropertyValue, ReferenceMessageProperties.Value) = 0 Then
                            ' The comparison is case-sensitive, so a change of case alone is
                            ' saved. An identical value reports success without calling Save.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("An attempt was made to update the Message Property {0} to the same value. No save will be applied.", PropertyName))
                            ReturnStatus = True
                        Else
                            ReferenceMessageProperties.Value = PropertyValue
                            ReturnResponse = ReferenceMessageProperties.Save

                            If ReturnResponse.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully updated the Message Property {0}", PropertyName))
                                ReturnStatus = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to update the Message Property {0}", PropertyName))
                                ReturnStatus = False
                                ReturnResult.AppendChild(ReturnResponse)
                            End If
                        End If

                    End If

                Else
                    ' As with the = test above, both Nothing and "" take this branch and
                    ' create no entry.
                    If String.IsNullOrEmpty(PropertyValue) Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("A Null value for the Send Property {0} was passed. No database entry will be created.", PropertyName))
                        ReturnStatus = True
                    Else
                        'Where the Setting is not set and not Blank, insert the entry with a value inside
                        ReturnResponse = MessagePropertyEngine.GetInstance.Create(PropertyName, MessagePluginRef.PluginGuid, _templateId, PropertyValue, ReferenceMessageProperties)
                        If ReturnResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully created the Message Property {0}", PropertyName))
                            ' The new property is added to the loaded collection so later
                            ' lookups on this instance find it without a reload.
                            MessageProperties.Add(ReferenceMessageProperties)
                            ReturnStatus = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to create the Message Property {0}", PropertyName))
                            ReturnStatus = False
                            ReturnResult.AppendChild(ReturnResponse)
                        End If
                    End If
                End If
                ' Every path above sets ReturnStatus. It is true after a delete, update or
                ' create that succeeded, and after an unchanged or empty value that needed no
                ' write.
                If ReturnStatus Then
                    ReturnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ClassName & "Success", String.Format("propertyname={0}", PropertyName))
                Else
                    ReturnResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ClassName & "Error", String.Format("propertyname={0}", PropertyName))
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The exception {0} occurred while attempting to create a Message Property.", ex.Message))
                ReturnResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ReturnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Message Property: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set a Message Property.", SystemSetting.CurrentLogin.AccountId))
            ReturnResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return (ReturnResult)
    End Function

    ''' <summary>
    ''' How to Retrieve the Property for the Message Template
    ''' </summary>
    ''' <param name="PropertyName">Name of the Property name</param>
    ''' <param name="MessagePluginRef">Message Plugin to reference which Plugin to get the Message Property for</param>
    ''' <param name="DefaultValue">Default value to return in case no existing Message Property exists</param>
    ''' <returns>Value from the Database or Default Value from code</returns>
    ''' <remarks></remarks>
    Public Function GetProperty(ByVal PropertyName As String, _
                                ByRef MessagePluginRef As MessagePlugin, _
                                ByVal DefaultValue As String) As String
        Dim ReferenceMessageProperties As MessageProperty = Nothing
        Dim ReturnValue As String = String.Empty
        ' MessagePluginRef is dereferenced before the Try, so Nothing throws to the caller
        ' instead of yielding DefaultValue.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Attempting to retrieve the Message Property {0} for Message Plugin Guid {1} against Template Id {2}.", PropertyName, MessagePluginRef.PluginGuid.ToString.ToUpper, _templateId))

        Try
            ' A missing property and any exception both return DefaultValue, so callers cannot
            ' tell the two apart.
            If MessageProperties.Contains(PropertyName, MessagePluginRef.PluginGuid, _templateId, ReferenceMessageProperties) Then
                ReturnValue = ReferenceMessageProperties.Value
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", "The Message Property could not be found using default value.")
                ReturnValue = DefaultValue
            End If


        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("The exception {0} occurred while attempting to retreive a Message Property.", ex.Message))
            ReturnValue = DefaultValue
        End Try

        Return (ReturnValue)

    End Function

    ''' <summary>Saves the contents of the notification template to the list of notification templates.  Returns a result describing the outcome.</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Save() As Result
        Const ReferenceCode As String = "ActionNotificationTemplate"

        Dim ReturnResult As Result = Nothing
        Dim ReturnResponse As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Notification Template Id {0}.", _templateId))

        'Check base security for this module.
        ReturnResult = MyBase.Save

        ' A failed base save is returned unchanged. The permission check and the engine save
        ' run only after it succeeds.
        If ReturnResult.Status = ResponseStatus.Success Then

            If PermissionEngine.GetInstance.CheckPermission("UpdateNotificationTemplate") Then

                'Check if the item is elligible for save.
                If IsDirty OrElse IsNew Then

                    Try
                        'Update this item.
                        LastModifiedDateUTC = DateTime.UtcNow
                        ' LastModifiedDateUTC is set before the engine receives this object,
                        ' and it stays changed even if the save fails.
                        ReturnResponse = NotificationTemplateEngine.GetInstance.Save(Me)

                        If ReturnResponse.Status = ResponseStatus.Success Then
                            ' The engine's integer replaces the id, so a new template with id
                            ' -1 takes its stored id. Key and property lookups use that id
                            ' from here on.
                            _templateId = ReturnResponse.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Notification Template Id {0}.", _templateId))
                            ReturnResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ClassName & "Success")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Notification Template Id {0}.", _templateId))
                            ReturnResult.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ClassName & "Error")
                            ReturnResult.AppendChild(ReturnResponse)
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Notification Template.", ex.Message))
                        ReturnResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ReturnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Notification Template: {0}.", ex.StackTrace)
                    End Try

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Notification Template Id {0}. A save is not required.", _templateId))
                    ' An unchanged template still reports success with code 2, under the
                    ' ActionNotificationTemplate reference code rather than the class name.
                    ReturnResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ReferenceCode & "Success")
                End If

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Notification Template.", SystemSetting.CurrentLogin.AccountId))
                ReturnResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return (ReturnResult)
    End Function

    ''' <summary>Deletes the notification template.</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Delete() As Result
        Dim ReturnResponse As Result = Nothing
        Dim SubResponse As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Notification Template Id {0}.", _templateId))

        ' Deleting uses its own DeleteNotificationTemplate permission, not the
        ' UpdateNotificationTemplate permission the rest of the class checks.
        If PermissionEngine.GetInstance.CheckPermission("DeleteNotificationTemplate") Then

            Try

                'Delete all of the message properties for this notification template.
                While MessageProperties.Count <> 0
                    SubResponse = MessageProperties(0).Delete
                    ' Stopping on Error leaves SubResponse holding that failure, which skips
                    ' the template delete below. SubResponse is still Nothing when the
                    ' template had no properties, and that counts as success.
                    If SubResponse.Status = ResponseStatus.Error Then Exit While
                End While

                'If no Subresponse exists or if sub response executed with no error.
                If SubResponse Is Nothing OrElse SubResponse.Status = ResponseStatus.Success Then
                    'Delete from the parent object.
                    ReturnResponse = MyBase.Delete
                    ' A failed base delete is returned unchanged. The engine delete runs only
                    ' after the properties and the base delete have all succeeded.
                    If ReturnResponse.Status = ResponseStatus.Success Then
                        'Delete from the manager.
                        SubResponse = NotificationTemplateEngine.GetInstance.Delete(Me)

                        If SubResponse.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Notification Template Id {0}.", _templateId))
                            ReturnResponse.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ClassName & "Success")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Notification Template Id {0}.", _templateId))
                            ReturnResponse.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", ClassName & "Error")
                        End If
                    End If

                Else
                    ReturnResponse = SubResponse
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Notification Template.", ex.Message))
                ' ReturnResponse is still Nothing when the exception came from the property
                ' loop, so a new Result is made to carry the error.
                If ReturnResponse Is Nothing Then ReturnResponse = New Result
                ReturnResponse.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ReturnResponse.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Notification Template: {0}.", ex.StackTrace)
            End Try

        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Notification Template.", SystemSetting.CurrentLogin.AccountId))
            ReturnResponse = New Result
            ReturnResponse.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        'Return the result.
        Return (ReturnResponse)
    End Function

    ''' <summary>
    ''' Gets a default text from one of the templates
    ''' </summary>
    ''' <param name="TemplateName">Template Name</param>
    ''' <returns>Text to be used to init a template for the UI</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTemplateDefaultText(ByVal TemplateName As String) As String
        Dim msg As String
        ' The folder comes from the InstallationPath registry value, and TemplateName is
        ' appended to it as a relative file name.
        Dim HelmInstallDir As String = Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath")
        Dim TemplateDir As String = HelmInstallDir & "\NotificationTemplates\"
        Dim FileName As String = TemplateDir & TemplateName
        msg = ""
        Try
            ' GetFullPath collapses "." and ".." segments in both paths, so the prefix test
            ' below checks where the file really resolves, not the raw name. For example, a
            ' name of "..\x.txt" resolves outside NotificationTemplates and is not read.
            Dim FullTemplateDir As String = System.IO.Path.GetFullPath(TemplateDir)
            Dim FullFileName As String = System.IO.Path.GetFullPath(FileName)
            ' The trailing backslash kept on TemplateDir means a sibling folder whose name
            ' only starts with "NotificationTemplates" fails this test. The comparison ignores
            ' case because Windows paths do.
            If FullFileName.StartsWith(FullTemplateDir, StringComparison.OrdinalIgnoreCase) _
               AndAlso System.IO.File.Exists(FullFileName) Then
                msg = System.IO.File.ReadAllText(FullFileName)
            End If
        Catch ex As Exception
            ' Any exception, including one from GetFullPath on a malformed name, ends with an
            ' empty string. A missing or rejected file gives the same empty string with no log
            ' entry.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetTemplateDefaultText", String.Format("Failed Getting the Default Notification Templates For {0} - {1}.", TemplateName, ex.Message))
            'An error occurred getting the default text.  Return an empty string.
        End Try
        Return (msg)
    End Function
#End Region

End Class
