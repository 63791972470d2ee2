' Adds account operations for profile data, profile item definitions, customer deletion, plan
' templates, notification plugins and sign-up approval, and each one returns a Result instead of
' throwing. Each public method checks in the same order: demo logins are refused first, then a
' named permission is checked through PermissionEngine, and only then is work done inside a Try.
' The Try turns any exception into a failed Result and puts the stack trace in AdvancedErrors.
' Records are created through engine singletons or saved and deleted by the objects themselves,
' and the Result from those calls is attached with AppendChild when it fails. DeleteAccount and
' ApproveChild queue alerts and account messages before acting and send or save them only after
' the action succeeds; ApproveChild relies on the Friend Approve method, which has no checks of
' its own.
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.Billing
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.Rules
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security


Partial Public NotInheritable Class Account
    Inherits HelmDataObject

#Region " Module Variables "


#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets, replaces or clears this account's value for one profile item, and on success returns
    ''' the item id through SetInteger. The item definition is looked up in the parent account's
    ''' ProfileItems, so the items that may be set belong to the parent. An empty value means
    ''' removal: existing data is deleted, and when no data exists the call succeeds with nothing
    ''' written. A Nothing value makes the Length checks throw, and the Catch turns that into a
    ''' generic failure.
    ''' </summary>
    Public Function SetProfileData(ByVal ProfileItemId As Integer, ByVal ProfileItemValue As String) As SOLTAVIK.Helm.Response.Result

        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim objProfileDataResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim objProfileData As Profile = Nothing
        ' Set only on the path where nothing is stored and nothing is to be stored; on that path
        ' objProfileDataResult stays Nothing, so this flag stops the status check below from
        ' reading it.
        Dim blnSuccess As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", String.Format("Attempting to set profile data value {0} to Profile Item Id {1}.", ProfileItemValue, ProfileItemId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then 'Prevent demo logins from performing an action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", "The current Login is for Demonstration only. Account Profile data cannot be created.")
            objResult.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("CreateAccountProfile") = True Then
            Try
                ' Required items may not be cleared or left empty. For example, an item with
                ' IsOptional False and a value of "" fails here, and the item's name is passed as
                ' itemname for the message. Optional items fall through, so an empty string can
                ' delete them.
                If Parent.ProfileItems(ProfileItemId).IsOptional = False AndAlso ProfileItemValue.Length = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", String.Format("Unable to set the required Profile Item Id {0} nothing.", ProfileItemId))
                    objResult.SetResponse(ResponseStatus.Fail, 49, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("itemname={0}", Parent.ProfileItems(ProfileItemId).Name))
                Else
                    ' When data for this item and account already exists, Contains hands the
                    ' stored Profile object back through objProfileData, so the update and delete
                    ' below act on that instance.
                    If Me.Profile.Contains(ProfileItemId, _accountId, objProfileData) = True Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", "Attempting to update profile data.")
                        If ProfileItemValue.Length = 0 Then
                            objProfileDataResult = objProfileData.Delete()
                        Else
                            objProfileData.Value = ProfileItemValue
                            objProfileDataResult = objProfileData.Save
                        End If
                    Else
                        If ProfileItemValue.Length = 0 Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", "No Profile Date has been set.")
                            ' Nothing stored and nothing to store is reported with the same
                            ' success code as a real write, but no item id is set on the Result.
                            objResult.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                            blnSuccess = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", "Attempting to create profile data.")
                            ' Create fills objProfileData with the new record, and the record is
                            ' added to the local Profile collection only on success, so a failed
                            ' create leaves that collection unchanged.
                            objProfileDataResult = ProfileEngine.GetInstance.Create(ProfileItemId, Me._accountId, ProfileItemValue, objProfileData)
                            If objProfileDataResult.Status = ResponseStatus.Success Then
                                Me.Profile.Add(objProfileData)
                            End If
                        End If
                    End If
                    ' The Delete, Save and Create paths all end here, and their Result decides the
                    ' outcome; on failure it is kept as a child so the caller sees the underlying
                    ' reason.
                    If blnSuccess = False Then
                        If objProfileDataResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", "Successfully set Profile data.")
                            objResult.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                            ' Every path that reaches this line has set objProfileData, either
                            ' through Contains or through Create.
                            objResult.SetInteger(objProfileData.ProfileItemId)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", "Failed to set Profile data.")
                            objResult.SetResponse(ResponseStatus.Fail, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            objResult.AppendChild(objProfileDataResult)
                        End If
                    End If
                End If
            Catch ex As System.Exception
                ' Any exception in the lookup or the write ends as a generic failure rather than
                ' reaching the caller; the message goes to the error log and the stack trace to
                ' AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", String.Format("The exception {0} occurred while attempting to set Profile data.", ex.Message))
                objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create Profile data: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProfileData", _
                String.Format("The Account Id: {0} has insufficient permissions to set profile data.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Create a profile item based on the details supplied.
    ''' </summary>
    ''' <param name="ProfileItemName">The name of the Profile Item.</param>
    ''' <param name="ProfileItemDescription">The description of the Profile Item.</param>
    ''' <param name="ProfileDataType">The type of Data for the Profile Item</param>
    ''' <param name="IsOptional">Set whether the profile item is optional when a user creates a profile item.</param>
    ''' <param name="SortOrder"></param>
    ''' <param name="Category"></param>
    ''' <returns>The Profile Item Id associated with the new profile item.</returns>
    ''' <remarks></remarks>
    Public Function CreateProfileItem(ByVal ProfileItemName As String, ByVal ProfileItemDescription As String, ByVal ProfileDataType As DataTypeEnum, ByVal IsOptional As Boolean, _
        ByVal SortOrder As Integer, ByVal Category As String) As SOLTAVIK.Helm.Response.Result

        ' Creates a new profile item definition owned by this account; SetProfileData reads such
        ' definitions from its Parent, so these are the items that this account's children can
        ' hold values for. It is gated by the UpdateAccount permission, not a permission of its
        ' own.
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim objResultPI As SOLTAVIK.Helm.Response.Result = Nothing
        Dim objProfileItem As ProfileItem = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", String.Format("Attempting to create a profile item for Account Id: {0}.", _accountId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then 'Prevent demo logins from performing an action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", "The current Login is for Demonstration only. An Account Profile item cannot be created.")
            objResult.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") = True Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", "Preparing to create the profile item.")
                ' objProfileItem goes in as Nothing and is read after a successful call, so Create
                ' must fill it by reference; SortOrder and Category are passed through without
                ' checks.
                objResultPI = ProfileItemEngine.GetInstance.Create(ProfileItemName, _
                                                                 ProfileItemDescription, _
                                                                 ProfileDataType, _
                                                                 IsOptional, _
                                                                 _accountId, _
                                                                 SortOrder, _
                                                                 Category, _
                                                                objProfileItem)
                If objResultPI.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", "Successfully created the profile item.")
                    objResult.SetResponse(ResponseStatus.Success, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                    objResult.SetInteger(objProfileItem.ProfileItemId)
                    ' The new item is appended only when the item list has already been loaded;
                    ' otherwise the field is left as Nothing and nothing is cached here.
                    If Not _profileItems Is Nothing Then
                        _profileItems.Add(objProfileItem)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", "Failed to create the profile item.")
                    objResult.SetResponse(ResponseStatus.Fail, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    objResult.AppendChild(objResultPI)
                End If
            Catch ex As System.Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", String.Format("The exception {0} occurred while attempting to create profile item.", ex.Message))
                objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create profile item: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateProfileItem", _
                String.Format("The Account Id: {0} has insufficient permissions to create profile item.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Delete an Account and all its dependents recursively.
    ''' </summary>
    ''' <param name="AccountID">The Account to be edited</param>
    ''' <returns>
    '''  False	The Account cannot be deleted.
    '''  True	The Account was successfully deleted.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function DeleteAccount(ByVal AccountID As Integer) As SOLTAVIK.Helm.Response.Result
        ' Delegates with ForceDelete False, so the plain overload never asks for a forced delete.
        Return DeleteAccount(AccountID, False)
    End Function

    ''' <summary>
    ''' Delete an Account and all its dependents recursively.
    ''' </summary>
    ''' <param name="AccountId">The Account to be edited</param>
    ''' <param name="ForceDelete">
    '''  Setting this parameter to true will cause a service to Forcefully delete a Device
    ''' 			regardless of whether it is being deliveried or installed.  
    ''' 		   <b>Use with extream caution</b></param>
    ''' <returns>
    '''  False	The Account cannot be deleted.
    '''  True	The Account was successfully deleted.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function DeleteAccount(ByVal AccountId As Integer, ByVal ForceDelete As Boolean) As SOLTAVIK.Helm.Response.Result

        ' Deletes an account that is either a customer of this account or one of its pending
        ' sign-ups; any other id fails with an AccountError. Notifications are queued first, using
        ' the account object that is about to be removed, and they are sent only after the delete
        ' has succeeded.
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim objResultPartial As SOLTAVIK.Helm.Response.Result = Nothing
        Dim objAccount As Account = Nothing
        ' Filled by QueueNotifications and flushed at the end of the method; they stay empty when
        ' the method fails before queuing.
        Dim objAlerts As New AlertCollection
        Dim objAccountMessages As New AccountMessageCollection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", String.Format("Attempting to delete Account Id {0}.", AccountId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then 'Prevent demo logins from performing an action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", "The current Login is for Demonstration only. An Account cannot be deleted.")
            objResult.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("DeleteAccount") = True Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", String.Format("Checking that that Account Id: {0} is a customer of Account Id {1}.", AccountId, _accountId))
                ' Both Customers(True) and the pending Signups are searched. Whichever Contains
                ' matches hands the Account back through objAccount, so the delete acts on the
                ' loaded object rather than on the raw id, and OrElse stops at the first match.
                If Me.Customers(True).Contains(AccountId, objAccount) = True OrElse _
                    Me.AccountSignup.Signups.Contains(AccountId, objAccount) = True Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", String.Format("Preparing to delete Account Id {0}.", AccountId))
                    ' The account being deleted is passed in two argument positions and this
                    ' account in the fourth. If queuing fails, Delete is skipped and the queuing
                    ' failure becomes the child result.
                    objResultPartial = ActionNotificationTemplate.QueueNotifications("DeleteCustomer", objAccount, objAccount, Me, objAlerts, objAccountMessages)
                    If objResultPartial.Status = ResponseStatus.Success Then
                        ' ForceDelete is passed straight through to the account's own Delete.
                        objResultPartial = objAccount.Delete(ForceDelete)
                    End If
                    If objResultPartial.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", _
                            String.Format("Successfully deleted Account Id {0}.", AccountId))
                        objResult.SetResponse(ResponseStatus.Success, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("accountname={0}", Me._accountName))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", _
                            String.Format("Failed to delete Account Id {0}.", AccountId))
                        objResult.AppendChild(objResultPartial)
                        objResult.SetResponse(ResponseStatus.Fail, 15, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountname={0}", Me._accountName))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", _
                        String.Format("Account Id: {0} is not a customer of Account Id {1}.", AccountId, Me._accountId))
                    objResult.SetResponse(ResponseStatus.Fail, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountname={0}", Me._accountName))
                    If Not objResultPartial Is Nothing Then
                        objResult.AppendChild(objResultPartial)
                    End If
                End If
            Catch ex As System.Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", String.Format("The exception {0} occurred while attempting to delete an Account.", ex.Message))
                objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete an Account: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteAccount", _
                String.Format("The Account Id: {0} has insufficient permissions to delete an Account.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
        ' Sending happens only when the whole delete succeeded, so a failed or refused delete
        ' sends nothing. If sending alerts fails, account messages are not saved. Either failure
        ' is attached as a child, but the overall status stays Success because the delete itself
        ' went through.
        If objResult.Status = ResponseStatus.Success Then
            objResultPartial = objAlerts.Send()
            If objResultPartial.Status = ResponseStatus.Success Then
                objResultPartial = objAccountMessages.Save()
                If objResultPartial.Status = ResponseStatus.Fail Then
                    objResult.AppendChild(objResultPartial)
                End If
            Else
                objResult.AppendChild(objResultPartial)
            End If
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Creates a new account Plan Template
    ''' </summary>
    ''' <param name="TemplateName"></param>
    ''' <param name="PlanTemplateRef"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function CreatePlanTemplate(ByVal TemplateName As String, ByRef PlanTemplateRef As PlanTemplate) As SOLTAVIK.Helm.Response.Result

        ' Creates a plan template named TemplateName for this account, returning it through
        ' PlanTemplateRef and its id through SetInteger. Only an account without a Parent may do
        ' this, and that is checked after the permission. Names must be unique within this
        ' account's PlanTemplates.
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim objPartialResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", String.Format("Attempting to create Plan Template {0} for Account Id {1}.", TemplateName, _accountId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then 'Prevent demo logins from performing an action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", "The current Login is for Demonstration only. A Plan Template cannot be created.")
            objResult.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("CreatePlanTemplate") = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", String.Format("Checking that Account Id {0} is the administrator Account.", _accountId))
            ' An account with no Parent counts as the administrator account here; any account that
            ' has a parent fails with PlanTemplateError before the Try is entered.
            If Me.Parent Is Nothing Then
                Try
                    ' For a duplicate name, ContainsName also sets PlanTemplateRef to the existing
                    ' template, so the caller gets a failed Result together with a filled
                    ' reference.
                    If Me.PlanTemplates.ContainsName(TemplateName, PlanTemplateRef) = True Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", String.Format("Unable to create the Plan Template {0} as a Plan Template of this name already exists.", TemplateName))
                        objResult.SetResponse(ResponseStatus.Fail, 30, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                    Else
                        ' The VoidInteger and the three False flags are the same for every
                        ' template created here; Create sets PlanTemplateRef, whose id is read on
                        ' success.
                        objPartialResult = PlanTemplateEngine.Create(Me._accountId, TemplateName, Structures.VoidValue.VoidInteger, False, False, False, PlanTemplateRef)
                        If objPartialResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", _
                            String.Format("Successfully created Plan Template Id {0} for Account Id {1}.", PlanTemplateRef.PlanTemplateId, _accountId))
                            objResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateSuccess")
                            objResult.SetInteger(PlanTemplateRef.PlanTemplateId)
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", String.Format("Failed to create Plan Template {0} for Account Id {1}.", TemplateName, _accountId))
                            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
                            objResult.AppendChild(objPartialResult)
                        End If
                    End If
                Catch ex As System.Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", String.Format("The exception {0} occurred while attempting to create a Plan Template.", ex.Message))
                    objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Template: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", String.Format("Unable to create Plan Template as Account Id {0} is not an administrative Account.", _accountId))
                objResult.SetResponse(ResponseStatus.Fail, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PlanTemplateError")
            End If
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreatePlanTemplate", _
                String.Format("The Account Id: {0} has insufficient permissions to create a Plan Template.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Enables a notification plugin for this account by creating a MessagePlugin record with the
    ''' given send and receive flags. If the plugin Guid is already configured for this account, the
    ''' method returns the same success code without touching the stored flags, so it cannot change
    ''' CanSend or CanReceive on an existing entry. Only a new configuration returns the plugin Key
    ''' through SetString.
    ''' </summary>
    Public Function SelectNotificationPlugin(ByVal PluginGuid As System.Guid, ByVal CanSend As Boolean, ByVal CanReceive As Boolean, ByVal CanReceiveDefault As Boolean) As SOLTAVIK.Helm.Response.Result

        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim objPartialResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim objMessagePlugin As MessagePlugin = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("Attempting to select Notification Plugin (Guid: {0}, Can Send: {1}, Can Receive {2}) for Account Id {3}.", _
                                                                                PluginGuid.ToString.ToUpper, CanSend.ToString, CanReceive.ToString, _accountId))
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then 'Prevent demo logins from performing an action.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", "The current Login is for Demonstration only. A Notification Plugin cannot be selected.")
            objResult.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") = True Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("Checking if the Plugin Guid {0} is available.", PluginGuid))
                ' The check takes both the Guid and this account's id, so an entry is looked up
                ' for this account specifically.
                If Me.MessagePlugins.Contains(PluginGuid, _accountId, objMessagePlugin) = False Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("Preparing to select the Plugin."))
                    objPartialResult = MessagePluginEngine.GetInstance.Create(PluginGuid, _accountId, CanSend, CanReceive, CanReceiveDefault, objMessagePlugin)
                    If objPartialResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("The Plugin Guid {0} has been succesfully configured for Account Id {1}.", PluginGuid, _accountId))
                        objResult.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                        objResult.SetString(objMessagePlugin.Key)
                        ' The local list is extended only when its backing field has already been
                        ' loaded; the add itself goes through the MessagePlugins property.
                        If Not _messagePlugins Is Nothing Then
                            Me.MessagePlugins.Add(objMessagePlugin)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("Failed to configure Plugin Guid {0} for Account Id {1}.", PluginGuid, _accountId))
                        objResult.SetResponse(ResponseStatus.Fail, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        objResult.AppendChild(objPartialResult)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("The Plugin Guid {0} has already been configured for Account Id {1}.", PluginGuid, _accountId))
                    ' For an already configured plugin, success is reported with no engine call
                    ' and no key on the Result.
                    objResult.SetResponse(ResponseStatus.Success, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                End If
            Catch ex As System.Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", String.Format("The exception {0} occurred while attempting to select a Notification Plugin.", ex.Message))
                objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to select a Notification Plugin: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SelectNotificationPlugin", _
                String.Format("The Account Id: {0} has insufficient permissions to select a Notification Plugin.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' This function will approve an Account
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Approve() As SOLTAVIK.Helm.Response.Result
        ' Approves a pending sign-up: it clears IsSignUp, optionally names the account from the
        ' parent's numbering, saves it and then pays its bills. It does no demo or permission
        ' check itself, because ApproveChild performs those before calling it. An account that is
        ' already approved gets success without being saved or billed again.
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        ' Holds the number used to build the name; it keeps its default of 0 when the parent has
        ' no prefix.
        Dim intNextAccountNumber As Integer
        Dim objProperty As AccountProperty
        Dim objPartialResult As SOLTAVIK.Helm.Response.Result
        Dim blnResult As Boolean = True

        objProperty = Nothing

        Try
            If IsSignUp = True Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Approve", String.Format("Approving account: {0}", AccountId))
                ' Cleared before Save so the saved record is no longer marked as a sign-up.
                IsSignUp = False
                ' Naming runs only when the parent defines a prefix. Example: prefix "AC" and a
                ' stored LastAccountNumber of "41" give 42 and the name "AC42", and with no stored
                ' property the first name is "AC1". A non-numeric stored value makes Integer.Parse
                ' throw, which the Catch reports as a failed approval.
                If Me.Parent.AccountNumberPrefix.Length <> 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Approve", "Auto-Generating the AccountName.")
                    objProperty = Me.Parent.GetProperty("LastAccountNumber")
                    If objProperty Is Nothing Then
                        intNextAccountNumber = 1
                    Else
                        intNextAccountNumber = Integer.Parse(objProperty.Value) + 1
                    End If
                    'Generate the account name based on the parents Account Number Prefix
                    Me.Name = String.Concat(Me.Parent.AccountNumberPrefix, intNextAccountNumber)
                End If
                objPartialResult = Save()
                If objPartialResult.Status = ResponseStatus.Fail Then
                    objResult.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    objResult.AppendChild(objPartialResult)
                    blnResult = False
                Else
                    ' The parent's counter is advanced only after this account has saved, so a
                    ' failed save does not use up a number.
                    Me.Parent.SetProperty("LastAccountNumber", DataTypeEnum.Integer, intNextAccountNumber.ToString())
                End If
                If blnResult = True Then
                    ' Bills are paid only after the save succeeds; if payment fails, the Result
                    ' fails even though the account has already been saved.
                    objPartialResult = Me.Billing.PayBills(True)
                    If objPartialResult.Status = ResponseStatus.Fail Then
                        objResult.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        objResult.AppendChild(objPartialResult)
                        blnResult = False
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Approve", String.Format("Account '{0}' is already approved.", AccountId))
            End If

            ' Reached both after a fresh approval and for an account that was already approved;
            ' both get the same success code.
            If blnResult = True Then
                objResult.SetResponse(ResponseStatus.Success, 30, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Approve", String.Format("The exception '{0}' occurred while attempting to approve an Account.", ex.Message))
            objResult.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to approve an Account: {0}.", ex.StackTrace)
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' This function will approve the AccountRef, which must be a child of the current account.
    ''' </summary>
    ''' <param name="AccountRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ApproveChild(ByRef AccountRef As Account) As SOLTAVIK.Helm.Response.Result
        ' Approves AccountRef only if it is among this account's pending sign-ups and the demo and
        ' UpdateAccount checks pass, then queues and sends the CreateCustomer notifications.
        ' blnResult records whether any check or the approval failed, so the notification and
        ' success steps run only when everything passed.
        Dim objResult As New SOLTAVIK.Helm.Response.Result
        Dim objPartialResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim blnResult As Boolean = True
        Dim objAlerts As New AlertCollection
        Dim objAccountMessages As New AccountMessageCollection

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then 'Prevent demo logins from performing an action.
            objResult.SetResponse(ResponseStatus.Fail, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            blnResult = False
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") = False Then
            objResult.SetResponse(ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            blnResult = False
        ElseIf Me.AccountSignup.Signups.Contains(AccountRef) Then
            objPartialResult = AccountRef.Approve()
            If objPartialResult.Status = ResponseStatus.Fail Then
                objResult.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                objResult.AppendChild(objPartialResult)
                blnResult = False
            End If
        Else
            objResult.SetResponse(ResponseStatus.Fail, 56, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
            objResult.AdvancedErrors = "The Account is not a child Account."
            blnResult = False
        End If
        If blnResult = True Then
            ' This account is passed in both the third and fourth positions, while the new
            ' customer comes first.
            objPartialResult = ActionNotificationTemplate.QueueNotifications("CreateCustomer", AccountRef, Me, Me, objAlerts, objAccountMessages)
            If objPartialResult.Status = ResponseStatus.Success Then
                ' The results of sending alerts and saving messages are attached as children
                ' whatever their status, as is a queuing failure. None of them change the Success
                ' status set below, so the approval is reported as successful even when
                ' notification fails.
                objResult.AppendChild(objAlerts.Send())
                objResult.AppendChild(objAccountMessages.Save())
            Else
                objResult.AppendChild(objPartialResult)
            End If
        End If
        If blnResult = True Then
            objResult.SetResponse(ResponseStatus.Success, 30, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
        End If

        Return objResult
    End Function

#End Region

End Class
