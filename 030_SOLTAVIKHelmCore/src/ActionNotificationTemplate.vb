' Holds an account's notification template for one named action, and turns an action on an item
' into queued alerts and internal account messages. QueueNotifications reads the action
' definitions from an XML file through GetActions and looks up the named action's Propogation
' value, which decides which accounts receive the notification. For each target it calls the
' shared QueueNotification, which fills copies of every enabled template's subject, message and
' plugin properties with tag values for that source, target and referrer. Nothing is sent here:
' alerts and account messages are only appended to the two collections passed by reference. Save
' and Delete persist the template through the base class and ActionNotificationTemplateEngine, and
' both are guarded by permission checks.
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Instances can only be created by code in the same assembly, because the constructor is Friend.
''' On top of the base template fields, each instance keeps its own id, its owning account id, a
''' description and the name of the action it answers.
''' </summary>
Public NotInheritable Class ActionNotificationTemplate
    Inherits NotificationTemplate

#Region " Constructors "
    ''' <summary>
    ''' Passes the shared template fields to NotificationTemplate and keeps the fields specific to
    ''' an action template. An ActionNotificationTemplateId of -1 marks a template that is not yet
    ''' stored, and Save later relies on this through IsNew. Any other value, including 0, is
    ''' treated as an existing record.
    ''' </summary>
    Friend Sub New(ByVal ActionNotificationTemplateId As Integer, _
                    ByVal TemplateId As Integer, _
                    ByVal InternalSubject As String, _
                    ByVal InternalMessage As String, _
                    ByVal SendInternal As Boolean, _
                    ByVal Enabled As Boolean, _
                    ByVal AccountId As Integer, _
                    ByVal Description As String, _
                    ByVal Action As String, _
                    ByVal CreationDate As Date, _
                    ByVal LastModifiedDate As Date)
        MyBase.New(TemplateId, InternalSubject, InternalMessage, SendInternal, Enabled, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _actionNotificationTemplateId = ActionNotificationTemplateId
        _accountId = AccountId
        _description = Description
        _action = Action

        IsNew = (_actionNotificationTemplateId = -1)
    End Sub
#End Region

#Region " Implementations "

#Region " Public Properties "

    ''' <summary>
    ''' Store identity of this action template. It is -1 until Save receives an id back from the
    ''' engine, which then replaces it.
    ''' </summary>
    Public ReadOnly Property ActionNotificationTemplateId() As Integer
        Get
            Return _actionNotificationTemplateId
        End Get
    End Property


    ''' <summary>
    ''' Id of the owning account. Parent loads that account, and Save uses its ActionNotifications
    ''' to reject duplicates.
    ''' </summary>
    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property


    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            ' The value is only taken when it differs by a case-sensitive comparison and the
            ' current login holds UpdateActionNotificationTemplate. Otherwise the assignment is
            ' silently dropped and IsDirty stays as it was. For example, changing "Signup" to
            ' "signup" counts as a change, while assigning the same text again does not mark the
            ' template dirty.
            If String.Compare(value, _description, False) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateActionNotificationTemplate") = True Then
                _description = value
                IsDirty = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Name of the action this template answers. QueueNotifications passes the same name to
    ''' GetAction on an account's ActionNotifications to find templates, and Save pairs it with
    ''' Description for the duplicate check.
    ''' </summary>
    Public ReadOnly Property Action() As String
        Get
            Return _action
        End Get
    End Property


    Public ReadOnly Property Parent() As Account
        Get
            ' Loaded on first read through AccountEngine, which fills _parent by reference. If the
            ' lookup leaves it Nothing, the next read tries again instead of caching the miss.
            If _parent Is Nothing Then AccountEngine.GetInstance.GetAccount(_accountId, _parent)

            Return _parent
        End Get
    End Property


    Public ReadOnly Property TemplateProperties() As NotificationTemplatePropertyCollection
        Get
            ' Built and filled once, on first read, for this template's id. Later reads return the
            ' same collection, so property records stored by other code after that are not seen by
            ' this instance. For a template that is not yet saved, the engine is asked for the
            ' properties of id -1.
            If _templateProperties Is Nothing Then
                _templateProperties = New NotificationTemplatePropertyCollection(ActionNotificationTemplateId)
                NotificationTemplatePropertyEngine.GetInstance.GetNotificationTemplateProperties(_actionNotificationTemplateId, _templateProperties)
                Return _templateProperties
            Else
                Return _templateProperties
            End If
        End Get
    End Property


    ''' <summary>
    ''' The id in text form: 42 gives "42", and every template that is not yet saved yields "-1".
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return _actionNotificationTemplateId.ToString
        End Get
    End Property

    ''' <summary>
    ''' Entry point for one action on one item. It finds the action definition by name, then uses
    ''' its Propogation value to choose the target accounts, and queues notifications for each
    ''' target through the shared QueueNotification. Source's enabled templates for the action are
    ''' used for every target except in case 10, where each ancestor uses its own. Item and Referrer
    ''' are passed unchanged to every call for tag replacement. Cases with several targets stop at
    ''' the first failing target, and anything already queued for earlier targets stays in AlertsRef
    ''' and AccountMessagesRef.
    ''' </summary>
    Public Shared Function QueueNotifications( _
                                ByVal Action As String, _
                                ByVal Item As Base.HelmObjectBase, _
                                ByVal Source As Account, _
                                ByVal Referrer As Account, _
                                ByRef AlertsRef As AlertCollection, _
                                ByRef AccountMessagesRef As AccountMessageCollection) As Response.Result
        Dim Ret As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim InnerRet As SOLTAVIK.Helm.Response.Result = Nothing

        Dim Actions As ActionCollection = Nothing

        Dim InnerAction As Core.Action = Nothing

        Dim TargetAccount As Account = Nothing
        Dim TargetAccounts As ActionNotificationTemplateCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", "Attempting to send Action Notifications.")

        ' GetActions reads and parses the XML file again on every call. A missing file gives an
        ' empty collection, and a parse error gives a partly filled one rather than an exception.
        Actions = ActionNotificationTemplate.GetActions

        ' With no action definitions at all, nothing is queued and the call counts as success with
        ' code 3. An unknown action name below gets the same outcome.
        If Actions.Count = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", "No Actions were found.")
            Ret.SetResponse(Response.ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
            Return Ret
        End If

        ' Lookup by action name. The check below relies on the indexer giving Nothing for a name
        ' that is not defined.
        InnerAction = Actions(Action)

        If InnerAction Is Nothing Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Unable to find Action {0} in Action Document.", Action))
            Ret.SetResponse(Response.ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
            Return Ret
        End If

        ' Each case value selects a fixed set of targets. A value not listed here queues nothing
        ' and returns the Result created at the start of the method.
        Select Case InnerAction.Propogation
            Case 64
                ' The target is the Referrer, which is also passed as the referrer, so tags for
                ' the target and for the referrer resolve against the same account. The shared
                ' overload's Result is returned unchanged, with code 3 when Source has no enabled
                ' templates and code 2 otherwise.
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()
                Ret = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Referrer, Referrer, AlertsRef, AccountMessagesRef)

            Case 1
                ' Item must be an Account here. CType raises InvalidCastException for any other
                ' HelmObjectBase, and this method does not catch it.
                TargetAccount = CType(Item, Account)
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()
                Ret = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

            Case 2
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()
                ' Source notifies itself: it is passed as both sender and target, so target tags
                ' resolve to Source's own data.
                Ret = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Source, Referrer, AlertsRef, AccountMessagesRef)

            Case 4
                ' Only the immediate parent is notified. With no parent this case fails with code
                ' 2 and nothing is queued.
                If Source.HasParent Then
                    TargetAccount = Source.Parent
                    TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()
                    Ret = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Unable to send notification(s) to all parent Accounts for Account Id {0} as this Account does not have a parent.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                End If

            Case 8
                If Source.HasParent Then
                    TargetAccount = Source.Parent
                    ' The templates come from Source once and are reused for every ancestor, so
                    ' each ancestor gets Source's notification with tags resolved for that
                    ' ancestor as target.
                    TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                    ' Walks up the parent chain. With Source under account R and R under account
                    ' A, R is notified first, then A, and the loop ends when A.Parent is Nothing.
                    ' A failure for any ancestor ends the walk, so accounts above it are not
                    ' notified.
                    Do While TargetAccount IsNot Nothing
                        InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            TargetAccount = TargetAccount.Parent

                            If TargetAccount IsNot Nothing Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Preparing to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            Exit Do
                        End If
                    Loop

                    ' InnerRet holds the result of the last ancestor tried, so Success here means
                    ' every ancestor up to the top was queued. On failure, that last result is
                    ' attached as a child of a code 2 error.
                    If InnerRet.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("All target Accounts have been sent the Notification from Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification(s) to all parent Accounts for Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                        Ret.AppendChild(InnerRet)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Unable to send notification(s) to all parent Accounts for Account Id {0} as this Account does not have a parent.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                End If

            Case 16
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                ' Only the accounts in Source.Customers are targets, and Source itself is not
                ' notified in this case. With no customers, the case fails with code 2.
                If Source.HasCustomers Then
                    ' For Each assigns each customer to TargetAccount in turn, so after Exit For
                    ' it still names the account that failed, which the log line uses.
                    For Each TargetAccount In Source.Customers
                        InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            Exit For
                        End If
                    Next

                    ' The status of the last attempted customer decides the outcome, so Success
                    ' only follows a loop that ran to the end.
                    If InnerRet.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("All target Accounts have been sent the Notification from Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification(s) to all immediate child Accounts for Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                        Ret.AppendChild(InnerRet)
                    End If

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Unable to send notification(s) to the immediate child Accounts for Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                End If

            Case 32
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                If Source.HasCustomers Then
                    ' Same flow as the previous case, but over the collection returned by
                    ' Customers(True), which the log messages describe as all child accounts.
                    For Each TargetAccount In Source.Customers(True)
                        InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            Exit For
                        End If
                    Next

                    If InnerRet.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("All target Accounts have been sent the Notification from Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification(s) to all child Accounts for Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                        Ret.AppendChild(InnerRet)
                    End If

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Unable to send notification(s) to the all child Accounts for Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                End If

            ' Two targets in order: first Source itself, then the Item as an Account. The Item is
            ' only tried when the Source notification succeeded. A failure in either step returns
            ' code 2 with that step's result attached.
            Case 3
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Source, Referrer, AlertsRef, AccountMessagesRef)

                If InnerRet.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to Account Id {0} from Account Id {0}. Attempting to send the Notification to the Item.", Source.AccountId))

                    ' The cast runs only after Source was notified. A non-Account Item therefore
                    ' raises InvalidCastException after Source's messages and alerts are already
                    ' in the collections.
                    TargetAccount = CType(Item, Account)

                    InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                    If InnerRet.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to Account Id {0} from Account Id {1}.", Source.AccountId, CType(Item, Account).AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification Item Account Id {0} from Account Id {1}.", CType(Item, Account).AccountId, Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                        Ret.AppendChild(InnerRet)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification for Account Id {0} to Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                    Ret.AppendChild(InnerRet)
                End If

            ' First Source itself, then its immediate parent when it has one. Both use Source's
            ' templates.
            Case 0
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Source, Referrer, AlertsRef, AccountMessagesRef)

                If InnerRet.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to Account Id {0} from Account Id {0}. Attempting to send the Notification to the parent Account.", Source.AccountId))

                    ' Without a parent, nothing more is queued and Ret keeps the Result created at
                    ' the start of the method.
                    If Source.HasParent Then
                        TargetAccount = Source.Parent

                        InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to parent Account Id {0} from Account Id {1}.", TargetAccount.AccountId, Source.AccountId))
                            Ret = New SOLTAVIK.Helm.Response.Result
                            Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification to parent Account Id {0} from Account Id {1}.", TargetAccount.AccountId, Source.AccountId))
                            Ret = New SOLTAVIK.Helm.Response.Result
                            Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                            Ret.AppendChild(InnerRet)
                        End If
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification for Account Id {0} to Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                    Ret.AppendChild(InnerRet)
                End If

            ' First Source itself, then every ancestor up the chain, stopping at the first
            ' failure.
            Case 10
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Source, Referrer, AlertsRef, AccountMessagesRef)

                If InnerRet.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to Account Id {0} from Account Id {0}. Attempting to send the Notification to all parent Account(s).", Source.AccountId))

                    ' If Source has no parent, the loop body never runs. InnerRet then keeps
                    ' Source's successful result, and the case reports success with code 6.
                    TargetAccount = Source.Parent

                    Do While TargetAccount IsNot Nothing
                        ' Unlike case 8, each ancestor's own enabled templates are loaded. The
                        ' ancestor is passed as both source and target, so it notifies itself
                        ' through its own plugins, with tags resolved against itself rather than
                        ' Source.
                        TargetAccounts = TargetAccount.ActionNotifications.GetAction(Action).GetEnabled()

                        InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, TargetAccount, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            TargetAccount = TargetAccount.Parent

                            If TargetAccount IsNot Nothing Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Preparing to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            Exit Do
                        End If
                    Loop

                    ' InnerRet is either Source's success, when there was no ancestor, or the
                    ' result of the last ancestor tried.
                    If InnerRet.Status = Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to parent Account(s) from Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification to parent Account(s) from Account Id {0}.", Source.AccountId))
                        Ret = New SOLTAVIK.Helm.Response.Result
                        Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                        Ret.AppendChild(InnerRet)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification for Account Id {0} to Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                    Ret.AppendChild(InnerRet)
                End If

            ' First Source itself, then each immediate customer with Source's templates. With no
            ' customers, only Source is notified and Ret keeps the Result created at the start.
            Case 18
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Source, Referrer, AlertsRef, AccountMessagesRef)

                If InnerRet.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to Account Id {0} from Account Id {0}. Attempting to send the Notification to the child Account(s).", Source.AccountId))

                    ' The customer loop stops at the first failure, and that customer's result
                    ' decides between code 6 success and code 2 failure.
                    If Source.HasCustomers Then
                        For Each TargetAccount In Source.Customers
                            InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                            If InnerRet.Status = Response.ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                                Exit For
                            End If
                        Next

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to immediate child Account(s) from Account Id {0}.", Source.AccountId))
                            Ret = New SOLTAVIK.Helm.Response.Result
                            Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification to immediate child Account(s) from Account Id {0}.", Source.AccountId))
                            Ret = New SOLTAVIK.Helm.Response.Result
                            Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                            Ret.AppendChild(InnerRet)
                        End If
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification for Account Id {0} to Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                    Ret.AppendChild(InnerRet)
                End If

            ' Same as the previous case, but the customers come from Customers(True).
            Case 34
                TargetAccounts = Source.ActionNotifications.GetAction(Action).GetEnabled()

                InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, Source, Referrer, AlertsRef, AccountMessagesRef)

                If InnerRet.Status = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to Account Id {0} from Account Id {0}. Attempting to send the Notification to the all child Account(s).", Source.AccountId))

                    If Source.HasCustomers Then
                        For Each TargetAccount In Source.Customers(True)
                            InnerRet = ActionNotificationTemplate.QueueNotification(TargetAccounts, Item, Source, TargetAccount, Referrer, AlertsRef, AccountMessagesRef)

                            If InnerRet.Status = Response.ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send Notification from Account Id {0} to Account Id {1}.", Source.AccountId, TargetAccount.AccountId))
                                Exit For
                            End If
                        Next

                        If InnerRet.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Successfully sent notification to all child Account(s) from Account Id {0}.", Source.AccountId))
                            Ret = New SOLTAVIK.Helm.Response.Result
                            Ret.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification to all child Account(s) from Account Id {0}.", Source.AccountId))
                            Ret = New SOLTAVIK.Helm.Response.Result
                            Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                            Ret.AppendChild(InnerRet)
                        End If
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotifications", String.Format("Failed to send notification for Account Id {0} to Account Id {0}.", Source.AccountId))
                    Ret = New SOLTAVIK.Helm.Response.Result
                    Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                    Ret.AppendChild(InnerRet)
                End If
        End Select

        ' One Result covers every path of the Select Case. The queued items themselves travel back
        ' only through AlertsRef and AccountMessagesRef.
        Return Ret
    End Function

    ''' <summary>
    ''' Queues this one template for a single target. It follows the same steps as the shared
    ''' overload but returns the status for this target. The result starts as Failed with code 9 and
    ''' turns to Success when the internal message is queued or when at least one alert is built.
    ''' For example, with SendInternal False and no Source plugin whose counterpart on the target
    ''' can receive, the result stays Failed.
    ''' </summary>
    Friend Function QueueNotification(ByVal Item As Base.HelmObjectBase, ByVal Source As Account, ByVal Target As Account, ByVal Referrer As Account, ByRef AlertsRef As AlertCollection, ByRef AccountMessagesRef As AccountMessageCollection) As Response.Result
        Dim Ret As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim MyMessagePlugin As Core.MessagePlugin = Nothing
        Dim TargetMessagePlugin As Core.MessagePlugin = Nothing
        Dim Alert As Alert = Nothing
        Dim CreatedAccountMessage As Boolean = False
        Dim AccountMessage As AccountMessage = Nothing
        Dim SendValues As SendPropertyCollection = Nothing
        Dim ReceiveValues As ReceivePropertyCollection = Nothing
        Dim MessageValues As MessagePropertyCollection = Nothing

        ' Set before any work, so every path that queues nothing reports failure with the target's
        ' id as a parameter, for example "accountid=17".
        Ret.SetResponse(Response.ResponseStatus.Failed, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError", String.Format("accountid={0}", Target.AccountId))

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Attempting to send Action Notification {0}.", Description))

        If IsSendInternal = True Then
            ' Replace each tag in the INTERNAL notification with its true value. Tags are
            ' replaced in copies here and below, so the template and the plugins keep their
            ' tags for the next target, and each alert keeps its own values.
            MessageValues = New MessagePropertyCollection
            For Each MessageProperty As MessageProperty In Me.MessageProperties
                MessageValues.Add(New MessageProperty(MessageProperty.Name, MessageProperty.PluginGuid, MessageProperty.TemplateId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, MessageProperty.Value), MessageProperty.CreationDateUTC, MessageProperty.LastModifiedDateUTC))
            Next

            ' The message id is negative and counts down with the collection: the first message
            ' queued gets -1 and the second gets -2. Unsaved messages in one batch therefore keep
            ' distinct ids. Subject and body have their tags replaced for this Source, Target and
            ' Referrer.
            AccountMessage = New AccountMessage(-1 - AccountMessagesRef.Count, Target.AccountId, Source.AccountId, _
                    TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, InternalSubject), _
                    MessageTypeEnum.Unread, MessagePriorityLevelEnum.Normal, _
                    TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, InternalMessage), _
                    False, Date.MaxValue.Ticks, False, Date.Now, Date.Now)
            ' Flagged as new, which matches the negative temporary id given above.
            AccountMessage.IsNew = True

            AccountMessagesRef.Add(AccountMessage)

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Successfully queued Internal Action Notification from Account Id {0} to Account Id {1}.", Source.AccountId, Target.AccountId))

            Ret.SetResponse(Response.ResponseStatus.Success, 0, String.Empty, String.Empty)
        End If

        ' Only plugins Source may send with are used. Each one must also exist on Target under the
        ' same PluginGuid and be able to receive there. A missing or non-receiving counterpart
        ' skips that plugin without failing the call.
        For Each MyMessagePlugin In Source.MessagePlugins
            If MyMessagePlugin.CanSend = True Then
                ' Matching is by PluginGuid, so Target's own settings for that plugin supply the
                ' receive properties of the alert.
                TargetMessagePlugin = Target.MessagePlugin(MyMessagePlugin.PluginGuid)

                If TargetMessagePlugin Is Nothing Then
                    'This Message Plugin is not supported by the target account.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Unable to find Message Plugin Guid {0} for Destination Account Id {1}. No message can be sent.", MyMessagePlugin.PluginGuid.ToString(), Target.AccountId))
                Else
                    If TargetMessagePlugin.CanReceive = True Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Attempting to send Alert from Source Account Id {0} to Destination Account Id {1}.", Source.AccountId, Target.AccountId))

                        SendValues = New SendPropertyCollection
                        For Each SendProperty As Core.SendProperty In MyMessagePlugin.SendProperties
                            ' Tags in copies of the send, receive and message properties are
                            ' replaced for this Source, Target and Referrer, and the Alert is
                            ' built from the copies.
                            SendValues.Add(New Core.SendProperty(SendProperty.Name, SendProperty.PluginGuid, SendProperty.AccountId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, SendProperty.Value), SendProperty.CreationDateUTC, SendProperty.LastModifiedDateUTC))
                        Next

                        ReceiveValues = New ReceivePropertyCollection
                        For Each ReceiveProperty As Core.ReceiveProperty In TargetMessagePlugin.ReceiveProperties
                            ReceiveValues.Add(New Core.ReceiveProperty(ReceiveProperty.Name, ReceiveProperty.PluginGuid, ReceiveProperty.AccountId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, ReceiveProperty.Value), ReceiveProperty.CreationDateUTC, ReceiveProperty.LastModifiedDateUTC))
                        Next

                        MessageValues = New MessagePropertyCollection
                        For Each MessageProperty As MessageProperty In Me.MessageProperties
                            MessageValues.Add(New MessageProperty(MessageProperty.Name, MessageProperty.PluginGuid, MessageProperty.TemplateId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, MessageProperty.Value), MessageProperty.CreationDateUTC, MessageProperty.LastModifiedDateUTC))
                        Next

                        ' One Alert per usable plugin. It holds the plugin's Guid plus tag-filled
                        ' copies of Source's send properties, Target's receive properties and this
                        ' template's message properties.
                        Alert = New Core.Alert(MyMessagePlugin.PluginGuid, SendValues, ReceiveValues, MessageValues)

                        AlertsRef.Add(Alert)

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Successfully sent Action Notifications for Account Id {0} to Account Id {1}.", Source.AccountId, Target.AccountId))
                        ' A single alert is enough to set success, so one working plugin makes the
                        ' call succeed even if others were skipped.
                        Ret.SetResponse(Response.ResponseStatus.Success, 0, String.Empty, String.Empty)
                    End If

                End If


            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("The Message Plugin Guid {0} for Source Account Id {1} is not permitted to send. No message can be sent.", MyMessagePlugin.PluginGuid.ToString(), Source.AccountId))

            End If

        Next

        If Ret.Status = Response.ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Successfully sent Action Notifications to required destiantions for Account Id {0}.", Source.AccountId))
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "QueueNotification", String.Format("Failed to send Action Notifications to all required destinations of Account Id {0}.", Source.AccountId))
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Queues every template in TemplatesRef for one target. Each template may add one internal
    ''' account message, and for each template every usable plugin of Source adds an alert. With two
    ''' templates and two usable plugins, four alerts are queued. An empty TemplatesRef is a success
    ''' with code 3 and queues nothing. Skipped plugins are only logged, and the outcome is read
    ''' from Ret.AllStatus after the loops.
    ''' </summary>
    Public Shared Function QueueNotification(ByVal TemplatesRef As ActionNotificationTemplateCollection, ByVal Item As Base.HelmObjectBase, ByVal Source As Account, ByVal Target As Account, ByRef Referrer As Account, ByRef AlertsRef As AlertCollection, ByRef AccountMessagesRef As AccountMessageCollection) As Response.Result
        Dim Ret As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim ResultRet As SOLTAVIK.Helm.Response.Result = Nothing
        Dim MyMessagePlugin As Core.MessagePlugin = Nothing
        Dim TargetMessagePlugin As Core.MessagePlugin = Nothing
        Dim Alert As Alert = Nothing
        Dim AccountMessage As AccountMessage = Nothing
        Dim SendValues As SendPropertyCollection = Nothing
        Dim ReceiveValues As ReceivePropertyCollection = Nothing
        Dim MessageValues As MessagePropertyCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Attempting to send Action Notifications for Account Id {0}.", Source.AccountId))

        If TemplatesRef.Count = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("No Action Notifications exist for Account Id {0}.", Source.AccountId))
            Ret.SetResponse(Response.ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
        Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Processing Action Notifications for Account Id {0}.", Source.AccountId))

            ' Templates are processed in collection order. QueueNotifications passes only enabled
            ' templates, but this method does not check Enabled itself.
            For Each Template As ActionNotificationTemplate In TemplatesRef
                If Template.IsSendInternal = True Then
                    ' Replace each tag in the INTERNAL notification with its true value, in
                    ' copies as in the instance overload, so the next target sees the tags.
                    MessageValues = New MessagePropertyCollection
                    For Each MessageProperty As MessageProperty In Template.MessageProperties
                        MessageValues.Add(New MessageProperty(MessageProperty.Name, MessageProperty.PluginGuid, MessageProperty.TemplateId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, MessageProperty.Value), MessageProperty.CreationDateUTC, MessageProperty.LastModifiedDateUTC))
                    Next

                    ' Same negative id scheme as the instance overload. AccountMessagesRef is
                    ' shared by all templates and targets of one QueueNotifications call, so ids
                    ' keep counting down across them: for example -1 for Source and -2 for its
                    ' parent.
                    AccountMessage = New AccountMessage(-1 - AccountMessagesRef.Count, Target.AccountId, Source.AccountId, _
                            TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, Template.InternalSubject), _
                            MessageTypeEnum.Unread, MessagePriorityLevelEnum.Normal, _
                            TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, Template.InternalMessage), _
                            False, Date.MaxValue.Ticks, False, Date.Now, Date.Now)
                    AccountMessage.IsNew = True

                    AccountMessagesRef.Add(AccountMessage)
                End If

                ' Plugin selection is repeated for each template, although which plugins qualify
                ' depends only on Source and Target.
                For Each MyMessagePlugin In Source.MessagePlugins
                    If MyMessagePlugin.CanSend = True Then
                        TargetMessagePlugin = Target.MessagePlugin(MyMessagePlugin.PluginGuid)

                        If TargetMessagePlugin Is Nothing Then
                            'This Message Plugin is not supported by the target account.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Unable to find Message Plugin Guid {0} for Destination Account Id {1}. No message can be sent.", MyMessagePlugin.PluginGuid.ToString(), Target.AccountId))
                        Else
                            If TargetMessagePlugin.CanReceive = True Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Attempting to send Alert from Source Account Id {0} to Destination Account Id {1}.", Source.AccountId, Target.AccountId))

                                SendValues = New SendPropertyCollection
                                For Each SendProperty As Core.SendProperty In MyMessagePlugin.SendProperties
                                    SendValues.Add(New Core.SendProperty(SendProperty.Name, SendProperty.PluginGuid, SendProperty.AccountId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, SendProperty.Value), SendProperty.CreationDateUTC, SendProperty.LastModifiedDateUTC))
                                Next

                                ReceiveValues = New ReceivePropertyCollection
                                For Each ReceiveProperty As Core.ReceiveProperty In TargetMessagePlugin.ReceiveProperties
                                    ReceiveValues.Add(New Core.ReceiveProperty(ReceiveProperty.Name, ReceiveProperty.PluginGuid, ReceiveProperty.AccountId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, ReceiveProperty.Value), ReceiveProperty.CreationDateUTC, ReceiveProperty.LastModifiedDateUTC))
                                Next

                                MessageValues = New MessagePropertyCollection
                                ' Message properties come from the current template, while send
                                ' and receive properties come from the plugins. Two templates sent
                                ' over the same plugin therefore differ only in these values.
                                For Each MessageProperty As MessageProperty In Template.MessageProperties
                                    MessageValues.Add(New MessageProperty(MessageProperty.Name, MessageProperty.PluginGuid, MessageProperty.TemplateId, TagTextEngine.GetInstance.ReplaceTags(Item, Source, Target, Referrer, MessageProperty.Value), MessageProperty.CreationDateUTC, MessageProperty.LastModifiedDateUTC))
                                Next

                                Alert = New Core.Alert(MyMessagePlugin.PluginGuid, SendValues, ReceiveValues, MessageValues)

                                AlertsRef.Add(Alert)

                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Successfully queued Action Notifications for Account Id {0} to Account Id {1}.", Source.AccountId, Target.AccountId))
                            End If
                        End If

                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("The Message Plugin Guid {0} for Source Account Id {1} is not permitted to send. No message can be sent.", MyMessagePlugin.PluginGuid.ToString(), Source.AccountId))

                    End If
                Next
            Next

            ' The outcome comes from Ret.AllStatus. Success carries code 2 under the success key,
            ' and failure carries code 2 under the error key.
            If Ret.AllStatus = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Successfully sent Action Notifications to required destiantions for Account Id {0}.", Source.AccountId))
                Ret.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Send", String.Format("Failed to send Action Notifications to all required destinations of Account Id {0}.", Source.AccountId))
                Ret.SetResponse(Response.ResponseStatus.Failed, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
            End If
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Builds the action catalogue from NotificationActions.xml in the installation folder, whose
    ''' path is read from the registry. The expected layout is object elements holding action
    ''' elements. Each action may hold tagtext/text elements and actionproperty elements, and a
    ''' property may hold propertyvalues/propertyvalue options. A missing file gives an empty
    ''' collection; an exception while parsing is logged, and the actions added so far are returned.
    ''' </summary>
    Public Shared Function GetActions() As ActionCollection
        Dim TARGET_REGISTRY_PATH As String = "SOFTWARE\FenreNex\Helm4\SystemSettings"
        Dim TARGET_REGISTRY_KEY As String = "InstallationPath"

        ' The path is the registry value, then a backslash, then the file name. For example, an
        ' installation path of C:\App gives C:\App\NotificationActions.xml.
        Dim FI As System.IO.FileInfo = New System.IO.FileInfo(String.Format("{0}\{1}", SOLTAVIK.Registry.RegistryEditor.ReadEntry(TARGET_REGISTRY_PATH, TARGET_REGISTRY_KEY.TrimEnd("\"c)), "NotificationActions.xml"))
        Dim FS As System.IO.FileStream = Nothing
        Dim XR As System.Xml.XmlReader = Nothing
        Dim XRS As System.Xml.XmlReaderSettings = Nothing
        Dim IA As Core.Action = Nothing
        Dim ActionsRet As ActionCollection = New ActionCollection
        Dim ObjectName As String = String.Empty
        Dim InnerAP As ActionProperty = Nothing
        Dim TagTextName As String = Nothing
        Dim InnerEV As SOLTAVIK.Base.Enumerators.EnumeratorValue = Nothing
        Dim Description As String = Nothing
        Dim SplitDescription() As String = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetActions", "Attempting retrieve Actions.")

        ' A missing file is not an error. The empty collection is returned, and QueueNotifications
        ' then treats every action name as undefined.
        If FI.Exists = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetActions", String.Format("Attempting open file {0}.", FI.FullName))

            ' FileShare.Read lets other readers open the file at the same time. Open sits outside
            ' the Try, so a failure to open is thrown to the caller instead of being logged.
            FS = FI.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

            Try
                ' Comments and insignificant whitespace are dropped, so the reader's Read calls
                ' below land only on elements and their end tags.
                XRS = New System.Xml.XmlReaderSettings
                XRS.IgnoreComments = True
                XRS.IgnoreWhitespace = True

                XR = System.Xml.XmlReader.Create(FS, XRS)

                ' ReadToDescendant and ReadToNextSibling move the reader onto the next element of
                ' that name and return False when there is none. Each Do ... Loop While pair below
                ' walks all siblings of one name at one level.
                If XR.ReadToDescendant("object") = True Then
                    Do
                        ' Every action below takes this object name, which is also the prefix of
                        ' its tag texts.
                        ObjectName = XR.GetAttribute("name")

                        If XR.ReadToDescendant("action") = True Then
                            Do
                                ' The notification attribute must parse as a Byte, from 0 to 255.
                                ' A missing or out-of-range value throws and ends parsing through
                                ' the Catch, keeping only the actions added earlier.
                                IA = New Core.Action(ObjectName, XR.GetAttribute("name"), XR.GetAttribute("friendlyname"), XR.GetAttribute("description"), XR.GetAttribute("permitted_tags"), Byte.Parse(XR.GetAttribute("notification")))

                                If XR.ReadToDescendant("tagtext") = True Then
                                    If XR.ReadToDescendant("text") = True Then
                                        ' Tags are only read when the first text element carries
                                        ' attributes.
                                        If XR.HasAttributes = True Then
                                            Do
                                                ' The tag text is built as "[$", then the object
                                                ' name, a dot, the tag attribute and "]". For
                                                ' example, object Domain with tag Name gives
                                                ' [$Domain.Name].
                                                IA.Tags.Add(New Core.TagText(ObjectName, String.Format("{0}{1}.{2}]", "[$", ObjectName, XR.GetAttribute("tag")), XR.GetAttribute("friendlyname"), XR.GetAttribute("description"), XR.GetAttribute("object")))
                                            Loop While XR.ReadToNextSibling("text")
                                        End If
                                    End If

                                    ' Consumes the closing tagtext tag, so the reader sits after
                                    ' it and can look for actionproperty elements next.
                                    XR.ReadEndElement()
                                End If

                                If XR.ReadToDescendant("actionproperty") Then
                                    Do
                                        ' Reset before Add, so InnerAP only ever refers to the
                                        ' property just added. The code below relies on Add
                                        ' setting it through its last argument.
                                        InnerAP = Nothing

                                        ' The minimumvalue, maximumvalue and required attributes
                                        ' must be present and valid for Integer.Parse and
                                        ' Boolean.Parse. Otherwise the exception ends parsing for
                                        ' the whole file.
                                        IA.ActionProperties.Add(XR.GetAttribute("name"), XR.GetAttribute("friendlyname"), XR.GetAttribute("datatype"), XR.GetAttribute("regularexpression"), Integer.Parse(XR.GetAttribute("minimumvalue")), Integer.Parse(XR.GetAttribute("maximumvalue")), XR.GetAttribute("default"), Boolean.Parse(XR.GetAttribute("required")), InnerAP)

                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetActions", String.Format("action property Name={0}", XR.GetAttribute("name")))
                                        If XR.ReadToDescendant("propertyvalues") = True Then
                                            ' A tagtexttype attribute means the options come from
                                            ' tag text of that name, and any propertyvalue
                                            ' children are not read.
                                            TagTextName = XR.GetAttribute("tagtexttype")

                                            If String.IsNullOrEmpty(TagTextName) = True Then
                                                If XR.ReadToDescendant("propertyvalue") = True Then
                                                    Do
                                                        Description = XR.GetAttribute("description")

                                                        ' A description of the form part|part|number is
                                                        ' translated: "a|b|12" calls Translate("a", "b",
                                                        ' 12). Any other number of parts, such as "a|b",
                                                        ' keeps the raw text. The third part must parse as
                                                        ' an Integer.
                                                        If Description.Contains("|") = True Then
                                                            SplitDescription = Description.Split("|"c)

                                                            If SplitDescription.Length = 3 Then
                                                                Description = SOLTAVIK.Base.TranslationEngine.GetInstance.Translation.Translate(SplitDescription(0), SplitDescription(1), Integer.Parse(SplitDescription(2)))
                                                            End If
                                                        End If

                                                        ' Each option pairs its shown description with the
                                                        ' value attribute, and options are added in file
                                                        ' order.
                                                        InnerEV = New SOLTAVIK.Base.Enumerators.EnumeratorValue(Description, XR.GetAttribute("value"))
                                                        InnerAP.AvailableOptions.Values.Add(InnerEV)
                                                    Loop While XR.ReadToNextSibling("propertyvalue")

                                                    ' Consumes the closing propertyvalues tag, so the
                                                    ' outer loop can move on to the next actionproperty
                                                    ' sibling.
                                                    XR.ReadEndElement()
                                                End If
                                            Else
                                                'AvailableOptions are defined through TagText.
                                                InnerAP.TagTextName = TagTextName
                                            End If

                                        End If

                                    Loop While XR.ReadToNextSibling("actionproperty")

                                    ' Closes the run of actionproperty siblings, so
                                    ' ReadToNextSibling can find the next action.
                                    XR.ReadEndElement()
                                End If

                                ' An action is added only after all its tags and properties have
                                ' been read, so an exception partway through drops that action
                                ' entirely.
                                ActionsRet.Add(IA)

                            Loop While XR.ReadToNextSibling("action")

                            ' Closes the run of action siblings, so ReadToNextSibling can move on
                            ' to the next object.
                            XR.ReadEndElement()
                        End If
                    Loop While XR.ReadToNextSibling("object")
                End If
            Catch ex As Exception
                ' Only the message is logged. The partly filled ActionsRet is still returned after
                ' the Finally.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetActions", String.Format("The exception {0} occurred while attempting to retrieve Actions.", ex.Message))

            Finally
                ' The reader is closed before the stream it was created over, and the stream is
                ' then disposed.
                XR.Close()
                FS.Close()
                FS.Dispose()
            End Try
        End If

        Return ActionsRet
    End Function
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Saves the base template first and only continues when that succeeds; a base failure is
    ''' returned unchanged. Permission, change and duplicate checks then decide whether the engine
    ''' stores this action template, and the id it returns replaces the current one. Codes under the
    ''' ActionNotificationTemplate keys are 4 for saved or unchanged, 7 for a duplicate and 3 for an
    ''' engine failure. Permission and exception failures use the SecurityError and Generic keys
    ''' with code 1.
    ''' </summary>
    Public Overrides Function Save() As Response.Result
        Dim NotificationRet As SOLTAVIK.Helm.Response.Result = Nothing
        Dim Ret As SOLTAVIK.Helm.Response.Result = Nothing
        Dim MyTemplate As ActionNotificationTemplate = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Action Notification Template Id {0}.", _actionNotificationTemplateId))

        NotificationRet = MyBase.Save

        If NotificationRet.Status = Response.ResponseStatus.Success Then
            If PermissionEngine.GetInstance.CheckPermission("UpdateActionNotificationTemplate") = True Then
                ' An unchanged template that already exists skips the engine and still reports
                ' success with code 4.
                If IsDirty = True OrElse IsNew = True Then
                    ' A duplicate is another template of the owning account with the same
                    ' Description and Action. Finding this template itself, with the same id, is
                    ' allowed, so saving it again does not trip the check. For example, saving new
                    ' template -1 fails with code 7 when stored template 12 has the same pair.
                    If Me.Parent.ActionNotifications.Contains(Description, Action, MyTemplate) = True AndAlso _
                        MyTemplate.ActionNotificationTemplateId <> _actionNotificationTemplateId Then
                        'The new Action Notification Template represents a potential duplicate Action. 
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Unable to create Action Notification Template for Account Id {0} as an Action Notification of this description already exists.", _accountId))
                        NotificationRet.SetResponse(Response.ResponseStatus.Failed, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")

                    Else
                        Try
                            ' Stamped before the engine call, so the template passed to the engine
                            ' carries this save time in UTC.
                            LastModifiedDateUTC = Date.UtcNow

                            Ret = ActionNotificationTemplateEngine.GetInstance.Save(Me)

                            If Ret.Status = Response.ResponseStatus.Success Then
                                ' For a new template this turns -1 into the id assigned by the
                                ' engine, which Key and TemplateProperties then use.
                                _actionNotificationTemplateId = Ret.GetInteger
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Action Notification Template Id {0}.", _actionNotificationTemplateId))
                                NotificationRet.SetResponse(Response.ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Action Notification Template Id {0}.", _actionNotificationTemplateId))
                                NotificationRet.SetResponse(Response.ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                                NotificationRet.AppendChild(Ret)
                            End If

                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Action Notification Template.", ex.Message))

                            NotificationRet.SetResponse(Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            ' The stack trace goes to AdvancedErrors, while the main response
                            ' stays the generic code 1.
                            NotificationRet.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Action Notification Template: {0}.", ex.StackTrace)
                        End Try
                    End If

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Action Notification Template Id {0}. A save is not required.", _actionNotificationTemplateId))
                    NotificationRet.SetResponse(Response.ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Action Notification Template.", SystemSetting.CurrentLogin.AccountId))
                NotificationRet.SetResponse(Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return NotificationRet
    End Function

    ''' <summary>
    ''' Removes the action template through the engine and then through the base class, unless the
    ''' login is a demonstration one or lacks DeleteActionNotificationTemplate. IsDeleted is set
    ''' only when both steps succeed. Otherwise the result of the failing step is attached as a
    ''' child of a code 4 failure.
    ''' </summary>
    Public Overrides Function Delete() As Response.Result
        Dim Ret As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result
        Dim InnerRet As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Action Notification Template Id {0}.", _actionNotificationTemplateId))

        ' A demonstration login is refused before any permission check, with code 5 under the
        ' Generic key.
        If CoreEngine.GetInstance.IsCurrentLoginDemo = True Then
            'This is for Demonstration purposes only - no Deletion is permitted.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The current Login is for Demonstration only. An Action Notification Template cannot be deleted.")
            Ret.SetResponse(Response.ResponseStatus.Failed, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            If PermissionEngine.GetInstance.CheckPermission("DeleteActionNotificationTemplate") = True Then
                InnerRet = ActionNotificationTemplateEngine.GetInstance.Delete(Me)

                If InnerRet.Status = Response.ResponseStatus.Success Then
                    ' Runs only after the engine delete succeeded. If this step fails, IsDeleted
                    ' stays False and this result is the one attached.
                    InnerRet = MyBase.Delete

                    If InnerRet.Status = Response.ResponseStatus.Success Then _
                        IsDeleted = True
                End If

                Try
                    If IsDeleted = True Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Action Notification Template Id {0}.", _actionNotificationTemplateId))
                        Ret.SetResponse(Response.ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Action Notification Template Id {0}.", _actionNotificationTemplateId))
                        Ret.SetResponse(Response.ResponseStatus.Failed, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ActionNotificationTemplateError")
                        Ret.AppendChild(InnerRet)
                    End If

                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Action Notification Template.", ex.Message))

                    Ret.SetResponse(Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    Ret.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Action Notification Template: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Action Notification Template.", SystemSetting.CurrentLogin.AccountId))
                Ret.SetResponse(Response.ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return Ret
    End Function
#End Region

#End Region

#Region " Private Members "
    ''' <summary>
    ''' Class name passed to every Log call in this file.
    ''' </summary>
    Private Const CLASS_NAME As String = "ActionNotificationTemplate"

    Private _actionNotificationTemplateId As Integer
    Private _accountId As Integer
    Private _description As String
    Private _action As String

    'Each property will lazy load.
    Private _templateProperties As NotificationTemplatePropertyCollection = Nothing
    ''' <summary>
    ''' Cached owning account, which stays Nothing until Parent is first read and finds the account.
    ''' </summary>
    Private _parent As Account = Nothing
#End Region

End Class
