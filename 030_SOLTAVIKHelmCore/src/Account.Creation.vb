Option Explicit On
Imports SOLTAVIK.Helm.Core.DataDictionary
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Security

Partial Public NotInheritable Class Account
	Inherits SOLTAVIK.Helm.Core.HelmDataObject

#Region "Private Member Variables"
#End Region

#Region "Public Properties (unique to Account)"

#End Region


#Region "Public Methods (unique to Account)"

#Region "Account Operations"

    ''' <summary>
    ''' Creates a new Customer
    ''' </summary>
    ''' <param name="Role">AccountRole object identifying the Role the new Login has within the system.</param>
    ''' <param name="LoginPassword">Unencrypted password for the initial Login being created for this customer.</param>
    ''' <param name="LoginFirstName">First-Name of the initial Customer Login being created.</param>
    ''' <param name="LoginLastName">Last-Name of the initial Customer Login being created.</param>
    ''' <param name="EmailAddress">The forwarded email address to use for the initial Customer Login.</param>
    ''' <param name="DefaultCulture">The Culture to assign to the Login by default</param>
    ''' <param name="CustomerEmailAddress">The email address to use for the account, or a notification group.</param>
    ''' <param name="CustomerCompanyName">The company name of the new Customer.</param>
    ''' <param name="CustomerAddressLine1">The first address line of the new Customer.</param>
    ''' <param name="CustomerAddressLine2">The second, optional, line of the address.</param>
    ''' <param name="CustomerAddressLine3">The third, optional, line of the address.</param>
    ''' <param name="CustomerTown">The town name of the new Customer.</param>
    ''' <param name="CountyName">The County code of the new Customer.</param>
    ''' <param name="Postcode">The new Customer's postal code.</param>
    ''' <param name="CountryRef">Alpha-2 or 3 Country Code that represents the country in which the Customer is located.</param>
    ''' <returns>A Result object detailing the outcome of this operation.</returns>
    ''' <remarks>
    ''' 1)  The Role must NOT be a Customer Role and not a Child Agent Role as the Role specified 
    ''' is applied to the assigned administrator Login, not the customer itself.  A Customer is 
    ''' assigned the relevant Role upon creation (and specified on the command-line or action), 
    ''' the initial Customer Login assigned the first of the Customer's Account's Roles.
    ''' </remarks>
    Public Function CreateCustomerWithAutoID( _
            ByVal Role As AccountRole, _
            ByVal LoginPassword As String, _
            ByVal LoginFirstName As String, _
            ByVal LoginLastName As String, _
            ByVal EmailAddress As String, _
            ByVal DefaultCulture As String, _
            ByVal CustomerEmailAddress As String, _
            ByVal CustomerCompanyName As String, _
            ByVal CustomerAddressLine1 As String, _
            ByVal CustomerAddressLine2 As String, _
            ByVal CustomerAddressLine3 As String, _
            ByVal CustomerTown As String, _
            ByVal CountyName As String, _
            ByVal Postcode As String, _
            ByRef CountryRef As Country _
         ) As Result

        ' Builds the account name from AccountNumberPrefix and the LastAccountNumber property,
        ' then delegates to CreateCustomer. The counter advances only on success.
        Dim retVal As Result = Nothing
        Dim saveResult As Result = Nothing
        Dim nextAccountNumber As Integer
        Dim objectHighestAccount As AccountProperty = Nothing

        Log.Debug(
            "SOLTAVIK.Helm.Core.dll",
            ClassName,
            "CreateCustomerWithAutoID",
            String.Format(
                "Attempting to create a Customer for Account Id {0} with AutoID.",
                Me._accountId
            )
        )

        ' Without a prefix the generated name would be the bare number, so the call fails with
        ' code 33 before the counter is read.
        If Me.AccountNumberPrefix.Length = 0 Then
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateCustomerWithAutoID",
                "Unable to create customer - no prefix has been specified."
            )

            retVal = New Result()
            retVal.SetResponse(
                ResponseStatus.Failure,
                33,
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                "AccountError"
            )

            Return retVal
        End If

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Auto-Generating the AccountName.")

        objectHighestAccount = Me.GetProperty("LastAccountNumber")

        ' With no stored counter, the first generated customer number is 1.
        If objectHighestAccount Is Nothing Then
            nextAccountNumber = 1
        Else
            ' Integer.Parse throws on a stored value that is not a whole number or is outside the
            ' Integer range. This method has no Try block, so the exception reaches the caller
            ' before any customer is created.
            nextAccountNumber = Integer.Parse(objectHighestAccount.Value) + 1
        End If

        Log.Debug(
            "SOLTAVIK.Helm.Core.dll",
            ClassName,
            "CreateCustomerWithAutoID",
            String.Format(
                "Attempting to create a customer with AccountId '{0}{1}'.",
                Me.AccountNumberPrefix,
                nextAccountNumber
            )
        )

        retVal = Me.CreateCustomer(
               Role,
               LoginPassword,
               LoginFirstName,
               LoginLastName,
               EmailAddress,
               DefaultCulture,
               String.Concat(Me.AccountNumberPrefix, nextAccountNumber),
               CustomerEmailAddress,
               CustomerCompanyName,
               CustomerAddressLine1,
               CustomerAddressLine2,
               CustomerAddressLine3,
               CustomerTown,
               CountyName,
               Postcode,
               CountryRef
        )

        'Has the customer been created successfully? If so, set the property LastAccountNumber as the new
        'highest account number.
        If retVal.Status = ResponseStatus.Success Then
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateCustomerWithAutoID",
                "Customer creation completed successfully."
            )

            ' The counter is saved only after CreateCustomer succeeds, so a failed attempt leaves
            ' it unchanged and the next call offers the same number again. For example, with
            ' prefix "CU" and a stored value of 41, the customer is created as "CU42" and 42 is
            ' then stored. The save result is appended as a child and does not replace the
            ' creation outcome.
            saveResult = Me.SetProperty("LastAccountNumber", SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer, nextAccountNumber.ToString())

            retVal.AppendChild(saveResult)
        Else
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateCustomerWithAutoID",
                "Customer creation failed"
            )
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Creates a new Customer
    ''' </summary>
    ''' <param name="Role">AccountRole object identifying the Role the new Login has within the system.</param>
    ''' <param name="LoginName">The name for the initial Customer Login being created.</param>
    ''' <param name="LoginPassword">Unencrypted password for the initial Login being created for this customer.</param>
    ''' <param name="LoginFirstName">First-Name of the initial Customer Login being created.</param>
    ''' <param name="LoginLastName">Last-Name of the initial Customer Login being created.</param>
    ''' <param name="EmailAddress">The forwarded email address to use for the initial Customer Login.</param>
    ''' <param name="DefaultCulture">The Culture to assign to the Login by default</param>
    ''' <param name="CustomerEmailAddress">The email address to use for the account, or a notification group.</param>
    ''' <param name="CustomerCompanyName">The company name of the new Customer.</param>
    ''' <param name="CustomerAddressLine1">The first address line of the new Customer.</param>
    ''' <param name="CustomerAddressLine2">The second, optional, line of the address.</param>
    ''' <param name="CustomerAddressLine3">The third, optional, line of the address.</param>
    ''' <param name="CustomerTown">The town name of the new Customer.</param>
    ''' <param name="CountyRef">County of the new Customer.</param>
    ''' <param name="Postcode">The new Customer's postal code.</param>
    ''' <param name="CountryRef">Alpha-2 or 3 Country Code that represents the country in which the Customer is located.</param>
    ''' <returns>A Result object detailing the outcome of this operation.</returns>
    ''' <remarks>
    ''' 1)  The Role must NOT be a Customer Role and not a Child Agent Role as the Role specified 
    ''' is applied to the assigned administrator Login, not the customer itself.  A Customer is 
    ''' assigned the relevant Role upon creation (and specified on the command-line or action), 
    ''' the initial Customer Login assigned the first of the Customer's Account's Roles.
    ''' </remarks>
    Public Function CreateCustomerWithAutoID( _
            ByVal Role As AccountRole, _
            ByVal LoginName As String, _
            ByVal LoginPassword As String, _
            ByVal LoginFirstName As String, _
            ByVal LoginLastName As String, _
            ByVal EmailAddress As String, _
            ByVal DefaultCulture As String, _
            ByVal CustomerEmailAddress As String, _
            ByVal CustomerCompanyName As String, _
            ByVal CustomerAddressLine1 As String, _
            ByVal CustomerAddressLine2 As String, _
            ByVal CustomerAddressLine3 As String, _
            ByVal CustomerTown As String, _
            ByRef CountyRef As County, _
            ByVal Postcode As String, _
            ByRef CountryRef As Country _
         ) As Result

        ' Same as the overload without a login name, but this one passes the caller's LoginName
        ' and a County object through to CreateCustomer.
        Dim retVal As Result = Nothing
        Dim saveResult As Result = Nothing
        Dim nextAccountNumber As Integer
        Dim objectHighestAccount As AccountProperty = Nothing

        Log.Debug(
            "SOLTAVIK.Helm.Core.dll",
            ClassName,
            "CreateCustomerWithAutoID",
            String.Format(
                "Attempting to create a Customer for Account Id {0} with AutoID.",
                Me._accountId
            )
        )

        ' Without a prefix the generated name would be the bare number, so the call fails with
        ' code 33 before the counter is read.
        If Me.AccountNumberPrefix.Length = 0 Then
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateCustomerWithAutoID",
                "Unable to create customer - no prefix has been specified."
            )

            retVal = New Result()
            retVal.SetResponse(
                ResponseStatus.Failure,
                33,
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                "AccountError"
            )

            Return retVal
        End If

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Auto-Generating the AccountName.")

        objectHighestAccount = Me.GetProperty("LastAccountNumber")

        ' With no stored counter, the first generated customer number is 1.
        If objectHighestAccount Is Nothing Then
            nextAccountNumber = 1
        Else
            ' Integer.Parse throws on a stored value that is not a whole number or is outside the
            ' Integer range. This method has no Try block, so the exception reaches the caller
            ' before any customer is created.
            nextAccountNumber = Integer.Parse(objectHighestAccount.Value) + 1
        End If

        Log.Debug(
            "SOLTAVIK.Helm.Core.dll",
            ClassName,
            "CreateCustomerWithAutoID",
            String.Format(
                "Attempting to create a customer with AccountId '{0}{1}'.",
                Me.AccountNumberPrefix,
                nextAccountNumber
            )
        )

        retVal = Me.CreateCustomer(
               Role,
               LoginName,
               LoginPassword,
               LoginFirstName,
               LoginLastName,
               EmailAddress,
               DefaultCulture,
               String.Concat(Me.AccountNumberPrefix, nextAccountNumber),
               CustomerEmailAddress,
               CustomerCompanyName,
               CustomerAddressLine1,
               CustomerAddressLine2,
               CustomerAddressLine3,
               CustomerTown,
               CountyRef,
               Postcode,
               CountryRef
        )

        'Has the customer been created successfully? If so, set the property LastAccountNumber as the new
        'highest account number.
        If retVal.Status = ResponseStatus.Success Then
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateCustomerWithAutoID",
                "Customer creation completed successfully."
            )

            ' The counter is saved only after CreateCustomer succeeds, so a failed attempt leaves
            ' it unchanged and the next call offers the same number again. For example, with
            ' prefix "CU" and a stored value of 41, the customer is created as "CU42" and 42 is
            ' then stored. The save result is appended as a child and does not replace the
            ' creation outcome.
            saveResult = Me.SetProperty("LastAccountNumber", SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer, nextAccountNumber.ToString())

            retVal.AppendChild(saveResult)
        Else
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateCustomerWithAutoID",
                "Customer creation failed"
            )
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Creates a new Customer
    ''' </summary>
    ''' <param name="Role">AccountRole object identifying the Role the new Login has within the system.</param>
    ''' <param name="LoginPassword">Unencrypted password for the initial Login being created for this customer.</param>
    ''' <param name="EmailAddress">The forwarded email address to use for the initial Customer Login.</param>
    ''' <param name="DefaultCulture">The Culture to assign to the Login by default</param>
    ''' <param name="CustomerEmailAddress">The email address to use for the account, or a notification group.</param>
    ''' <param name="CustomerCompanyName">The company name of the new Customer.</param>
    ''' <param name="CustomerAddressLine1">The first address line of the new Customer.</param>
    ''' <param name="CustomerAddressLine2">The second, optional, line of the address.</param>
    ''' <param name="CustomerAddressLine3">The third, optional, line of the address.</param>
    ''' <param name="CustomerTown">The town name of the new Customer.</param>
    ''' <param name="CountyRef">County of the new Customer.</param>
    ''' <param name="Postcode">The new Customer's postal code.</param>
    ''' <param name="CountryRef">Alpha-2 or 3 Country Code that represents the country in which the Customer is located.</param>
    ''' <returns>A Result object detailing the outcome of this operation.</returns>
    ''' <remarks>
    ''' 1)  The Role must NOT be a Customer Role and not a Child Agent Role as the Role specified 
    ''' is applied to the assigned administrator Login, not the customer itself.  A Customer is 
    ''' assigned the relevant Role upon creation (and specified on the command-line or action), 
    ''' the initial Customer Login assigned the first of the Customer's Account's Roles.
    ''' </remarks>
    Public Function CreateCustomerWithAutoID( _
            ByVal Role As AccountRole, _
            ByVal LoginPassword As String, _
            ByVal EmailAddress As String, _
            ByVal DefaultCulture As String, _
            ByVal CustomerEmailAddress As String, _
            ByVal CustomerCompanyName As String, _
            ByVal CustomerAddressLine1 As String, _
            ByVal CustomerAddressLine2 As String, _
            ByVal CustomerAddressLine3 As String, _
            ByVal CustomerTown As String, _
            ByRef CountyRef As County, _
            ByVal Postcode As String, _
            ByRef CountryRef As Country _
         ) As Result

        ' Same auto-numbering as the other overloads, for callers that give no login name or first
        ' and last names.
        Dim retVal As Result = Nothing
        Dim saveResult As Result = Nothing
        Dim nextAccountNumber As Integer
        Dim objectHighestAccount As AccountProperty = Nothing

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            ClassName, _
            "CreateCustomerWithAutoID", _
            String.Format( _
                "Attempting to create a Customer for Account Id {0} with AutoID.", _
                Me._accountId _
            ) _
        )

        ' Without a prefix the generated name would be the bare number, so the call fails with
        ' code 33 before the counter is read.
        If Me.AccountNumberPrefix.Length = 0 Then
            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "CreateCustomerWithAutoID", _
                "Unable to create customer - no prefix has been specified." _
            )

            retVal = New Result()
            retVal.SetResponse( _
                ResponseStatus.Failure, _
                33, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "AccountError" _
            )

            Return retVal
        End If

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateCustomerWithAutoID", "Auto-Generating the AccountName.")

        objectHighestAccount = Me.GetProperty("LastAccountNumber")

        ' With no stored counter, the first generated customer number is 1.
        If objectHighestAccount Is Nothing Then
            nextAccountNumber = 1
        Else
            ' Integer.Parse throws on a stored value that is not a whole number or is outside the
            ' Integer range. This method has no Try block, so the exception reaches the caller
            ' before any customer is created.
            nextAccountNumber = Integer.Parse(objectHighestAccount.Value) + 1
        End If

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            ClassName, _
            "CreateCustomerWithAutoID", _
            String.Format("Attempting to create a customer with AccountId '{0}{1}'.", Me.AccountNumberPrefix, nextAccountNumber) _
        )

        ' This overload takes no login names, so fixed marker strings fill the first-name and
        ' last-name positions.
        retVal = Me.CreateCustomer( _
               Role, _
               LoginPassword, _
               "!$%NULL%$!", _
               "!$%NULL%$!", _
               EmailAddress, _
               DefaultCulture, _
               String.Concat(Me.AccountNumberPrefix, nextAccountNumber), _
               CustomerEmailAddress, _
               CustomerCompanyName, _
               CustomerAddressLine1, _
               CustomerAddressLine2, _
               CustomerAddressLine3, _
               CustomerTown, _
               CountyRef, _
               Postcode, _
               CountryRef _
        )

        'Has the customer been created successfully? If so, set the property LastAccountNumber as the new
        'highest account number.
        If retVal.Status = ResponseStatus.Success Then
            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "CreateCustomerWithAutoID", _
                "Customer creation completed successfully." _
            )

            ' The counter is saved only after CreateCustomer succeeds, so a failed attempt leaves
            ' it unchanged and the next call offers the same number again. For example, with
            ' prefix "CU" and a stored value of 41, the customer is created as "CU42" and 42 is
            ' then stored. The save result is appended as a child and does not replace the
            ' creation outcome.
            saveResult = Me.SetProperty("LastAccountNumber", SOLTAVIK.Base.Enumerators.DataTypeEnum.Integer, nextAccountNumber.ToString())

            retVal.AppendChild(saveResult)
        Else
            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "CreateCustomerWithAutoID", _
                "Customer creation failed" _
            )
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Creates a new Account (typically branch, remote branch, etc.)
    ''' </summary>
    ''' <param name="Role">AccountRole object identifying the Role to be created as a parent Role within the system.</param>
    ''' <param name="LoginName">The name for the initial Login for this account.</param>
    ''' <param name="LoginPassword">Unencrypted password for the initial Login being created for this account.</param>
    ''' <param name="LoginFirstName">First-Name of the initial Login being created.</param>
    ''' <param name="LoginLastName">Last-Name of the initial Login being created.</param>
    ''' <param name="EmailAddress">The forwarded email address to use for the initial Customer Login.</param>
    ''' <param name="DefaultCulture">The Culture to assign to the Login by default.</param>
    ''' <param name="AccountName">The unique name of the account (customer number).</param>
    ''' <param name="CustomerEmailAddress">The email address to use for the customer.</param>
    ''' <param name="CustomerCompanyName">The company name for the customer.</param>
    ''' <param name="CustomerAddressLine1">Address line 1 for the customer.</param>
    ''' <param name="CustomerAddressLine2">Address line 2 for the customer.</param>
    ''' <param name="CustomerAddressLine3">Address line 3 for the customer.</param>
    ''' <param name="CustomerTown">Town for the customer.</param>
    ''' <param name="CustomerCountyCode">County for the customer.</param>
    ''' <param name="Postcode">Postcode for the customer.</param>
    ''' <param name="CountryRef">Alpha-2 or 3 Country Code that represents the country in which the Customer is located.</param>
    ''' <param name="IsSignUp">Specifies if the Customer is a signup or not.</param>
    ''' <returns>A Result object detailing the outcome of this operation.</returns>
    Friend Overloads Function CreateAccount( _
         ByVal Role As AccountRole, _
         ByVal LoginName As String, _
         ByVal LoginPassword As String, _
         ByVal LoginFirstName As String, _
         ByVal LoginLastName As String, _
         ByVal EmailAddress As String, _
         ByVal DefaultCulture As String, _
         ByVal AccountName As String, _
         ByVal CustomerEmailAddress As String, _
         ByVal CustomerCompanyName As String, _
         ByVal CustomerAddressLine1 As String, _
         ByVal CustomerAddressLine2 As String, _
         ByVal CustomerAddressLine3 As String, _
         ByVal CustomerTown As String, _
         ByVal CustomerCountyCode As String, _
         ByVal Postcode As String, _
         ByRef CountryRef As Country, _
         ByVal IsSignUp As Boolean _
    ) As Result

        ' Steps run in order: demo and permission checks, name lookup, account create, culture and
        ' save, administrator Login, approval, plugin defaults, then notifications. Each step runs
        ' only when the one before it succeeded.
        Dim retVal As New Result
        Dim objResult As Result = Nothing
        Dim customerAccount As Account = Nothing
        ' Alerts and messages are gathered by the queueing calls and are sent or saved once, at
        ' the end.
        Dim alerts As New AlertCollection
        Dim messages As New AccountMessageCollection
        ' Filled by CreateLogin; it is only read on the success path.
        Dim adminLogin As Login = Nothing

        Log.Debug(
            "SOLTAVIK.Helm.Core.dll",
            ClassName,
            "CreateAccount",
            String.Format(
                "Attempting to create a Customer for Account Id {0}.",
                Me._accountId
            )
        )

        ' The demo check comes before the permission check, so a demonstration Login is refused
        ' even when it holds CreateAccount.
        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateAccount",
                "The current Login is for Demonstration only. A Customer cannot be created."
            )

            retVal.SetResponse(
                ResponseStatus.Failure,
                5,
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                "Generic"
            )

            Return retVal
        End If

        If PermissionEngine.GetInstance().CheckPermission("CreateAccount") Then

            ' The create path runs only when the name lookup succeeds and returns no account. Any
            ' other lookup outcome takes the already-exists branch with code 52.
            Try
                Dim objectProperty As AccountProperty
                Dim propertyValue As Boolean
                Dim fileAsSignUp As Boolean = IsSignUp

                'Preparing to create the Customer Account.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CreateAccount", "Preparing to create Customer Account.")

                'Does the Account Name specified already exist?
                objResult = AccountEngine.GetInstance().GetAccount(AccountName, customerAccount)

                'The Account does not already exist? Create it, along with it's initial Login.
                If objResult.Status = ResponseStatus.Success AndAlso customerAccount Is Nothing Then
                    'Create the child account for this account.    
                    objResult = AccountEngine.GetInstance().Create(Me, _
                                                AccountName, _
                                                Enumerators.AccountStatusEnum.Active, _
                                                Role.AccountRoleId, _
                                                CustomerEmailAddress, _
                                                CustomerCompanyName, _
                                                CustomerAddressLine1, _
                                                CustomerAddressLine2, _
                                                CustomerAddressLine3, _
                                                CustomerTown, _
                                                CustomerCountyCode, _
                                                Postcode, _
                                                CountryRef, _
                                                IsSignUp, _
                                                customerAccount _
                    )

                    ' Create fills customerAccount through its last argument; it is read only when
                    ' the call succeeded.
                    If objResult.Status = ResponseStatus.Success Then
                        Log.Debug(
                            "SOLTAVIK.Helm.Core.dll",
                            ClassName,
                            "CreateAccount",
                            String.Format(
                                "Successfully created Customer Account Id {0} for Account Id {1}.",
                                customerAccount.AccountId,
                                Me._accountId
                            )
                        )

                        'Create the initial administrator Login.
                        Log.Debug(
                            "SOLTAVIK.Helm.Core.dll",
                            ClassName,
                            "CreateAccount",
                            String.Format(
                                "Preparing to create administrator Login for Account Id {0}.",
                                customerAccount.AccountId
                            )
                        )

                        'Login Language will be set to the specified
                        'otherwise it will be the language of the current Login
                        'if no Language is specified.
                        If DefaultCulture.Length = 0 Then
                            ' An empty culture falls back to this account's own culture. The
                            ' resolved value is then used for both the new account and its
                            ' administrator Login.
                            DefaultCulture = Me.DefaultCulture
                        End If

                        ' The culture is set before Save so that it is stored with the account
                        ' record.
                        customerAccount.DefaultCulture = DefaultCulture

                        'Save the Customer's details
                        objResult = customerAccount.Save()

                        ' The administrator Login is created only once the account itself has been
                        ' saved.
                        If objResult.Status = ResponseStatus.Success Then
                            objResult = Me.CreateLogin( _
                                            LoginName, _
                                            LoginPassword, _
                                            LoginFirstName, _
                                            LoginLastName, _
                                            EmailAddress, _
                                            DefaultCulture, _
                                            True, _
                                            False, _
                                            customerAccount, _
                                            Nothing, _
                                            adminLogin _
                            )

                            If objResult.Status = ResponseStatus.Success Then
                                'If customer vetting is enabled, ensure that all logins need validation.
                                objectProperty = Me.GetProperty("EnableAccountVetting")

                                ' A missing property or a value Boolean.TryParse cannot read
                                ' leaves vetting off, so the new account is approved at once.
                                propertyValue = False

                                If objectProperty IsNot Nothing Then
                                    Boolean.TryParse(objectProperty.Value, propertyValue)
                                End If

                                If propertyValue = False Then
                                    ' A failed approval is recorded but does not stop the
                                    ' remaining steps.
                                    objResult = customerAccount.Approve()

                                    If objResult.Status = ResponseStatus.Failure Then
                                        retVal.AppendChild(objResult)
                                    End If

                                    ' This clears a local copy of the flag, not the
                                    ' IsSignUp parameter. With vetting off, the new customer is
                                    ' filed under child accounts rather than sign-ups. The
                                    ' parameter still decides which notification template is
                                    ' queued at the end.
                                    fileAsSignUp = False
                                End If

                                If Not fileAsSignUp Then
                                    ' Only an in-memory child collection that already exists is
                                    ' kept in step; a Nothing collection is not created here.
                                    If Me._childAccounts IsNot Nothing Then
                                        Me._childAccounts.Add(customerAccount)
                                    End If
                                Else
                                    Me.AccountSignup.Signups.Add(customerAccount)
                                End If
                            Else
                                Log.Debug(
                                    "SOLTAVIK.Helm.Core.dll",
                                    ClassName,
                                    "CreateAccount",
                                    String.Format(
                                        "Failed to create administrator Login for Account Id {0}.",
                                        customerAccount.AccountId
                                    )
                                )
                                retVal.AppendChild(objResult)
                                ' The customer account created above is deleted so no account is
                                ' left without its first administrator Login. The delete outcome
                                ' is kept alongside the login failure.
                                retVal.AppendChild(customerAccount.Delete())
                            End If
                        Else
                            Log.Debug(
                                "SOLTAVIK.Helm.Core.dll",
                                ClassName,
                                "CreateAccount",
                                String.Format(
                                    "Failed to create Customer Account for Account Id {0}.",
                                    Me._accountId
                                )
                            )
                            retVal.AppendChild(objResult)
                        End If

                        'Enable all of the default Notification Plugins for the Customer.
                        If objResult.Status = ResponseStatus.Success Then
                            Log.Debug(
                               "SOLTAVIK.Helm.Core.dll",
                               ClassName,
                               "CreateAccount",
                               String.Format(
                                   "Configuring Default Notification Plugins for Account Id {0}.",
                                   customerAccount.AccountId
                               )
                            )

                            For Each objectPlugin As MessagePlugin In Me.MessagePlugins
                                ' Only plugins marked to receive by default are selected for the
                                ' new customer, and that same flag is passed as the receive
                                ' setting.
                                If (objectPlugin.CanReceiveByDefault) Then
                                    objResult = customerAccount.SelectNotificationPlugin( _
                                        objectPlugin.PluginGuid, False, _
                                        objectPlugin.CanReceiveByDefault, False)

                                    If objResult.Status = ResponseStatus.Success Then
                                        Log.Debug(
                                           "SOLTAVIK.Helm.Core.dll",
                                           ClassName,
                                           "CreateAccount",
                                           String.Format(
                                               "Configuring Receive Properties for Notification Plugin {0} for Account Id {1}.",
                                               objectPlugin.PluginGuid.ToString().ToUpper(),
                                               customerAccount.AccountId
                                           )
                                        )

                                        ' Default receive properties are applied only after the
                                        ' plugin was selected successfully for the customer.
                                        For Each objectDefaultReceiveProperty As DefaultReceiveProperty In objectPlugin.DefaultReceiveProperties
                                            objResult = customerAccount. _
                                                MessagePlugin(objectPlugin.PluginGuid). _
                                                SetProperty( _
                                                    objectDefaultReceiveProperty.Name, _
                                                    objectDefaultReceiveProperty.Value, _
                                                    MessagePropertyTypeEnum.ReceiveOption)
                                            If objResult.Status = ResponseStatus.Failure Then
                                                Log.Debug(
                                                   "SOLTAVIK.Helm.Core.dll",
                                                   ClassName,
                                                   "CreateAccount",
                                                   String.Format(
                                                       "Failed to Configure Receive Properties for Notification Plugin {0} for Account Id {1}.",
                                                       objectPlugin.PluginGuid.ToString().ToUpper(),
                                                       customerAccount.AccountId
                                                   )
                                                )
                                                retVal.AppendChild(objResult)
                                                retVal.AppendChild(customerAccount.MessagePlugin(objectPlugin.PluginGuid).Delete())
                                                ' Exit For here leaves only the receive-property
                                                ' loop, so the remaining plugins are still selected
                                                ' and configured.
                                                Exit For
                                            End If
                                        Next
                                    Else
                                        Log.Debug(
                                           "SOLTAVIK.Helm.Core.dll",
                                           ClassName,
                                           "CreateAccount",
                                           String.Format(
                                               "Failed to configure the Notification Plugin {0} for Account Id {1}.",
                                               objectPlugin.PluginGuid.ToString().ToUpper(),
                                               customerAccount.AccountId
                                           )
                                        )
                                        retVal.AppendChild(objResult)
                                        ' Exit For here leaves the plugin loop, so no further
                                        ' plugins are configured after a plugin fails to be
                                        ' selected.
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                    Else
                        retVal.AppendChild(objResult)
                    End If

                    ' AllStatus takes in every appended child, so a failed approval or plugin step
                    ' reports code 11 here. The account and its login remain in place in that
                    ' case.
                    If retVal.AllStatus = ResponseStatus.Success Then
                        Log.Debug(
                            "SOLTAVIK.Helm.Core.dll",
                            ClassName,
                            "CreateAccount",
                            String.Format(
                                "Successfully created customer Account Id {0} with administrator Login Id {1}.",
                                customerAccount.AccountId,
                                adminLogin.LoginId
                            )
                        )

                        retVal.SetResponse(
                            ResponseStatus.Success,
                            6,
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                            "AccountSuccess"
                        )

                        ' The new customer's AccountId is returned as the integer payload of the
                        ' result.
                        retVal.SetInteger(customerAccount.AccountId)
                    Else
                        Log.Debug(
                            "SOLTAVIK.Helm.Core.dll",
                            ClassName,
                            "CreateAccount",
                            "Failed to create customer Account with administrator Login."
                        )
                        retVal.SetResponse(
                            ResponseStatus.Failure,
                            11,
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                            "AccountError"
                        )
                    End If

                    'Customer Account already exists
                Else
                    Log.Debug(
                        "SOLTAVIK.Helm.Core.dll",
                        ClassName,
                        "CreateAccount",
                        String.Format(
                            "Unable to create customer Account with Name {0} as Account Id {1} has already been assigned this name.",
                            AccountName,
                            If(customerAccount Is Nothing, String.Empty, customerAccount.AccountId.ToString())
                        )
                    )

                    ' Code 52 carries the duplicate name as an "accountname" token for the message
                    ' text.
                    retVal.SetResponse(
                        ResponseStatus.Failure,
                        52,
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                        "AccountError",
                        String.Format(
                            "accountname={0}",
                            AccountName
                        )
                    )
                End If
            Catch e As Exception
                Log.[Error](
                    "SOLTAVIK.Helm.Core.dll",
                    ClassName,
                    "CreateAccount",
                    String.Format(
                        "The exception {0} occurred while attempting to create a Customer.",
                        e.Message
                    )
                )

                ' Any exception inside the Try is reported as Generic failure code 1 rather than
                ' rethrown.
                retVal.SetResponse(
                    ResponseStatus.Failure,
                    1,
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                    "Generic"
                )

                retVal.AdvancedErrors = String.Format(
                    "The following exception occurred while attempting to create a Customer: {0}.",
                    e.StackTrace
                )
            End Try
        Else
            Log.Debug(
                "SOLTAVIK.Helm.Core.dll",
                ClassName,
                "CreateAccount",
                String.Format(
                    "The Account Id: {0} has insufficient permissions to create a Customer.",
                    SystemSetting.CurrentLogin.AccountId)
            )

            ' Permission failures use code 1 under the SecurityError category, which is distinct
            ' from the Generic code 1.
            retVal.SetResponse(
                ResponseStatus.Failure,
                1,
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70",
                "SecurityError"
            )
        End If

        If retVal.Status = ResponseStatus.Success Then
            ' The IsSignUp parameter chooses the template here, so the local copy cleared
            ' earlier has no effect on this choice.
            If IsSignUp Then
                objResult = ActionNotificationTemplate.QueueNotifications("CustomerSignup", customerAccount, Me, Me, alerts, messages)
            Else
                objResult = ActionNotificationTemplate.QueueNotifications("CreateCustomer", customerAccount, Me, Me, alerts, messages)
            End If

            ' The parent of this account is also notified only when the first queueing step
            ' succeeded and a parent exists.
            If objResult.Status = ResponseStatus.Success AndAlso HasParent Then
                objResult = ActionNotificationTemplate.QueueNotifications("CustomerCreatedByChild", customerAccount, Me, Me.Parent, alerts, messages)
            End If

            If objResult.Status = ResponseStatus.Success Then
                ' Alerts are sent and messages saved only after every queueing step succeeded.
                ' Their outcomes are appended rather than set as the main response.
                objResult = alerts.Send()
                retVal.AppendChild(objResult)

                objResult = messages.Save()
                retVal.AppendChild(objResult)
            Else
                retVal.AppendChild(objResult)
            End If
        End If

        Return retVal
    End Function

#End Region

    ''' <summary>
    ''' Resends the Account welcome message.  The Password is encrypted and cannot be extracted thus cannot be sent.
    ''' </summary>
    ''' <returns>A Result object detailing the outcome of this operation.</returns>
    Public Function SendWelcomeMessage() As Result
        ' Queues the CreateCustomer notifications again with the parent in both sender positions,
        ' matching the arguments used at creation. Alerts and messages are sent or saved only if
        ' queueing succeeded.
        Dim objResult As Result = Nothing
        Dim alerts As New AlertCollection
        Dim messages As New AccountMessageCollection

        objResult = ActionNotificationTemplate.QueueNotifications("CreateCustomer", Me, Me.Parent, Me.Parent, alerts, messages)

        If objResult.Status = ResponseStatus.Success Then
            objResult.AppendChild(alerts.Send())

            objResult.AppendChild(messages.Save())
        End If

        Return objResult
    End Function

#Region "Account Role Operations"
    ''' <summary>
    ''' Assign an Account to an Account Role.
    ''' </summary>
    ''' <param name="AccountRoleRef">AccountRole object containing the details for the Account Role being assigned to.</param>
    ''' <param name="AccountRef">Account object containing the details for the Account being assigned.</param>
    ''' <returns>A Result object detailing the outcome of this operation.</returns>
    Public Function AssignRole(ByRef AccountRoleRef As AccountRole, ByRef AccountRef As Account) As Result
        Dim retVal As New Result
        Dim tempResult As Result = Nothing

        Log.Debug( _
            "SOLTAVIK.Helm.Core.dll", _
            ClassName, _
            "AssignRole", _
            String.Format( _
                "Attempting to assign Account Id {0} to Account Role Id {1}.", _
                AccountRef.AccountId, _
                AccountRoleRef.AccountRoleId _
            ) _
        )

        ' The demo check comes before the permission check, so a demonstration Login is refused
        ' even when it holds UpdateAccount.
        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "AssignRole", _
                "The current Login is for Demonstration only. An Account Role cannot be assigned." _
            )

            retVal.SetResponse( _
                ResponseStatus.Failure, _
                5, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic" _
            )

            Return retVal
        End If

        ' Assigning a role is governed by the general UpdateAccount permission.
        If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then

            Try
                'Check to see if the Account Role was created by this Account.
                Log.Debug( _
                    "SOLTAVIK.Helm.Core.dll", _
                    ClassName, _
                    "AssignRole", _
                    String.Format( _
                        "Checking that Account Role Id {0} was created by Account Id {1}.", _
                        AccountRoleRef.AccountRoleId, _
                        AccountRef.AccountId _
                    ) _
                )

                ' The role must be one this account created and the target must be one of its
                ' customers, both matched by Key. Nothing is changed or saved unless both checks
                ' pass.
                If Me.CreatedRoles.Contains(AccountRoleRef.Key) Then
                    'Check to see if the Account is a Customer of this Account.
                    Log.Debug( _
                        "SOLTAVIK.Helm.Core.dll", _
                        ClassName, _
                        "AssignRole", _
                        String.Format( _
                            "Checking that Account Id {0} is a Customer of Account Id {1}.", _
                            AccountRef.AccountId, _
                            AccountRef.AccountId _
                        ) _
                    )

                    If Me.Customers.Contains(AccountRef.Key) Then
                        Log.Debug( _
                            "SOLTAVIK.Helm.Core.dll", _
                            ClassName, _
                            "AssignRole", _
                            String.Format( _
                                "Preparing to assign Account Id {0} to Account Role Id {1}.", _
                                AccountRef.AccountId, _
                                AccountRoleRef.AccountRoleId _
                            ) _
                        )

                        'Assign the Account Role to Account.
                        AccountRef._accountRole = AccountRoleRef
                        ' Assigning the private field directly runs no setter, so the account is
                        ' marked dirty by hand; otherwise Save would have no change to write.
                        AccountRef.IsDirty = True
                        tempResult = AccountRef.Save()

                        If tempResult.Status = ResponseStatus.Success Then
                            Log.Debug( _
                                "SOLTAVIK.Helm.Core.dll", _
                                ClassName, _
                                "AssignRole", _
                                String.Format( _
                                    "Successfully assigned Account Id {0} to Account Role Id {1}.", _
                                    AccountRef.AccountId, _
                                    AccountRoleRef.AccountRoleId _
                                ) _
                            )

                            retVal.SetResponse( _
                                ResponseStatus.Success, _
                                7, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                "AccountSuccess" _
                            )
                        Else
                            Log.Debug( _
                                "SOLTAVIK.Helm.Core.dll", _
                                ClassName, _
                                "AssignRole", _
                                String.Format( _
                                    "Failed to assign Account Id {0} to Account Role Id {1}.", _
                                    AccountRef.AccountId, _
                                    AccountRoleRef.AccountRoleId _
                                ) _
                            )

                            retVal.SetResponse( _
                                ResponseStatus.Failure, _
                                12, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                "AccountError", _
                                String.Format( _
                                    "rolename={0}", _
                                    AccountRoleRef.Name _
                                ) _
                            )

                            retVal.AppendChild(tempResult)
                        End If
                    End If
                End If
            Catch e As Exception
                Log.[Error]( _
                    "SOLTAVIK.Helm.Core.dll", _
                    ClassName, _
                    "AssignRole", _
                    String.Format( _
                        "The exception {0} occurred while attempting to assign an Account Role.", _
                        e.Message _
                    ) _
                )

                retVal.SetResponse( _
                    ResponseStatus.Failure, _
                    1, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic" _
                )

                retVal.AdvancedErrors = String.Format( _
                    "The following exception occurred while attempting to assign an Account Role: {0}.", _
                    e.StackTrace _
                )
            End Try
        Else
            Log.Debug( _
                "SOLTAVIK.Helm.Core.dll", _
                ClassName, _
                "AssignRole", _
                String.Format( _
                    "The Account Id: {0} has insufficient permissions to assign an Account Role.", _
                    SystemSetting.CurrentLogin.AccountId) _
            )

            retVal.SetResponse( _
                ResponseStatus.Failure, _
                1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "SecurityError" _
            )
        End If

        Return retVal
    End Function
#End Region
#End Region

End Class
