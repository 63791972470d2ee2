Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography

Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Language
Imports SOLTAVIK.Language.CultureEngine
Imports SOLTAVIK.Registry.SystemSetting
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Response.Message
Imports SOLTAVIK.Helm.Response.Result
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Licensing.LicenceEngine
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Diagnostics.Log
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.GatewayBase.GatewayBase
Imports SOLTAVIK.Base.Exceptions

Public NotInheritable Class Login
  Inherits HelmDataObject

  ''' <summary>
  ''' Passed as the class argument in every log call made here.
  ''' </summary>
  Private Const ClassName As String = "Login"
  ''' <summary>
  ''' Number of hours a password reset token stays valid. ResetPassword adds it to the time the
  ''' PasswordResetToken property was last modified.
  ''' </summary>
  Private Const PASSWORD_RESET_TOKEN_EXPIRY_PERIOD As Integer = 7
  ''' <summary>
  ''' Identifier passed, together with a message group and number, to every SetResponse call and to
  ''' the one translation lookup in this class.
  ''' </summary>
  Private Const SystemDomainAccountCultureId As String = "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"
#Region " Member Variables "
  ''' <summary>
  ''' Holds -1 for a login that has not been saved yet (see the constructor). Save replaces it with
  ''' the id returned by LoginEngine.
  ''' </summary>
  Private _loginId As Integer
  Private _loginName As String
  Private _accountId As Integer
  ''' <summary>
  ''' Holds the encrypted form. SetPassword writes Encrypt output here, and CheckPassword and
  ''' CustomTags decrypt it.
  ''' </summary>
  Private _loginPassword As String
  Private _firstName As String
  Private _lastName As String
  Private _emailAddress As String
  Private _loginStatus As LoginStatusEnum
  Private _loginCulture As String
  ''' <summary>
  ''' Not used for role lookup while _isAdministrator is True. SetAdministrator sets it to the
  ''' VoidInteger sentinel.
  ''' </summary>
  Private _logInRoleId As Integer
  Private _isAdministrator As Boolean = False
  Private _isDemo As Boolean = False
  ''' <summary>
  ''' Stored as DateTime ticks and read back as UTC. VoidInteger64 means no recorded login, and both
  ''' date properties turn that into Nothing.
  ''' </summary>
  Private _lastLogInDateUTC As Long

  ''' <summary>
  ''' Kept only in memory. Nothing in this class loads or saves it.
  ''' </summary>
  Private _currentReseller As Account = Nothing
  ''' <summary>
  ''' The object fields below are filled by their properties on first read and then cached for the
  ''' life of the instance.
  ''' </summary>
  Private _loginProperties As LoginPropertyCollection = Nothing
  Private _account As Account = Nothing
  Private _loginRole As LoginRole = Nothing
  Private _messages As MessageCollection = Nothing

#End Region

#Region " Constructor "
  Friend Sub New(ByVal LoginId As Integer, _
                 ByVal LoginName As String, _
                 ByVal AccountId As Integer, _
                 ByVal LoginPassword As String, _
                 ByVal FirstName As String, _
                 ByVal LastName As String, _
                 ByVal EmailAddress As String, _
                 ByVal LoginStatus As LoginStatusEnum, _
                 ByVal LoginCulture As String, _
                 ByVal LogInRoleId As Integer, _
                 ByVal IsAdministrator As Boolean, _
                 ByVal IsDemo As Boolean, _
                 ByVal CreationDate As Date, _
                 ByVal LastModifiedDate As Date, _
                 ByVal LastLogInDate As System.Int64)

    ' Values are copied straight into the fields with no permission check, unlike the public
    ' setters below.
    MyBase.New(CreationDate, LastModifiedDate)

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    _loginId = LoginId
    _loginName = LoginName
    _accountId = AccountId
    _loginPassword = LoginPassword
    _firstName = FirstName
    _lastName = LastName
    _emailAddress = EmailAddress
    _loginStatus = LoginStatus
    _loginCulture = LoginCulture
    _logInRoleId = LogInRoleId
    _isAdministrator = IsAdministrator
    _isDemo = IsDemo
    _lastLogInDateUTC = LastLogInDate

    ' A LoginId of -1 marks the object as new. That makes Save persist it even when IsDirty is
    ' False.
    Me.IsNew = (LoginId = -1)

  End Sub

#End Region

#Region " Public Properties "
#Region "Object:Database"
  Public ReadOnly Property LoginId() As Integer
    Get
      Return (_loginId)
    End Get
  End Property

  ''' <summary>
  ''' The setter compares case-sensitively (the False argument), so a change of letter case alone
  ''' counts as a change. AndAlso runs the permission check only for a real change. If permission is
  ''' denied, the old value is kept and no error is reported. The other settable properties below
  ''' follow the same pattern.
  ''' </summary>
  Public Property Name() As String
    Get
      Return (_loginName)
    End Get
    Set(ByVal Value As String)
      If String.Compare(Value, _loginName, False) <> 0 AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _loginName = Value : Me.IsDirty = True
    End Set
  End Property
  Public ReadOnly Property Password() As String
    Get
      Return (_loginPassword)
    End Get
  End Property

  Public Property FirstName() As String
    Get
      Return (_firstName)
    End Get
    Set(ByVal Value As String)
      If String.Compare(Value, _firstName, False) <> 0 AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _firstName = Value : Me.IsDirty = True
    End Set
  End Property

  Public Property LastName() As String
    Get
      Return (_lastName)
    End Get
    Set(ByVal Value As String)
      If String.Compare(Value, _lastName, False) <> 0 AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _lastName = Value : Me.IsDirty = True
    End Set
  End Property

  Public Property EmailAddress() As String
    Get
      Return (_emailAddress)
    End Get
    Set(ByVal Value As String)
      If String.Compare(Value, _emailAddress, False) <> 0 AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _emailAddress = Value : Me.IsDirty = True
    End Set
  End Property

  Public Property Status() As LoginStatusEnum
    Get
      Return (_loginStatus)
    End Get
    Set(ByVal Value As LoginStatusEnum)
      If Value <> _loginStatus AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _loginStatus = Value : Me.IsDirty = True
    End Set
  End Property

  Public Property LogInCulture() As String
    Get
      Return (_loginCulture)
    End Get
    Set(ByVal Value As String)
      If String.Compare(Value, _loginCulture, False) <> 0 AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _loginCulture = Value : Me.IsDirty = True
    End Set
  End Property

  ''' <summary>
  ''' Raw tick value for code in this assembly. VoidInteger64 means there is no last login.
  ''' </summary>
  Friend ReadOnly Property LastLogInDateTicks() As Int64
    Get
      Return _lastLogInDateUTC
    End Get
  End Property

  ''' <summary>
  ''' The getter reads the stored ticks as UTC. The setter ignores Nothing, so the date cannot be
  ''' cleared through it, and it stores value.Value.Ticks whatever the Kind of the date passed in.
  ''' </summary>
  Public Property LastLogInDateUTC() As Nullable(Of Date)
    Get
      Dim _lastLogInDate As Nullable(Of Date) = Nothing

      If _lastLogInDateUTC <> Structures.VoidValue.VoidInteger64 Then
        _lastLogInDate = New Date(_lastLogInDateUTC, DateTimeKind.Utc)
      End If

      Return _lastLogInDate
    End Get
    Set(ByVal value As Nullable(Of Date))
      If value.HasValue = True AndAlso _
        value.Value.Ticks <> _lastLogInDateUTC AndAlso _
        PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then
        _lastLogInDateUTC = value.Value.Ticks
        Me.IsDirty = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Uses the same ticks, converted to the server's time zone with ToLocalTime. For example, 12:00
  ''' UTC becomes 13:00 on a machine at UTC+1.
  ''' </summary>
  Public ReadOnly Property LastLogInDateLocal() As Nullable(Of Date)
    Get
      Dim _lastLogInDate As Nullable(Of Date) = Nothing

      If _lastLogInDateUTC <> Structures.VoidValue.VoidInteger64 Then
        Dim _date As New Date(_lastLogInDateUTC, DateTimeKind.Utc)
        _lastLogInDate = _date.ToLocalTime()
      End If

      Return _lastLogInDate
    End Get
  End Property

  Public ReadOnly Property AccountId() As Integer
    Get
      Return (_accountId)
    End Get
  End Property


  Public ReadOnly Property IsAdministrator() As Boolean
    Get
      Return (_isAdministrator)
    End Get
  End Property


  ''' <summary>
  ''' This flag belongs to the stored login. The demo guards in AssignRole, SetAdministrator and
  ''' SetProperty check CoreEngine.IsCurrentLoginDemo instead.
  ''' </summary>
  Public Property IsDemo() As Boolean
    Get
      Return (_isDemo)
    End Get
    Set(ByVal Value As Boolean)
      If Value <> _isDemo AndAlso _
         PermissionEngine.GetInstance().CheckPermission("UpdateLogin") Then _isDemo = Value : Me.IsDirty = True
    End Set
  End Property

  ''' <summary>
  ''' Loaded on first read through the engine's ByRef argument. If the lookup leaves the field
  ''' Nothing, the next read tries again.
  ''' </summary>
  Public ReadOnly Property ParentAccount() As Account
    Get
      If _account Is Nothing Then
        AccountEngine.GetInstance().GetAccount(_accountId, _account)
      End If

      Return (_account)
    End Get
  End Property


  ''' <summary>
  ''' Administrators get no role. The lookup is skipped and Nothing is returned, which
  ''' GetPublicPropertyValue turns into a translated fallback text.
  ''' </summary>
  Public ReadOnly Property Role() As LoginRole
    Get
      If _loginRole Is Nothing AndAlso _isAdministrator = False Then
        LogInRoleEngine.GetInstance().GetLogInRole(_logInRoleId, _loginRole)
      End If

      Return (_loginRole)
    End Get
  End Property

  ''' <summary>
  ''' The first read creates the collection and loads it for this login id. Every later read calls
  ''' Clean on the cached collection, so code that reads Properties repeatedly, such as GetProperty,
  ''' triggers Clean each time.
  ''' </summary>
  Public ReadOnly Property Properties() As LoginPropertyCollection
    Get
      If _loginProperties Is Nothing Then
        _loginProperties = New LoginPropertyCollection()
        LoginPropertyEngine.GetInstance().GetLoginProperties(_loginId, _loginProperties)
      Else
        _loginProperties.Clean()
      End If

      Return (_loginProperties)
    End Get
  End Property
  ''' <summary>
  ''' Loaded once per instance. Delete empties this cached collection as it removes each message.
  ''' </summary>
  Public ReadOnly Property Messages() As MessageCollection
    Get
      If _messages Is Nothing Then
        _messages = New MessageCollection
        MessageEngine.GetInstance().GetMessages(_loginId, _messages)
      End If

      Return _messages
    End Get
  End Property

  ''' <summary>
  ''' The decrypted password tag is added only while the base field p_customTags is Nothing.
  ''' GetPublicPropertyValue searches these tags first, so a lookup of "password" returns the plain
  ''' password.
  ''' </summary>
  Public Overrides ReadOnly Property CustomTags() As TagTextValueCollection
    Get
      If p_customTags Is Nothing Then
        MyBase.CustomTags.Add(New TagTextValue("password", CoreEngine.SymmetricEncryptionLib.Decrypt(Me.Password)))
      End If

      Return (MyBase.CustomTags)
    End Get
  End Property

  Public Property CurrentReseller() As Account
    Get
      Return (_currentReseller)
    End Get
    Set(ByVal value As Account)
      _currentReseller = value
    End Set
  End Property
  ''' <summary>
  ''' Read from the Security/MinPasswordLength setting on every access, with "0" as the default.
  ''' Int32.Parse throws if the stored text is not a whole number.
  ''' </summary>
  Public Shared ReadOnly Property MinimumPasswordLength() As Integer
    Get
      Return Int32.Parse(SystemSetting.GetConfigurationSetting("Security", "MinPasswordLength", "0"))
    End Get
  End Property
#End Region
#End Region

#Region " Interface "
  ''' <summary>
  ''' Built from the login id, so an unsaved login has the key "-1" until Save assigns a real id.
  ''' </summary>
  Public Overrides ReadOnly Property Key() As String
    Get
      Return (_loginId.ToString())
    End Get
  End Property
#End Region

#Region " Static members "
  ''' <summary>
  ''' For each row LoginEngine returns for the email address, this builds "loginId~newGuid",
  ''' encrypts it, stores it as the login's PasswordResetToken and copies the same encrypted text
  ''' into index 3 of that row. Rows are changed in place and the same list is returned. A failure
  ''' on any row stops the loop, so earlier rows carry new tokens while later rows keep their
  ''' original index 3. Any exception returns Nothing.
  ''' </summary>
  Public Shared Function GetResetPasswordData(ByVal EmailAddress As String) As List(Of String())
    Dim _result As Result = Nothing
    Dim _all As List(Of String()) = Nothing

    Dim _unencryptedToken As String
    Dim _guid As Guid = Guid.Empty
    Dim _tokenBuilder As StringBuilder = Nothing
    Dim _login As Login = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResetPasswordData", String.Format("Attempting reset password data for email address {0}.", EmailAddress))

    Try
      _all = LoginEngine.GetInstance().GetPasswordResetData(EmailAddress)
      ' _fields(0) must be integer text, because it is parsed as the login id. Otherwise
      ' Integer.Parse throws and the Catch returns Nothing.
      For Each _fields As String() In _all
        ' A fresh GUID on each request overwrites the stored token. ResetPassword then accepts
        ' only the newest token for that login.
        _guid = Guid.NewGuid()

        _tokenBuilder = New StringBuilder()
        _tokenBuilder.AppendFormat("{0}~{1}", _fields(0), _guid.ToString())
        ' _unencryptedToken receives the Encrypt output. That encrypted text is both stored on the
        ' login and handed back to the caller in the row.
        _unencryptedToken = CoreEngine.SymmetricEncryptionLib.Encrypt(_tokenBuilder.ToString())

        _result = LoginEngine.GetInstance().GetLogin(Integer.Parse(_fields(0)), _login)
        If _result.Status = ResponseStatus.Success Then
          ' SetProperty checks UpdateLogin, so the override is raised only around this one call.
          ' The Catch also clears it in case SetProperty throws.
          CoreEngine.GetInstance().OverridePermissionChecks = True
          _result = _login.SetProperty("PasswordResetToken", DataTypeEnum.stringType, _unencryptedToken)
          CoreEngine.GetInstance().OverridePermissionChecks = False
          If _result.Status = ResponseStatus.Failure Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResetPasswordData", String.Format("Failed to set the Password Reset Token for Login Id {0}.", _login.LoginId))
            Exit For
          Else
            CoreEngine.GetInstance().OverridePermissionChecks = False
          End If
          ' The row's index 3 is replaced with the encrypted token, so the caller can send it on
          ' without touching the stored property.
          _fields(3) = _unencryptedToken
        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResetPasswordData", String.Format("Failed to retreive the Login Id {0}.", _fields(0)))
          Exit For
        End If
      Next
    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResetPasswordData", String.Format("The exception {0} occurred while attempting to reset password data.", ex.Message))
      ' Cleared here as well, so an exception between raising and clearing the override cannot
      ' leave it switched on.
      CoreEngine.GetInstance().OverridePermissionChecks = False
      _all = Nothing
    End Try

    Return _all

  End Function

  ''' <summary>
  ''' Encrypts the password into _loginPassword and marks the object dirty. Nothing is written to
  ''' storage until Save runs, as ResetPassword does right after. For example, with
  ''' MinPasswordLength 8 a 5-character password fails with message 30 and "minlength=8". Password
  ''' must not be Nothing, because its length is read before the Try.
  ''' </summary>
  Public Function SetPassword(ByVal Password As String) As Result
    Dim _result As Result = New Result

    If PermissionEngine.GetInstance().CheckPermission("UpdateLogin") = True Then

      If Password.Length < MinimumPasswordLength Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("Unable to set the password for Login Id {0} as the specified password of {1} characters is too short. Password must be at least {2} characters.", _loginId, Password.Length, MinimumPasswordLength))
        _result.SetResponse(ResponseStatus.Failure, 30, SystemDomainAccountCultureId, "AccountError", String.Format("minlength={0}", MinimumPasswordLength))

      Else

        Try
          _loginPassword = CoreEngine.SymmetricEncryptionLib.Encrypt(Password)
          Me.IsDirty = True
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("Successfully set the password for Login Id {0}.", _loginId))
          _result.SetResponse(ResponseStatus.Success, 9, SystemDomainAccountCultureId, "LoginSuccess")

        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("The exception {0} occurred while attempting to set a password.", ex.Message))
          _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
          _result.AdvancedErrors = String.Format("The following exception occurred while attempting to set a password: {0}.", ex.StackTrace)

        End Try
      End If

    Else
      ' Security check failure - insufficient permissions
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("The Account Id: {0} has insufficient permissions to update a Login password.", SystemSetting.CurrentLogin.AccountId))
      _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "SecurityError")

    End If

    Return _result

  End Function

  ''' <summary>
  ''' The supplied token must decrypt to "loginId~guid". The reset succeeds only if the login
  ''' exists, has a PasswordResetToken whose decrypted GUID part equals the supplied GUID, and that
  ''' property was modified within the expiry window. Then a generated password is set and saved,
  ''' and the token property is cleared. Every failed check ends in the same LoginError response,
  ''' which does not say which check failed.
  ''' </summary>
  Public Shared Function ResetPassword(ByVal Token As String) As Result
    Dim _result As New Result
    Dim _response As Result = Nothing
    Dim _unencryptedToken As String = String.Empty
    Dim _token As String = String.Empty
    Dim _guidString As String = String.Empty
    Dim _loginId As Integer
    Dim _login As Login = Nothing
    Dim _resetProperty As LoginProperty = Nothing
    Dim _newPassword As String = String.Empty
    Dim _all As List(Of String) = Nothing
    Dim _newPasswordData As String
    Dim _isReset As Boolean = False

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ResetPassword", "Attempting reset password using the supplied Token.")

    Try
      _token = CoreEngine.SymmetricEncryptionLib.Decrypt(Token)
      ' If the decrypted token has no "~", Split returns one element. Reading index 1 then throws,
      ' and the Catch returns the Generic failure.
      _loginId = Integer.Parse(_token.Split("~")(0))
      _guidString = _token.Split("~")(1)

      _response = LoginEngine.GetInstance().GetLogin(_loginId, _login)
      If _response.Status = ResponseStatus.Success Then
        _resetProperty = _login.GetProperty("PasswordResetToken")
        If Not _resetProperty Is Nothing Then
          _unencryptedToken = CoreEngine.SymmetricEncryptionLib.Decrypt(_resetProperty.Value)
          ' The case-sensitive comparison covers only the GUID part. The login id has already
          ' chosen whose stored token is read.
          If String.Compare(_unencryptedToken.Split("~")(1), _guidString) = 0 Then
            ' The window starts at the property's last modification. With the 7-hour constant, a
            ' token written at 10:00 UTC is accepted up to and including 17:00 UTC.
            If DateTime.UtcNow <= _resetProperty.LastModifiedDateUTC.AddHours(PASSWORD_RESET_TOKEN_EXPIRY_PERIOD) Then
              ' Asks NTUsers.GeneratePassword for a new password, passing the login name and the
              ' length argument 16.
              _newPassword = NTUsers.GeneratePassword(_login.Name, 16)
              ' Raised before SetPassword, Save and SetProperty, each of which checks UpdateLogin.
              ' If SetPassword or Save fails, the override stays raised until the reset after this
              ' If chain.
              CoreEngine.GetInstance().OverridePermissionChecks = True
              _response = _login.SetPassword(_newPassword)
              If _response.Status = ResponseStatus.Success Then
                _response = _login.Save()
                If _response.Status = ResponseStatus.Success Then

                  ' A zero-length value makes SetProperty delete the token property, so the same
                  ' token cannot be used a second time. The result of this call is not checked.
                  _login.SetProperty("PasswordResetToken", DataTypeEnum.stringType, "")
                  CoreEngine.GetInstance().OverridePermissionChecks = False

                  If _response.Status = ResponseStatus.Success Then
                    ' The order of the list below is what the reader of the result bytes relies
                    ' on: login id, login name, parent account name, new plain password, new
                    ' password data, parent account email, login email.
                    _newPasswordData = LoginEngine.GetInstance().GetNewPasswordData(_login.LoginId)
                    _all = New List(Of String)
                    _all.Add(_login.LoginId.ToString())
                    _all.Add(_login.Name)
                    _all.Add(_login.ParentAccount.Name)
                    _all.Add(_newPassword)
                    _all.Add(_newPasswordData)
                    _all.Add(_login.ParentAccount.EmailAddress)
                    _all.Add(_login.EmailAddress)
                    _isReset = True
                  End If
                End If
              End If
            End If
          End If
        End If
      End If

      ' Clears the override on every path that did not throw, including each failed check above.
      CoreEngine.GetInstance().OverridePermissionChecks = False

      If _isReset = True Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ResetPassword", String.Format("Successfully reset the password for Login Id {0}.", _login.LoginId))
        _result.SetResponse(ResponseStatus.Success, 9, SystemDomainAccountCultureId, "LoginSuccess")
        ' The seven-string list is packed into the result with Result.ConvertToByteArray.
        _result.SetResult(Result.ConvertToByteArray(_all))
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ResetPassword", "Failed to reset the password for Login Id.")
        _result.SetResponse(ResponseStatus.Failure, 8, SystemDomainAccountCultureId, "LoginError")
      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "ResetPassword", String.Format("The exception {0} occurred while attempting to reset a password.", ex.Message))
      CoreEngine.GetInstance().OverridePermissionChecks = False
      _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
      _result.AdvancedErrors = String.Format("The following exception occurred while attempting to reset a password: {0}.", ex.StackTrace)
    End Try

    Return _result
  End Function

  ''' <summary>Generates a new login username.</summary>
  Friend Shared Function GenerateUserName() As String
    ' Produces the 36-character hyphenated form of a new GUID in upper case, so repeated calls
    ' give distinct names.
    Return System.Guid.NewGuid().ToString().ToUpper()
  End Function

  ''' <summary>
  ''' Used in UniqueLogin mode, where the login name alone identifies the account. The account is
  ''' found from the login name, and the login is then made with that account's name. The licence
  ''' check sits outside the Try, so UnlicensedProductException reaches the caller instead of being
  ''' turned into a Result. A login whose IsAutoSignup property equals Boolean.TrueString is refused
  ''' even with correct credentials, and LoginRef is set to Nothing.
  ''' </summary>
  Public Shared Function Connect(ByVal LoginName As String, ByVal LoginPassword As String, ByRef LoginRef As Login) As Result

    Dim _result As Response.Result = Nothing
    Dim _response As Response.Result = Nothing
    Dim _account As Account = Nothing
    Dim _loginProperty As LoginProperty = Nothing

    'Check we have a valid licence
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("Attempting Login for user {0}", LoginName))

    If LicenceEngine.GetInstance().IsValid(LicenceTypeEnum.ControlServer) = False Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", "The Control Server licence is invalid.")
      Throw New UnlicensedProductException("Invalid Control Server Licence")
    End If

    Try
      If SystemSetting.LoginMode = LoginModeEnum.UniqueLogin Then

        _response = LoginEngine.GetInstance().GetAccount(LoginName, _account)
        If _response.Status = ResponseStatus.Success AndAlso _
           Not _account Is Nothing Then
          _result = LoginEngine.GetInstance().Login(LoginName, _account.Name, LoginPassword, LoginRef)
          If _result.Status = ResponseStatus.Success AndAlso _
             Not LoginRef Is Nothing Then
            _loginProperty = LoginRef.GetProperty("IsAutoSignup")
            If Not _loginProperty Is Nothing AndAlso _
               _loginProperty.Value = Boolean.TrueString Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", "Unable to Login using the Auto Signup Login.")
              LoginRef = Nothing
              _result.SetResponse(ResponseStatus.Failure, 7, SystemDomainAccountCultureId, "LoginError")
            End If
          End If

        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("The Login {0} could not be found.", LoginName))
          _result = New Result
          _result.SetResponse(ResponseStatus.Failure, 7, SystemDomainAccountCultureId, "LoginError")
          ' The lookup response is attached as a child, so the caller can see why the account
          ' could not be found.
          _result.AppendChild(_response)
        End If

      Else
        ' Calling this overload while another mode is configured fails with message 6. It does not
        ' fall back to the other overload.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("Unable to Login using Mode {0} as this connection mechanism requires Mode {1}.", SystemSetting.LoginMode, LoginModeEnum.UniqueLogin))
        _result = New Result
        _result.SetResponse(ResponseStatus.Failure, 6, SystemDomainAccountCultureId, "LoginError")
      End If


    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("The exception {0} occurred while attempting to login using the Unique Login mode.", ex.Message))
      _result = New Result
      _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
      _result.AdvancedErrors = String.Format("The following exception occurred while attempting to login using the Unique Login mode: {0}.", ex.StackTrace)

    End Try

    Return _result

  End Function

  ''' <summary>
  ''' Standard-mode counterpart, where the caller supplies the account name. The licence check and
  ''' auto-signup refusal work the same way as in the two-argument overload.
  ''' </summary>
  Public Shared Function Connect(ByVal LoginName As String, ByVal AccountName As String, ByVal LoginPassword As String, ByRef LoginRef As Login) As Result

    Dim _result As Response.Result = Nothing
    Dim _loginProperty As LoginProperty = Nothing

    'Check we have a valid licence
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("Attempting Login for user {0} for Account : {1}", LoginName, AccountName))

    If LicenceEngine.GetInstance().IsValid(LicenceTypeEnum.ControlServer) = False Then
      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", "The Control Server licence is invalid.")
      Throw New UnlicensedProductException("Invalid Control Server Licence")
    End If

    Try
      If SystemSetting.LoginMode = LoginModeEnum.Standard Then

        _result = LoginEngine.GetInstance().Login(LoginName, AccountName, LoginPassword, LoginRef)
        If _result.Status = ResponseStatus.Success AndAlso _
           Not LoginRef Is Nothing Then
          _loginProperty = LoginRef.GetProperty("IsAutoSignup")
          If Not _loginProperty Is Nothing AndAlso _
             _loginProperty.Value = Boolean.TrueString Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", "Unable to Login using the Auto Signup Login.")
            LoginRef = Nothing
            _result.SetResponse(ResponseStatus.Failure, 7, SystemDomainAccountCultureId, "LoginError")
          End If
        End If

      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("Unable to Login using Mode {0} as this connection mechanism requires Mode {1}.", SystemSetting.LoginMode, LoginModeEnum.Standard))
        _result = New Result
        _result.SetResponse(ResponseStatus.Failure, 6, SystemDomainAccountCultureId, "LoginError")
      End If


    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Connect", String.Format("The exception {0} occurred while attempting to login using the Standard Login mode.", ex.Message))
      _result = New Result
      _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
      _result.AdvancedErrors = String.Format("The following exception occurred while attempting to login using the Standard Login mode: {0}.", ex.StackTrace)

    End Try

    Return _result

  End Function

  ''' <summary>
  ''' Refused if the current login is a demo, if UpdateLogin is missing, or if the target is the
  ''' current login object itself, so the login in use cannot change its own role. The role must be
  ''' one the parent account created, matched by Key. On success it replaces administrator status
  ''' and saves at once. If Save fails, the new role stays in memory and the object stays dirty.
  ''' </summary>
  Public Function AssignRole(ByRef LoginRoleRef As LoginRole) As Result

    Dim _result As Result = New Result
    Dim _response As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", String.Format("Attempting to assign Login Role Id: {0} to Login Id {1}.", LoginRoleRef.RoleId, _loginId))
    Try
      ' This is the demo state of the calling login, not this object's _isDemo.
      If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", "The current Login is for Demonstration only. A Role cannot be assigned to a Login.")
        _result.SetResponse(ResponseStatus.Failure, 5, SystemDomainAccountCultureId, "Generic")

      Else

        If PermissionEngine.GetInstance().CheckPermission("UpdateLogin") = True AndAlso _
           SystemSetting.CurrentLogin IsNot Me Then

          ' The first use of ParentAccount loads the account if it is not cached yet.
          If ParentAccount.CreatedLoginRoles.Contains(LoginRoleRef.Key) Then
            _loginRole = LoginRoleRef
            _logInRoleId = LoginRoleRef.RoleId
            _isAdministrator = False
            Me.IsDirty = True
            ' Save checks UpdateLogin again and only writes because IsDirty was set just above.
            _response = Me.Save()
            If _response.Status = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", String.Format("Successfully to assigned Login Role Id: {0} to Login Id {1}.", LoginRoleRef.RoleId, _loginId))
              _result.SetResponse(ResponseStatus.Success, 2, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginrolename={0}|loginname={1}", LoginRoleRef.Name, _loginName))

            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", String.Format("Failed to assign Login Role Id: {0} to Login Id {1}.", LoginRoleRef.RoleId, _loginId))
              _result.SetResponse(ResponseStatus.Failure, 9, SystemDomainAccountCultureId, "LoginError", String.Format("loginrolename={0}|loginname={1}", LoginRoleRef.Name, _loginName))
              _result.AppendChild(_response)

            End If

          Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", String.Format("Unable to assign Login Role Id: {0} to Login Id {1} as the specified Login Role is invalid.", LoginRoleRef.RoleId, _loginId))
            _result.SetResponse(ResponseStatus.Failure, 9, SystemDomainAccountCultureId, "LoginError", String.Format("loginrolename={0}|loginname={1}", LoginRoleRef.Name, _loginName))

          End If

        Else
          ' Security check failure - insufficient permissions
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", String.Format("The Account Id: {0} has insufficient permissions to assign a Role to a Login.", SystemSetting.CurrentLogin.AccountId))
          _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "SecurityError")
        End If

      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignRole", String.Format("The exception {0} occurred while attempting to assign a Role to a Login.", ex.Message))
      _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
      _result.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Role to a Login: {0}.", ex.StackTrace)

    End Try

    Return _result

  End Function

  ''' <summary>
  ''' Uses the same guards as AssignRole. A login that is already an administrator returns success
  ''' code 3 without saving. Otherwise the role is dropped, the role id is set to the VoidInteger
  ''' sentinel and the login is saved at once, after which Role returns Nothing.
  ''' </summary>
  Public Function SetAdministrator() As Result
    Dim _result As Result = New Result
    Dim _response As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", String.Format("Attempting to grant Administrative priveledges to Login Id {0} .", _loginId))
    Try
      If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", "The current Login is for Demonstration only. Administrative priveledges cannot be assigned to a Login.")
        _result.SetResponse(ResponseStatus.Failure, 5, SystemDomainAccountCultureId, "Generic")

      Else

        If PermissionEngine.GetInstance().CheckPermission("UpdateLogin") = True AndAlso _
           SystemSetting.CurrentLogin IsNot Me Then

          If _isAdministrator = True Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", String.Format("Login Id {0} is already granted Administrative priveledges. A save is not required.", Me._loginId))
            _result.SetResponse(ResponseStatus.Success, 3, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginname={0}", _loginName))

          Else
            _loginRole = Nothing
            _logInRoleId = Structures.VoidValue.VoidInteger
            _isAdministrator = True
            Me.IsDirty = True
            _response = Me.Save()

            If _response.Status = ResponseStatus.Success Then
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", String.Format("Successfully granted Administrative priveledges to Login Id {0}.", Me._loginId))
              _result.SetResponse(ResponseStatus.Success, 3, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginname={0}", _loginName))

            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", String.Format("Failed to grant Administrative priveledges to Login Id {0}.", Me._loginId))
              _result.SetResponse(ResponseStatus.Failure, 10, SystemDomainAccountCultureId, "LoginError", String.Format("loginname={0}", _loginName))
              _result.AppendChild(_response)

            End If

          End If

        Else
          ' Security check failure - insufficient permissions
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", String.Format("The Account Id: {0} has insufficient permissions to grant Administrative priveledges to a Login.", SystemSetting.CurrentLogin.AccountId))
          _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "SecurityError")
        End If

      End If

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetAdministrator", String.Format("The exception {0} occurred while attempting to grant Administrative priveledges to a Login.", ex.Message))
      _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
      _result.AdvancedErrors = String.Format("The following exception occurred while attempting to grant Administrative priveledges to a Login: {0}.", ex.StackTrace)

    End Try

    Return _result
  End Function

  ''' <summary>
  ''' Looks in three places in order: custom tags first (case-insensitive match on Tag, first match
  ''' wins), then the "role.name" case, then the base class. For example, "Role.Name" on an
  ''' administrator returns the translation of Generic message 49, because Role is Nothing.
  ''' </summary>
  Public Overrides Function GetPublicPropertyValue(ByVal Name As String, ByVal Format As String) As String
    Dim _result As String = String.Empty
    Dim _entryFound As Boolean = False

    For Each _item As TagTextValue In CustomTags
      If String.Compare(_item.Tag, Name, True) = 0 Then
        _result = _item.Value
        _entryFound = True
        Exit For
      End If
    Next

    If _entryFound = False Then

      Select Case Name.ToLower()
        Case "role.name"
          If Role Is Nothing Then
            _result = TranslationEngine.GetInstance().Translation.Translate(SystemDomainAccountCultureId, "Generic", 49)
          Else
            ' The Format argument is passed through to the role's own lookup.
            _result = Role.GetPublicPropertyValue("Name", Format)
          End If

        Case Else
          _result = MyBase.GetPublicPropertyValue(Name, Format)

      End Select
    End If

    Return _result

  End Function

  ''' <summary>
  ''' If the property is missing, returns a new in-memory string property holding the default value,
  ''' stamped with the current UTC time. It is not added to Properties and not saved here.
  ''' </summary>
  Public Function GetProperty(ByVal PropertyName As String, ByVal DefaultValue As String) As LoginProperty
    Dim _property As LoginProperty = Nothing
    _property = Me.GetProperty(PropertyName)
    If _property Is Nothing Then
      _property = New LoginProperty(PropertyName, DataTypeEnum.stringType, DefaultValue, Me._loginId, DateTime.UtcNow, DateTime.UtcNow)
    End If

    Return _property
  End Function
  ''' <summary>
  ''' Looks up by name and this login's id in the cached collection. Callers in this class treat a
  ''' Nothing result as "no such property".
  ''' </summary>
  Public Function GetProperty(ByVal PropertyName As String) As LoginProperty
    Return Me.Properties.Entry(PropertyName, Me._loginId)
  End Function

  ''' <summary>
  ''' Picks one of four outcomes from whether the property exists and whether PropertyValue has
  ''' characters. Existing and non-empty: update and save. Missing and non-empty: create with
  ''' PropertyType and add to the cache. Missing and empty: succeed without doing anything. Existing
  ''' and empty: delete and remove from the cache. PropertyType matters only when creating. A demo
  ''' current login or missing UpdateLogin permission fails before any lookup.
  ''' </summary>
  Public Function SetProperty(ByVal PropertyName As String, ByVal PropertyType As DataTypeEnum, ByVal PropertyValue As String) As Result
    Dim _property As LoginProperty = Nothing
    Dim _result As Result = New Result
    Dim _response As Result = Nothing

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to set Login Property {0} for Login Id {1} .", PropertyName, _loginId))

    If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then

      Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", "The current Login is for Demonstration only. A Login property cannot be set.")
      _result.SetResponse(ResponseStatus.Failure, 5, SystemDomainAccountCultureId, "Generic")

    Else

      If PermissionEngine.GetInstance().CheckPermission("UpdateLogin") = True Then
        Try
          _property = Me.GetProperty(PropertyName)

          If Not (_property Is Nothing) AndAlso PropertyValue.Length > 0 Then
            _property.Value = PropertyValue
            _response = _property.Save()

          ElseIf PropertyValue.Length > 0 Then
            _response = LoginPropertyEngine.GetInstance().Create(PropertyName, PropertyType, PropertyValue, _loginId, _property)
            If _response.Status = ResponseStatus.Success Then
              ' Added to the cache only after the create succeeds, so a failed create leaves
              ' Properties unchanged.
              Me.Properties.Add(_property)
            End If

          ElseIf _property Is Nothing Then
            _response = New Result
            _response.SetResponse(ResponseStatus.Success, 6, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginpropertyname={0}", PropertyName))

          Else
            _response = _property.Delete()

            If _response.Status = ResponseStatus.Success Then
              Me.Properties.Remove(_property)
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully Removed Login Property {0} from the collection.", PropertyName))
            Else
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed To Remove Login Property {0} from the collection.", PropertyName))
            End If

          End If

          ' All four branches report through _response, so its status alone decides the outcome.
          If _response.Status = ResponseStatus.Success Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully set Login Property {0}.", PropertyName))
            _result.SetResponse(ResponseStatus.Success, 6, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginpropertyname={0}", PropertyName))

          Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to set Login Property {0}.", PropertyName))
            _result.SetResponse(ResponseStatus.Failure, 13, SystemDomainAccountCultureId, "LoginError", String.Format("loginpropertyname={0}", PropertyName))

          End If

        Catch ex As Exception
          Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The exception {0} occurred while attempting to set a Login Property.", ex.Message))
          _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
          _result.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Login Property: {0}.", ex.StackTrace)

        End Try

      Else
        ' Security check failure - insufficient permissions
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set a Login Property.", SystemSetting.CurrentLogin.AccountId))
        _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "SecurityError")
      End If
    End If

    Return _result

  End Function

  Public Sub Disconnect()
  End Sub

  ''' <summary>
  ''' Passes only the permission name to PermissionEngine. This login's id appears only in the log
  ''' message, so the answer comes from whatever context PermissionEngine checks. Any exception
  ''' returns False.
  ''' </summary>
  Public Function HasPermission(ByVal PermissionName As String) As Boolean
    Dim _result As Boolean = False

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "HasPermission", String.Format("Attempting to validate if the Login Id {0} has permission {1} .", _loginId, PermissionName))

    Try
      _result = PermissionEngine.GetInstance().CheckPermission(PermissionName)

    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "HasPermission", String.Format("The exception {0} occurred while attempting to validate a Login permission.", ex.Message))
      _result = False

    End Try

    Return _result
  End Function

  ''' <summary>Compares the given password against the current password.</summary>
  Friend Function CheckPassword(ByVal Password As String) As Boolean
    ' The stored value is decrypted and compared case-sensitively with the given text. A
    ' decryption exception returns False.
    Dim _currentPassword As String
    Dim _result As Boolean = False

    Try
      ' Decrypt the stored password
      _currentPassword = CoreEngine.SymmetricEncryptionLib.Decrypt(Me._loginPassword)

      ' Validate the password
      _result = (String.Compare(_currentPassword, Password, False) = 0)
    Catch ex As Exception
      Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckPassword", String.Format("The exception {0} occurred while attempting to validate a Login password.", ex.Message))
      _result = False
    End Try

    Return _result

  End Function

#End Region

#Region " Control Server use only "

  ''' <summary>
  ''' Runs in this order: base Save, UpdateLogin check, skip if neither dirty nor new, email format
  ''' check, scheduled-task cleanup, then timestamp and engine save. A failed base Save is returned
  ''' as it is. Failed task updates are attached as children but do not stop the login save, so a
  ''' success result can still carry failed children.
  ''' </summary>
  Public Overrides Function Save() As Result
    Dim _result As Result = Nothing
    Dim _response As Result = Nothing
    Dim _property As LoginProperty = Nothing

    'check if current login has permission to save login properties.......
    'otherwise security is bypassed!
    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Login Id {0}.", _loginId))
    _result = MyBase.Save()
    If _result.Status = ResponseStatus.Success Then
      If PermissionEngine.GetInstance().CheckPermission("UpdateLogin") = True Then
        If Me.IsDirty = True OrElse _
           Me.IsNew = True Then
          'only save the login if its details have changed or it's a new object!
          Try
            'check email address format if not the attempt to create demo login
            If String.Compare(_emailAddress, "!$%NULL%$!") <> 0 AndAlso _
               _emailAddress.Length > 0 AndAlso _
               Not System.Text.RegularExpressions.Regex.IsMatch(_emailAddress, "^([a-zA-Z0-9_'+*$%\^&!\.\-])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9:]{2,4})+$") Then
              ' Reached when the address is neither the "!$%NULL%$!" marker nor zero-length and
              ' does not match the pattern. The pattern wants one or more letters, digits or
              ' listed symbols, then "@", then one or more labels each ending in a dot, then a
              ' final run of 2 to 4 letters, digits or colons. An address with no dot after the
              ' "@" fails.
              Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The email address of {0} is not of valid format.", _emailAddress))
              _result.SetResponse(ResponseStatus.Failure, 18, SystemDomainAccountCultureId, "LoginError", String.Format("emailaddress={0}", _emailAddress))
            Else

              'remove any scheduled tasks from the collection that no longer exist.......
              _property = Me.GetProperty("scheduledtasks")
              If (_property IsNot Nothing) Then
                ' The property holds task ids separated by "¬". RemoveEmptyEntries drops empty
                ' segments, such as one left by a trailing separator.
                Dim taskids As String() = _property.Value.Split("¬".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                Dim remainingTaskIds As List(Of String) = New List(Of String)

                ' Keeps each id only once, and only if the scheduled-tasks XML still has a
                ' scheduled_task with that id attribute. For example, "3¬5¬3¬9" with task 9 gone
                ' becomes "3¬5". Each kept id goes to UpdateScheduledTask with False. A
                ' non-numeric id makes Integer.Parse throw, and the save ends in the Catch.
                For c As Integer = 0 To taskids.Length - 1
                  If remainingTaskIds.Contains(taskids(c)) = False Then
                    If Not CoreEngine.ScheduledTasks.SelectSingleNode(String.Format("scheduled_tasks/scheduled_task[@id='{0}']", taskids(c))) Is Nothing Then
                      _response = CoreEngine.GetInstance().UpdateScheduledTask(Integer.Parse(taskids(c)), False)
                      If _response.Status = ResponseStatus.Failure Then
                        _result.AppendChild(_response)
                      End If
                      remainingTaskIds.Add(taskids(c))
                    End If
                  End If
                Next

                ' The list is rewritten and saved even when nothing was dropped, before the login
                ' itself is saved.
                _property.Value = String.Join("¬", remainingTaskIds.ToArray())
                _response = _property.Save()
                If _response.Status = ResponseStatus.Failure Then
                  _result.AppendChild(_response)
                End If
              End If

              ' Set just before the engine save, so the stored modification date matches this
              ' save.
              Me.LastModifiedDateUTC = DateTime.UtcNow()

              _response = LoginEngine.GetInstance().Save(Me)
              If _response.Status = ResponseStatus.Success Then
                ' For a new login this replaces -1 with the id the engine assigned, which Key and
                ' later saves then use.
                _loginId = _response.GetInteger
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Login Id {0}.", _loginId))
                _result.SetResponse(ResponseStatus.Success, 4, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginname={0}", _loginName))

              Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Login Id {0}.", _loginId))
                _result.SetResponse(ResponseStatus.Failure, 11, SystemDomainAccountCultureId, "LoginError", String.Format("loginname={0}", _loginName))
                _result.AppendChild(_response)

              End If

            End If

          Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Login.", ex.Message))
            _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "Generic")
            _result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Login: {0}.", ex.StackTrace)

          End Try

        Else
          'no data changed so no need to save the login!
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Login Id {0}. A save is not required.", _loginId))
          _result.SetResponse(ResponseStatus.Success, 4, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginname={0}", _loginName))

        End If

      Else
        ' Security check failure - insufficient permissions
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Login.", SystemSetting.CurrentLogin.AccountId))
        _result.SetResponse(ResponseStatus.Failure, 1, SystemDomainAccountCultureId, "SecurityError")

      End If
    End If

    Return _result
  End Function

  ''' <summary>
  ''' Removes dependent data before the login itself: properties in one DeleteAll call, then
  ''' messages one at a time, then the login row. Each stage runs only if the earlier ones
  ''' succeeded, and nothing already deleted is restored after a later failure. A failure result
  ''' carries the last response as a child. Because it is Shadows, it runs only when the object is
  ''' referenced as Login, not through the base type.
  ''' </summary>
  Friend Shadows Function Delete() As Result
    Dim _result As Result = Nothing
    Dim _response As Result = Nothing
    Dim _allDeleted As Boolean = True

    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Login Id {0}.", _loginId))
    _result = MyBase.Delete()
    If _result.Status = ResponseStatus.Success Then
      ' Delete Login Properties associated with this Login
      If Me.Properties.Count <> 0 Then
        _response = LoginPropertyEngine.GetInstance().DeleteAll(_loginId)
        If _response.Status = ResponseStatus.Success Then
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Sucessfully deleted properties for Login Id {0}.", _loginId))
          Me.Properties.Clear()

        Else
          Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete properties for Login Id {0}.", _loginId))
          _allDeleted = False

        End If
      End If

      ' Delete any messages associated with the login
      If _allDeleted = True And Me.Messages.Count <> 0 Then
        ' Always deletes the first item and removes it from the cache only after a successful
        ' delete. The loop ends when the cache is empty or at the first failed delete.
        While Me.Messages.Count <> 0
          _response = Me.Messages.Item(0).Delete()
          If _response.Status <> ResponseStatus.Success Then
            _allDeleted = False
            Exit While
          End If
          Me.Messages.RemoveAt(0)
        End While
      End If

      ' Delete the Login 
      If _allDeleted = True Then
        _response = LoginEngine.GetInstance().Delete(Me)
        If _response.Status = ResponseStatus.Failure Then
          _allDeleted = False
        End If
      End If


      If _allDeleted = True Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Login Id {0}.", _loginId))
        _result.SetResponse(ResponseStatus.Success, 5, SystemDomainAccountCultureId, "LoginSuccess", String.Format("loginname={0}", _loginName))
        ' Marked deleted only when every stage succeeded.
        Me.IsDeleted = True
      Else
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Login Id {0}.", _loginId))
        _result.SetResponse(ResponseStatus.Failure, 12, SystemDomainAccountCultureId, "LoginError", String.Format("loginname={0}", _loginName))
        _result.AppendChild(_response)
      End If
    End If

    Return _result

  End Function

#End Region

End Class
