' Answers user-account requests for a logged-in caller and holds the results as a list of APIUser
' records, with a result code and description, ready for serialization. Each public operation
' first resolves the caller's Account through
' AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, ...) and returns that lookup result
' unchanged if it fails; otherwise it reads its options from a Hashtable whose keys are matched
' case-insensitively. Create lists the caller's customers into the collection, AddNew creates a
' customer, and Delete, Suspend, UnSuspend and ChangePassword each act on one customer found by
' name. ResultsXML turns the instance into XML and falls back to a failure document when
' serialization fails.
Option Strict On
Option Explicit On

Imports SOLTAVIK.Helm.Response
Imports System.Collections.Generic

''' <summary>
''' Serialized under the type name ResultData; because the class inherits CollectionBase, the
''' APIUser records added to List become the collection's items.
''' </summary>
<System.Xml.Serialization.XmlType("ResultData")> _
Public Class APIUsers
    Inherits System.Collections.CollectionBase
    Implements IResultsBase

    ''' <summary>
    ''' Every operation resets these to "0" and "OK" on entry and none of them changes them
    ''' afterwards, so an operation's actual outcome travels in the Result it returns.
    ''' </summary>
    Private _ResultsCode As String
    Private _ResultsDescription As String
    Private _LoginRef As Login

    ''' <summary>
    ''' Appends to CollectionBase's inner list; no duplicate check is made.
    ''' </summary>
    Public Sub Add(ByVal NewItem As APIUser)
        List.Add(NewItem)
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one APIUser per matching customer of the caller's account and returns the GetAccount
    ''' result. Records are appended to whatever the collection already holds, so calling Create
    ''' twice on the same instance lists each customer twice.
    ''' </summary>
    Public Overloads Function Create(ByVal LoginRef As Login, ByVal Params As Hashtable) As SOLTAVIK.Helm.Response.Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim index As String
        Dim value As String
        Dim _ParentName As String = ""
        Dim _uidx As String = ""
        Dim _MyAccount As Account = Nothing
        _ResultsCode = "0"
        _ResultsDescription = "OK"

        _LoginRef = LoginRef

        ' Only USERACCOUNTNUMBER is read and all other keys are ignored; when it is absent, _uidx
        ' stays empty and every customer is listed.
        For Each index In Params.Keys
            value = CType(Params(index), String)
            Select Case index.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "USERACCOUNTNUMBER" : _uidx = value.ToUpper
            End Select
        Next

        ' On failure the loop below is skipped, so the collection is left unchanged and this
        ' lookup result is returned as is.
        _result = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, _MyAccount)

        If (_result.Status = ResponseStatus.OK) Then

            'Inject records
            Dim _User As Account
            For Each _User In _MyAccount.Customers

                ' An empty filter matches every customer; otherwise only names equal to it
                ' ignoring case are added. For example, with the filter "ABC1", an account named
                ' "abc1" is listed and "abc2" is not.
                If _uidx.Length = 0 OrElse String.Compare(_User.Name, _uidx, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then

                    Dim _eAccountType As APIUser.EnumAccountType
                    ' The account type comes from the account's place in the hierarchy: no parent
                    ' gives Admin, a parent plus at least one customer of its own gives Reseller,
                    ' and a parent with no customers gives Customer. For example, an account with
                    ' a parent and two sub-customers is written as "2", with its parent's name in
                    ' ResellerAccountNumber.
                    If (_User.Parent Is Nothing) Then
                        _ParentName = ""
                        _eAccountType = APIUser.EnumAccountType.Admin
                    ElseIf _User.Customers.Count > 0 Then
                        _ParentName = _User.Parent.Name
                        _eAccountType = APIUser.EnumAccountType.Reseller
                    Else
                        _ParentName = _User.Parent.Name
                        _eAccountType = APIUser.EnumAccountType.Customer
                    End If

                    Dim _Fname As String = ""
                    Dim _Lname As String = ""
                    Dim _DefaultLogin As Login = Nothing
                    ' First and last names are taken from the account's first login only; an
                    ' account with no logins gets empty names.
                    Dim _Logins As LoginCollection = _User.AllLogins
                    If _Logins.Count > 0 Then
                        _DefaultLogin = _Logins.Item(0)
                        _Fname = _DefaultLogin.FirstName
                        _Lname = _DefaultLogin.LastName
                    End If

                    ' The arguments are positional and must stay in APIUser's constructor order.
                    ' Title, password, secondary email and the four phone and fax fields are
                    ' written as empty strings. SignUpId receives the AccountId, County receives
                    ' CountyCode, and the creation and last-modified local times are formatted as
                    ' short and long date strings in the current culture.
                    Dim _NewRecord As New APIUser(_User.Name, CInt(_eAccountType).ToString, _
                        CInt(_User.Status).ToString, _ParentName, "", _Fname, _Lname, _User.CompanyName, _
                        "", _User.EmailAddress, _User.DefaultCulture, "", _User.AddressLine1, _User.AddressLine2, _User.AddressLine3, _User.Town, _User.CountyCode, _
                        _User.CountryCode, _User.Postcode, "", "", "", "", _User.AccountId.ToString, _User.CreationDateLocal.ToShortDateString, _User.LastModifiedDateLocal.ToLongDateString, _User.Role.AccountRoleId.ToString)

                    List.Add(_NewRecord)

                End If
            Next

        End If
        Return _result
    End Function

    ''' <summary>
    ''' This property and ResultDescription satisfy IResultsBase and are written as the ResultCode
    ''' and ResultDescription elements.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("ResultCode")> _
    Public Property ResultCode() As String Implements IResultsBase.ResultCode
        Get
            Return _ResultsCode
        End Get
        Set(ByVal Value As String)
            _ResultsCode = Value

        End Set
    End Property

    <System.Xml.Serialization.XmlElement("ResultDescription")> _
    Public Property ResultDescription() As String Implements IResultsBase.ResultDescription
        Get
            Return _ResultsDescription
        End Get
        Set(ByVal Value As String)
            _ResultsDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Serializes this instance with HelmSerializer.PikeySerialize and returns the text left in
    ''' _msg. When the serializer reports an error, that text is replaced by a BasicResult's XML,
    ''' which carries the fixed code in ResultCode, the serializer's status description in
    ''' ResultData and "Failed" as the description.
    ''' </summary>
    Public Function ResultsXML() As String Implements IResultsBase.ResultsXML
        Dim _msg As String = ""
        Dim _Result As New Result
        _Result = HelmSerializer.PikeySerialize(Me, _msg)
        If _Result.Status = ResponseStatus.Error Then
            Dim _NewResult As New BasicResult
            _NewResult.ResultCode = "-2147220270"
            _NewResult.ResultData = _Result.StatusDescription
            _NewResult.ResultDescription = "Failed"
            _msg = _NewResult.ResultsXML
        End If
        Return _msg
    End Function

    ''' <summary>
    ''' Creates a new customer under the caller's account from the request keys and returns the
    ''' CreateCustomer result. The created Account comes back through NewAccountObj, which this
    ''' method never assigns on an error path.
    ''' </summary>
    Public Function AddNew(ByVal LoginRef As Login, ByVal Params As Hashtable, ByRef NewAccountObj As Account) As Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _uidx As String = ""
        Dim _MyAccount As Account = Nothing

        Dim _NewAccount As APIUser = New APIUser
        _ResultsCode = "0"
        _ResultsDescription = "OK"

        _LoginRef = LoginRef

        _result = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, _MyAccount)

        If (_result.Status = ResponseStatus.OK) Then

            Dim _Key As String
            Dim _Value As String
            ' Recognised keys fill a scratch APIUser; RESELLERPLANID and SENDWELCOMEMESSAGE are
            ' accepted but do nothing, and unknown keys are ignored. No key sets DefaultCulture,
            ' so it reaches CreateCustomer as Nothing.
            For Each _Key In Params.Keys
                _Value = CType(Params(_Key), String)

                Select Case _Key.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                    Case "FIRSTNAME" : _NewAccount.Firstname = _Value
                    Case "LASTNAME" : _NewAccount.LastName = _Value
                    Case "PRIMARYEMAIL" : _NewAccount.PrimaryEmail = _Value
                    Case "ADDRESS1" : _NewAccount.Address1 = _Value
                    Case "ADDRESS2" : _NewAccount.Address2 = _Value
                    Case "ADDRESS3" : _NewAccount.Address3 = _Value
                    Case "TOWN" : _NewAccount.Town = _Value
                    Case "COUNTY" : _NewAccount.County = _Value
                    Case "POSTCODE" : _NewAccount.Postcode = _Value
                    Case "COUNTRYCODE" : _NewAccount.CountryCode = _Value
                    Case "COMPANYNAME" : _NewAccount.CompanyName = _Value
                    Case "HOMEPHONE" : _NewAccount.HomePhone = _Value
                    Case "WORKPHONE" : _NewAccount.WorkPhone = _Value
                    Case "MOBILEPHONE" : _NewAccount.MobilePhone = _Value
                    Case "FAXNUMBER" : _NewAccount.FaxNumber = _Value
                    Case "SECONDARYEMAIL" : _NewAccount.SecondaryEmail = _Value
                    Case "NEWACCOUNTNUMBER" : _NewAccount.AccountNumber = _Value
                    Case "NEWACCOUNTPASSWORD" : _NewAccount.AccountPassword = _Value
                    Case "ROLEID" : _NewAccount.RoleId = _Value
                    Case "RESELLERPLANID", "SENDWELCOMEMESSAGE"
                End Select
            Next

            ' The country is checked before the role, so an unknown country gives InvalidCountry
            ' even when the role would also fail.
            Dim _myCountry As Country = SystemSetting.GeographicSettings.Countries.Entry(_NewAccount.CountryCode)
            If Not _myCountry Is Nothing Then

                Dim _myAccountRole As AccountRole = Nothing
                Dim _iRole As Integer
                ' ROLEID must parse as an Int32 and name a role in the caller's CreatedRoles. For
                ' example, "12" is looked up as 12, while "abc" or a missing key fails TryParse,
                ' leaves the role Nothing and leads to InvalidRole.
                If Int32.TryParse(_NewAccount.RoleId, _iRole) Then
                    _myAccountRole = _MyAccount.CreatedRoles.Entry(_iRole)
                End If

                If Not _myAccountRole Is Nothing Then

                    ' NEWACCOUNTNUMBER is passed in two positions, and the literal arguments are
                    ' the same on every call.
                    _result = _MyAccount.CreateCustomer(_myAccountRole, _
                                               _NewAccount.AccountNumber, _
                                               _NewAccount.AccountPassword, _
                                               "!$%NULL%$!", "!$%NULL%$!", "", _
                                               _NewAccount.DefaultCulture, _NewAccount.AccountNumber, _NewAccount.PrimaryEmail, _NewAccount.CompanyName, _
                                               _NewAccount.Address1, _NewAccount.Address2, _NewAccount.Address3, _NewAccount.Town, _NewAccount.County, _NewAccount.Postcode, _myCountry, NewAccountObj)
                Else
                    _result.SetResponse(ResponseStatus.Error, ErrorCodes.InvalidRole)
                End If
            Else
                _result.SetResponse(ResponseStatus.Error, ErrorCodes.InvalidCountry)
            End If
        End If

        Return _result

    End Function

    ''' <summary>
    ''' Deletes the caller's customer whose name matches USERACCOUNTNUMBER and returns the result of
    ''' Account.Delete.
    ''' </summary>
    Public Function Delete(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _Name As String = ""
        Dim _MyAccount As Account = Nothing

        Dim _NewAccount As APIUser = New APIUser
        Dim _UserAccountNumber As String = ""
        _ResultsCode = "0"
        _ResultsDescription = "OK"

        _LoginRef = LoginRef

        _result = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, _MyAccount)
        If (_result.Status = ResponseStatus.OK) Then

            ' This pre-set error with code 4 is what the caller receives when no customer matches;
            ' a match overwrites it with the operation's own result.
            _result.SetResponse(ResponseStatus.Error, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")

            Dim Key As String
            Dim Value As String
            For Each Key In Params.Keys
                Value = CType(Params(Key), String)
                Select Case Key.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "USERACCOUNTNUMBER" : _UserAccountNumber = Value
                End Select
            Next

            Dim _User As Account
            For Each _User In _MyAccount.Customers
                ' This uses the = operator rather than the ignore-case String.Compare used by
                ' Suspend and UnSuspend, so matching here follows the project's Option Compare
                ' setting.
                If _User.Name = _UserAccountNumber Then
                    _result = _User.Delete()
                    Exit For
                End If
            Next
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Sets the matching customer's status to Suspended, matching USERACCOUNTNUMBER ignoring case,
    ''' and returns the SetStatus result.
    ''' </summary>
    Public Function Suspend(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _Name As String = ""
        Dim _MyAccount As Account = Nothing

        Dim _NewAccount As APIUser = New APIUser
        Dim _UserAccountNumber As String = ""
        _ResultsCode = "0"
        _ResultsDescription = "OK"
        _LoginRef = LoginRef

        _result = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, _MyAccount)
        If (_result.Status = ResponseStatus.OK) Then

            ' As in Delete, this code 4 error stands only if no customer name matches.
            _result.SetResponse(ResponseStatus.Error, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")

            Dim Key As String
            Dim Value As String
            For Each Key In Params.Keys
                Value = CType(Params(Key), String)
                Select Case Key.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "USERACCOUNTNUMBER" : _UserAccountNumber = Value
                End Select
            Next

            Dim _User As Account
            For Each _User In _MyAccount.Customers
                If String.Compare(_User.Name, _UserAccountNumber, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    _result = _User.SetStatus(Enumerators.AccountStatusEnum.Suspended, False)
                    Exit For
                End If
            Next
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Sets the matching customer's status back to Active; because of the Exit For, only the first
    ''' matching customer is changed.
    ''' </summary>
    Public Function UnSuspend(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _Name As String = ""
        Dim _MyAccount As Account = Nothing

        Dim _NewAccount As APIUser = New APIUser
        Dim _UserAccountNumber As String = ""
        _ResultsCode = "0"
        _ResultsDescription = "OK"

        _LoginRef = LoginRef

        _result = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, _MyAccount)
        If (_result.Status = ResponseStatus.OK) Then

            _result.SetResponse(ResponseStatus.Error, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")

            Dim Key As String
            Dim Value As String
            For Each Key In Params.Keys
                Value = CType(Params(Key), String)
                Select Case Key.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "USERACCOUNTNUMBER" : _UserAccountNumber = Value
                End Select
            Next

            Dim _User As Account
            For Each _User In _MyAccount.Customers
                If String.Compare(_User.Name, _UserAccountNumber, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    _result = _User.SetStatus(Enumerators.AccountStatusEnum.Active, False)
                    Exit For
                End If
            Next
        End If
        Return _result
    End Function

    ''' <summary>
    ''' Changes the password of one login, chosen by USERLOGINNAME ignoring case, on the customer
    ''' named by USERACCOUNTNUMBER. Code 4 is left when no customer matches, and code 5 when the
    ''' customer matches but none of its logins do.
    ''' </summary>
    Public Function ChangePassword(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _Name As String = ""
        Dim _MyAccount As Account = Nothing

        Dim _NewAccount As APIUser = New APIUser
        Dim _UserAccountNumber As String = ""
        Dim _NewPassword As String = ""
        Dim _UserName As String = ""

        _ResultsCode = "0"
        _ResultsDescription = "OK"

        _LoginRef = LoginRef

        _result = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, _MyAccount)
        If (_result.Status = ResponseStatus.OK) Then

            _result.SetResponse(ResponseStatus.Error, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")

            Dim Key As String
            Dim Value As String
            For Each Key In Params.Keys
                Value = CType(Params(Key), String)
                Select Case Key.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "USERACCOUNTNUMBER" : _UserAccountNumber = Value
                    Case "NEWACCOUNTPASSWORD" : _NewPassword = Value
                    Case "USERLOGINNAME" : _UserName = Value
                End Select
            Next

            Dim _User As Account
            For Each _User In _MyAccount.Customers
                ' The customer name uses the = operator, so its matching follows Option Compare,
                ' while the login name below is compared ignoring case.
                If _User.Name = _UserAccountNumber Then
                    ' Switching to code 5 records that the customer was found; the code remains
                    ' only if no login name matches.
                    _result.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")
                    Dim _rLogin As Login
                    For Each _rLogin In _User.AllLogins
                        If String.Compare(_rLogin.Name, _UserName, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                            ' Save runs only when SetPassword succeeds; otherwise SetPassword's
                            ' failing result is returned.
                            _result = _rLogin.SetPassword(_NewPassword)
                            If _result.Status = ResponseStatus.OK Then
                                _result = _rLogin.Save()
                            End If
                            ' Exit For leaves only the login loop; the outer customer loop has no
                            ' Exit For and keeps scanning after a match.
                            Exit For
                        End If
                    Next
                End If
            Next
        End If
        Return _result
    End Function


End Class
