Imports SOLTAVIK.Helm.Core
Imports SOLTAVIK.Helm.Core.API
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' The query interface (HelmAPI), the service API's credential check and the role lookup by name.
''' </summary>
Public Class ApiTests

    <Fact>
    Public Sub QueryWritesAnUnsetPropertyAsAnEmptyAttribute()
        Dim xml As String = Nothing

        ' An empty path queries the login itself, and Run hands the XML back through its last
        ' argument. FirstName was given as Nothing and LastName as Bloggs.
        Call New HelmAPI(NewLogin(Nothing)).Run("", "FirstName,LastName", xml)

        Dim item As System.Xml.XmlElement = FirstItem(xml)
        ' GetAttribute also gives an empty string for a missing attribute, so HasAttribute is what
        ' shows the attribute was written.
        Assert.True(item.HasAttribute("FirstName"))
        Assert.Equal("", item.GetAttribute("FirstName"))
        Assert.Equal("Bloggs", item.GetAttribute("LastName"))
    End Sub

    <Fact>
    Public Sub QueryFindsAPropertyOnTheObjectTheWalkCameFrom()
        Dim login As Login = NewLogin("Jo")
        login.CurrentReseller = DirectCast(Create("Account", 0, 3, "ACC3", AccountStatusEnum.Active, 1, "a@example.com", "Example Ltd", "", "", "", "", "", "GB", "", False, Date.UtcNow, Date.UtcNow), Account)
        Dim xml As String = Nothing

        ' The path walks from the login to its CurrentReseller, so the item is the reseller.
        Call New HelmAPI(login).Run("/CurrentReseller", "CompanyName,FirstName", xml)

        ' CompanyName is the reseller's own; FirstName is only on the login above it.
        Dim item As System.Xml.XmlElement = FirstItem(xml)
        Assert.Equal("Example Ltd", item.GetAttribute("CompanyName"))
        Assert.Equal("Jo", item.GetAttribute("FirstName"))
    End Sub

    <Fact>
    Public Sub ServiceApiWithoutCredentialsGivesTheInvalidCallReply()
        Dim xml As String = Nothing

        Call New HelmServiceAPI().GetResponse("GetUsers", New Hashtable(), xml)

        ' The empty Hashtable carries no user name or password, so the reply is the invalid-call
        ' text.
        Assert.Contains("Username or Password missing or incorrect", xml)
    End Sub

    <Fact>
    Public Sub RoleLookupByAnUnknownNameGivesNothing()
        Dim roles As New AccountRoleCollection()
        roles.Add(DirectCast(Create("AccountRole", 4, 3, "Customer", "", True, "", Date.UtcNow, Date.UtcNow), AccountRole))

        Assert.Equal("Customer", roles.GetByName("Customer").Name)
        ' An unknown name gives Nothing, not an error.
        Assert.Null(roles.GetByName("Reseller"))
    End Sub

    Private Shared Function NewLogin(ByVal FirstName As String) As Login
        ' Builds a login through its Friend constructor; only FirstName varies, and LastName is
        ' always Bloggs.
        Return DirectCast(Create("Login", 5, "jo", 3, "pw", FirstName, "Bloggs", "jo@example.com", LoginStatusEnum.Active, "en-GB", 1, False, False, Date.UtcNow, Date.UtcNow, 0L), Login)
    End Function

    Private Shared Function FirstItem(ByVal Xml As String) As System.Xml.XmlElement
        Dim doc As New System.Xml.XmlDocument()
        doc.LoadXml(Xml)
        ' Items sit under the Results root; where there is none, Nothing comes back and the
        ' caller's attribute reads fail.
        Return DirectCast(doc.SelectSingleNode("/Results/item"), System.Xml.XmlElement)
    End Function

End Class
