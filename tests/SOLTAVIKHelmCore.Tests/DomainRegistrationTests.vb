Imports System.IO
Imports System.Reflection
Imports SOLTAVIK.Helm.Core.DomainRegistration
Imports SOLTAVIK.Helm.Response
Imports Xunit

''' <summary>
''' Domain registration objects and the registrar config file, read without Helm's database.
''' </summary>
Public Class DomainRegistrationTests

    ''' <summary>
    ''' A registrar with this GUID reports IsManual, as the last test shows.
    ''' </summary>
    Private Const ManualRegistrarGuid As String = "C0454C8F-B3FF-4773-8BD3-3E236963E0AE"

    ''' <summary>
    ''' Under com, Login carries type, checkboxgroup and istransferproperty while Organisation
    ''' carries none. The net extension has no properties of its own, and the NET group supplies
    ''' Contact.
    ''' </summary>
    Private Const RegistrarConfig As String =
        "<configuration><settings>" &
        "<extensions>" &
        "<extension Name=""com""><properties>" &
        "<property name=""Login"" type=""system"" checkboxgroup=""Terms"" istransferproperty=""true"" />" &
        "<property name=""Organisation"" />" &
        "</properties></extension>" &
        "<extension Name=""net"" />" &
        "</extensions>" &
        "<extensiongroups><group names=""NET""><properties><property name=""Contact"" /></properties></group></extensiongroups>" &
        "</settings></configuration>"

    ''' <summary>Loads one extension's properties from a registrar config file (the engine's Friend overload that reads the file).</summary>
    Private Shared Function LoadTemplateProperties(ByVal Extension As String, ByRef Properties As DomainRegistrationTemplatePropertyCollection) As Result
        ' A temporary file holds the config, and Finally deletes it whether or not the load
        ' throws.
        Dim configFile As String = Path.GetTempFileName()
        Try
            File.WriteAllText(configFile, RegistrarConfig)
            Dim engineType As Type = GetType(DomainRegistrationTemplateEngine)
            ' The overload is chosen by its exact parameter list. MakeByRefType is needed to match
            ' the two ByRef collections.
            Dim load As MethodInfo = engineType.GetMethod("GetDomainRegistrationTemplateProperties", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing,
                New Type() {GetType(String), GetType(String), GetType(DomainRegistrationTemplatePropertyCollection).MakeByRefType(), GetType(DomainRegistrationTemplateCheckboxGroupCollection).MakeByRefType()}, Nothing)
            ' Invoke writes the ByRef results back into this array: properties at index 2 and
            ' checkbox groups at index 3.
            Dim args() As Object = {Extension, configFile, Nothing, Nothing}
            Dim result As Result = DirectCast(load.Invoke(Create("DomainRegistration.DomainRegistrationTemplateEngine"), args), Result)
            ' Only the properties go back to the caller; the checkbox groups are dropped.
            Properties = DirectCast(args(2), DomainRegistrationTemplatePropertyCollection)
            Return result
        Finally
            File.Delete(configFile)
        End Try
    End Function

    <Fact>
    Public Sub TemplatePropertyWithoutDefaultValueReadsAndExports()
        ' A property built with no default value: DefaultValue stays Nothing, and the Xml export
        ' still carries its Id.
        Dim templateProperty As New DomainRegistrationTemplateProperty("Organisation", "Organisation", "", "STRING", "", 0, 0, Nothing, False, "", False)

        Assert.Null(templateProperty.DefaultValue)
        Assert.Equal("Organisation", templateProperty.Xml.DocumentElement.GetAttribute("Id"))

        ' The registrar's own template property, of either data type.
        For Each dataType As String In {"STRING", "BOOLEAN"}
            ' Both data types are checked, so a STRING and a BOOLEAN property alike leave
            ' DefaultValue as Nothing.
            Assert.Null(New RegistrarTemplateProperty(ManualRegistrarGuid, "Organisation", "Organisation", "", dataType, "", 0, 0, Nothing, False).DefaultValue)
        Next
    End Sub

    <Fact>
    Public Sub TemplatePropertyDoesNotInheritThePreviousPropertysAttributes()
        Dim properties As DomainRegistrationTemplatePropertyCollection = Nothing

        ' A good load reports SuccessInformation.
        Assert.Equal(ResponseStatus.SuccessInformation, LoadTemplateProperties("com", properties).Status)

        ' The file's type value system reads back upper-cased.
        Assert.Equal("SYSTEM", properties.Entry("Login").PropertyType)
        Dim organisation As DomainRegistrationTemplateProperty = properties.Entry("Organisation")
        ' Organisation follows Login in the file but sets none of its attributes, so all three
        ' read as empty or False rather than as Login's values.
        Assert.Equal("", organisation.PropertyType)
        Assert.Equal("", organisation.CheckboxGroup)
        Assert.False(organisation.IsTransferProperty)
    End Sub

    <Fact>
    Public Sub ExtensionWithoutOwnPropertiesGetsItsGroupProperties()
        Dim properties As DomainRegistrationTemplatePropertyCollection = Nothing

        ' The lower-case extension still meets the group named NET. An extension element without
        ' properties takes the group's properties.
        Assert.Equal(ResponseStatus.SuccessInformation, LoadTemplateProperties("net", properties).Status)

        Assert.NotNull(properties.Entry("Contact"))
    End Sub

    <Fact>
    Public Sub UnsetRegistrationPropertyGivesAnEmptyRegistrarParameter()
        ' -777745684 is the stored "no expiry date yet" of a registration not registered yet.
        Dim registration As New DomainRegistration(5, 2, 3, Enumerators.DomainRegistrationStatusEnum.AwaitingRegistrarResponse, False, 4, 0, "example.com", Date.UtcNow.Ticks, -777745684, False, "COM", True, -1, "", False, "", Date.UtcNow, Date.UtcNow)
        ' The engine comes from Create, which reaches non-public constructors too.
        Dim engine As Object = Create("DomainRegistration.DomainRegistrationEngine")

        ' The placeholder names the registration's expiry date, which is stored here as not set;
        ' the three remaining arguments are left Nothing.
        Dim value As Object = [Call](engine, "DomainRegistration.DomainRegistrationEngine", "GetSystemParameterValue", "%DomainRegistration-ExpiryDate%", registration, Nothing, Nothing, Nothing)

        ' An unset date gives an empty parameter value, not a date.
        Assert.Equal("", value)
    End Sub

    <Fact>
    Public Sub ChangingAStoredObjectMarksItForSaving()
        Dim registrar As New Registrar(5, Guid.NewGuid(), 2, True, False, False, Date.UtcNow, Date.UtcNow)
        ' Each setter below changes a value given at construction, and each must set IsDirty.
        registrar.AccountId = 3
        Assert.True(registrar.IsDirty)

        Dim renamed As New DomainRegistrationProperty(5, "Organisation", "Example Ltd", Date.UtcNow, Date.UtcNow)
        renamed.PropertyName = "Company"
        Assert.True(renamed.IsDirty)

        Dim changed As New DomainRegistrationProperty(5, "Organisation", "Example Ltd", Date.UtcNow, Date.UtcNow)
        changed.PropertyValue = "Example Inc"
        Assert.True(changed.IsDirty)

        Dim extension As New DomainRegistrationExt(6, 5, 0, "COM", True, True, 0, Date.UtcNow, Date.UtcNow, 0D, Date.UtcNow, Date.UtcNow)
        extension.ParentDomainRegistrationExtId = 7
        Assert.True(extension.IsDirty)
    End Sub

    <Fact>
    Public Sub RegistrarIsClassifiedByItsCurrentGuid()
        Dim registrar As New Registrar(5, New Guid(ManualRegistrarGuid), 2, True, False, False, Date.UtcNow, Date.UtcNow)
        Assert.True(registrar.IsManual)

        ' Changing the GUID after construction changes IsManual, so IsManual follows the current
        ' GUID rather than the one given at construction.
        registrar.RegistrarGUID = Guid.NewGuid()

        Assert.False(registrar.IsManual)
    End Sub

End Class
