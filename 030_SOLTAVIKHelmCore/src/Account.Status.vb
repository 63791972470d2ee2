' Changes an account's status and carries that change through to the objects the account owns. It
' also adds helpers for creating reports and action notification templates on the account.
' SetStatus first refuses demo logins. It then requires the UpdateAccount permission, and requires
' the target account to appear in the current login's parent account customers, before it touches
' anything. Activation and disabling walk the account's domains and, if asked, its customer
' accounts by calling SetStatus on each; deletion removes a fixed sequence of owned collections
' and stops at the first failure. Outcomes come back as a Result with failed child results
' appended under it, and the new status is persisted through Save only when the cascade allows it.
#Region "Imports"
Imports System.Data.SqlClient

Imports SOLTAVIK
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Common
Imports SOLTAVIK.Helm.Common.DateTimeUtil

Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Core.Reports
#End Region

Partial Public NotInheritable Class Account
    Inherits HelmDataObject

#Region "Declarations"

#End Region

#Region "Public Methods"

#Region "Modify Account"
#Region "Set Status"
    ''' <summary>
    ''' This function updates an Account's Status. This function can result in other updates such as
    ''' setting the Login and Domain Status'.
    ''' </summary>
    ''' <param name="Status">The Status for the Account. Please see the AccountStatusEnum for a list of valid values.</param>
    ''' <returns>A Result object is returned indicating Success or Failure. Upon success the ResponseCode will be 29.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function SetStatus(ByVal Status As AccountStatusEnum, ByVal IncludeChildren As Boolean) As Result
        Const MethodName As String = "SetStatus"

        ' VARIABLES
        Dim Results As New Result
        ' Result holds the latest child call's outcome and is reused by every loop below, while
        ' Results is the aggregate returned to the caller; in SetStatus a child result is appended
        ' to Results only when it failed.
        Dim Result As Result = Nothing
        ' Only the Active branch sets this. While it stays True, the status is saved and success
        ' is reported even if Results already holds failed domain results. A failed customer
        ' activation or a failed Save clears it again.
        Dim DomainCreation As Boolean = False

        ' Check if Logged in User is a SOLTAVIK Demo Account. If so, they 
        ' are not allowed to modify their account Status.
        If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then
            ' Demo logins are refused before the permission check, so they receive response code 5
            ' whatever permissions they hold.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, "The current Login is for Demonstration only. An Account's status cannot be updated.")
            Results.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return Results
        End If

        ' Check Permissions, Account owns this Account and this is a User Account.
        If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") = True AndAlso _
                            SystemSetting.CurrentLogin.ParentAccount.Customers(True).Contains(_accountId) = True Then

            ' Reached only when the login has the UpdateAccount permission and _accountId is in
            ' the current login's parent account Customers(True) list. An exception thrown by a
            ' child call or by Save is caught below and returned as a failure instead of
            ' propagating.
            Try
                ' An unchanged status returns success code 29 before any domain or customer is
                ' visited, so IncludeChildren has no effect in that case.
                If _accountStatus = Status Then
                    'Log: The status has already been set to the status requested. No need to do anything.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("The status has not changed for Account Id {0}.", _accountId))
                    Results.SetResponse(ResponseStatus.Success, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                    Return Results
                End If

                ' Only Active, Disabled and Deleted have branches. Any other enumeration value
                ' falls straight through to the save check below with no child work done.
                Select Case Status
                    Case AccountStatusEnum.Active
                        ' Activation sets DomainCreation so that domain failures below are
                        ' recorded but do not block saving the account as Active.
                        DomainCreation = True
                        'Child Objects: Domains, Users
                        ' Update Domains
                        For Each Domain As Domain In Me.Domains
                            ' Only disabled domains are re-enabled. A failure is appended, but the
                            ' loop goes on with the remaining domains, unlike the Disabled branch,
                            ' which stops at its first failed domain.
                            If Domain.Status = DomainStatusEnum.Disabled Then
                                Result = Domain.SetStatus(DomainStatusEnum.Active)
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                End If
                            End If
                        Next

                        ' Update Users
                        If IncludeChildren = True Then
                            ' Customer accounts are activated by calling SetStatus on each with
                            ' the same IncludeChildren flag, so the whole customer tree is walked
                            ' depth first. The first failure ends the loop and clears
                            ' DomainCreation, which leaves the outcome to Results.AllStatus alone.
                            ' For example, with customers A and B where A fails, B is never
                            ' visited.
                            For Each Customer As Account In Me.Customers
                                Result = Customer.SetStatus(Status, IncludeChildren)
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    DomainCreation = False
                                    Exit For
                                End If
                            Next
                        End If

                    Case AccountStatusEnum.Disabled
                        'Log: The Account is being disabled.
                        'Child Objects: Domains, Users
                        ' Update Domains
                        For Each Domain As Domain In Me.Domains
                            ' Disabling turns off only domains that are currently Active, leaving
                            ' domains in any other state as they are, and the first failed domain
                            ' ends the loop.
                            If Domain.Status = DomainStatusEnum.Active Then
                                Result = Domain.SetStatus(DomainStatusEnum.Disabled)
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            End If
                        Next

                        ' Customers are disabled only when no domain failure has been recorded and
                        ' IncludeChildren is set. Each customer gets the same status and flag
                        ' through SetStatus, and the first failure ends the loop.
                        If Results.AllStatus = ResponseStatus.Success AndAlso IncludeChildren = True Then
                            ' Update Users
                            For Each Customer As Account In Me.Customers
                                Result = Customer.SetStatus(Status, IncludeChildren)
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                    ' Deletion removes owned objects in a fixed order: customers, domains, plans,
                    ' plan templates, extra-feature packages, packages, domain registrations,
                    ' registrars, notes, messages, sent messages, message plugins, created login
                    ' roles, created account roles, profile items, profile, properties, action
                    ' notifications, non-system reports and finally logins. Each stage after the
                    ' first runs only while Results.AllStatus is Success, so a failure leaves
                    ' every later stage untouched. IncludeChildren is not consulted in this
                    ' branch.
                    Case AccountStatusEnum.Deleted

                        ' Delete Customers.
                        For Each Customer As Account In Me.Customers
                            ' Customer accounts are removed through their own Delete rather than
                            ' through a SetStatus call on each customer.
                            Result = Customer.Delete()
                            If Result.Status = ResponseStatus.Failure Then
                                Results.AppendChild(Result)
                                Exit For
                            End If
                        Next

                        ' Delete Domains
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Domain As Domain In Me.Domains
                                Result = Domain.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Plans
                        ' Note: Plans, Packages and Extra Features all have the same delete.
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Plan As Plan In Plans
                                Result = Plan.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Plan Templates
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each PlanTemplate As PlanTemplate In PlanTemplates
                                Result = PlanTemplate.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Packages for extra features.
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each PackageExtraFeature As PackageExtraFeature In PackageExtraFeatures
                                Result = PackageExtraFeature.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Packages
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Package As Package In Packages
                                Result = Package.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Domain Registrations
                        If Results.AllStatus = ResponseStatus.Success Then
                            ' Registrations are read from the DomainRegistrations collection of
                            ' this account's DomainRegistration member.
                            For Each Registration As DomainRegistration.DomainRegistration In Me.DomainRegistration.DomainRegistrations
                                Result = Registration.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Registrars
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Registrar As Registrar In Registrars
                                Result = Registrar.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Notes
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Note As AccountNote In Notes
                                Result = Note.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Messages
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Message As AccountMessage In Me.Messages
                                Result = Message.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Sent Messages
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each SentMessage As AccountMessage In SentMessages
                                Result = SentMessage.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Message Plugins
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each MessagePlugin As MessagePlugin In MessagePlugins
                                Result = MessagePlugin.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Login Roles
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each LoginRole As LoginRole In CreatedLoginRoles
                                Result = LoginRole.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Account Roles
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each AccountRole As AccountRole In CreatedRoles
                                Result = AccountRole.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Profile Items
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each ProfileItem As ProfileItem In ProfileItems
                                Result = ProfileItem.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Profile
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Profile As Profile In Me.Profile
                                Result = Profile.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Deleting Account Properties
                        If Results.AllStatus = ResponseStatus.Success Then
                            ' Properties go after the profile and before action notifications, so
                            ' a failed property delete also keeps reports and logins from being
                            ' removed.
                            For Each [Property] As AccountProperty In Properties
                                Result = [Property].Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Action Notifications
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each ActionNotification As ActionNotificationTemplate In ActionNotifications
                                Result = ActionNotification.Delete()
                                If Result.Status = ResponseStatus.Failure Then
                                    Results.AppendChild(Result)
                                    Exit For
                                End If
                            Next
                        End If

                        ' Delete Reports
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Report As Report In Reports
                                ' Reports flagged IsSystem are kept, and only the others are
                                ' deleted.
                                If Report.IsSystem = False Then
                                    Result = Report.Delete()
                                    If Result.Status = ResponseStatus.Failure Then
                                        Results.AppendChild(Result)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' Delete Logins
                        If Results.AllStatus = ResponseStatus.Success Then
                            For Each Login As Login In Logins
                                ' The primary login is skipped, so the account keeps that login
                                ' after deletion. A failure on any other login ends the loop.
                                If Login.LoginId <> PrimaryLogin.LoginId Then
                                    Result = Login.Delete()
                                    If Result.Status = ResponseStatus.Failure Then
                                        Results.AppendChild(Result)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                End Select

                ' Update the Status and the modified Date.
                If DomainCreation = True OrElse Results.AllStatus = ResponseStatus.Success Then
                    ' The new status is stored and IsDirty is set before Save is called. A failed
                    ' Save appends its result and clears DomainCreation, so the check below then
                    ' rests on Results.AllStatus. When a stage has failed and DomainCreation is
                    ' False, nothing is saved, yet objects removed or changed earlier in the
                    ' cascade stay that way.
                    _accountStatus = Status
                    IsDirty = True
                    Result = Save()
                    If Result.Status = ResponseStatus.Failure Then
                        Results.AppendChild(Result)
                        DomainCreation = False
                    End If
                End If

                'Status should only be set to active after the child objects (Domains and Logins) have been enabled.
                If DomainCreation = True OrElse Results.AllStatus = ResponseStatus.Success Then
                    ' The same condition is tested again after Save because Save can change both
                    ' DomainCreation and Results. Success uses code 29, and failure uses code 51
                    ' with the AccountError category.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, _
                                        String.Format("Successfully set the status for Account Id {0}.", _accountId))
                    Results.SetResponse(ResponseStatus.Success, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                Else
                    'Log: Failed to update the Domain and Login Status.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Failed to set the status for Account Id {0}.", _accountId))
                    Results.SetResponse(ResponseStatus.Failure, 51, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                End If

                Return Results

            Catch ex As Exception
                ' Any exception ends the call with code 1 in the Generic category. The message
                ' goes to the error log and the stack trace into AdvancedErrors, and child changes
                ' made before the exception stay in place.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("The exception {0} occurred while attempting to update the Account's Status.", ex.Message))
                Results.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Results.AdvancedErrors = String.Format("The following exception occurred while attempting to update an Account's Status: {0}.", ex.StackTrace)
                Return Results
            End Try

        Else
            'Log: Either the Account doesn't own the User Account (which means there is a bug)
            'OR the Account doesn't have the "UpdateAccount" Permission.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, _
                    String.Format("The Account Id: {0} has insufficient permissions to update the Account's Status.", SystemSetting.CurrentLogin.AccountId))

            ' Failing either the permission check or the customer check ends here with code 1 in
            ' the SecurityError category. The log line names the current login's account, not the
            ' target account.
            Results.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return Results
    End Function
#End Region
#End Region

#Region "Reports"
    ''' <summary>
    ''' Creates a report owned by this account through ReportEngine, after the same demo refusal
    ''' used by SetStatus and a check of the CreateReport permission only. On success the code
    ''' relies on the engine having filled ReportRef, which is logged and added to this account's
    ''' Reports collection. On failure the engine's result is appended as a child.
    ''' </summary>
    Public Function CreateReport(ByVal Name As String, ByRef Description As String, ByVal Body As String, ByVal AvailableToCustomers As Boolean, ByRef ReportRef As Report) As Result
        Const MethodName As String = "CreateReport"

        'Variables
        Dim Results As New Result
        Dim DBRes As Result = Nothing

        'Log: Entering function.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, String.Format("Attempting to create a Report for Account Id {0}.", _accountId))

        'Check Demo
        If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then
            'Log: The current Login is for Demonstration only. A Report cannot be created.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, "The current Login is for Demonstration only. A Report cannot be created.")
            ' Demo logins are refused with code 5 before any permission check or engine call.
            Results.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return Results
        End If

        'Check Permissions
        If PermissionEngine.GetInstance.CheckPermission("CreateReport") = True Then

            ' The engine receives -1 as its first argument, this account's id, the supplied fields
            ' and ReportRef by reference. The ReportRef it hands back is what gets logged and
            ' added to Reports.
            Try
                'Create the Report.
                DBRes = SOLTAVIK.Helm.Core.Reports.ReportEngine.GetInstance().Create(-1, Me.AccountId, Name, Description, Body, AvailableToCustomers, ReportRef)

                'Is the Report Valid?
                If DBRes.Status = ResponseStatus.Success Then
                    'Log: Successfully created a Report.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, _
                                String.Format("Successfully created Report (ReportId: {0}, Account Id {1}.", ReportRef.ReportId, AccountId))
                    ' Success and failure both use code 2 and differ only in status and category,
                    ' ReportSuccess or ReportError. The report joins Reports only on this path,
                    ' keeping the collection in step with what the engine created.
                    Results.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportSuccess")

                    ' Add the Report to the Collection
                    Reports.Add(ReportRef)
                Else
                    'Log: Failed to fully create the Report because of error in the Report or Database Call.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, _
                                String.Format("Failed to create a Report for Account Id {0}.", _accountId))
                    ' The engine's own result is appended so callers can see the underlying cause,
                    ' and ReportRef is not added to Reports.
                    Results.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ReportError")
                    Results.AppendChild(DBRes)
                End If
            Catch ex As Exception
                'Log: An Error has occurred in this function.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, _
                        String.Format("The exception {0} occurred while attempting to create a Report.", ex.Message))
                ' Exceptions produce code 1 in the Generic category with the stack trace in
                ' AdvancedErrors. Unlike SetStatus, this path falls through to the single Return
                ' at the end.
                Results.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Results.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Report: {0}.", ex.StackTrace)
            End Try

        Else
            'Log: LoginId doesn't have access to get the object or the object doesn't exist.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, MethodName, _
                  String.Format("The Account Id: {0} has insufficient permissions to create an Action Notification Template.", SystemSetting.CurrentLogin.AccountId))

            ' Without the CreateReport permission the engine is never called, and the caller gets
            ' code 1 with the SecurityError category.
            Results.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        'Errors go at the end.
        Return Results
    End Function
#End Region

    ''' <summary>
    ''' These overloads all lead to one seven-argument overload. This one passes empty internal
    ''' subject and message with Enabled False to the six-argument overload at the end of the group,
    ''' which then passes True as the fifth argument.
    ''' </summary>
    Public Function CreateActionNotificationTemplate(ByVal Description As String, ByRef ActionRef As Action, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        Return Me.CreateActionNotificationTemplate(Description, ActionRef, String.Empty, String.Empty, False, ActionNotificationTemplateRef)
    End Function
    ''' <summary>
    ''' Passes empty internal subject and message, False as the fifth argument and the caller's
    ''' Enabled flag straight to the seven-argument overload.
    ''' </summary>
    Public Function CreateActionNotificationTemplate(ByVal Description As String, ByRef ActionRef As Action, ByVal Enabled As Boolean, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        Return Me.CreateActionNotificationTemplate(Description, ActionRef, String.Empty, String.Empty, False, Enabled, ActionNotificationTemplateRef)
    End Function
    ''' <summary>
    ''' When the internal subject and message are supplied, the fifth argument becomes True and the
    ''' template is created with Enabled True.
    ''' </summary>
    Public Function CreateActionNotificationTemplate(ByVal Description As String, ByRef ActionRef As Action, ByVal InternalSubject As String, ByVal InternalMessage As String, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        Return Me.CreateActionNotificationTemplate(Description, ActionRef, InternalSubject, InternalMessage, True, True, ActionNotificationTemplateRef)
    End Function
    ''' <summary>
    ''' Same as the previous overload but lets the caller choose Enabled, with the fifth argument
    ''' still True. The first overload in the group also comes through here, passing empty strings
    ''' and Enabled False.
    ''' </summary>
    Public Function CreateActionNotificationTemplate(ByVal Description As String, ByRef ActionRef As Action, ByVal InternalSubject As String, ByVal InternalMessage As String, ByVal Enabled As Boolean, ByRef ActionNotificationTemplateRef As ActionNotificationTemplate) As Result
        Return Me.CreateActionNotificationTemplate(Description, ActionRef, InternalSubject, InternalMessage, True, Enabled, ActionNotificationTemplateRef)
    End Function

#End Region

End Class
