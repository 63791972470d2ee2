' Manages the Logins and Notes of an Account. It can create a Login under the uniqueness rules of
' the current login mode, sign in as a Login that belongs to one of this Account's customers,
' delete a Login while keeping at least one administrator, and create Notes for this Account or
' for one of its customers. The methods that change data follow the same order of steps. First
' they refuse if the current Login is a demonstration Login, then they check a named permission,
' then they do the work inside a Try. Each method reports its outcome through a Result, and when
' an engine call fails its Result is attached as a child. CreateLogin adds new Logins to the
' Account's AllLogins collection, and later calls read that same collection for the Account-Only
' limit and for the ownership check in DeleteLogin.
#Region " Imports "

Imports SOLTAVIK.Helm.Core.Interface
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

#End Region

Partial Public NotInheritable Class Account
    Inherits HelmDataObject

#Region " Class Members "

#End Region

#Region " Methods "

    ''' <summary>
    ''' Creates a new Login and assigns it to this Account.
    ''' </summary>
    Friend Shared Function CreateLogin(ByVal LoginName As String, ByVal LoginPassword As String, ByVal FirstName As String, ByVal LastName As String, ByVal EmailAddress As String, ByVal LoginCulture As String, _
                                       ByVal IsAdministrator As Boolean, ByVal IsDemo As Boolean, ByRef AccountRef As Account, ByVal AssignedRole As LoginRole, ByRef LoginRef As Login) As Result

        ' ResultObj is the value returned, and it carries the final status. PartialResult holds
        ' the Result of each engine call, which decides the next step and is attached to ResultObj
        ' when a step fails. Although the method is Shared, it acts on AccountRef, not on an
        ' instance.
        Dim ResultObj As New Result
        Dim PartialResult As Result = Nothing
        Dim NewRoleId As Integer
        Dim IsLoginUnique As Boolean = True
        ' Starts as False, so the login creation below runs only if one of the three login-mode
        ' cases sets it to True. Any other mode falls through to the not-unique failure.
        Dim CanCreateLogin As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Attempting to create Login {0} for Account Id {1}.", LoginName, AccountRef.AccountId))

        ' The demonstration check comes before the permission check, so a demonstration Login is
        ' refused with code 5 even when it holds the CreateLogin permission.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", "The current Login is for Demonstration only. A Login cannot be created.")
            ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return ResultObj
        End If

        ' confirm not in Account-Only Mode
        Dim UserCount As Integer = If(SystemSetting.LoginMode = LoginModeEnum.AccountOnly AndAlso AccountRef.AllLogins.Count <> 0, 1, 0)
        ' In Account-Only mode, UserCount is 1 once the Account has any Login in AllLogins, and a
        ' nonzero Integer counts as True here. For example, with no Logins the count is 0 and
        ' creation continues, but with one Login the value is 1 and the call fails with code 43.
        ' An Account therefore gets at most one Login through this method in that mode.
        If UserCount Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", "Unable to create a Login in Account Only Mode.")
            ResultObj.SetResponse(ResponseStatus.Failure, 43, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
            Return ResultObj
        End If

        ' A failed permission check skips the Try entirely and goes to the SecurityError branch at
        ' the end.
        If PermissionEngine.GetInstance.CheckPermission("CreateLogin") Then

            Try

                'Check that the login name provided is unique 
                Select Case SystemSetting.LoginMode
                    ' In this mode the lookup is limited to AccountRef's AccountId, so the same
                    ' name may exist under other Accounts. Creation goes ahead only if the lookup
                    ' succeeds and returns no Login. A failed lookup is treated the same way as a
                    ' duplicate.
                    Case LoginModeEnum.MiscOnly
                        PartialResult = LoginEngine.GetInstance.GetLogin(LoginName, AccountRef.AccountId, LoginRef)
                        ' LoginRef is passed ByRef, so the lookup also fills the caller's
                        ' variable. If a match is found, the caller gets that existing Login back
                        ' along with the failure.
                        If PartialResult.Status = ResponseStatus.Success AndAlso LoginRef Is Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Unable to find a Login matching the name {0} for Account Id {1}. Attempting to create Login...", LoginName, AccountRef.AccountId))
                            CanCreateLogin = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("A matching Login has been found for name {0} for Account Id {1}. A duplicate cannot be created.", LoginName, AccountRef.AccountId))
                            ResultObj.SetResponse(ResponseStatus.Failure, 44, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            CanCreateLogin = False
                        End If
                    ' In this mode the lookup passes VoidInteger as the account id rather than
                    ' AccountRef's id, so a name that already exists under any Account blocks
                    ' creation, reported with code 45.
                    Case LoginModeEnum.EmailOnly
                        PartialResult = LoginEngine.GetInstance.GetLogin(LoginName, Structures.VoidValue.VoidInteger, LoginRef)
                        If PartialResult.Status = ResponseStatus.Success AndAlso LoginRef Is Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Unable to find a Login matching the name {0}. Attempting to create Login...", LoginName))
                            CanCreateLogin = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("A matching Login has been found for name {0}. A duplicate cannot be created.", LoginName))
                            ResultObj.SetResponse(ResponseStatus.Failure, 45, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            CanCreateLogin = False
                        End If
                    ' No name lookup is done in this mode, because the Login-count check above
                    ' already limits the Account to one Login.
                    Case LoginModeEnum.AccountOnly
                        CanCreateLogin = True
                End Select

                If CanCreateLogin Then
                    ' Administrator Logins and standard Logins without a role both get VoidInteger
                    ' as the role id. What tells them apart is the IsAdministrator flag passed to
                    ' Create.
                    If IsAdministrator Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Attempting to create administrator Login for Account Id: {0}.", AccountRef.AccountId))
                        ' Create new Login and assign the Administrators Role
                        NewRoleId = Structures.VoidValue.VoidInteger
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Attempting to create standard Login for Account Id: {0}.", AccountRef.AccountId))
                        'Create new Login with specified Role
                        If AssignedRole Is Nothing Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", "No Login Role was provided. Creating an Auto Signup Login.")

                            NewRoleId = Structures.VoidValue.VoidInteger
                        Else
                            ' An explicit role is used only for non-administrator Logins. For
                            ' administrators, AssignedRole is ignored.
                            NewRoleId = AssignedRole.RoleId
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Assigning Login Role Id {0} to new Login.", NewRoleId))
                        End If
                    End If

                    ' Create receives the role id chosen above and fills LoginRef with the new
                    ' Login when it succeeds.
                    PartialResult = LoginEngine.GetInstance.Create(LoginName, AccountRef.AccountId, LoginPassword, FirstName, LastName, EmailAddress, LoginCulture, NewRoleId, IsAdministrator, IsDemo, LoginRef)

                    If PartialResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Successfully created Login (Login Id: {0}, Account Id: {1}).", LoginRef.LoginId, AccountRef.AccountId))
                        ResultObj.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")

                        ' The new Login is added to the in-memory collection. This is what a later
                        ' Account-Only check counts and what DeleteLogin searches when it matches
                        ' a LoginId.
                        AccountRef.AllLogins.Add(LoginRef)
                    Else
                        ' A failed Create sets code 3, and the engine's own Result is attached as
                        ' a child so that its details are kept.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("Failed to create Login {0} for Account Id {1}.", LoginName, AccountRef.AccountId))
                        ResultObj.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        ResultObj.AppendChild(PartialResult)
                    End If
                Else
                    ' Reached when the name lookup found a match or failed, or when the login mode
                    ' is not one of the three handled above.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("The specified Login Name of {0} is not unique.", LoginName))
                    ResultObj.SetResponse(ResponseStatus.Failure, 53, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountname={0}", AccountRef.Name))
                End If

                ' The default skin is copied only after a successful creation, and only when the
                ' Account has a parent that defines a DefaultCustomerSkin property. It is stored
                ' on the new Login as a String property named Skin.
                If ResultObj.Status = ResponseStatus.Success AndAlso AccountRef.HasParent Then
                    If Not AccountRef.Parent.GetProperty("DefaultCustomerSkin") Is Nothing Then
                        PartialResult = LoginRef.SetProperty("Skin", SOLTAVIK.Base.Enumerators.DataTypeEnum.[String], AccountRef.Parent.GetProperty("DefaultCustomerSkin").Value)
                        ' If setting the skin fails, the failure is attached as a child but the
                        ' overall status stays Success, because the Login itself was already
                        ' created.
                        If PartialResult.Status = ResponseStatus.Failure Then
                            PartialResult.AdvancedErrors = "The default skin could not be set."
                            ResultObj.AppendChild(PartialResult)
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any exception in the steps above becomes a Generic failure with code 1. The
                ' stack trace goes into AdvancedErrors, and the message goes to the error log.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("The exception {0} occurred while attempting to create a Login.", ex.Message))
                ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Login: {0}.", ex.StackTrace)
            End Try

        Else
            ' The log line reads the AccountId of the Login that is signed in, not AccountRef,
            ' because the permission check applies to the current Login.
            ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLogin", String.Format("The Account Id: {0} has insufficient permissions to create a Login", SystemSetting.CurrentLogin.AccountId))
        End If

        Return ResultObj
    End Function

    ''' <summary>
    ''' Attempts to log in as a Login of a Customer of this Account.
    ''' </summary>
    Public Function LoginToCustomer(ByVal LoginName As String, ByVal LoginPassword As String, ByRef LoginRef As Login) As Result
        ' Neither overload checks for demonstration mode or permissions. They rely on
        ' Login.Connect and on the customer check below.
        Dim ResultObj As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "LoginToCustomer", String.Format("Attempting to login to a Customer of Account Id {0}.", Me._accountId))

        ' attempt the connect and return failure if it fails.
        ' otherwise, return the Login if a customer
        ResultObj = Login.Connect(LoginName, LoginPassword, LoginRef)

        ' If Connect fails, its Result is returned unchanged. LoginRef is left as Connect set it.
        If ResultObj.Status = ResponseStatus.Success Then
            ' A Login counts as a customer Login only if its parent Account's id appears in this
            ' Account's Customers collection.
            If Not Me.Customers.Contains(LoginRef.ParentAccount.AccountId) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "LoginToCustomer", String.Format("The specified login is not a Customer of Account Id {0}.", Me._accountId))

                ' The Result from Connect is replaced by a new failure, and LoginRef is set to
                ' Nothing, so the caller never gets a connected Login that belongs to another
                ' Account.
                ResultObj = New Result()
                ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", Me._accountName))

                LoginRef = Nothing
            End If
        End If

        Return ResultObj
    End Function

    ''' <summary>
    ''' Attempts to log in as a Login of a Customer of this Account.
    ''' </summary>
    Public Function LoginToCustomer(ByVal LoginName As String, ByVal AccountName As String, ByVal LoginPassword As String, ByRef LoginRef As Login) As Result
        ' Same customer check as the overload above, except that the account name is also passed
        ' to Connect. This lets Connect match a Login name within a specific Account.
        Dim ResultObj As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "LoginToCustomer", String.Format("Attempting to login to a Customer of Account Id {0}.", Me._accountId))

        ' attempt the connect and return failure if it fails.
        ' otherwise, return the Login if a customer
        ResultObj = Login.Connect(LoginName, AccountName, LoginPassword, LoginRef)

        If ResultObj.Status = ResponseStatus.Success Then
            ' As in the other overload, a successful Connect is turned into a LoginError failure,
            ' and LoginRef is cleared when the Login's parent Account is not among this Account's
            ' Customers.
            If Not Me.Customers.Contains(LoginRef.ParentAccount.AccountId) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "LoginToCustomer", String.Format("The specified login is not a Customer of Account Id {0}.", Me._accountId))

                ResultObj = New Result()
                ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", Me._accountName))

                LoginRef = Nothing
            End If
        End If

        Return ResultObj
    End Function

    ''' <summary>
    ''' Deletes the specified Login from the System.
    ''' </summary>
    Public Function DeleteLogin(ByVal LoginId As Integer) As Result

        ' CurrentLogin does not hold the signed-in Login. It is filled by the Contains call below
        ' with the Login that matches LoginId, and it is null if there is no match.
        Dim ResultObj As New Result
        Dim PartialResult As Result = Nothing
        Dim CurrentLogin As Login = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Attempting to delete Login Id {0}.", LoginId))

        ' As in CreateLogin, demonstration Logins are refused with code 5 before any permission
        ' check.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", "The current Login is for Demonstration only. A Login cannot be deleted.")
            ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return ResultObj
        End If

        If PermissionEngine.GetInstance.CheckPermission("DeleteLogin") Then

            Try
                ' Contains both tests membership and returns the matched Login through its second
                ' argument. A LoginId from another Account therefore fails with code 5, and no
                ' child Result is attached.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Attempting to determine if Login Id: {0} belongs to Account Id {1}.", LoginId, Me._accountId))

                'Check that the login appears in the specified account's login collection
                If Me.AllLogins.Contains(LoginId, CurrentLogin) Then

                    'the currently logged in login cannot delete itself
                    If SystemSetting.CurrentLogin Is CurrentLogin Then
                        ' Reached when the matched Login is the same object as
                        ' SystemSetting.CurrentLogin. The comparison is by reference, so a Login
                        ' cannot delete itself.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", "Unable to delete Login as this is the currently logged in user.")
                        ResultObj.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    Else
                        ' The administrator count includes the Login being deleted. For example,
                        ' with 2 administrators the delete goes ahead and leaves 1, while with
                        ' only 1 administrator it is refused with code 6.
                        If CurrentLogin.IsAdministrator Then

                            'an administrative login is only deleted if another 
                            'login with the Administrators role remains
                            If Me._accountLogins.Administrators.Count > 1 Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", "Attempting to delete administrative Login.")
                                ' Delete runs on the Login object itself. Success gives code 3,
                                ' and failure gives code 5 with the Login's own Result attached.
                                PartialResult = CurrentLogin.Delete()
                                If PartialResult.Status = ResponseStatus.Success Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Successfully deleted Login Id {0}.", CurrentLogin.LoginId))
                                    ResultObj.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Failed to delete Login Id {0}.", CurrentLogin.LoginId))
                                    ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                                    ResultObj.AppendChild(PartialResult)
                                End If
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Unable to delete Login Id {0} as this would result in all administrative Logins being removed for this Account.", LoginId))
                                ResultObj.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                            End If
                        Else
                            'otherwise, delete the login
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Attempting to delete standard Login Id {0}.", CurrentLogin.LoginId))
                            ' Non-administrator Logins are deleted without the administrator-count
                            ' guard, but the same success and failure codes apply.
                            PartialResult = CurrentLogin.Delete()
                            If PartialResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Successfully deleted Login Id {0}.", CurrentLogin.LoginId))
                                ResultObj.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("Failed to delete Login Id {0}.", CurrentLogin.LoginId))
                                ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                                ResultObj.AppendChild(PartialResult)
                            End If
                        End If
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("The specified Login Id {0} does not belong to the Account Id {1}.", LoginId, Me._accountId))
                    ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                End If

            Catch ex As Exception
                ' An exception anywhere in the ownership, self or administrator checks, or in
                ' Delete, ends as a Generic failure with the stack trace in AdvancedErrors.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("The exception {0} occurred while attempting to delete a Login.", ex.Message))
                ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Login: {0}", ex.StackTrace)
            End Try

        Else
            ' Without the DeleteLogin permission, nothing is looked up or deleted, and the
            ' SecurityError code 1 is returned.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteLogin", String.Format("The Account Id: {0} has insufficient permissions to delete a Login.", SystemSetting.CurrentLogin.AccountId))
            ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return ResultObj
    End Function

    ''' <summary>
    ''' Creates a Note for this Account.
    ''' </summary>
    Public Function CreateNote(ByVal NoteBody As String, _
                               ByVal NotificationDate As Long, _
                               ByVal ExpiryDate As Long, _
                               ByVal PageId As String, _
                               ByVal UrlParameters As String) As Result

        ' Note receives the AccountNote created by the engine, but this method does not use it
        ' afterwards. Only the engine's status decides the outcome.
        Dim ResultObj As New Result
        Dim Note As AccountNote = Nothing
        Dim PartialResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Attempting to create a Note by Account Id {0}.", Me._accountId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", "The current Login is for Demonstration only. A Note cannot be created.")
            ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return ResultObj
        End If

        ' Creating a Note needs the UpdateAccount permission, not a permission specific to Notes.
        If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

            ' In Visual Basic, comparing a string with = treats Nothing as equal to String.Empty,
            ' so both an empty PageId and a null PageId are replaced by the marker string before
            ' they reach the engine.
            If PageId = String.Empty Then
                PageId = "!$%NULL%$!"
            End If

            Try
                ' The note is stored against this Account's own id. The two Long date values are
                ' passed through unchanged.
                PartialResult = AccountNoteEngine.GetInstance.Create(Me._accountId, NoteBody, NotificationDate, ExpiryDate, PageId, UrlParameters, Note)

                If PartialResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Successfully created Note for Account Id {0}.", Me._accountId))
                    ' Both overloads use success code 4 and failure code 8, and on failure they
                    ' attach the engine's Result as a child.
                    ResultObj.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Failed to create Note for Account Id {0}.", Me._accountId))
                    ResultObj.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                    ResultObj.AppendChild(PartialResult)
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("The exception {0} occurred while attempting to create a Note.", ex.Message))
                ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Note: {0}", ex.StackTrace)
            End Try

        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("The Account Id: {0} has insufficient permissions to create a Note.", SystemSetting.CurrentLogin.AccountId))
            ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return ResultObj
    End Function

    ''' <summary>
    ''' Creates a Note for a specified Customer of this Account.
    ''' </summary>
    Public Function CreateNote(ByRef CustomerRef As Account, _
                               ByVal NoteBody As String, _
                               ByVal NotificationDate As Long, _
                               ByVal ExpiryDate As Long, _
                               ByVal PageId As String, _
                               ByVal UrlParameters As String) As Result

        ' Same order of steps as the other overload: demonstration check, UpdateAccount
        ' permission, replacement of an empty PageId, then creation. The difference is that the
        ' note is stored under CustomerRef's id.
        Dim ResultObj As New Result
        Dim PartialResult As Result = Nothing
        Dim Note As AccountNote = Nothing

        ' CustomerRef.AccountId is read here, before the demonstration check and outside the Try.
        Log.Write("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Attempting to create Note for Customer Id {0}.", CustomerRef.AccountId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", "The current Login is for Demonstration only. A Note cannot be created.")
            ResultObj.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Return ResultObj
        End If

        If PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then

            If PageId = String.Empty Then
                PageId = "!$%NULL%$!"
            End If

            Try
                ' The customer check happens inside the Try, so an exception raised by Contains is
                ' reported as a Generic failure. A non-customer Account gets code 9, with this
                ' Account's name in the parameters.
                If Me.Customers.Contains(CustomerRef) Then
                    ' The note is stored under the customer's AccountId, not this Account's.
                    PartialResult = AccountNoteEngine.GetInstance.Create(CustomerRef.AccountId, NoteBody, NotificationDate, ExpiryDate, PageId, UrlParameters, Note)

                    If PartialResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Successfully created Note for Account Id {0}.", CustomerRef.AccountId))
                        ResultObj.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess")
                    Else
                        Log.Write("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Failed to create Note for Account Id {0}.", CustomerRef.AccountId))
                        ResultObj.SetResponse(ResponseStatus.Failure, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
                        ResultObj.AppendChild(PartialResult)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("Unable to create Note for Account Id {0} as this Account is not a Customer of Account Id {1}.", CustomerRef.AccountId, Me._accountId))
                    ResultObj.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("accountname={0}", Me._accountName))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("The exception {0} occurred while attempting to create a Note.", ex.Message))
                ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Note: {0}", ex.StackTrace)
            End Try

        Else

            ' The log line reports the signed-in Login's AccountId, which may differ from both
            ' this Account and CustomerRef.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateNote", String.Format("The Account Id: {0} has insufficient permissions to create a Note.", SystemSetting.CurrentLogin.AccountId))
            ResultObj.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return ResultObj
    End Function

#End Region

End Class
