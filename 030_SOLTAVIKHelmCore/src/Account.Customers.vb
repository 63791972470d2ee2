Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security

Partial Public NotInheritable Class Account
    Inherits HelmDataObject

#Region " Account Member Variables "

#End Region

#Region " Account Methods "

    ''' <summary>
    '''     Creates a new Account Role based on the Account Role Name passed as a parameter. Optionally the
    '''     Account Role can be created with a Role Template and additional permissions assigned to it. 
    '''     The Description and TemplateName arguments can be set to nothing if not required.
    ''' </summary>
    '''     The Account Role Name argument must be unique and check sensitive.
    ''' <param name="Name">The Role Name argument defines the name to be applied to the Account Role. 
    '''  The maximum length of the Role Name is 50 characters. If a Role Name of greater than 50 characters
    '''  is passed as an argument it will be truncated to 50 characters.</param>
    ''' <param name="Description">The Description argument defines an optional description for the Account Role.
    '''  The maximum length of the Description is 255 characters. If a Description of greater than 255 characters
    '''  is passed as an argument it will be truncated to 255 characters.</param>
    ''' <param name="IsPublic">A Boolean field which specifies if an Account Role is public. This flag is used to provide
    '''  a more controlled presentation of Account Roles where public Account Role's can be consumed by multiple Accounts 
    '''  but only private Account Roles can be used by the Account that created them.</param>
    ''' <param name="TemplateName">The TemplateName method passed as an argument specifies an Account Role template 
    '''  from which permissions can be imported. If the TemplateName argument is specified it must be an exact match.</param>
    ''' <example>
    ''' The TemplateName argument can be set to nothing, for example:
    ''' <code>
    '''     Dim CreateAccountRoleResult As Result = Me.CreateAccountRole("AccountRole1", nothing, true, nothing)
    ''' </code>
    ''' </example>
    Public Function CreateAccountRole(ByVal Name As String, ByVal Description As String, ByVal IsPublic As Boolean, ByVal [TemplateName] As String) As SOLTAVIK.Helm.Response.Result
        Dim Result As New Result
        Dim CreateRoleResult As Result = Nothing
        Dim _accountRole As AccountRole = Nothing
        Dim Filter As HelmCollectionFilter = Nothing
        Dim AccountRoles As AccountRoleCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", "Attempting Account Role creation.")

        ' The demo check comes before the permission check, so a demo login gets code 5 even when
        ' it holds the permission.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", "The current Login is for Demonstration only. An Account Role cannot be created.")
            Result.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("CreateAccountRole") Then
            Try
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", String.Format("Checking for an existing Account Role with the name {0}.", Name))
                Filter = New HelmCollectionFilter
                AccountRoles = New AccountRoleCollection
                Filter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.EqualTo, Name))
                ' Duplicate names are checked only against the roles held in CreatedRoles for this
                ' object.
                CreatedRoles.Filter(Filter, AccountRoles)

                If AccountRoles.Count = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", "Preparing to create Account Role.")
                    ' _accountId is passed first here, while the login role engine takes the
                    ' account id after the name and description.
                    CreateRoleResult = AccountRoleEngine.GetInstance().Create(_accountId, Name, Description, IsPublic, TemplateName, _accountRole)

                    If CreateRoleResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", "Successfully created Account Role.")
                        ' Success and failure both use code 6. Only the category string,
                        ' AccountRoleSuccess or AccountRoleError, tells them apart.
                        Result.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleSuccess")
                        ' On success the new role's id is returned as the result's integer value.
                        Result.SetInteger(_accountRole.AccountRoleId)
                        ' The new role is added only after a successful create, so a repeat call
                        ' with the same name on this object takes the duplicate branch.
                        CreatedRoles.Add(_accountRole)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", "Failed to create Account Role.")
                        Result.SetResponse(ResponseStatus.Error, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError")
                        Result.AppendChild(CreateRoleResult)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", String.Format("Unable to create Account Role {0} as an Account Role of this name already exists.", Name))
                    ' Code 7 marks a name already present in CreatedRoles. No engine call is made
                    ' in this case.
                    Result.SetResponse(ResponseStatus.Error, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountRoleError")
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", String.Format("The exception {0} occurred while attempting to create an Account Role.", ex.Message))
                ' Code 1 is also used for the permission failure below. Only the category, Generic
                ' or SecurityError, separates the two.
                Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The exception message goes to the log and the stack trace goes into
                ' AdvancedErrors on the result.
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Account Role: {0}", ex.StackTrace)
            End Try
        Else
            ' The logged id is the current login's AccountId, which can differ from _accountId,
            ' the account the role would belong to.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccountRole", String.Format("The Account Id: {0} has insufficient permissions to create an Account Role.", SystemSetting.CurrentLogin.AccountId))
            Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Every path sets exactly one response before this return. Exceptions inside the Try never
        ' reach the caller.
        Return Result
    End Function

    ''' <summary>
    '''     Creates a new Login Role based on the Login Role Name passed as a parameter. The Login Role can be given the same
    '''     permissions as an existing role (usually the Account Role). The Role Name argument must however be unique.
    '''     The Description arguments can be set to nothing if not required.
    ''' </summary>
    ''' <param name="LoginRoleName">The Role Name argument defines the name to be applied to the Login Role. 
    '''  The maximum length of the Role Name is 50 characters. If a Role Name of greater than 50 characters
    '''  is passed as an argument it will be truncated to 50 characters.</param>
    ''' <param name="Description">The Description argument defines an optional description for the Login Role.
    '''  The maximum length of the Description is 255 characters. If a Description of greater than 255 characters
    '''  is passed as an argument it will be truncated to 255 characters.</param>
    Public Function CreateLoginRole(ByVal LoginRoleName As String, ByVal Description As String) As SOLTAVIK.Helm.Response.Result
        Dim Result As New Result
        Dim CreateRoleResult As Result = Nothing
        Dim _loginRole As LoginRole = Nothing
        Dim Filter As HelmCollectionFilter = Nothing
        Dim LoginRoles As LogInRoleCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", "Attempting Login Role creation.")

        ' As for account roles, a demo login is refused with code 5 before permissions are
        ' checked.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", "The current Login is for Demonstration only. A Login Role cannot be created.")
            Result.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("CreateLoginRole") Then
            Try

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", String.Format("Checking for an existing Login Role with the name {0}.", LoginRoleName))
                Filter = New HelmCollectionFilter
                LoginRoles = New LogInRoleCollection
                Filter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.EqualTo, LoginRoleName))
                ' The name check reads the CreatedLoginRoles property, while a successful create
                ' adds the role to the _createdLoginRoles field directly.
                CreatedLoginRoles.Filter(Filter, LoginRoles)

                If LoginRoles.Count = 0 Then 'No existing Login Role of this type.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", "Preparing to create Login Role.`")
                    ' The account id comes third here, after the name and description, unlike the
                    ' account role engine call.
                    CreateRoleResult = LogInRoleEngine.GetInstance.Create(LoginRoleName, Description, _accountId, _loginRole)

                    If CreateRoleResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", "Successfully created Login Role.")
                        ' Login role codes are 2 for success, 3 for an engine failure and 4 for a
                        ' duplicate name.
                        Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleSuccess")
                        ' The new login role's RoleId is returned as the result's integer value.
                        Result.SetInteger(_loginRole.RoleId)
                        ' The role is recorded so that a later call on this object with the same
                        ' name takes the duplicate branch.
                        _createdLoginRoles.Add(_loginRole)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", "Failed to create Login Role.")
                        Result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError")
                        Result.AppendChild(CreateRoleResult)
                    End If

                Else
                    Log.Write("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", String.Format("Unable to create Login Role {0} as a Login Role of this name already exists.", LoginRoleName))
                    Result.SetResponse(ResponseStatus.Error, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginRoleError")
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", String.Format("The exception {0} occurred while attempting to create a Login Role.", ex.Message))
                ' Code 1 with the Generic category marks an unexpected exception. Code 1 with
                ' SecurityError marks a missing permission.
                Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Login Role: {0}", ex.StackTrace)
            End Try
        Else
            ' The id logged here is the current login's account, not necessarily this Account's
            ' _accountId.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateLoginRole", String.Format("The Account Id: {0} has insufficient permissions to create a Login Role.", SystemSetting.CurrentLogin.AccountId))
            Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Every path sets exactly one response before this return. Exceptions inside the Try never
        ' reach the caller.
        Return Result
    End Function

    ''' <summary>
    '''     Retrieves an Account Property by name.
    ''' </summary>
    ''' <param name="PropertyName">The name of the Account Property.</param>
    ''' <returns>An AccountProperty object or Nothing if no Property of that name exists.</returns>
    ''' <remarks>
    '''     Using the Name of the Property to be retrieved, search in the local list of properties
    '''     owned by the Account. If no Property object with the specified Name exists, search in the 
    '''     database. If it still can't be found then an AccountProperty object with null (Nothing) value is
    '''     returned.
    ''' </remarks>
    Public Function GetProperty(ByVal PropertyName As String) As AccountProperty
        Dim MyAccountProperty As AccountProperty = Nothing
        Dim Result As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Attempting to retrieve Account Property {0}.", PropertyName))

        ' The local collection is searched first, so a value already cached here is returned
        ' without going back to the data layer.
        Try
            ' Check if the Account Property exists in the local collection. If not try to retrieve it. (lazy-load pattern)

            If Not Properties.Contains(PropertyName, _accountId, MyAccountProperty) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("Property not found in the collection. Attempting to retrieve the property {0} from the database.", PropertyName))

                ' The Account Property is not in the collection. Try retrieving it from the data layer.
                Result = AccountPropertyEngine.GetInstance().GetAccountProperty(PropertyName, _accountId, MyAccountProperty)

                ' Only a successful, non-null load is cached. A property that does not exist is
                ' looked up in the data layer again on every call.
                If Result.Status = ResponseStatus.Success AndAlso MyAccountProperty IsNot Nothing Then
                    _accountProperties.Add(MyAccountProperty)
                End If

            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed. The caller then gets Nothing, the same as for a
            ' property that does not exist.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetProperty", String.Format("The exception {0} occurred while attempting to retrieve an Account Property.", ex.Message))
        End Try

        ' The result is Nothing when the property is neither cached nor stored, or when the lookup
        ' failed.
        Return MyAccountProperty
    End Function

    ''' <summary>
    '''     Sets, creates or deletes an Account Property by name.
    ''' </summary>
    ''' <param name="PropertyName">The name of the Account Property.</param>
    ''' <param name="PropertyType">The type of the Account Property's value.</param>
    ''' <param name="PropertyValue">The value of the Account Property.</param>
    ''' <returns>A Result Object.</returns>
    ''' <remarks>
    '''     Set a Property by name. This function covers all the possibilities for setting 
    '''     an Account Property:
    '''     1) Property list shows that it is already set to a value - if value is empty string
    '''     then just update the existing value, else update the database record for this Property 
    '''     with the new value (SetPropertyValue) and destroy the reference in the Property list.
    '''     2) It doesn't exist and needs to be created - create the object (CreateProperty) and
    '''     add reference to Property list.
    '''     3) It doesn't exist and needs to be deleted - delete the database record (DeleteProperty)
    '''     and destroy references and remove reference from Property list.
    ''' </remarks>
    Public Function SetProperty(ByVal PropertyName As String, ByVal PropertyType As SOLTAVIK.Base.Enumerators.DataTypeEnum, ByVal PropertyValue As String) As Result
        Dim Result As New Result
        Dim AccountResult As Result = Nothing
        Dim _accountProperty As AccountProperty = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to set Account Property {0} (Type: {1}, Value: {2}).", PropertyName, PropertyType, PropertyValue))

        ' Setting a property is refused for demo logins before the UpdateAccount permission is
        ' checked.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", "The current Login is for Demonstration only. An Account Property cannot be set.")
            Result.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
            Try

                ' Get the Account Property if it exists. If it doesn't exist GetProperty will return null.
                _accountProperty = GetProperty(PropertyName)

                ' Four outcomes depend on whether the property already exists and whether the new
                ' value is empty. Existing with a value: update and save. Missing with a value:
                ' create. Missing with an empty value: do nothing and report success. Existing
                ' with an empty value: delete. PropertyValue must not be Nothing, because its
                ' Length is read here. A Nothing value ends in the catch block with the generic
                ' error.
                If _accountProperty IsNot Nothing And PropertyValue.Length > 0 Then

                    ' Account Property already exists so we should set the Account Property value.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", "Preparing to set the Account Property value.")

                    ' Set the Account Property value.
                    _accountProperty.Value = PropertyValue
                    ' The new value is assigned to the cached object before saving, so the object
                    ' keeps the new value even when the save fails.
                    AccountResult = _accountProperty.Save()

                    ' Check that the Account Property value was successfully set.
                    If AccountResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully set Account Property {0} value to {1}.", _accountProperty.Name, _accountProperty.Value))
                        ' Success code 5 and error code 10 under these categories are shared by
                        ' the update, create and delete paths. The propertyname argument is the
                        ' only thing that tells them apart.
                        Result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("propertyname={0}", _accountProperty.Name))
                        Result.SetString(_accountProperty.Name)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to set Account Property {0} value to {1}.", _accountProperty.Name, _accountProperty.Value))
                        ' Failures from update, create and delete all report code 10 with the
                        ' child result from the property call attached.
                        Result.SetResponse(ResponseStatus.Error, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("propertyname={0}", _accountProperty.Name))
                        Result.AppendChild(AccountResult)
                    End If

                ElseIf PropertyValue.Length > 0 Then

                    ' The Account Property does not already exist so we should try to create it.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Preparing to create the Account Property {0}.", PropertyName))
                    AccountResult = AccountPropertyEngine.GetInstance().Create(PropertyName, PropertyType, PropertyValue, _accountId, _accountProperty)

                    ' Check that the Account Property was successfully created.
                    If AccountResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully created Account Property {0} with value {1}.", _accountProperty.Name, _accountProperty.Value))
                        Result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("propertyname={0}", _accountProperty.Name))
                        Result.SetString(_accountProperty.Name)

                        ' The local cache may be unset here, so the new property is only added to
                        ' it when the collection exists.
                        If _accountProperties IsNot Nothing Then _accountProperties.Add(_accountProperty)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to create Account Property {0}.", PropertyName))
                        Result.SetResponse(ResponseStatus.Error, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("propertyname={0}", PropertyName))
                        Result.AppendChild(AccountResult)
                    End If

                ElseIf _accountProperty Is Nothing Then

                    ' The Account Property does not exist and the value is Nothing so we can do nothing.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Property {0} does not exist. No database entry will be created.", PropertyName))
                    ' This no-op path reports the same success code as a real change but puts no
                    ' string on the result, unlike the other success branches.
                    Result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("propertyname={0}", PropertyName))
                Else

                    ' The Account Property exists but is being set to Nothing so we should delete it.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Property {0}'s value is being set to null. The existing database entry will be deleted.", _accountProperty.Name))
                    ' An empty value removes the stored property instead of saving an empty
                    ' string.
                    AccountResult = _accountProperty.Delete()

                    ' Check that the Account Property was successfully deleted.
                    If AccountResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Succesfully deleted Account Property {0}.", _accountProperty.Name))
                        Result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountSuccess", String.Format("propertyname={0}", _accountProperty.Name))
                        Result.SetString(_accountProperty.Name)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to delete Account Property {0}.", _accountProperty.Name))
                        Result.SetResponse(ResponseStatus.Error, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("propertyname={0}", _accountProperty.Name))
                        Result.AppendChild(AccountResult)
                    End If

                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The exception {0} occurred while attempting to set an Account Property.", ex.Message))
                ' Any exception during get, save, create or delete ends here with the generic code
                ' 1.
                Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to set an Account Property: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set an Account Property.", SystemSetting.CurrentLogin.AccountId))
            ' Setting a property needs the UpdateAccount permission, not a property-specific one.
            Result.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        ' Every branch sets exactly one response on Result before it is returned.
        Return Result
    End Function

    ''' <summary>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </summary>
    ''' <param name="Role">The Role that the Login will be given.</param>
    ''' <param name="LoginName">The Login Name.</param>
    ''' <param name="LoginPassword">The LoginPassword for the Login.</param>
    ''' <param name="LoginFirstName">The LoginFirstName for the Login. If set to nothing then no FirstName value will be specified for the Login.</param>
    ''' <param name="LoginLastName">The LoginLastName for the Login. If set to nothing then no LastName value will be specified for the Login.</param>
    ''' <param name="EmailAddress">The EmailAddress of the Account that will interact with the security service.</param>
    ''' <param name="DefaultCulture">The Default Culture for the Account.</param>
    ''' <param name="AccountName">The AccountName of the Account that will interact with the security service.</param>
    ''' <param name="CustomerEmailAddress">The EmailAddress of the Customer.</param>
    ''' <param name="CustomerCompanyName">The CustomerCompanyName of the Customer.</param>
    ''' <param name="CustomerAddressLine1">The CustomerAddressLine1 of the Customer.</param>
    ''' <param name="CustomerAddressLine2">The CustomerAddressLine2 of the Customer.</param>
    ''' <param name="CustomerAddressLine3">The CustomerAddressLine3 of the Customer.</param>
    ''' <param name="CustomerTown">The CustomerTown of the Customer.</param>
    ''' <param name="CountyName">The County of the Customer.</param>
    ''' <param name="Postcode">The Postcode of the Customer.</param>
    ''' <param name="CountryRef">The CountryRef of the Customer.</param>
    ''' <returns>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </returns>
    ''' <remarks> References to the Country object are passed ByRef to minimise the number of objects loaded into 
    ''' memory. This is required as Country objects are quite large and will be cached internally when retrieved.
    ''' </remarks>
    Public Function CreateCustomer(ByVal Role As AccountRole, ByVal LoginName As String, ByVal LoginPassword As String, ByVal LoginFirstName As String, ByVal LoginLastName As String, ByVal EmailAddress As String, ByVal DefaultCulture As String, ByVal AccountName As String, ByVal CustomerEmailAddress As String, ByVal CustomerCompanyName As String, ByVal CustomerAddressLine1 As String, ByVal CustomerAddressLine2 As String, ByVal CustomerAddressLine3 As String, ByVal CustomerTown As String, ByVal CountyName As String, ByVal Postcode As String, ByRef CountryRef As Country) As Result
        ' The new account reference is dropped. Callers that need it must use the overload with
        ' NewAccountRef.
        Dim NewAccount As Account = Nothing
        Return CreateCustomer(Role, LoginName, LoginPassword, LoginFirstName, LoginLastName, EmailAddress, DefaultCulture, AccountName, CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, CustomerAddressLine3, CustomerTown, CountyName, Postcode, CountryRef, NewAccount)
    End Function

    ''' <summary>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create an Account or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </summary>
    ''' <param name="Role">The Role that the Login will be given.</param>
    ''' <param name="LoginName">The Login Name.</param>
    ''' <param name="LoginPassword">The LoginPassword for the Login.</param>
    ''' <param name="LoginFirstName">The LoginFirstName for the Login. If set to nothing then no FirstName value will be specified for the Login.</param>
    ''' <param name="LoginLastName">The LoginLastName for the Login. If set to nothing then no LastName value will be specified for the Login.</param>
    ''' <param name="EmailAddress">The EmailAddress of the Account that will interact with the security service.</param>
    ''' <param name="DefaultCulture">The Default Culture for the Account.</param>
    ''' <param name="AccountName">The AccountName of the Account that will interact with the security service.</param>
    ''' <param name="CustomerEmailAddress">The EmailAddress of the Customer.</param>
    ''' <param name="CustomerCompanyName">The CustomerCompanyName of the Customer.</param>
    ''' <param name="CustomerAddressLine1">The CustomerAddressLine1 of the Customer.</param>
    ''' <param name="CustomerAddressLine2">The CustomerAddressLine2 of the Customer.</param>
    ''' <param name="CustomerAddressLine3">The CustomerAddressLine3 of the Customer.</param>
    ''' <param name="CustomerTown">The CustomerTown of the Customer.</param>
    ''' <param name="CountyName">The County of the Customer.</param>
    ''' <param name="Postcode">The Postcode of the Customer.</param>
    ''' <param name="CountryRef">The CountryRef of the Customer.</param>
    ''' <param name="NewAccountRef">The reference of the new Account (if successful).</param>
    ''' <returns>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </returns>
    ''' <remarks> References to the Country and County objects are passed ByRef to minimise the number of objects
    ''' loaded into memory. This is required as Country and county objects are quite large and will be cached 
    ''' internally when retrieved.
    ''' </remarks>
    Public Function CreateCustomer(ByVal Role As AccountRole, ByVal LoginName As String, ByVal LoginPassword As String, ByVal LoginFirstName As String, ByVal LoginLastName As String, ByVal EmailAddress As String, ByVal DefaultCulture As String, ByVal AccountName As String, ByVal CustomerEmailAddress As String, ByVal CustomerCompanyName As String, ByVal CustomerAddressLine1 As String, ByVal CustomerAddressLine2 As String, ByVal CustomerAddressLine3 As String, ByVal CustomerTown As String, ByVal CountyName As String, ByVal Postcode As String, ByRef CountryRef As Country, ByRef NewAccountRef As Account) As Result
        Dim AccountResult As Result = Nothing
        Dim AccountPropertyResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Attempting to create a Customer for Account Id {0} in Standard|Unique Login Mode.", _accountId))

        ' Only Standard and UniqueLogin are accepted. Any other mode gets error 27, while the
        ' AccountOnly overloads use error 26 for the opposite case.
        If (SystemSetting.LoginMode = LoginModeEnum.Standard) OrElse (SystemSetting.LoginMode = LoginModeEnum.UniqueLogin) Then
            ' The county is passed to CreateAccount as this fixed marker string. The real county
            ' name is stored afterwards as the County property of the new account.
            AccountResult = CreateAccount(Role, LoginName, LoginPassword, LoginFirstName, LoginLastName, EmailAddress, DefaultCulture, AccountName, CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, CustomerAddressLine3, CustomerTown, "!$%NULL%$!", Postcode, CountryRef, False)
            If (AccountResult.Status = ResponseStatus.Success) Then
                ' The integer carried by a successful AccountResult is used as the key to fetch
                ' the new account from Customers. NewAccountRef is only assigned on success and
                ' otherwise keeps whatever the caller passed in.
                NewAccountRef = Customers.Entry(AccountResult.GetInteger)
                ' SetProperty runs on the new account and performs its own demo and UpdateAccount
                ' checks. An empty CountyName stores nothing and still counts as success.
                AccountPropertyResult = NewAccountRef.SetProperty("County", SOLTAVIK.Base.Enumerators.DataTypeEnum.String, CountyName)
                ' The customer account stays created even when storing the county fails. That
                ' failure is only attached to the result as a child.
                If (AccountPropertyResult.Status = ResponseStatus.Error) Then
                    AccountResult.AppendChild(AccountPropertyResult)
                End If
            End If
        Else
            ' Reaching this branch creates nothing and returns a fresh result holding only error
            ' 27.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Unable to create a Customer for Account Id {0} as the current Login Mode is not Standard or Unique Login.", _accountId))
            AccountResult = New Result
            AccountResult.SetResponse(ResponseStatus.Error, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("customername={0}", AccountName))
        End If

        Return AccountResult
    End Function

    ''' <summary>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Account Only.
    ''' </summary>
    ''' <param name="Role">The Role that the Login will be given.</param>
    ''' <param name="LoginPassword">The LoginPassword for the Login.</param>
    ''' <param name="LoginFirstName">The LoginFirstName for the Login. If set to nothing then no FirstName value will be specified for the Login.</param>
    ''' <param name="LoginLastName">The LoginLastName for the Login. If set to nothing then no LastName value will be specified for the Login.</param>
    ''' <param name="EmailAddress">The EmailAddress of the Account that will interact with the security service.</param>
    ''' <param name="DefaultCulture">The Default Culture for the Account.</param>
    ''' <param name="AccountName">The AccountName of the Account that will interact with the security service.</param>
    ''' <param name="CustomerEmailAddress">The EmailAddress of the Customer.</param>
    ''' <param name="CustomerCompanyName">The CustomerCompanyName of the Customer.</param>
    ''' <param name="CustomerAddressLine1">The CustomerAddressLine1 of the Customer.</param>
    ''' <param name="CustomerAddressLine2">The CustomerAddressLine2 of the Customer.</param>
    ''' <param name="CustomerAddressLine3">The CustomerAddressLine3 of the Customer.</param>
    ''' <param name="CustomerTown">The CustomerTown of the Customer.</param>
    ''' <param name="CountyName">The County of the Customer.</param>
    ''' <param name="Postcode">The Postcode of the Customer.</param>
    ''' <param name="CountryRef">The CountryRef of the Customer.</param>
    ''' <returns>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Account Only.
    ''' </returns>
    ''' <remarks> References to the Country object are passed ByRef to minimise the number of objects loaded into 
    ''' memory. This is required as Country objects are quite large and will be cached internally when retrieved.
    ''' </remarks>
    Public Function CreateCustomer(ByVal Role As AccountRole, ByVal LoginPassword As String, ByVal LoginFirstName As String, ByVal LoginLastName As String, ByVal EmailAddress As String, ByVal DefaultCulture As String, ByVal AccountName As String, ByVal CustomerEmailAddress As String, ByVal CustomerCompanyName As String, ByVal CustomerAddressLine1 As String, ByVal CustomerAddressLine2 As String, ByVal CustomerAddressLine3 As String, ByVal CustomerTown As String, ByVal CountyName As String, ByVal Postcode As String, ByRef CountryRef As Country) As Result
        Dim AccountResult As Result = Nothing
        Dim AccountPropertyResult As Result = Nothing
        Dim MyNewAccount As Account = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Attempting to create a Customer for Account Id {0} in Account Only Mode.", _accountId))

        ' Only AccountOnly mode is accepted here. Any other mode returns error 26 without calling
        ' CreateAccount.
        If SystemSetting.LoginMode = LoginModeEnum.AccountOnly Then
            ' In AccountOnly mode every customer's login is created with the fixed login name
            ' admin, so no LoginName parameter is taken.
            AccountResult = CreateAccount(Role, "admin", LoginPassword, LoginFirstName, LoginLastName, EmailAddress, DefaultCulture, AccountName, CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, CustomerAddressLine3, CustomerTown, "!$%NULL%$!", Postcode, CountryRef, False)
            If (AccountResult.Status = ResponseStatus.Success) Then
                MyNewAccount = Customers.Entry(AccountResult.GetInteger)
                ' As in the Standard overload, the county name is stored as a County property
                ' after creation. A failure here is attached but does not undo the account.
                AccountPropertyResult = MyNewAccount.SetProperty("County", SOLTAVIK.Base.Enumerators.DataTypeEnum.String, CountyName)
                If (AccountPropertyResult.Status = ResponseStatus.Error) Then
                    AccountResult.AppendChild(AccountPropertyResult)
                End If
            End If
        Else
            ' The account name is echoed in the error as customername so the caller can tell which
            ' request failed.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Unable to create a Customer for Account Id {0} as the current Login Mode is not Account Only.", _accountId))
            AccountResult = New Result
            AccountResult.SetResponse(ResponseStatus.Error, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("customername={0}", AccountName))
        End If

        Return AccountResult
    End Function

    ''' <summary>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Account Only.
    ''' </summary>
    ''' <param name="Role">The Role that the Login will be given.</param>
    ''' <param name="LoginPassword">The LoginPassword for the Login.</param>
    ''' <param name="LoginFirstName">The LoginFirstName for the Login. If set to nothing then no FirstName value will be specified for the Login.</param>
    ''' <param name="LoginLastName">The LoginLastName for the Login. If set to nothing then no LastName value will be specified for the Login.</param>
    ''' <param name="EmailAddress">The EmailAddress of the Account that will interact with the security service.</param>
    ''' <param name="DefaultCulture">The Default Culture for the Account.</param>
    ''' <param name="AccountName">The AccountName of the Account that will interact with the security service.</param>
    ''' <param name="CustomerEmailAddress">The EmailAddress of the Customer.</param>
    ''' <param name="CustomerCompanyName">The CustomerCompanyName of the Customer.</param>
    ''' <param name="CustomerAddressLine1">The CustomerAddressLine1 of the Customer.</param>
    ''' <param name="CustomerAddressLine2">The CustomerAddressLine2 of the Customer.</param>
    ''' <param name="CustomerAddressLine3">The CustomerAddressLine3 of the Customer.</param>
    ''' <param name="CustomerTown">The CustomerTown of the Customer.</param>
    ''' <param name="CountyRef">The County of the Customer.</param>
    ''' <param name="Postcode">The Postcode of the Customer.</param>
    ''' <param name="CountryRef">The CountryRef of the Customer.</param>
    ''' <returns>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Account Only.
    ''' </returns>
    ''' <remarks> References to the Country and County objects are passed ByRef to minimise the number of objects
    ''' loaded into memory. This is required as Country and county objects are quite large and will be cached 
    ''' internally when retrieved.
    ''' </remarks>
    Public Function CreateCustomer(ByVal Role As AccountRole, ByVal LoginPassword As String, ByVal LoginFirstName As String, ByVal LoginLastName As String, ByVal EmailAddress As String, ByVal DefaultCulture As String, ByVal AccountName As String, ByVal CustomerEmailAddress As String, ByVal CustomerCompanyName As String, ByVal CustomerAddressLine1 As String, ByVal CustomerAddressLine2 As String, ByVal CustomerAddressLine3 As String, ByVal CustomerTown As String, ByRef CountyRef As County, ByVal Postcode As String, ByRef CountryRef As Country) As Result
        Dim AccountResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Attempting to create a Customer for Account Id {0} in Account Only Mode.", _accountId))

        If SystemSetting.LoginMode = LoginModeEnum.AccountOnly Then
            ' CountyRef must not be Nothing, because its CountyCode is read here outside any Try.
            ' This overload passes the code straight to CreateAccount and sets no County property.
            AccountResult = CreateAccount(Role, "admin", LoginPassword, LoginFirstName, LoginLastName, EmailAddress, DefaultCulture, AccountName, CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, CustomerAddressLine3, CustomerTown, CountyRef.CountyCode, Postcode, CountryRef, False)
        Else
            ' No CreateAccount call is made outside AccountOnly mode, so CountyRef is not read on
            ' this path.
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Unable to create a Customer for Account Id {0} as the current Login Mode is not Account Only.", _accountId))
            AccountResult = New Result
            AccountResult.SetResponse(ResponseStatus.Error, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("customername={0}", AccountName))
        End If

        Return AccountResult
    End Function

    ''' <summary>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </summary>
    ''' <param name="Role">The Role that the Login will be given.</param>
    ''' <param name="LoginName">The Login Name.</param>
    ''' <param name="LoginPassword">The LoginPassword for the Login.</param>
    ''' <param name="LoginFirstName">The LoginFirstName for the Login. If set to nothing then no FirstName value will be specified for the Login.</param>
    ''' <param name="LoginLastName">The LoginLastName for the Login. If set to nothing then no LastName value will be specified for the Login.</param>
    ''' <param name="EmailAddress">The EmailAddress of the Account that will interact with the security service.</param>
    ''' <param name="DefaultCulture">The Default Culture for the Account.</param>
    ''' <param name="AccountName">The AccountName of the Account that will interact with the security service.</param>
    ''' <param name="CustomerEmailAddress">The EmailAddress of the Customer.</param>
    ''' <param name="CustomerCompanyName">The CustomerCompanyName of the Customer.</param>
    ''' <param name="CustomerAddressLine1">The CustomerAddressLine1 of the Customer.</param>
    ''' <param name="CustomerAddressLine2">The CustomerAddressLine2 of the Customer.</param>
    ''' <param name="CustomerAddressLine3">The CustomerAddressLine3 of the Customer.</param>
    ''' <param name="CustomerTown">The CustomerTown of the Customer.</param>
    ''' <param name="CountyRef">The County of the Customer.</param>
    ''' <param name="Postcode">The Postcode of the Customer.</param>
    ''' <param name="CountryRef">The CountryRef of the Customer.</param>
    ''' <returns>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique.
    ''' </returns>
    ''' <remarks> References to the Country and County objects are passed ByRef to minimise the number of objects 
    ''' loaded into memory. This is required as Country and County objects are quite large and will be cached 
    ''' internally when retrieved.
    ''' </remarks>
    Public Function CreateCustomer(ByVal Role As AccountRole, ByVal LoginName As String, ByVal LoginPassword As String, ByVal LoginFirstName As String, ByVal LoginLastName As String, ByVal EmailAddress As String, ByVal DefaultCulture As String, ByVal AccountName As String, ByVal CustomerEmailAddress As String, ByVal CustomerCompanyName As String, ByVal CustomerAddressLine1 As String, ByVal CustomerAddressLine2 As String, ByVal CustomerAddressLine3 As String, ByVal CustomerTown As String, ByRef CountyRef As County, ByVal Postcode As String, ByRef CountryRef As Country) As Result
        Dim AccountResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Attempting to create a Customer for Account Id {0} in Standard|Unique Login Mode.", _accountId))

        If (SystemSetting.LoginMode = LoginModeEnum.Standard) OrElse (SystemSetting.LoginMode = LoginModeEnum.UniqueLogin) Then
            ' CountyRef must not be Nothing, because CountyCode is read without a Try. Unlike the
            ' county-name overloads, no County property is written after creation.
            AccountResult = CreateAccount(Role, LoginName, LoginPassword, LoginFirstName, LoginLastName, EmailAddress, DefaultCulture, AccountName, CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, CustomerAddressLine3, CustomerTown, CountyRef.CountyCode, Postcode, CountryRef, False)
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomer", String.Format("Unable to create a Customer for Account Id {0} as the current Login Mode is not Standard or Unique Login.", _accountId))
            AccountResult = New Result
            AccountResult.SetResponse(ResponseStatus.Error, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError", String.Format("customername={0}", AccountName))
        End If

        Return AccountResult
    End Function

    ''' <summary>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </summary>
    ''' <param name="Role">The Role that the Login will be given.</param>
    ''' <param name="LoginName">The Login Name.</param>
    ''' <param name="LoginPassword">The LoginPassword for the Login.</param>
    ''' <param name="LoginFirstName">The LoginFirstName for the Login. If set to nothing then no FirstName value will be specified for the Login.</param>
    ''' <param name="LoginLastName">The LoginLastName for the Login. If set to nothing then no LastName value will be specified for the Login.</param>
    ''' <param name="EmailAddress">The EmailAddress of the Account that will interact with the security service.</param>
    ''' <param name="DefaultCulture">The Default Culture for the Account.</param>
    ''' <param name="CustomerEmailAddress">The EmailAddress of the Customer.</param>
    ''' <param name="CustomerCompanyName">The CustomerCompanyName of the Customer.</param>
    ''' <param name="CustomerAddressLine1">The CustomerAddressLine1 of the Customer.</param>
    ''' <param name="CustomerAddressLine2">The CustomerAddressLine2 of the Customer.</param>
    ''' <param name="CustomerAddressLine3">The CustomerAddressLine3 of the Customer.</param>
    ''' <param name="CustomerTown">The CustomerTown of the Customer.</param>
    ''' <param name="CountyName">The Customer County Name.</param>
    ''' <param name="Postcode">The Postcode of the Customer.</param>
    ''' <param name="CountryRef">The CountryRef of the Customer.</param>
    ''' <returns>
    '''     Returns a Result object containing a Result Object describing the 
    '''     status of the method call. The Item could not be locked,
    '''     Caller does not have access to create a Customer or that the
    '''     LoginMode is not Standard or Unique. 
    ''' </returns>
    ''' <remarks> References to the Country object is passed ByRef to minimise the number of objects loaded into 
    ''' memory. This is required as Country objects are quite large and will be cached internally when retrieved.
    ''' </remarks>
    Public Function CreateCustomerWithAutoID(ByVal Role As AccountRole, ByVal LoginName As String, ByVal LoginPassword As String, ByVal LoginFirstName As String, ByVal LoginLastName As String, ByVal EmailAddress As String, ByVal DefaultCulture As String, ByVal CustomerEmailAddress As String, ByVal CustomerCompanyName As String, ByVal CustomerAddressLine1 As String, ByVal CustomerAddressLine2 As String, ByVal CustomerAddressLine3 As String, ByVal CustomerTown As String, ByVal CountyName As String, ByVal Postcode As String, ByRef CountryRef As Country) As Result
        Dim NewAccountNumber As Integer
        Dim AccountResult As Result = Nothing
        Dim AccountPropertyResult As Result = Nothing
        Dim SearchLastAccountNumber As AccountProperty = Nothing
        Dim AutoGeneratingName As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", String.Format("Attempting to create a Customer for Account Id {0} with AutoID.", _accountId))

        ' A prefix is required. Without one, error 33 is returned before the counter is read or
        ' any account is created.
        If AccountNumberPrefix.Length = 0 Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Unable to create customer - no prefix has been specified.")
            AccountResult = New Result
            AccountResult.SetResponse(ResponseStatus.Error, 33, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "AccountError")
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Auto-Generating the AccountName.")
            ' The counter is read from this account's own properties, so each parent account
            ' numbers its customers separately.
            SearchLastAccountNumber = GetProperty("LastAccountNumber")

            If SearchLastAccountNumber Is Nothing Then
                ' With no LastAccountNumber property on this account, numbering starts at 1.
                NewAccountNumber = 1
            Else
                ' The stored value must parse as an Integer. There is no Try in this method, so a
                ' non-numeric value, or a stored Integer.MaxValue (adding 1 overflows), makes this
                ' method throw to its caller.
                NewAccountNumber = Integer.Parse(SearchLastAccountNumber.Value) + 1
            End If

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", String.Format("Attempting to create a customer with AccountId '{0}{1}'.", AccountNumberPrefix, NewAccountNumber))
            ' This calls the CreateCustomer overload that takes a LoginName and a county name,
            ' which only works in Standard or UniqueLogin mode. In AccountOnly mode this call
            ' returns error 27 and the counter is left unchanged. The account name is the prefix
            ' joined to the number with no padding: with a prefix of P and a stored
            ' LastAccountNumber of 41, the name is P42.
            AccountResult = Me.CreateCustomer(Role, LoginName, LoginPassword, LoginFirstName, LoginLastName, EmailAddress, DefaultCulture, AccountNumberPrefix & NewAccountNumber, CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, CustomerAddressLine3, CustomerTown, CountyName, Postcode, CountryRef)

            If AccountResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Customer creation completed successfully.")
                ' The counter is only stored after the customer exists, so a failed creation
                ' leaves it unchanged and the next call tries the same number again. The counter
                ' is written through SetProperty, so it is subject to the demo and UpdateAccount
                ' checks there. Its result is attached as a child and does not replace the
                ' customer result.
                AccountPropertyResult = SetProperty("LastAccountNumber", SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer, NewAccountNumber.ToString)
                AccountResult.AppendChild(AccountPropertyResult)
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Customer creation failed")
            End If

        End If

        ' On success this is the customer result with the counter update attached. On the
        ' missing-prefix path it is a new error result.
        Return AccountResult
    End Function


#End Region

End Class
