' Builds, loads, saves and deletes Login records through stored procedures wrapped by Helm4DB, and
' runs the login check that ties an Account, a Login, a password and the thread identity together.
' GetInstance hands out one shared engine. Each data method opens its own SqlConnection from
' HelmData's connection string, reads or writes, and reports through a Result whose status and
' code tell the caller what happened, logging every SqlError one by one. Login calls AccountEngine
' first, then GetLogin by name, then SetUserIdentity and a Save of the last login time, so the
' account must resolve before the login is looked up. Create and Save share the "!$%NULL%$!"
' marker for empty names.
#Region " Imports "

Imports System.Threading
Imports System.Globalization
Imports System.Security.Principal

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Core.Enumerators

#End Region

''' ;summary>
''' The Login Engine object. This object contains the core methods
''' that deal with the direct creation, retrieval, saving and deletion 
''' of Login objects.
''' ;/summary>
''' ;remarks;/remarks>
Friend NotInheritable Class LoginEngine
    ''' <summary>
    ''' The single shared engine; it stays Nothing until the first GetInstance call creates it.
    ''' </summary>
    Private Shared _engine As LoginEngine
    ''' <summary>
    ''' Passed as the class argument to every Log call so that entries from this engine can be told
    ''' apart from other classes in the same assembly.
    ''' </summary>
    Private Const ClassName As String = "LoginEngine"

    ''' ;summary>
    ''' Default constructor.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Private Sub New()
        ' The constructor is private, so GetInstance is the only way code outside this class can
        ' obtain an engine.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    ''' ;summary>
    ''' Method to create and retrieve an instance of this object.
    ''' ;/summary>
    ''' ;returns>A new LoginEngine</returns>
    ''' ;remarks;/remarks>
    Friend Shared Function GetInstance() As LoginEngine
        ' Lazy creation: the first call builds the engine and every later call returns that same
        ' object.
        If _engine Is Nothing Then _engine = New LoginEngine()
        ' Callers share this one object, so the engine keeps no per-call state in fields; every
        ' method works only on its locals and ByRef arguments.
        Return _engine
    End Function

#Region " Public Methods "

    ''' ;summary>
    ''' Method to create a new Login object.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function Create(ByVal LoginName As String, ByVal AccountId As Integer, ByVal LoginPassword As String, _
                    ByVal FirstName As String, ByVal LastName As String, ByVal EmailAddress As String, ByVal LoginCulture As String, _
                    ByVal LoginRoleId As Integer, ByVal IsAdministrator As Boolean, ByVal IsDemo As Boolean, ByRef LoginRef As Login) As Result
        ' Builds a new Login in memory and asks it to save itself, returning that save's Result.
        ' LoginRef receives the object even when the save fails, so callers should check the
        ' Result status before relying on it. currentResult stays Nothing until Save returns or
        ' the Catch builds a failure.
        Dim currentResult As Result = Nothing
        ' One UTC timestamp is taken once so the creation and last-modified dates given to the new
        ' Login are identical.
        Dim currentDate As DateTime = DateTime.UtcNow
        Dim encryptedPassword As String = String.Empty

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Login.")

        Try
            ' Empty first and last names are replaced with the "!$%NULL%$!" marker before the
            ' Login is built, and Save later passes that marker on as the name. A Nothing name
            ' throws here on .Length and ends up in the Catch.
            If FirstName.Length = 0 Then FirstName = "!$%NULL%$!"
            If LastName.Length = 0 Then LastName = "!$%NULL%$!"
            ' The password is encrypted with the shared symmetric library before it is placed in
            ' the Login, so the object is built with the encrypted text; Login.CheckPassword is
            ' what Login() later uses against the stored value.
            encryptedPassword = CoreEngine.SymmetricEncryptionLib.Encrypt(LoginPassword)

            ' The id -1 marks a record not yet in the database. The status starts Active, and the
            ' last login is VoidInteger64 because the login has never been used.
            LoginRef = New Login(-1, LoginName, AccountId, encryptedPassword, FirstName, LastName, EmailAddress, LoginStatusEnum.Active, _
                                 LoginCulture, LoginRoleId, IsAdministrator, IsDemo, currentDate, currentDate, Structures.VoidValue.VoidInteger64)
            ' Saving is delegated to the Login itself; its Result, success or failure, is what
            ' Create returns.
            currentResult = LoginRef.Save()

            If (currentResult.Status = ResponseStatus.Success) Then
                ' LoginRef.LoginId is logged as the Login reports it after its own Save.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Login (Identity: {0}, Name: {1}).", LoginRef.LoginId, LoginRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Login {0}.", LoginName))
            End If
        Catch exception As Exception
            ' Any exception, including one from encryption or the save, becomes a Failure Result
            ' with code 1 and the "Generic" key. The stack trace goes into AdvancedErrors and
            ' nothing is rethrown.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Login.", exception.Message))

            currentResult = New Result
            currentResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            currentResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Login: {0}.", exception.StackTrace)
        End Try

        ' Return the result.
        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to retrieve a password reset token from the database.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function GetPasswordResetData(ByVal EmailAddress As String) As List(Of String())
        ' Returns one six-element string array per row from ResetPasswordDataGet, in the fixed
        ' order LoginId, LoginName, AccountName, PasswordResetToken, Template, FromEmailAddress,
        ' and callers index into each array by that position. An unknown email, a non-zero return
        ' or a SqlException all give an empty list, so the caller cannot tell these apart from the
        ' list alone.
        Dim passwordResetDataList As New List(Of String())
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPasswordResetData", "Attempting to retrieve a password reset data from the database.")
        ' The connection string is set before the Try so the Finally can always read conn.State;
        ' if Open fails the state stays Closed and the close step is skipped.
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPasswordResetData", _
                      String.Format("Executing stored procedure ResetPasswordDataGet with parameters (@EmailAddress: {0}).", _
                                    EmailAddress))

            ' Only a return value of 0 is handled; any other value skips reading and the list
            ' comes back empty.
            Select Case Helm4DB.ResetPasswordDataGet(conn, EmailAddress, dr)
                Case 0
                    While dr.Read()
                        ' Each column is converted with CType to String, so a LoginId of 42
                        ' becomes "42". A DBNull in any column throws an InvalidCastException,
                        ' which the SqlException Catch does not handle, so it reaches the caller.
                        passwordResetDataList.Add(New String() {CType(dr("LoginId"), String), CType(dr("LoginName"), String), _
                                                                CType(dr("AccountName"), String), CType(dr("PasswordResetToken"), String), _
                                                                CType(dr("Template"), String), CType(dr("FromEmailAddress"), String)})
                    End While
                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetPasswordResetData", "The stored procedure ResetPasswordDataGet executed successfully.")
            End Select
        Catch sqlex As SqlClient.SqlException
            ' SQL failures are logged and then swallowed; the method still returns any rows added
            ' before the exception.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPasswordResetData", "The stored procedure ResetPasswordDataGet failed with the following exceptions...")

            For Each sqlError As SqlClient.SqlError In sqlex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetPasswordResetData", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
        Finally
            ' The reader and connection are released in Finally so they are freed on both the
            ' success path and the error path.
            If Not dr Is Nothing Then dr.Dispose()
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return passwordResetDataList
    End Function

    ''' ;summary>
    ''' Method to retrieve new password token from the database.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function GetNewPasswordData(ByVal LoginId As Integer) As String
        ' Returns the Template column of the first row from NewPasswordDataGet for the given
        ' login. When there is no row, the return code is not 0, or a SqlException occurs, it
        ' returns String.Empty. Further rows are not read.
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing
        Dim newPasswordData As String = String.Empty

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNewPasswordData", "Attempting to retrieve a password data from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNewPasswordData", _
                      String.Format("Executing stored procedure NewPasswordDataGet with parameters (@LoginId: {0}).", _
                                    LoginId))

            ' As in the other readers, only return value 0 leads to reading; the procedure's other
            ' return values fall through silently.
            Select Case Helm4DB.NewPasswordDataGet(conn, LoginId, dr)
                Case 0
                    If dr.Read() Then
                        newPasswordData = CType(dr("Template"), String)
                        dr.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetNewPasswordData", "The stored procedure NewPasswordDataGet executed successfully.")
            End Select
        Catch sqlEx As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNewPasswordData", "The stored procedure NewPasswordDataGet failed with the following exceptions...")
            For Each sqlError As SqlClient.SqlError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetNewPasswordData", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
        Finally
            ' Disposing the reader here covers the case where no row was read and the Close above
            ' was skipped.
            If Not dr Is Nothing Then dr.Dispose()
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return newPasswordData
    End Function

    ''' ;summary>
    ''' Method to set the User Identity.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Shared Sub SetUserIdentity(ByRef LoginRef As Login)
        ' Shared, so it runs without the engine instance. It gives the current thread the login's
        ' culture and a UserPrincipal built from the login; this affects only the calling thread.
        ' A Nothing LoginRef is skipped without any logging.
        Dim userPrincipal As UserPrincipal = Nothing
        Dim userIdentity As UserIdentity = Nothing
        Dim cultureInfo As CultureInfo = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUserIdentity", "Attempting to set the User Identity.")

        If Not LoginRef Is Nothing Then
            ' An unknown culture name makes the CultureInfo constructor throw. The Catch only logs
            ' it, so the thread keeps its previous culture and principal, and the caller is not
            ' told.
            Try
                ' Set the culturalinfo to the login setting.
                cultureInfo = New CultureInfo(LoginRef.LogInCulture)

                ' Set the thread name and identity to that of the login. This is 
                ' actually NOT very secure so it may change a bit in the future
                Thread.CurrentThread.CurrentCulture = cultureInfo
                ' The culture is already applied at this point, so if building UserIdentity or
                ' UserPrincipal throws, the thread keeps the new culture but not the new
                ' principal.
                userIdentity = New UserIdentity(LoginRef)
                userPrincipal = New UserPrincipal(userIdentity)
                ' Setting Thread.CurrentPrincipal makes this login the acting user for code on
                ' this thread that reads the current principal.
                Thread.CurrentPrincipal = userPrincipal
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUserIdentity", "Successfully set the User Identity.")
            Catch ex As System.Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetUserIdentity", String.Format("The exception {0} occurred while attempting to set the User Identity.", ex.Message))
            End Try
        End If
    End Sub

    ''' ;summary>
    ''' Method to perform a secure Login.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function Login(ByVal LoginName As String, ByVal AccountName As String, ByVal LoginPassword As String, ByRef LoginRef As Login) As Result
        ' Checks run in this order: the account exists and is not a sign-up account, the login
        ' resolves, the account status, the password, then the login status; the first check that
        ' fails decides the Result. The codes passed to SetResponse are 1 for a bad password, a
        ' failed save or a missing account or login, 2 for a cancelled account, 3 for a suspended
        ' account, 4 for a disabled login and 5 for a suspended login.
        Dim currentResult As Result = New Result
        Dim currentAccount As Account = Nothing
        Dim parentResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", "Attempting to perform system Login.")
        Try

            ' First of all retrieve the account...
            parentResult = AccountEngine.GetInstance().GetAccount(AccountName, currentAccount)

            ' A sign-up account is refused here just like a missing one; the failure falls to the
            ' outer Else with code 1.
            If parentResult.Status = ResponseStatus.Success AndAlso Not currentAccount Is Nothing AndAlso Not currentAccount.IsSignUp Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Checking the status of Account Id {0}.", currentAccount.AccountId))

                ' Now check if this is an account only login...
                If String.Compare(LoginName, "!$%NULL%$!") = 0 AndAlso SystemSetting.LoginMode = LoginModeEnum.AccountOnly Then
                    LoginRef = currentAccount.AllLogins.Administrators(0)
                Else
                    parentResult = GetLogin(LoginName, currentAccount.AccountId, LoginRef)
                End If

                ' GetLogin can report Success without finding a row, so LoginRef is tested as
                ' well. A caller that passes Nothing and gives an unknown name reaches the "could
                ' not be retrieved" branch.
                If parentResult.Status = ResponseStatus.Success AndAlso Not LoginRef Is Nothing Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Checking the status of Login Id {0}.", LoginRef.LoginId))

                    ' An account status other than Active, Suspended or Cancelled matches no Case,
                    ' so the Result stays as freshly created and LoginRef stays as found.
                    Select Case currentAccount.Status
                        Case AccountStatusEnum.Active
                            ' The password is checked only for an Active account, so a wrong
                            ' password on a suspended or cancelled account reports the account
                            ' status instead.
                            If LoginRef.CheckPassword(LoginPassword) Then
                                Select Case LoginRef.Status
                                    Case LoginStatusEnum.Active
                                        ' All good - allow the user to login.
                                        SetUserIdentity(LoginRef)

                                        ' At last update the last login datetime and perform a save.
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", "Updating the last login date.")
                                        ' The last login time is set after the identity is applied
                                        ' and before the save that stores it.
                                        LoginRef.LastLogInDateUTC = DateTime.UtcNow

                                        ' Permission checks are switched off just for this save so
                                        ' the login can record its own last login time. While the
                                        ' control server is synchronising, the flag is left alone
                                        ' both here and in the Finally, so that process keeps
                                        ' whatever value it set.
                                        If Not CoreEngine.GetInstance().IsControlServerSynchronising Then CoreEngine.GetInstance().OverridePermissionChecks = True
                                        Try
                                            parentResult = LoginRef.Save()
                                        Finally
                                            ' The Finally restores the flag even if Save throws,
                                            ' so an exception in the save does not leave checks
                                            ' switched off.
                                            If Not CoreEngine.GetInstance().IsControlServerSynchronising Then CoreEngine.GetInstance().OverridePermissionChecks = False
                                        End Try

                                        If parentResult.Status = ResponseStatus.Success Then
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Successfully logged in with Login Id {0} to Account Id {1}.", LoginRef.LoginId, LoginRef.AccountId))
                                            ' The account name goes into the response as
                                            ' "accountname=..." so the text for the message key
                                            ' can show which account was used.
                                            currentResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginSuccess", String.Format("accountname={0}", currentAccount.Name))
                                        Else
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with Login Name {0} to Account Id {1}.", LoginName, LoginRef.AccountId))
                                            currentResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                                            ' A failed last-login save turns the whole login into
                                            ' a failure even though the password matched and the
                                            ' thread identity was already set; the save's own
                                            ' Result is attached as a child.
                                            LoginRef = Nothing
                                            currentResult.AppendChild(parentResult)
                                        End If
                                    Case LoginStatusEnum.Disabled
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with Login Id {0} to Account Id {1} as the specified Login is disabled.", LoginRef.LoginId, LoginRef.AccountId))
                                        currentResult.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                                        LoginRef = Nothing
                                    Case LoginStatusEnum.Suspended
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with Login Id {0} to Account Id {1} as the specified Login is suspended.", LoginRef.LoginId, LoginRef.AccountId))
                                        currentResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                                        LoginRef = Nothing
                                End Select
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with Login Id {0} to Account Id {1} as the specified password was invalid.", LoginRef.LoginId, LoginRef.AccountId))
                                currentResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                                LoginRef = Nothing
                            End If

                        ' The account status is checked before the password, and these branches
                        ' use LoginRef only for logging before clearing it.
                        Case AccountStatusEnum.Suspended
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with Login Id {0} to Account Id {1} as the specified Account is suspended.", LoginRef.LoginId, LoginRef.AccountId))
                            currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                            LoginRef = Nothing
                        Case AccountStatusEnum.Cancelled
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with Login Id {0} to Account Id {1} as the specified Account is cancelled.", LoginRef.LoginId, LoginRef.AccountId))
                            currentResult.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                            LoginRef = Nothing
                    End Select

                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to log in with to Account Id {0} as the specified Login could not be retrieved.", currentAccount.AccountId))
                    currentResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", currentAccount.Name))
                    currentResult.AppendChild(parentResult)
                End If
            Else
                ' Reached when the lookup failed, the account was Nothing, or it is a sign-up
                ' account. The lookup Result is attached as a child so its details travel with the
                ' failure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("Failed to retrieve Account {0} from the database.", AccountName))
                currentResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "LoginError", String.Format("accountname={0}", AccountName))
                currentResult.AppendChild(parentResult)
            End If
        Catch exception As Exception
            ' Any other exception, such as one from the administrator index above, becomes a
            ' Generic failure with the stack trace in AdvancedErrors. LoginRef is left as it was
            ' when the throw happened.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Login", String.Format("The exception {0} occurred while attempting to perform a Login.", exception.Message))
            currentResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            currentResult.AdvancedErrors = String.Format("The following exception occurred while attempting to perform a Login: {0}.", exception.StackTrace)
        End Try

        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to retrieve a Login from the database based on its name.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function GetLogin(ByVal LoginName As String, ByVal AccountId As Integer, ByRef LoginRef As Login) As Result
        ' Looks the login up by name within one account through LoginGetByName and builds a Login
        ' from the first row. When the procedure returns 0, the Result gets Success code 2 even if
        ' no row was found, and in that case LoginRef keeps whatever the caller passed. A
        ' SqlException gives a Failure with code 3.
        Dim createdDate As DateTime
        Dim lastModifiedDate As DateTime
        Dim currentResult As New Result

        Dim dr As IDataReader = Nothing
        Dim conn As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", "Attempting to retrieve a Login from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", _
                      String.Format("Executing stored procedure LoginGetByName with parameters (@LoginName: {0}, @AccountId: {1}).", _
                                    LoginName, AccountId))

            Select Case Helm4DB.LoginGetByName(conn, LoginName, AccountId, dr)
                Case 0
                    If dr.Read() Then
                        ' Dates are stored as tick counts and rebuilt as UTC. One tick is 100
                        ' nanoseconds, so a stored value of 10,000,000 is one second after
                        ' DateTime.MinValue.
                        createdDate = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                        lastModifiedDate = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

                        ' LoginPassword is passed through exactly as read, with no decryption
                        ' here. LastLoginDate stays a raw Int64 tick count rather than being
                        ' turned into a DateTime.
                        LoginRef = New Login(CType(dr("LoginId"), Integer), CType(dr("LoginName"), String), _
                                        CType(dr("AccountId"), Integer), CType(dr("LoginPassword"), String), _
                                        CType(dr("FirstName"), String), CType(dr("LastName"), String), _
                                        CType(dr("EmailAddress"), String), CType(dr("LoginStatus"), LoginStatusEnum), _
                                        CType(dr("LoginCulture"), String), CType(dr("LoginRoleId"), Integer), _
                                        CType(dr("IsAdministrator"), Boolean), CType(dr("IsDemo"), Boolean), _
                                        createdDate, lastModifiedDate, CType(dr("LastLoginDate"), Int64))
                        dr.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", "The stored procedure LoginGetByName executed successfully.")
                    ' The success response names the stored procedure in its
                    ' "storedprocedurename=" argument so the message can identify which call ran.
                    currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginGetByName")
            End Select
        Catch sqlex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", "The stored procedure LoginGetByName failed with the following exceptions...")
            currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginGetByName")
            For Each sqlError As SqlClient.SqlError In sqlex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ' Only SqlException is caught. Other errors, such as a failed CType on a column,
            ' propagate to the caller; Login() catches those in its own handler.
            currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Login: {0}", sqlex.StackTrace)
        Finally
            If Not dr Is Nothing Then
                dr.Dispose()
            End If
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Return the result.
        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to retrieve a Login from the database.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function GetLogin(ByVal LoginId As Integer, ByRef LoginRef As Login) As Result
        ' Same flow as the overload by name, keyed on LoginId alone through LoginGet. Success code
        ' 2 likewise does not guarantee that LoginRef was filled.
        Dim createdDate As DateTime
        Dim lastModifiedDate As DateTime
        Dim currentResult As New Result

        Dim dr As IDataReader = Nothing
        Dim conn As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", "Attempting to retrieve a Login from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", _
                      String.Format("Executing stored procedure GetLogin with parameters (@LoginId: {0}).", _
                                    LoginId))

            Select Case Helm4DB.LoginGet(conn, LoginId, dr)
                Case 0
                    If dr.Read() Then
                        ' The creation and last-modified ticks are rebuilt as UTC DateTimes, just
                        ' as in the overload by name.
                        createdDate = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                        lastModifiedDate = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

                        LoginRef = New Login(CType(dr("LoginId"), Integer), CType(dr("LoginName"), String), _
                                        CType(dr("AccountId"), Integer), CType(dr("LoginPassword"), String), _
                                        CType(dr("FirstName"), String), CType(dr("LastName"), String), _
                                        CType(dr("EmailAddress"), String), CType(dr("LoginStatus"), LoginStatusEnum), _
                                        CType(dr("LoginCulture"), String), CType(dr("LoginRoleId"), Integer), _
                                        CType(dr("IsAdministrator"), Boolean), CType(dr("IsDemo"), Boolean), _
                                        createdDate, lastModifiedDate, CType(dr("LastLoginDate"), Int64))
                        dr.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", "The stored procedure GetLogin executed successfully.")
                    currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=GetLogin")
            End Select
        Catch sqlex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", "The stored procedure GetLogin failed with the following exceptions...")
            currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=GetLogin")
            For Each sqlError As SqlClient.SqlError In sqlex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLogin", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Login: {0}", sqlex.StackTrace)
        Finally
            If Not dr Is Nothing Then
                dr.Dispose()
            End If
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Return the result.
        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to retrieve an account for the specified login name.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function GetAccount(ByVal LoginName As String, ByRef AccountRef As Account) As Result
        ' Finds the account that owns a login name through AccountGetByLoginName and builds an
        ' Account from the first row, including the parent account, the address fields and the
        ' IsSignUp flag. The same rules as GetLogin apply: Success can come without a row, and a
        ' SqlException gives Failure code 3.
        Dim currentResult As New Result
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing
        Dim createdDate As DateTime
        Dim lastModifiedDate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccount", "Attempting to retrieve an Account from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccount", _
                      String.Format("Executing stored procedure AccountGetByLoginName with parameters (@LoginName: {0}).", LoginName))

            Select Case Helm4DB.AccountGetByLoginName(conn, LoginName, dr)
                Case 0
                    If dr.Read() Then
                        createdDate = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                        lastModifiedDate = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)
                        ' The Account constructor takes the parent account id first and the
                        ' account id second, so the column order here must match those positions.
                        AccountRef = New Account(CType(dr("ParentAccountId"), Integer), CType(dr("AccountId"), Integer), CType(dr("AccountName"), String), _
                                        CType(dr("AccountStatus"), AccountStatusEnum), CType(dr("AccountRoleId"), Integer), CType(dr("EmailAddress"), String), _
                                        CType(dr("CompanyName"), String), CType(dr("AddressLine1"), String), CType(dr("AddressLine2"), String), _
                                        CType(dr("AddressLine3"), String), CType(dr("Town"), String), CType(dr("CountyCode"), String), _
                                        CType(dr("CountryCode"), String), CType(dr("Postcode"), String), CType(dr("IsSignUp"), Boolean), _
                                        createdDate, lastModifiedDate)
                        dr.Close()
                    End If
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccount", "The stored procedure AccountGetByLoginName executed successfully.")
                    currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountGetByLoginName")
            End Select
        Catch sqlEx As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccount", "The stored procedure AccountGetByLoginName failed with the following exceptions...")
            currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountGetByLoginName")
            For Each sqlError As SqlClient.SqlError In sqlEx.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccount", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ' The login name goes into AdvancedErrors so the failing lookup can be traced back to
            ' its input.
            currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account (Login Name: {0}): {1}", LoginName, sqlEx.StackTrace)
        Finally
            If Not dr Is Nothing Then dr.Dispose()
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to retrieve the Logins for an Account.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function GetAccountLogins(ByVal AccountId As Integer, ByRef LoginsRef As LoginCollection) As Result
        ' Appends one Login per row to the collection the caller supplies. It does not create or
        ' clear that collection, so LoginsRef must be non-Nothing and earlier entries remain. If a
        ' SqlException interrupts the read, logins already added stay in the collection while the
        ' Result reports failure.
        Dim createdDate As DateTime
        Dim lastModifiedDate As DateTime
        Dim currentResult As New Result
        Dim loginRef As Login = Nothing
        Dim dr As IDataReader = Nothing
        Dim conn As New SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountLogins", "Attempting to retrieve Logins from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountLogins", _
                      String.Format("Executing stored procedure AccountLoginsGet with parameters (@AccountId: {0}).", AccountId))

            Select Case Helm4DB.AccountLoginsGet(conn, AccountId, dr)
                Case 0
                    While dr.Read()
                        createdDate = New DateTime(CType(dr("CreationDate"), Long), DateTimeKind.Utc)
                        lastModifiedDate = New DateTime(CType(dr("LastModifiedDate"), Long), DateTimeKind.Utc)

                        loginRef = New Login(CType(dr("LoginId"), Integer), CType(dr("LoginName"), String), _
                                        CType(dr("AccountId"), Integer), CType(dr("LoginPassword"), String), _
                                        CType(dr("FirstName"), String), CType(dr("LastName"), String), _
                                        CType(dr("EmailAddress"), String), CType(dr("LoginStatus"), LoginStatusEnum), _
                                        CType(dr("LoginCulture"), String), CType(dr("LoginRoleId"), Integer), _
                                        CType(dr("IsAdministrator"), Boolean), CType(dr("IsDemo"), Boolean), _
                                        createdDate, lastModifiedDate, CType(dr("LastLoginDate"), Int64))

                        ' Each row gets a new Login object, so no two entries in the collection
                        ' are the same object.
                        LoginsRef.Add(loginRef)
                    End While
                    dr.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountLogins", "The stored procedure AccountLoginsGet executed successfully.")
                    currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountLoginsGet")
            End Select
        Catch exception As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountLogins", "The stored procedure AccountLoginsGet failed with the following exceptions...")
            currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountLoginsGet")

            For Each sqlError As SqlClient.SqlError In exception.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountLogins", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            ' The account id is included in AdvancedErrors so the failing query can be identified.
            currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Logins for Account Id {0}): {1}", AccountId, exception.StackTrace)
        Finally
            If Not dr Is Nothing Then dr.Dispose()
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Return the result.
        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to save a Login to the database.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function Save(ByRef LoginRef As Login) As Result
        ' Chooses LoginAdd for a new Login and LoginUpdate for a dirty one. A Login that is
        ' neither new nor dirty causes no database call and gets back a Result that was never set.
        ' On success both flags are cleared, so a second call makes no database trip; after a
        ' SqlException they keep their values, so the same Login can be saved again.
        Dim intOutputResult As Integer
        Dim intOutputIdentity As Integer
        Dim intRoleId As Integer

        Dim conn As New SqlClient.SqlConnection
        Dim currentResult As New Result
        ' The name variables start as the marker and take the property value whenever it holds
        ' anything else, so an empty name that Create stored as the marker reaches the database as
        ' the marker.
        Dim firstName As String = "!$%NULL%$!"
        Dim lastName As String = "!$%NULL%$!"

        Dim sb As New Text.StringBuilder
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Login data to the database.")

        If LoginRef.IsNew Then
            ' A Login without a Role is sent with VoidInteger as its role id.
            If LoginRef.Role Is Nothing Then
                intRoleId = Structures.VoidValue.VoidInteger
            Else
                intRoleId = LoginRef.Role.RoleId
            End If
            If String.Compare(LoginRef.FirstName, "!$%NULL%$!") <> 0 Then firstName = LoginRef.FirstName
            If String.Compare(LoginRef.LastName, "!$%NULL%$!") <> 0 Then lastName = LoginRef.LastName

            conn.ConnectionString = HelmData.GetInstance().GetConnStr()
            Try
                ' The parameter text for the log is built with the password replaced by asterisks,
                ' so the password value is left out of the logged text.
                sb.AppendFormat("(@LoginName: {0}, @AccountId: {1}, ", LoginRef.Name, LoginRef.AccountId)
                sb.AppendFormat("@LoginPassword: {0}, @FirstName: {1}, ", "********", firstName)
                sb.AppendFormat("@LastName: {0}, @EmailAddress: {1}, ", lastName, LoginRef.EmailAddress)
                sb.AppendFormat("@LoginStatus: {0}, @LoginCulture: {1}, ", LoginRef.Status, LoginRef.LogInCulture)
                sb.AppendFormat("@LoginRoleId: {0}, @IsAdministrator: {1} ", intRoleId, LoginRef.IsAdministrator)
                sb.AppendFormat("@IsDemo: {0}, @CreationDate: {1})", LoginRef.IsDemo, LoginRef.CreationDateUTC.Ticks)

                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("Executing stored procedure LoginAdd with parameters {0}.", sb.ToString()))
                ' The insert sends only the creation ticks. The new id comes back in
                ' intOutputIdentity; intOutputResult is filled but only the procedure's return
                ' value is tested.
                Select Case Helm4DB.LoginAdd(conn, LoginRef.Name, LoginRef.AccountId, LoginRef.Password, firstName, lastName, _
                                        LoginRef.EmailAddress, LoginRef.Status, LoginRef.LogInCulture, intRoleId, LoginRef.IsAdministrator, _
                                        LoginRef.IsDemo, LoginRef.CreationDateUTC.Ticks, intOutputIdentity, intOutputResult)

                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginAdd executed successfully.")
                        currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginAdd")
                        ' The new identity is handed back through the Result's integer; this
                        ' method does not write it into the Login object's id.
                        currentResult.SetInteger(intOutputIdentity)

                        LoginRef.IsNew = False
                        LoginRef.IsDirty = False
                End Select
            Catch exception As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginAdd failed with the following exceptions...")
                currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginAdd")

                For Each sqlError As SqlClient.SqlError In exception.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a Login: {0}", exception.StackTrace)
            Finally
                ' Close and Dispose run only when the connection reached Open; on the error path
                ' this Finally runs after the Catch has filled the Result.
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        ElseIf LoginRef.IsDirty Then
            If LoginRef.Role Is Nothing Then
                intRoleId = Structures.VoidValue.VoidInteger
            Else
                intRoleId = LoginRef.Role.RoleId
            End If
            If String.Compare(LoginRef.FirstName, "!$%NULL%$!") <> 0 Then firstName = LoginRef.FirstName
            If String.Compare(LoginRef.LastName, "!$%NULL%$!") <> 0 Then lastName = LoginRef.LastName
            conn.ConnectionString = HelmData.GetInstance().GetConnStr()
            Try
                sb.AppendFormat("(@LoginId: {0}, @LoginName: {1}, ", LoginRef.LoginId, LoginRef.Name)
                sb.AppendFormat("@AccountId: {0}, @LoginPassword: {1}, ", LoginRef.AccountId, "********")
                sb.AppendFormat("@FirstName: {0}, @LastName: {1}, ", firstName, lastName)
                sb.AppendFormat("@EmailAddress: {0}, @LoginStatus: {1}, ", LoginRef.EmailAddress, LoginRef.Status)
                sb.AppendFormat("@LoginCulture: {0}, @LoginRoleId: {1} ", LoginRef.LogInCulture, intRoleId)
                sb.AppendFormat("@IsAdministrator: {0}, @IsDemo: {1} ", LoginRef.IsAdministrator, LoginRef.IsDemo)
                ' The update sends the last-modified and last-login ticks, which is how the time
                ' set in Login() is stored.
                sb.AppendFormat("@LastModifiedDate: {0}, @LastLogInDate: {1})", LoginRef.LastModifiedDateUTC.Ticks, LoginRef.LastLogInDateTicks)

                conn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                          String.Format("Executing stored procedure LoginUpdate with parameters {0}.", sb.ToString()))
                Select Case Helm4DB.LoginUpdate(conn, LoginRef.LoginId, LoginRef.Name, LoginRef.AccountId, LoginRef.Password, _
                                    firstName, lastName, LoginRef.EmailAddress, LoginRef.Status, LoginRef.LogInCulture, _
                                    intRoleId, LoginRef.IsAdministrator, LoginRef.IsDemo, LoginRef.LastModifiedDateUTC.Ticks, _
                                    LoginRef.LastLogInDateTicks, intOutputResult)

                    Case 0
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginUpdate executed successfully.")
                        currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginUpdate")
                        ' For an update the Result carries the existing LoginId, so in both
                        ' branches the integer is the record id.
                        currentResult.SetInteger(LoginRef.LoginId)
                        LoginRef.IsNew = False
                        LoginRef.IsDirty = False
                End Select
            Catch exception As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure LoginUpdate failed with the following exceptions...")
                currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginUpdate")

                For Each sqlError As SqlClient.SqlError In exception.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
                Next
                currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a Login: {0}", exception.StackTrace)
            Finally
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If
            End Try
        End If

        ' Return the result.
        Return currentResult
    End Function

    ''' ;summary>
    ''' Method to delete a Login from the database.
    ''' ;/summary>
    ''' ;remarks;/remarks>
    Friend Function Delete(ByRef LoginRef As Login) As Result
        ' Removes the row by LoginId through LoginDelete and returns that id in the Result on
        ' success. The Login object's IsNew and IsDirty flags are not changed.
        Dim intOutputResult As Integer

        Dim conn As New SqlClient.SqlConnection
        Dim currentResult As New Result

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Login from the database.")
        conn.ConnectionString = HelmData.GetInstance().GetConnStr()
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure LoginDelete with parameters (@LoginId: {0}).", LoginRef.LoginId))

            ' As in the other methods, only return value 0 is handled; any other value leaves the
            ' Result as freshly created.
            Select Case Helm4DB.LoginDelete(conn, LoginRef.LoginId, intOutputResult)
                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginDelete executed successfully.")
                    currentResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginDelete")
                    currentResult.SetInteger(LoginRef.LoginId)
            End Select
        Catch exception As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure LoginDelete failed with the following exceptions...")
            currentResult.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LoginDelete")
            For Each sqlError As SqlClient.SqlError In exception.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlError.Procedure, sqlError.Number, sqlError.Message))
            Next
            currentResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Login: {0}", exception.StackTrace)
        Finally
            ' The connection is closed and disposed only when it is open, so a failed Open skips
            ' this cleanup.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try

        ' Return the result.
        Return currentResult
    End Function

#End Region

End Class ' End Class LoginEngine
