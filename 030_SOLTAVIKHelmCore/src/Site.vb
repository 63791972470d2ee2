''' <summary>
''' The site the core serves: the account that stands as the parent registrar of every domain
''' registration, where the renewal check starts. It is the system setting
''' DomainRegistration/ParentRegistrarAccountId, the top account (1) when none is set.
''' </summary>
Public NotInheritable Class Site

    Private Shared ReadOnly _instance As New Site

    Private Sub New()
    End Sub

    Public Shared Function GetInstance() As Site
        Return _instance
    End Function

    Public Function GetParentRegistrarAccountId() As Integer
        Return Integer.Parse(SystemSetting.GetConfigurationSetting("DomainRegistration", "ParentRegistrarAccountId", "1"), Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
