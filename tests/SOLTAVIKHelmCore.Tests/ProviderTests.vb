Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core
Imports Xunit

''' <summary>
''' The lists of possible values that a provider's ENUM settings offer, as the core builds and keeps them.
''' </summary>
Public Class ProviderTests

    <Fact>
    Public Sub AnEnumSettingIsKeptUnderItsFullName()
        Dim first As Enumerator = Provider.GetEnumerator("QuotaUnit", "ENUM|Units|Quota", "1=MB,2=GB")

        Assert.Equal("QuotaUnit", first.Name)
        ' The second definition of the same setting is served from the cache.
        Assert.Same(first, Provider.GetEnumerator("QuotaUnit", "ENUM|Units|Quota", "1=MB,2=GB"))
    End Sub

End Class
