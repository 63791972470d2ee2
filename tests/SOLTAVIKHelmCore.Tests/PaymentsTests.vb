Imports System.Net
Imports Microsoft.Win32
Imports SOLTAVIK.Helm.Core.Billing
Imports Xunit

''' <summary>
''' Payment gateways and credit cards: what the core does with them before anything reaches the database.
''' With no Helm settings in the registry (Mono's, in a folder of this run) there is no passphrase and no
''' database server, so a lookup that needs the database fails at once.
''' </summary>
<Collection("Helm registry")>
Public Class PaymentsTests

    Shared Sub New()
        UseOwnRegistry()
    End Sub

    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree(Settings, False)
        Field("Data.HelmData", "_connectionString").SetValue(Nothing, String.Empty)
    End Sub

    <Fact>
    Public Sub EveryBadCallbackAddressIsReportedWhenTheCallerPassesNoMessage()
        Dim gateway As New AccountFormBasedPaymentGateway(5, 7, 2, "Card payments", "", True, "10.0.0.1, 10.0.0.300" & vbCrLf & "192.168.1.2, gateway", "Gateway", False, Date.UtcNow, Date.UtcNow)
        Dim addresses() As IPAddress = Nothing
        Dim message As String = Nothing

        Assert.False(gateway.IPAddresses(addresses, message))

        Assert.Equal("10.0.0.300 Invalid Format, gateway Invalid Format", message)
        Assert.Equal({IPAddress.Parse("10.0.0.1"), IPAddress.Parse("192.168.1.2")}, addresses)
    End Sub

    <Fact>
    Public Sub AValidatedCardHoldsItsNumberEncrypted()
        Dim card As CreditCard = Nothing

        ' The card is built before its fields are checked, so it is there whatever the check finds.
        CreditCard.Validate(7, "Visa", "Main card", "4111111111111111", "A Holder", "1 Street", "", "", "Town", "County", "", "GB", _
                            "AB1 2CD", 1, 2020, 12, 2030, 0, True, card)

        Assert.NotEqual("4111111111111111", CStr([Call](card, "Billing.CreditCard", "get_CardNumber", False)))
        Assert.Equal("4111111111111111", CStr([Call](card, "Billing.CreditCard", "get_CardNumber", True)))
        Assert.Equal("4111 **** **** 1111", card.DisplayCardNumber)
    End Sub

End Class
