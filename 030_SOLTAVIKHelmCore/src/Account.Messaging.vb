Imports SOLTAVIK.Helm.RegistrarBase
Imports SOLTAVIK.Helm.ReportEngine
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base.Exceptions
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Notification

Partial Public NotInheritable Class Account
    Inherits HelmDataObject

#Region " Class Constants "

#End Region

#Region " Class Member Declarations "

#End Region

#Region " Class Property Declarations "

#Region " Getters / Setters "

    ''' <summary>
    ''' The checks run in a fixed order: demo login, then the CreateActionNotificationTemplate
    ''' permission, then a duplicate check on Description and Action name. A template is created
    ''' only when all three pass.
    ''' </summary>
    Private Function CreateActionNotificationTemplate(ByVal Description As String, ByRef ActionRef As Action, ByVal InternalSubject As String, ByVal InternalMessage As String, ByVal SendInternal As Boolean, ByVal Enabled As Boolean, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result

        Dim objResult As New Result
        Dim objActionNotificationTemplateResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", String.Format("Attempting to create an Action Notification Template for Account Id {0}.", _accountId))

        ' Ensure that this is not a demonstration account.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", "The current Login is for Demonstration only. An Action Notification Template cannot be created.")
            objResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The operation was not Successful.
        ElseIf PermissionEngine.GetInstance.CheckPermission("CreateActionNotificationTemplate") Then

            Try

                ' Validate if an Action Notification Template with the same Action exists.
                If ActionNotifications.Contains(Description, ActionRef.Name, ActionNotificationTemplateRef) Then

                    ' A template matching this Description and Action name already exists, so
                    ' nothing is created and error 6 is returned.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", String.Format("Unable to create Action Notification Template for Account Id {0} as the Action Notification Template {1} has the same description already exists.", _accountId, ActionNotificationTemplateRef.TemplateId))
                    objResult.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                    ' The operation was not Successful.

                Else

                    ' Attempt to create the Action Notification Template.
                    objActionNotificationTemplateResult = ActionNotificationTemplateEngine.GetInstance.Create(-1, InternalSubject, InternalMessage, SendInternal, Enabled, _accountId, Description, ActionRef.Name, ActionNotificationTemplateRef)

                    ' Was the creation of the Action Notification Template successful?
                    If objActionNotificationTemplateResult.Status = ResponseStatus.Success Then
                        ' The creation of the Action Notification Template was successful.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", String.Format("Successfully create Action Notification Template (Action Notification Template Id: {0}, Template Id: {1}, Account Id {2}.", ActionNotificationTemplateRef.ActionNotificationTemplateId, ActionNotificationTemplateRef.TemplateId, ActionNotificationTemplateRef.AccountId))
                        objResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess", String.Concat("actionname=", ActionRef.Name))
                        ' The new template is added to the held collection only when that
                        ' collection is not Nothing.
                        If Not _actionNotificationTemplates Is Nothing Then
                            _actionNotificationTemplates.Add(ActionNotificationTemplateRef)
                        End If
                    Else
                        ' The creation of the Action Notification Template was not successful.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", String.Format("Failed to create an Action Notification Template against Action {0} for Account Id {1}.", ActionRef.Name, _accountId))
                        objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError", String.Concat("actionname=", ActionRef.Name))
                        ' The engine's own result is attached so the caller sees the
                        ' underlying cause, not just the generic error.
                        objResult.AppendChild(objActionNotificationTemplateResult)
                    End If

                End If

            Catch objException As Exception

                ' Exceptions are reported through the Result with the stack trace in
                ' AdvancedErrors, and the function does not rethrow them.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", String.Format("The exception {0} occurred while attempting to create an Action Notification Template.", objException.Message))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Action Notification Template: {0}.", objException.StackTrace)
                ' The operation was not Successful.

            End Try

        Else

            ' The log records the current login's Account Id, which need not be this Account's
            ' _accountId.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateActionNotification", String.Format("The Account Id: {0} has insufficient permissions to create an Action Notification Template.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            ' The operation was not Successful.

        End If

        Return objResult

    End Function

    ''' <summary>
    ''' The demo and permission checks run first, in that order, so a demo login gets code 5
    ''' even when it holds the UpdateAccount permission.
    ''' </summary>
    Public Function SetAccountNumberPrefix(ByVal Prefix As String) As Result

        Dim objResult As New Result
        Dim objResponseResult As Result = Nothing
        Dim objAccountPropertyList As New AccountPropertyCollection
        Dim blnHasError As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAccountNumberPrefix", String.Format("Attempting to set the Account Number Prefix for Account Id {0}.", _accountId))

        ' Ensure that this is not a demonstration account.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAccountNumberPrefix", "The current Login is for Demonstration only. An Account Number Prefix cannot be set.")
            objResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The operation was not Successful.
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

            Try

                ' Set the AccountNumberPrefix property
                objResponseResult = AccountPropertyEngine.GetInstance.GetAccountProperties(Structures.VoidValue.VoidInteger, objAccountPropertyList)
                If objResponseResult.Status = ResponseStatus.Success Then

                    For Each objAccountProperty As AccountProperty In objAccountPropertyList

                        ' Only another Account's prefix blocks the change, compared
                        ' case-insensitively with the invariant culture. Setting "abc" when
                        ' another Account holds "ABC" fails, while re-setting this Account's
                        ' own prefix does not.
                        If objAccountProperty.AccountId <> _accountId AndAlso String.Compare(objAccountProperty.Name, "AccountNumberPrefix", True, Globalization.CultureInfo.InvariantCulture) = 0 AndAlso String.Compare(objAccountProperty.Value, Prefix, True, Globalization.CultureInfo.InvariantCulture) = 0 Then
                            objResult.SetResponse(ResponseStatus.Failure, 41, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            ' The operation was not Successful.
                            blnHasError = True
                            ' One clash is enough, so the scan stops at the first match.
                            Exit For
                        End If

                    Next

                Else

                    ' If the existing properties cannot be read, no prefix is set and the
                    ' lookup result is appended for the caller.
                    blnHasError = True
                    ' The operation was not Successful.
                    objResult.AppendChild(objResponseResult)

                End If

                ' SetProperty runs only after the lookup succeeded and no other Account uses
                ' the prefix.
                If Not blnHasError Then
                    objResponseResult = SetProperty("AccountNumberPrefix", SOLTAVIK.Base.Enumerators.DataTypeEnum.String, Prefix)
                    If objResponseResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAccountNumberPrefix", String.Format("Successfully set the Account Number Prefix for Account Id {0}.", _accountId))
                        objResult.SetResponse(ResponseStatus.Success, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAccountNumberPrefix", String.Format("Failed to set the Account Number Prefix for Account Id {0}.", _accountId))
                        objResult.SetResponse(ResponseStatus.Failure, 42, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    End If
                End If

            Catch objException As Exception

                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "SetAccountNumberPrefix", String.Format("The exception {0} occurred while attempting to set the Account Number Prefix.", objException.Message))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Account Number Prefix: {0}.", objException.StackTrace)
                ' The operation was not Successful.

            End Try

        Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAccountNumberPrefix", String.Format("The Account Id: {0} has insufficient permissions to set an Account Number Prefix.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            ' The operation was not Successful.

        End If

        Return objResult

    End Function

#End Region

    ''' <summary>
    ''' Only the reference is stored here, with no check on ParentRef.
    ''' </summary>
    Friend Sub SetParent(ByRef ParentRef As Account)
        _parent = ParentRef
    End Sub

#End Region

#Region " Class Method Declarations "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Connects an Account to the Helm Core system.</summary>
    ''' <remarks>
    ''' </remarks>
    ''' <param name="AccountName">A String representing the Account Name being used to connect to the Helm Core system.</param>
    ''' <param name="AccountPassword">A String representing the Password being used to connect to the Helm Core system.</param>
    ''' <param name="LoginRef">The Login that has been created.</param>
    ''' -----------------------------------------------------------------------------
    Public Overloads Shared Function Connect(ByVal AccountName As String, ByVal AccountPassword As String, ByRef LoginRef As Login) As Result

        Dim objResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("Attempting Login for Account {0}.", AccountName))

        ' The licence check sits outside the Try, so UnlicensedProductException reaches the
        ' caller instead of becoming a Failure Result.
        If Not SOLTAVIK.Helm.Licensing.LicenceEngine.GetInstance.IsValid(SOLTAVIK.Helm.Licensing.LicenceEngine.LicenceTypeEnum.ServerLicence) Then
            Throw New UnlicensedProductException("Invalid Control Server Licence")
        End If

        Try

            ' Only the AccountOnly login mode is accepted here. Any other mode returns
            ' LoginError 6 without attempting a login.
            If SystemSetting.LoginMode = LoginModeEnum.AccountOnly Then

                ' LoginRef is filled by the LoginEngine call, and its Result is returned
                ' unchanged.
                objResult = LoginEngine.GetInstance.Login("!$%NULL%$!", AccountName, AccountPassword, LoginRef)

            Else

                ' Generate an 'Invalid' Response.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("Unable to Login using Mode {0} as this connection mechanism requires Mode {1}.", SystemSetting.LoginMode, LoginModeEnum.AccountOnly))
                objResult = New Result
                objResult.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError")

            End If

        Catch ex As Exception

            ' Exceptions from the login attempt become a Generic failure, with the stack trace
            ' in AdvancedErrors rather than rethrown.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("The exception {0} occurred while attempting to login using the Account Only Login mode.", ex.Message))
            objResult = New Result
            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to login using the Account Only Login mode: {0}.", ex.StackTrace)

        End Try

        ' Return the result of the Login request.
        Return objResult

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Sends a message to the specified Account/s.
    ''' </summary>
    ''' <param name="Subject">The subject of the message.</param>
    ''' <param name="MessageBody">The message body of the message to be sent.</param>
    ''' <param name="NotificationType">The MessageTypeEnum representing the Type of message to be sent.</param>
    ''' <param name="Priority">The MessagePriorityEnum representing the Priority of the message to be sent.</param>
    ''' <param name="ExpiryDate">A Long representing the Expiry Date of the message to be sent.</param>
    ''' <param name="Level">The level to which the message is to be delivered to Accounts that are descendent Accounts.</param>
    ''' <param name="AccountIds">The Accounts to send the message to.</param>
    ''' <param name="IncludeAllCustomers">A value indicating if all Child Accounts of a direct Account should be included.</param>
    ''' <param name="NotificationParameters">Parameters for Notification Templates.</param>
    ''' <returns>A Result object indicating success or failure with additional error information where relevant.</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Function SendMessage(ByVal Subject As String, ByVal MessageBody As String, ByVal NotificationType As MessageTypeEnum, ByVal Priority As MessagePriorityLevelEnum, ByVal ExpiryDate As Long, ByVal Level As MessageDeliveryOptionsEnum, ByVal AccountIds As Text.StringBuilder, ByVal IncludeAllCustomers As Boolean, ByVal NotificationParameters As NotificationCollection) As Result

        Dim objResult As New Result
        Dim objResponseResult As Result = Nothing
        Dim objSuccess As Boolean = True
        Dim objPlugin As SOLTAVIK.Notification.NotificationPlugin = Nothing
        Dim objDestination As New AccountCollection
        Dim objAccountRef As Account = Nothing
        Dim objChildAccounts As New AccountCollection
        Dim objMessageRef As Message = Nothing
        Dim objProperty As SendProperty = Nothing
        Dim objReceiveProperty As ReceiveProperty = Nothing
        Dim objParameters As SOLTAVIK.Notification.Parameters.InitializationParameterCollection = Nothing
        Dim objDestinationParameters As SOLTAVIK.Notification.Parameters.InitializationParameterCollection = Nothing
        Dim objDeliveryParameters As SOLTAVIK.Notification.Parameters.InitializationParameterCollection = Nothing
        Dim objContainsTags As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Attempting to send message.")

        ' Determine if the Login is Demo.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "The current Login is for Demonstration only. A Message cannot be sent.")
            objResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' The operation was not Successful.
        ElseIf PermissionEngine.GetInstance.CheckPermission("CreateMessage") Then

            Try

                ' Determine if the Subject contains tags and replace subsequently if present.
                objContainsTags = Subject.IndexOf("[$") <> -1 OrElse Subject.IndexOf("[@") <> -1

                ' Perform pre-processing based on the Notification Delivery option
                Select Case Level
                    Case Core.MessageDeliveryOptionsEnum.Individual

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Processing recipients for individual delivery.")

                        ' Length is used as the condition, so an empty builder skips
                        ' individual selection and, without children, ends in failure 55.
                        If Not AccountIds Is Nothing AndAlso AccountIds.Length Then
                            ' An individual has been selected.

                            ' Determine if there are multiple Recipients selected.
                            Dim objRecipients As String() = AccountIds.ToString.Split("¬".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                            ' Each entry is converted to Integer by the For Each itself, so
                            ' "12¬34¬" yields Accounts 12 and 34 with the empty tail dropped,
                            ' while a non-numeric entry throws and the outer Catch turns the
                            ' whole send into a Generic failure.
                            For Each strRecipient As Integer In objRecipients
                                ' Process the selected individuals.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Adding recipient Account {0}.", strRecipient))
                                ' Ids that fail lookup or return no Account are skipped
                                ' silently rather than failing the send.
                                objResponseResult = AccountEngine.GetInstance.GetAccount(strRecipient, objAccountRef)
                                If objResponseResult.Status = ResponseStatus.Success AndAlso Not objAccountRef Is Nothing Then
                                    ' This is a valid Account.
                                    objDestination.Add(objAccountRef)
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Successfully added recipient Account Id {0}.", objAccountRef.AccountId))
                                End If
                            Next

                            ' Children are collected only after every selected Account is
                            ' resolved, and they are appended after the direct recipients.
                            If IncludeAllCustomers Then

                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Adding child Accounts to include all Customers.")
                                ' Add all child Account recipients if required.
                                For Each objAccount As Account In objDestination
                                    ' IncludeAllCustomers is always True inside this block, so
                                    ' Customers is always called with True here.
                                    objChildAccounts.AddRange(objAccount.Customers(IncludeAllCustomers))  ' Get all child Accounts.
                                Next
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Finished adding child Accounts to include all Customers.")

                            End If

                        End If

                    ' AccountIds is ignored for this option, and the recipients are this
                    ' Account's own Customers. Any Level other than Individual or AllChildren
                    ' adds nobody and ends in failure 55.
                    Case Core.MessageDeliveryOptionsEnum.AllChildren

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Processing recipients for delivery to all children.")
                        ' The Customers here are those of this Account, not of any selected
                        ' recipient.
                        objChildAccounts.AddRange(Customers(IncludeAllCustomers))  ' Get all child Accounts.

                End Select

                ' Check if any child Accounts have been selected.
                If objChildAccounts.Count Then objDestination.AddRange(objChildAccounts)

                ' Error 55 means neither direct recipients nor children were found.
                If objDestination.Count = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "No destination Accounts have been configured to receive the message.")
                    objResult.SetResponse(ResponseStatus.Failure, 55, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    ' The operation was not Successful.
                Else

                    ' Create the Internal Account Message
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Preparing to create internal message.")
                    ' Only the Subject is checked for "[$" or "[@" tags, and that one flag
                    ' governs both parts. Without tags a single Message is created here and
                    ' shared by every recipient, so tags in the body alone are sent
                    ' unreplaced. With tags, creation waits for the loop, and each recipient
                    ' gets its own Message with Subject and body both replaced.
                    If Not objContainsTags Then
                        objResponseResult = MessageEngine.GetInstance.Create(_accountId, Subject, NotificationType, Priority, MessageBody, ExpiryDate, objMessageRef)
                    End If

                    ' Create one or more Internal and external Account Messages
                    If (objContainsTags OrElse Not objResponseResult Is Nothing AndAlso objResponseResult.Status = ResponseStatus.Success) Then

                        For Each objAccountRef In objDestination

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Preparing to send internal message to Account Id {0}.", objAccountRef.AccountId))

                            ' Replace tags if required.
                            If objContainsTags Then objResponseResult = MessageEngine.GetInstance.Create(_accountId, TagTextEngine.GetInstance.ReplaceTags(Me, Me, objAccountRef, Me, Subject), NotificationType, Priority, TagTextEngine.GetInstance.ReplaceTags(Me, Me, objAccountRef, Me, MessageBody), ExpiryDate, objMessageRef)
                            ' Check if message has been created
                            If Not objMessageRef Is Nothing AndAlso (Not objContainsTags OrElse (Not objResponseResult Is Nothing AndAlso objResponseResult.Status = ResponseStatus.Success)) Then

                                ' Create the Account Message for the individual Account
                                objResponseResult = AccountMessageEngine.GetInstance.Create(objMessageRef, objAccountRef.AccountId)
                                ' A failed Account Message clears objSuccess. That skips the
                                ' plugins for this recipient and stops the loop below, and
                                ' recipients already handled keep what was sent to them.
                                If objResponseResult.Status = ResponseStatus.Failure Then

                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Failed to send internal message to Account Id {0}.", objAccountRef.AccountId))
                                    ' There was no created Account Message.
                                    objSuccess = False
                                    objResult.AppendChild(objResponseResult)

                                End If

                            Else

                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Failed to create internal message for Account Id {0}.", objAccountRef.AccountId))
                                ' There was no created Message.
                                objSuccess = False
                                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                                If Not objResponseResult Is Nothing Then objResult.AppendChild(objResponseResult)

                            End If

                            ' Determine which Notification Plugins should be used to send the message to the Recipient and perform the required actions.
                            If objSuccess AndAlso Not NotificationParameters Is Nothing Then

                                ' Send a Message to the Recipient using each enabled Notification Plugin.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Preparing to send message via selected Notification Plugins.")
                                ' Only the recipient's own plugins are considered. Each is
                                ' used only when the recipient can receive through it and the
                                ' caller supplied parameters for its Guid.
                                For Each objMessagePluginRef As MessagePlugin In objAccountRef.MessagePlugins

                                    If objMessagePluginRef.CanReceive AndAlso Not NotificationParameters.Item(objMessagePluginRef.PluginGuid) Is Nothing Then

                                        ' The user has asked to receive the message via this Notification Plugin.
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Plugin Guid {0} is configured for Account Id {1} to receive.", objMessagePluginRef.PluginGuid, objAccountRef.AccountId))

                                        ' Retrieve the Notification Plugin that is to be used.
                                        objPlugin = SystemSetting.AvailablePlugins.Item(objMessagePluginRef.PluginGuid)
                                        ' A plugin Guid not present in the available plugins
                                        ' is skipped without any response being set.
                                        If Not objPlugin Is Nothing Then

                                            ' Configure the Parameters used by the Plugin.
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Succesfully loaded Plugin.")

                                            ' Set the Source Parameters
                                            objParameters = objPlugin.Notification.SourceParameters
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Configuring Source parameters for Plugin.")
                                            ' Source values come from the sending Account's
                                            ' SendProperties, keyed by _accountId. A parameter
                                            ' with no stored property keeps whatever value the
                                            ' collection already holds.
                                            For Each objParameter As SOLTAVIK.Notification.Parameters.InitializationParameter In objParameters
                                                ' Set each parameters value if the property is set.
                                                objProperty = objMessagePluginRef.SendProperties.Entry(objParameter.Name, objMessagePluginRef.PluginGuid, _accountId)
                                                If Not objProperty Is Nothing Then
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Setting Source Parameter (Name: {0}, Value: {1}.", objParameter.Name, objProperty.Value))
                                                    ' Tags in stored property values are replaced per
                                                    ' recipient, with Nothing as the fourth argument
                                                    ' where the message text passes Me.
                                                    objParameter.Value = TagTextEngine.GetInstance.ReplaceTags(Me, Me, objAccountRef, Nothing, objProperty.Value)
                                                End If
                                            Next

                                            ' Set the Destination Parameters
                                            objDestinationParameters = objPlugin.Notification.DestinationParameters
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Configuring Destination parameters for Plugin.")
                                            For Each objParameter As SOLTAVIK.Notification.Parameters.InitializationParameter In objDestinationParameters
                                                ' Set each parameters value if the property is set.
                                                objReceiveProperty = objAccountRef.MessagePlugin(objMessagePluginRef.PluginGuid).ReceiveProperties.Entry(objParameter.Name, objMessagePluginRef.PluginGuid, objAccountRef.AccountId)
                                                If Not objReceiveProperty Is Nothing Then
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Setting Destination Parameter (Name: {0}, Value: {1}.", objParameter.Name, objReceiveProperty.Value))
                                                    objParameter.Value = TagTextEngine.GetInstance.ReplaceTags(Me, Me, objAccountRef, Nothing, objReceiveProperty.Value)
                                                End If
                                            Next

                                            ' Set the Delivery Parameters
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Configuring Delivery parameters for Plugin.")
                                            objDeliveryParameters = objPlugin.Notification.DeliveryParameters
                                            For Each objParameter As SOLTAVIK.Notification.Parameters.InitializationParameter In objDeliveryParameters
                                                ' Set each parameters value if the property is set.
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Setting the Delivery Parameter (Name: {0}, Value: {1}).", objParameter.Name, objParameter.Value))
                                                ' Unlike source and destination parameters, every
                                                ' delivery parameter is always overwritten, from the
                                                ' caller's NotificationParameters entry for this
                                                ' plugin.
                                                objParameter.Value = TagTextEngine.GetInstance.ReplaceTags(Me, Me, objAccountRef, Nothing, NotificationParameters.Item(objMessagePluginRef.PluginGuid).Parameters.Entry(objParameter.Name).Value)
                                            Next

                                            ' Initialise the Plugin.
                                            objResponseResult = objPlugin.Notification.Initialize()

                                            ' Send runs only when Initialize fully succeeds.
                                            ' Otherwise the Initialize result is what the check
                                            ' below reports.
                                            If objResponseResult.AllStatus = ResponseStatus.Success Then

                                                ' Execute the Plugin.
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Preparing to send message via the Notification Plugin.")
                                                objResponseResult = objPlugin.Notification.Send()

                                            End If

                                            If objResponseResult.AllStatus = ResponseStatus.Success Then
                                                ' The plugin has been run successfully.
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "Successfully sent message to required recipients.")
                                                ' The top-level response is overwritten for each
                                                ' plugin and recipient, so the last plugin run
                                                ' decides it. Earlier plugin failures remain only as
                                                ' appended children.
                                                objResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                                            Else
                                                ' An error occurred while running the Plugin.
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", "failed to send message to required recipients.")
                                                ' A plugin failure does not clear objSuccess, so the
                                                ' remaining plugins and recipients are still
                                                ' processed.
                                                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                                                objResult.AppendChild(objResponseResult)
                                            End If

                                        End If

                                    End If

                                Next

                            End If

                            ' Processing stops at the first recipient whose internal Account
                            ' Message failed, and later recipients receive nothing.
                            If Not objSuccess Then
                                ' Exit the loop.
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Failed to send message to Account Id {0}.", objAccountRef.AccountId))
                                Exit For
                            End If

                        Next

                    Else

                        ' Reached only when the shared untagged Message could not be created,
                        ' so nobody receives anything.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("Failed to send internal message from Account Id {0}.", _accountId))
                        objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        ' The operation was not Successful.
                        objResult.AppendChild(objResponseResult)

                    End If

                End If

            Catch objException As Exception

                ' Exceptions end the whole send as a Generic failure, and messages already
                ' created for earlier recipients are not undone.
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("The exception {0} occurred while attempting to send a message.", objException.Message))
                objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to send a message: {0}", objException.StackTrace)
                ' The operation was not Successful.

            End Try

        Else
            ' The log records the current login's Account Id rather than this Account's.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SendMessage", String.Format("The Account Id: {0} has insufficient permissions to send a Message.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            ' The operation was not Successful.
        End If

        ' When every internal message succeeds and no plugin runs, no response is set here,
        ' and the Result is returned as constructed.
        Return objResult

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Creates a Login.
    ''' </summary>
    ''' <param name="LoginName">The Login to be created.</param>
    ''' <param name="LoginPassword">The Password for the Login.</param>
    ''' <param name="FirstName">The first name to be associated with the Login.</param>
    ''' <param name="LastName">The last name to be associated with the Login.</param>
    ''' <param name="EmailAddress">The email address to be associated with the Login.</param>
    ''' <param name="LoginCulture">The Culture that the Login uses.</param>
    ''' <param name="IsAdministrator">A Boolean value indicating if the Login has Administrator rights or not.</param>
    ''' <param name="IsDemo">A Boolean value indicating if the Login is a Demonstration Mode.</param>
    ''' <param name="AssignedRole">The Login's assigned Role.</param>
    ''' <param name="LoginRef">A Login object representing the Login.</param>
    ''' <returns>A Result object indicating success or failure with additional error information where relevant.</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Function CreateLogin(ByVal LoginName As String, ByVal LoginPassword As String, ByVal FirstName As String, ByVal LastName As String, ByVal EmailAddress As String, ByVal LoginCulture As String, ByVal IsAdministrator As Boolean, ByVal IsDemo As Boolean, ByVal AssignedRole As LoginRole, ByRef LoginRef As Login) As Result
        ' This overload passes this Account to the wider overload, placed just before
        ' AssignedRole.
        Return CreateLogin(LoginName, LoginPassword, FirstName, LastName, EmailAddress, LoginCulture, IsAdministrator, IsDemo, Me, AssignedRole, LoginRef)  ' Add the Login and return the result.
    End Function

#End Region

End Class
