Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The database connection every engine opens: built from Helm's registry values (Mono's registry, in a
''' folder of this run) and kept in a shared field, so these tests run one after another.
''' </summary>
<Collection("Helm registry")>
Public Class ConnectionStringTests

    Shared Sub New()
        UseOwnRegistry()
    End Sub

    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Field("Data.HelmData", "_connectionString").SetValue(Nothing, String.Empty)
    End Sub

    ''' <summary>Writes the settings as Helm's setup does: user and password encrypted with the key pair.</summary>
    Private Shared Sub WriteSettings(ByVal ConnectionType As String, ByVal Port As String, ByVal Failover As String, Optional ByVal WithKey As Boolean = True)
        Dim keys() As Object = {Nothing, Nothing}
        Assert.True(CBool([Call](Nothing, "AsymmetricEncryption", "GenerateKeyPairs", keys)))
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(Settings)
            If WithKey Then key.SetValue("PrivateKey", keys(1))
            key.SetValue("DBConnectionType", ConnectionType)
            key.SetValue("DBUsername", Encrypt("helm", CStr(keys(0))))
            key.SetValue("DBPassword", Encrypt("secret", CStr(keys(0))))
            key.SetValue("DBServer", "db01")
            key.SetValue("DBName", "Helm")
            If Port IsNot Nothing Then key.SetValue("DBServerPort", Port)
            If Failover IsNot Nothing Then key.SetValue("FailoverServer", Failover)
        End Using
    End Sub

    Private Shared Function ConnectionString() As String
        Return CStr([Call]([Call](Nothing, "Data.HelmData", "GetInstance"), "Data.HelmData", "GetConnStr"))
    End Function

    <Theory>
    <InlineData("SQL", Nothing, "<NONE>", "User ID=helm;Password=secret;Persist Security Info=True;Initial Catalog=Helm;Data Source=db01;")>
    <InlineData("sql", "1500", "db02", "User ID=helm;Password=secret;Persist Security Info=True;Initial Catalog=Helm;Data Source=db01,1500;Failover Partner=db02;")>
    <InlineData("Trusted", "1433", Nothing, "Integrated Security=SSPI;Persist Security Info=True;Initial Catalog=Helm;Data Source=db01;")>
    <InlineData("ODBC", Nothing, Nothing, "")>
    Public Sub TheConnectionIsBuiltFromTheRegistryValues(ByVal ConnectionType As String, ByVal Port As String, ByVal Failover As String, ByVal Expected As String)
        WriteSettings(ConnectionType, Port, Failover)
        Assert.Equal(Expected, ConnectionString())
    End Sub

    <Fact>
    Public Sub AFailedReadIsTriedAgainAndABuiltStringIsKept()
        ' Without the private key the user name can't be decrypted: nothing is built, nothing kept.
        WriteSettings("SQL", Nothing, Nothing, WithKey:=False)
        Assert.Equal("", ConnectionString())

        WriteSettings("SQL", Nothing, Nothing)
        Dim built As String = ConnectionString()
        Assert.EndsWith("Initial Catalog=Helm;Data Source=db01;", built)

        Registry.LocalMachine.CreateSubKey(Settings).SetValue("DBServer", "db09")
        Assert.Equal(built, ConnectionString())
    End Sub

End Class
