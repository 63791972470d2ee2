Imports Microsoft.Win32
Imports SOLTAVIK.Helm.Core.Reports
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' A report run and the encryption of card data, as far as they go without Helm's database. With no Helm
''' settings in the registry (Mono's, in a folder of this run) there is no passphrase and no database
''' server, so a lookup that needs the database fails at once.
''' </summary>
<Collection("Helm registry")>
Public Class ReportTests

    Shared Sub New()
        UseOwnRegistry()
    End Sub

    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Field("Data.HelmData", "_connectionString").SetValue(Nothing, String.Empty)
    End Sub

    <Fact>
    Public Sub ARunWhoseAccountCannotBeReadIsAFailure()
        Dim report As New Report(3, 5, "Usage", "", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/"">Usage</xsl:template></xsl:stylesheet>", True, Date.UtcNow, Date.UtcNow)

        Dim result As Result = report.Run()

        Assert.Equal(ResponseStatus.Failure, result.Status)
        Assert.Equal("Generic", result.TranslationCategory)
        Assert.Equal(String.Empty, result.GetString)
    End Sub

    <Fact>
    Public Sub ACardNumberIsNotEncryptedWithRc2()
        For i As Integer = 1 To 30
            Dim stored As String = CStr([Call](Nothing, "Security.CardEncryption", "Encrypt", "4111111111111111"))

            ' The first two bytes name the algorithm: 00 to 04 is RC2, which only older stored cards carry.
            Assert.InRange(Integer.Parse(Text.Encoding.ASCII.GetString(Convert.FromBase64String(stored), 0, 2)), 5, 13)

            ' The algorithm is drawn from a generator seeded with the clock's milliseconds.
            Threading.Thread.Sleep(1)
        Next
    End Sub

End Class
