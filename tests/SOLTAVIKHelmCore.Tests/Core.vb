Imports System.Reflection
Imports SOLTAVIK.Helm.Core

''' <summary>
''' Reaches the core's Friend members (its constructors, the database settings, the key pair) the way the
''' core itself calls them, for tests that can't go through Helm's database.
''' </summary>
Friend Module Core

    Friend Const Iis7Guid As String = "EF9200DF-2A17-4956-94D5-3B9911E19217"
    Friend Const MsFtpGuid As String = "26C5ADFD-EB95-4F35-AC21-1F880E2618B1"
    Friend Const SmarterMailGuid As String = "E2EA7F3E-C089-4E81-9097-55F13621DE4D"

    ''' <summary>Helm's settings key, which the core reads from the registry.</summary>
    Friend Const Settings As String = "SOFTWARE\FenreNex\Helm4\SystemSettings"

    Private Const Members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    Private ReadOnly Assembly As Assembly = GetType(Domain).Assembly

    ''' <summary>Points Mono's registry at a folder of this run, unless the run names one.</summary>
    Friend Sub UseOwnRegistry()
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "helmcore-" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(folder)
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder)
        End If
    End Sub

    Friend Function Create(ByVal TypeName As String, ParamArray Args() As Object) As Object
        Return Activator.CreateInstance(Assembly.GetType("SOLTAVIK.Helm.Core." & TypeName, True), Members, Nothing, Args, Nothing)
    End Function

    ''' <summary>Calls a method; ByRef arguments come back in Args.</summary>
    Friend Function [Call](ByVal Target As Object, ByVal TypeName As String, ByVal Name As String, ParamArray Args() As Object) As Object
        Return Assembly.GetType("SOLTAVIK.Helm.Core." & TypeName, True).GetMethod(Name, Members).Invoke(Target, Args)
    End Function

    Friend Function Field(ByVal TypeName As String, ByVal Name As String) As FieldInfo
        Return Assembly.GetType("SOLTAVIK.Helm.Core." & TypeName, True).GetField(Name, Members)
    End Function

    ''' <summary>Data encrypted with the public key as Helm keeps it in the registry (RSA).</summary>
    Friend Function Encrypt(ByVal Data As String, ByVal PublicKey As String) As String
        Dim rsa As Object = [Enum].ToObject(Assembly.GetType("SOLTAVIK.Helm.Core.AsymmetricEncryption+AsymmetricAlgorithmOption", True), 0)
        Return CStr([Call](Create("AsymmetricEncryption"), "AsymmetricEncryption", "Encrypt", Data, PublicKey, rsa))
    End Function

    ''' <summary>A Domain as the engine builds it from a stored online service.</summary>
    Friend Function NewDomain(ByVal DomainId As Integer, ByVal Name As String) As Domain
        Return DirectCast(Create("Domain", DomainId, CInt(OnlineServiceType.Types.DOMAIN), Name, 2, 3, 4, Date.UtcNow, Date.UtcNow), Domain)
    End Function

    ''' <summary>An online service service of a Domain, as the engine reads it.</summary>
    Friend Function NewService(ByVal DomainId As Integer, ByVal ServiceId As Integer, ByVal ProviderGuid As String) As OnlineServiceService
        Return DirectCast(Create("OnlineServiceService", DomainId, ServiceId, "!$%NULL%$!", 1, "svc" & ServiceId, "Service " & ServiceId, New Guid(ProviderGuid), 1, CInt(OnlineServiceType.Types.DOMAIN), "1.0", True, "Provider", False, Date.UtcNow, Date.UtcNow), OnlineServiceService)
    End Function

    ''' <summary>The parent id the core takes for a top account: no parent is looked up.</summary>
    Friend Const NoParent As Integer = -777745684

    ''' <summary>An Account as the engine reads it from the database.</summary>
    Friend Function NewAccount(ByVal ParentAccountId As Integer, ByVal AccountId As Integer, ByVal IsSignUp As Boolean) As Account
        Return DirectCast(Create("Account", ParentAccountId, AccountId, "acc" & AccountId, Enumerators.AccountStatusEnum.Active, 1, "acc" & AccountId & "@example.com", "", "", "", "", "", "", "GB", "", IsSignUp, Date.UtcNow, Date.UtcNow), Account)
    End Function

    ''' <summary>A Login of the Account whose role holds no permission; an administrator is granted every one.</summary>
    Friend Function NewLogin(ByVal AccountRef As Account, ByVal IsAdministrator As Boolean, ByVal IsDemo As Boolean) As Login
        Dim loginRef As Login = DirectCast(Create("Login", 5, "user", AccountRef.AccountId, "", "First", "Last", "user@example.com", LoginStatusEnum.Active, "en-GB", 3, IsAdministrator, IsDemo, Date.UtcNow, Date.UtcNow, 0L), Login)
        Field("Login", "_account").SetValue(loginRef, AccountRef)
        Dim properties As Object = Create("LoginPropertyCollection")
        DirectCast(properties, Collections.IList).Add(Create("LoginProperty", "IsAutoSignup", SOLTAVIK.Base.Enumerators.DataTypeEnum.stringType, Boolean.FalseString, 5, Date.UtcNow, Date.UtcNow))
        Field("Login", "_loginProperties").SetValue(loginRef, properties)
        Dim role As Object = Create("LoginRole", 3, "Role", "", AccountRef.AccountId, Date.UtcNow, Date.UtcNow)
        Field("LoginRole", "_permissions").SetValue(role, Create("PermissionCollection"))
        Field("Login", "_loginRole").SetValue(loginRef, role)
        Return loginRef
    End Function

End Module
