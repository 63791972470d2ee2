Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' A collection of the accounts children, represented by Account objects.
''' </summary>
Public NotInheritable Class AutoSignup

#Region "Variable Declarations"

   Private Const classname As String = "AutoSignup"
   ''' <summary>
   ''' Only the id is kept. Parent and Signups are loaded from it on first use, so an invalid id
   ''' shows up only then.
   ''' </summary>
   Private _accountId As Integer
   Private _signups As AccountCollection = Nothing
   Private _parentAccount As Account = Nothing

#End Region

#Region "Constructors"

   ''' <summary>
   ''' Creates a new instance of the AutoSignup object, loads with the AccountId
   ''' specified.
   ''' </summary>
   ''' <param name="AccountId">The AccountId to be referenced by this object.</param>      
   ''' <remarks>Immediately sets the fields for the object.</remarks>
   Friend Sub New(ByVal AccountId As Integer)

      Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Constructor", _
       "Creating a new object instance.")
      _accountId = AccountId

   End Sub

#End Region

#Region "Public Properties"

   ''' <summary>
   ''' No IsAutoSignupEnabled property means False. Enable writes "1" and Disable writes "0". A
   ''' stored value that CBool cannot convert makes this getter throw.
   ''' </summary>
   Public ReadOnly Property IsEnabled() As Boolean

      Get

         Dim bRet As Boolean = False
         Dim ap As AccountProperty = Nothing

         ap = Parent.GetProperty("IsAutoSignupEnabled")

         If ap IsNot Nothing Then
            bRet = CBool(ap.Value)
         End If

         Return bRet

      End Get

   End Property

   ''' <summary>
   ''' Returns the collection of Auto Signups that this exist on this Account.
   ''' </summary>
   Public ReadOnly Property Signups() As AccountCollection

      Get

         ' The first read loads the collection through AccountEngine. Later reads call Clean on
         ' the same instance and do not call getSignups again. The Create overloads that store
         ' County rely on Entry finding the account they just created by its returned id.
         If _signups Is Nothing Then

            _signups = New AccountCollection
            AccountEngine.getInstance().getSignups(_accountId, _signups)

         Else

            _signups.Clean()

         End If

         Return _signups

      End Get

   End Property

   ''' <summary>
   ''' Default member, so instance(id) equals Signups.Entry(id) and triggers the same load or
   ''' Clean.
   ''' </summary>
   Default Public ReadOnly Property Signup(ByVal AccountId As Integer) As Account
      Get
         Return Signups.Entry(AccountId)
      End Get
   End Property

   ''' <summary>
   ''' Loaded on first read and then kept. The Result of getAccount is not checked. If the lookup
   ''' leaves the account Nothing, this returns Nothing and tries again on the next read, and
   ''' callers that use members of it, such as IsEnabled or Create, throw NullReferenceException.
   ''' </summary>
   Friend ReadOnly Property Parent() As Account
      Get

         If _parentAccount Is Nothing Then

            AccountEngine.getInstance().getAccount(_accountId, _parentAccount)

         End If

         Return _parentAccount

      End Get
   End Property

#End Region

#Region "Public Methods"

   ''' <summary>
   ''' Shared, so it loads its own Account instead of using Parent. It returns Nothing when the
   ''' account is invalid, when login fails, or on any exception, and it never throws. Log
   ''' entries are tagged GetShopLogin.
   ''' </summary>
   Public Shared Function GetLogin(ByVal AccountId As Integer) As Login

      Dim res As Result = Nothing
      Dim pAccount As Account = Nothing
      Dim sLoginName As String = String.Empty
      Dim l As Login = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "GetShopLogin", String.Format("Attempting to retrieve Auto Signup Login for Account Id {0}.", AccountId))

      Try

         res = AccountEngine.getInstance().getAccount(AccountId, pAccount)

         If res.Status = ResponseStatus.success AndAlso Not pAccount Is Nothing Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "GetShopLogin", "Successfully retrieved Account. Attempting to Login.")

            sLoginName = pAccount.AllLogins.AutoSignupLogin.Name
            ' The same login name goes in the first and third positions, just as Enable passes
            ' its generated name when it creates this login. Both places must stay in step or
            ' this login stops succeeding.
            res = LoginEngine.getInstance().Login(sLoginName, pAccount.Name, sLoginName, l)

            If res.Status = ResponseStatus.success Then

               Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "GetShopLogin", String.Format("Successfully logged into Account Id {0}.", AccountId))

            Else

               Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "GetShopLogin", String.Format("Failed to login into Account Id {0}.", AccountId))

            End If

         Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "GetShopLogin", String.Format("Unable to retrieve Auto Signup Login as the Account Id {0} specified was invalid.", AccountId))

         End If

      Catch ex As Exception

         Log.[Error]("SOLTAVIK.Helm.Core.dll", classname, "GetShopLogin", String.Format("The exception {0} occurred while attempting to connect to the Auto Signup Login.", ex.Message))
         l = Nothing

      End Try

      Return l

   End Function

   ''' <summary>
   ''' Enables the Auto Signup, this is executed via the parent Account object.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function Enable() As Result

      Dim res As Result = New Result
      Dim AutoSignupLoginName As String = String.Empty
      Dim AutoSignupLogin As Login = Nothing
      Dim AutoSignupResult As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Enable", _
         String.Format("Attempting to enable Auto Signup Login for Account Id {0}.", _
            _accountId))

      ' The generated name fills both the first and third arguments of create below. The
      ' "!$%NULL%$!" values and -777745684 are passed exactly as they stand.
      AutoSignupLoginName = Login.GenerateUserName

      ' Create the Auto Signup.
      AutoSignupResult = LoginEngine.getInstance().create(AutoSignupLoginName, _
       _accountId, AutoSignupLoginName, "!$%NULL%$!", "!$%NULL%$!", "!$%NULL%$!", _
       "!$%NULL%$!", Structures.VoidValue.VoidInteger, False, False, AutoSignupLogin)

      ' If create fails, res is returned with error 47 and the create result attached.
      If AutoSignupResult.Status = ResponseStatus.success Then

         ' Mark it as an Autosignup.
         AutoSignupResult = AutoSignupLogin.SetProperty("IsAutoSignup", Base.Enumerators.DataTypeEnum.string, _
                                                        Boolean.TrueString)

         ' The login already exists here. If marking it fails, nothing deletes it, and
         ' IsAutoSignupEnabled is left as it was.
         If AutoSignupResult.Status = ResponseStatus.success Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Enable", String.Format( _
            "Enabled Auto Signup Login for Account Id {0}.", _accountId))
            ' Codes pair with status. Enable uses 27 for success and 47 for error, and Disable
            ' uses 28 and 48. A Disable exception gives 1, and a wrong login mode in Create
            ' gives error 27 (Standard or UniqueLogin overloads) or 26 (AccountOnly overloads).
            res.setResponse(ResponseStatus.success, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
               "AccountSuccess")
            ' The flag is written only after the login exists and is marked. Its Result is
            ' appended as a child after the top-level success was set. If Parent is Nothing,
            ' this throws after the login was created and marked, because Enable has no Try.
            res.AppendChild(Parent.SetProperty("IsAutoSignupEnabled", _
               Base.Enumerators.DataTypeEnum.boolean, "1"))

         Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Enable", String.Format( _
            "Failed to enable Auto Sigup Login for Account Id {0}.", _accountId))
            res.setResponse(ResponseStatus.error, 47, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
               "AccountError")
            res.AppendChild(AutoSignupResult)

         End If

      Else

         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Enable", String.Format( _
         "Failed to enable Auto Sigup Login for Account Id {0}.", _accountId))
         res.setResponse(ResponseStatus.error, 47, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
            "AccountError")
         res.AppendChild(AutoSignupResult)

      End If

      Return res

   End Function

   ''' <summary>
   ''' Disables the Auto Signup, however, it leaves the property in place.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function Disable() As Result

      Dim res As New Result
      Dim delShp As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Disable", _
      String.Format("Attempting to disable Auto Signup Login for Account Id {0}.", _
         _accountId))

      Try

         ' Any exception here, including one raised because Parent is Nothing, is reported as
         ' code 1 by the catch below.
         delShp = Parent.AllLogins.AutoSignupLogin.Delete

         ' The flag is cleared only after the delete succeeds. A failed delete leaves IsEnabled
         ' True, and the property is set to "0" rather than removed.
         If delShp.Status = ResponseStatus.success Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Disable", _
            String.Format( _
            "Disabled Auto Signup Login for Account Id {0}.", _accountId))
            res.setResponse(ResponseStatus.success, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
               "AccountSuccess")
            res.AppendChild(Parent.SetProperty("IsAutoSignupEnabled", Base.Enumerators.DataTypeEnum.boolean, "0"))

         Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Disable", String.Format( _
            "Failed to disable Auto Signup Login for Account Id {0}.", _accountId))
            res.setResponse(ResponseStatus.error, 48, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
               "AccountError")
            res.appendChild(delShp)

         End If

      Catch ex As Exception

         Log.[Error]("SOLTAVIK.Helm.Core.dll", classname, "Disable", _
         String.Format("The exception {0} occurred while attempting to disable an Auto Signup.", _
            ex.Message))
         res.setResponse(ResponseStatus.error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
         ' AdvancedErrors carries the stack trace, while the log line records only the message.
         res.AdvancedErrors = String.Format( _
         "The following exception occurred while attempting to disable an Auto Signup: {0}.", _
         ex.StackTrace)

      End Try

      Return res

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginName">Defines the new Accounts user name.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="AccountName">Defines the new Accounts name.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyName">Defines the new customers county name.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function Create(ByVal Role As AccountRole, _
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
      ByVal CountyName As String, _
      ByVal Postcode As String, _
      ByRef CountryRef As Country) As Result

      Dim r, r2 As Result
      r = Nothing
      r2 = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
      "Attempting to create a Signup for Account Id {0} in Standard|Unique Login Mode.", _
      _accountId))

      ' This overload runs only in Standard or UniqueLogin mode. In AccountOnly mode it returns
      ' error 27 with a customername detail and creates nothing.
      If (SystemSetting.LoginMode = LoginModeEnum.Standard OrElse _
         SystemSetting.LoginMode = LoginModeEnum.UniqueLogin) Then

         ' CountyName is not passed to CreateAccount, and "!$%NULL%$!" goes in its place. The
         ' county is stored afterwards as a "County" string property on the new account.
         r = Parent.CreateAccount(Role, LoginName, LoginPassword, LoginFirstName, _
            LoginLastName, EmailAddress, DefaultCulture, AccountName, _
            CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, _
            CustomerAddressLine2, CustomerAddressLine3, CustomerTown, "!$%NULL%$!", _
            Postcode, CountryRef, True)

         If r.Status = ResponseStatus.success Then

            ' r.GetInteger is used as the new account's id. If the County write fails, the
            ' account is not undone: r keeps its success status and the failure is appended as
            ' a child.
            r2 = Signups.Entry(r.GetInteger).SetProperty("County", Base.Enumerators.DataTypeEnum.string, CountyName)

            ' Only ResponseStatus.error is attached. Any other status of r2 is dropped.
            If r2.Status = ResponseStatus.error Then
               r.AppendChild(r2)
            End If

         End If

      Else

         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
                      "Unable to create a Signup for Account Id {0} as the current Login Mode is not Standard or Unique Login.", Me._accountId))
         r = New Result
         r.setResponse(ResponseStatus.error, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
            "AccountError", String.Format("customername={0}", AccountName))

      End If

      Return r

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="AccountName">Defines the new Accounts name.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyName">Defines the new customers county name.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function Create(ByVal Role As AccountRole, _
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
      ByVal CountyName As String, _
      ByVal Postcode As String, _
      ByRef CountryRef As Country) As Result

      Dim r, r2 As Result
      r = Nothing
      r2 = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
      "Attempting to create a Signup for Account Id {0} in Account Only Mode.", _
      _accountId))

      ' This overload works only in AccountOnly mode. Any other mode returns error 26 and
      ' creates nothing.
      If (SystemSetting.LoginMode = LoginModeEnum.AccountOnly) Then

         ' Every account created through this overload gets the login name "admin".
         r = Parent.CreateAccount(Role, "admin", LoginPassword, LoginFirstName, _
            LoginLastName, EmailAddress, DefaultCulture, AccountName, _
            CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, _
            CustomerAddressLine2, CustomerAddressLine3, CustomerTown, "!$%NULL%$!", _
            Postcode, CountryRef, True)

         If r.Status = ResponseStatus.success Then

            ' As in the LoginName overload, a failed County write is appended to r and never
            ' rolls back the account.
            r2 = Signups.Entry(r.GetInteger).SetProperty("County", Base.Enumerators.DataTypeEnum.string, CountyName)

            If r2.Status = ResponseStatus.error Then
               r.AppendChild(r2)
            End If

         End If

      Else

         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
                   "Unable to create a Signup for Account Id {0} as the current Login Mode is not Account Only.", Me._accountId))
         r = New Result
         r.setResponse(ResponseStatus.error, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
            "AccountError", String.Format("customername={0}", AccountName))

      End If

      Return r

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyName">Defines the new customers county name.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function CreateWithAutoID(ByVal Role As AccountRole, _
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
      ByRef CountryRef As Country) As Result

      ' The account name is a new GUID in its default form, 36 lowercase characters such as
      ' "3f2504e0-4f89-11d3-9a0c-0305e82c3301". Without LoginName and with a String county,
      ' this resolves to the AccountOnly Create, so it fails with error 26 in other modes.
      Dim res As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", String.Format( _
      "Attempting to create a Signup for Account Id {0} with AutoID.", _
      _accountId))

      ' The generated name is not kept or logged here. On a mode error it appears only in the
      ' customername detail of the returned result.
      res = Create(Role, LoginPassword, LoginFirstName, _
            LoginLastName, EmailAddress, DefaultCulture, Guid.NewGuid().ToString, _
            CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, _
            CustomerAddressLine2, CustomerAddressLine3, CustomerTown, CountyName, _
            Postcode, CountryRef)

      If (res.Status = ResponseStatus.success) Then
         ' Apart from this logging, the outcome is exactly that of the Create call above.
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                      "Signup creation completed successfully.")
      Else
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                        "Signup creation failed")
      End If

      Return res

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginName">Defines the new Accounts user name.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyName">Defines the new customers county name.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function CreateWithAutoID(ByVal Role As AccountRole, _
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
      ByVal CountyName As String, _
      ByVal Postcode As String, _
      ByRef CountryRef As Country) As Result

      ' With LoginName and a String county, this resolves to the Standard or UniqueLogin
      ' Create, so it fails with error 27 in AccountOnly mode.
      Dim res As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", String.Format( _
      "Attempting to create a Signup for Account Id {0} with AutoID.", _
      _accountId))

      res = Create(Role, LoginName, LoginPassword, LoginFirstName, LoginLastName, _
         EmailAddress, DefaultCulture, Guid.NewGuid().ToString, CustomerEmailAddress, _
         CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, _
         CustomerAddressLine3, CustomerTown, CountyName, Postcode, CountryRef)

      If (res.Status = ResponseStatus.success) Then
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                      "Signup creation completed successfully.")
      Else
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                        "Signup creation failed")
      End If

      Return res

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginName">Defines the new Accounts user name.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyRef">Defines the new customers county.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function CreateWithAutoID(ByVal Role As AccountRole, _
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
      ByRef CountryRef As Country) As Result

      ' With LoginName and a County object, this resolves to the Standard or UniqueLogin Create
      ' that passes CountyCode straight to CreateAccount.
      Dim res As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", String.Format( _
      "Attempting to create a Signup for Account Id {0} with AutoID.", _
      _accountId))

      res = Create(Role, LoginName, LoginPassword, LoginFirstName, LoginLastName, _
         EmailAddress, DefaultCulture, Guid.NewGuid().ToString, CustomerEmailAddress, _
         CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, _
         CustomerAddressLine3, CustomerTown, CountyRef, Postcode, CountryRef)

      If (res.Status = ResponseStatus.success) Then
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                      "Signup creation completed successfully.")
      Else
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                        "Signup creation failed")
      End If

      Return res

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyRef">Defines the new customers county.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function CreateWithAutoID(ByVal Role As AccountRole, _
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
      ByRef CountryRef As Country) As Result

      ' Without LoginName and with a County object, this resolves to the AccountOnly Create
      ' that passes CountyCode straight to CreateAccount.
      Dim res As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", String.Format( _
      "Attempting to create a Customer for Account Id {0} with AutoID.", _
      _accountId))

      res = Create(Role, LoginPassword, LoginFirstName, LoginLastName, _
            EmailAddress, DefaultCulture, Guid.NewGuid().ToString, CustomerEmailAddress, _
            CustomerCompanyName, CustomerAddressLine1, CustomerAddressLine2, _
            CustomerAddressLine3, CustomerTown, CountyRef, Postcode, CountryRef)

      If (res.Status = ResponseStatus.success) Then
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                      "Signup creation completed successfully.")
      Else
         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "CreateWithAutoID", _
                        "Signup creation failed")
      End If

      Return res

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="AccountName">Defines the new Accounts name.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyRef">Defines the new customers county.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function Create(ByVal Role As AccountRole, _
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
      ByRef CountyRef As County, _
      ByVal Postcode As String, _
      ByRef CountryRef As Country) As Result

      Dim r As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
      "Attempting to create a Signup for Account Id {0} in Account Only Mode.", _
      _accountId))

      ' Unlike the String-county overloads, the county goes into CreateAccount as
      ' CountyRef.CountyCode and no County property is set afterwards, so Signups is never read
      ' here. A CountyRef of Nothing throws NullReferenceException in this branch.
      If (SystemSetting.LoginMode = LoginModeEnum.AccountOnly) Then
         ' Every account created through this overload gets the login name "admin".
         r = Parent.CreateAccount(Role, "admin", LoginPassword, LoginFirstName, _
            LoginLastName, EmailAddress, DefaultCulture, AccountName, _
            CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, _
            CustomerAddressLine2, CustomerAddressLine3, CustomerTown, _
            CountyRef.CountyCode, Postcode, CountryRef, True)
      Else

         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
                   "Unable to create a Signup for Account Id {0} as the current Login Mode is not Account Only.", Me._accountId))
         r = New Result
         r.setResponse(ResponseStatus.error, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
            "AccountError", String.Format("customername={0}", AccountName))

      End If

      Return r

   End Function

   ''' <summary>
   ''' Creates an Auto Signup, i.e. Generates with a user name.
   ''' </summary>
   ''' <param name="Role">Defines the role the new Account.</param>
   ''' <param name="LoginName">Defines the new Accounts user name.</param>
   ''' <param name="LoginPassword">Defines the new Accounts password.</param>
   ''' <param name="LoginFirstName">Defines the new Account users first name.</param>
   ''' <param name="LoginLastName">Defines the new Account users last name.</param>
   ''' <param name="EmailAddress">Defines the new Accounts e-mail address.</param>
   ''' <param name="DefaultCulture">Defines the new Accounts default culture.</param>
   ''' <param name="AccountName">Defines the new Accounts name.</param>
   ''' <param name="CustomerEmailAddress">Defines the new customers e-mail Address.</param>
   ''' <param name="CustomerCompanyName">Defines the new customers company name.</param>
   ''' <param name="CustomerAddressLine1">Defines the new customers address line 1.</param>
   ''' <param name="CustomerAddressLine2">Defines the new customers address line 2.</param>
   ''' <param name="CustomerAddressLine3">Defines the new customers address line 3.</param>
   ''' <param name="CustomerTown">Defines the new customers town.</param>
   ''' <param name="CountyRef">Defines the new customers county.</param>
   ''' <param name="Postcode">Defines the new customers post code.</param>
   ''' <param name="CountryRef">Defines the new customers country.</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function Create(ByVal Role As AccountRole, _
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
      ByRef CountyRef As County, _
      ByVal Postcode As String, _
      ByRef CountryRef As Country) As Result

      Dim r As Result = Nothing

      Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
      "Attempting to create a Signup for Account Id {0} in Standard|Unique Login Mode.", _
      _accountId))

      ' The county handling matches the AccountOnly County overload: CountyCode is passed
      ' directly, no property is set afterwards, and a CountyRef of Nothing throws here.
      If (SystemSetting.LoginMode = LoginModeEnum.Standard OrElse _
         SystemSetting.LoginMode = LoginModeEnum.UniqueLogin) Then

         r = Parent.CreateAccount(Role, LoginName, LoginPassword, LoginFirstName, _
            LoginLastName, EmailAddress, DefaultCulture, AccountName, _
            CustomerEmailAddress, CustomerCompanyName, CustomerAddressLine1, _
            CustomerAddressLine2, CustomerAddressLine3, CustomerTown, _
            CountyRef.CountyCode, Postcode, CountryRef, True)

      Else

         Log.Debug("SOLTAVIK.Helm.Core.dll", classname, "Create", String.Format( _
                     "Unable to create a Signup for Account Id {0} as the current Login Mode is not Standard or Unique Login.", Me._accountId))

         r = New Result
         ' The wrong-mode error code is 27 here and 26 in the AccountOnly overloads, which
         ' tells the two mode checks apart.
         r.setResponse(ResponseStatus.error, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
            "AccountError", String.Format("customername={0}", AccountName))

      End If

      Return r

   End Function

#End Region

End Class
