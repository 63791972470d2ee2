' Holds one account's contact and address details and exposes the records tied to it, such as
' customers, logins, roles, permissions, domains, plans, packages, messages, notes, reports and
' billing, by calling engine classes either through GetInstance or through shared methods. The
' Friend constructor fills the scalar fields once. The editable setters store a value only when it
' differs from the current one and the "UpdateAccount" permission check passes, and then they set
' IsDirty on the HelmDataObject base. Most related collections are fetched from their engine on
' first read and kept in a private field, and later reads call Clean on the cached copy.
' Customers, Domains, Notes and Reports build a new collection on every read. Parent, Role, County
' and Country are resolved lazily from stored ids and codes, and the parent link decides which
' permissions, plan templates and available plans this account sees.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response

Partial Public NotInheritable Class Account
    Inherits HelmDataObject

#Region "Members"

    Private Const ASSEMBLY_NAME As String = "HelmCore"
    ''' <summary>
    ''' Passed as the class argument to the diagnostic log call in the constructor.
    ''' </summary>
    Private Const ClassName As String = "Account"

    ''' <summary>
    ''' Compared against Structures.VoidValue.VoidInteger in Parent, so an account whose parent id
    ''' holds that value is treated as having no parent.
    ''' </summary>
    Private _parentAccountId As Integer
    Private _accountId As Integer
    Private _accountName As String
    ''' <summary>
    ''' Exposed read-only through Status; no member shown here changes it after construction.
    ''' </summary>
    Private _accountStatus As Enumerators.AccountStatusEnum
    Private _accountRoleId As Integer
    Private _emailAddress As String
    Private _companyName As String
    Private _addressLine1 As String
    Private _addressLine2 As String
    Private _addressLine3 As String
    Private _town As String
    ''' <summary>
    ''' May hold the marker string "!$%NULL%$!", which switches County and CountyName to read the
    ''' county from the "County" account property instead of looking it up by code.
    ''' </summary>
    Private _countyCode As String
    Private _countryCode As String
    Private _postcode As String
    ''' <summary>
    ''' These reference fields start as Nothing and are filled on first access by their matching
    ''' property. County, Country, Role and Parent stay Nothing when the lookup finds nothing, so
    ''' the lookup is tried again on the next read.
    ''' </summary>
    Private _county As County = Nothing
    Private _country As Country = Nothing
    Private _accountProperties As AccountPropertyCollection = Nothing
    Private _parent As Account = Nothing
    Private _childAccounts As AccountCollection = Nothing
    Private _accountRole As AccountRole = Nothing
    Private _createdAccountRoles As AccountRoleCollection = Nothing
    Private _createdLoginRoles As LogInRoleCollection = Nothing
    Private _accountLogins As LoginCollection = Nothing
    Private _profileItems As ProfileItemCollection = Nothing
    Private _profile As ProfileCollection = Nothing
    Private _permissions As PermissionCollection = Nothing
    Private _domains As DomainCollection = Nothing
    Private _planTemplates As PlanTemplateCollection = Nothing
    Private _accountPlans As PlanCollection = Nothing
    Private _availablePlans As PlanCollection = Nothing
    Private _packages As PackageCollection = Nothing
    Private _messages As AccountMessageCollection = Nothing
    Private _sentMessages As AccountMessageCollection = Nothing
    Private _messagePlugins As MessagePluginCollection = Nothing
    Private _nameServers As NameServerCollection = Nothing
    Private _accountBilling As Billing.AccountBilling = Nothing
    Private _actionNotificationTemplates As ActionNotificationTemplateCollection = Nothing
    Private _registrars As DomainRegistration.RegistrarCollection = Nothing
    Private _domainRegistration As DomainRegistration.AccountDomainRegistration = Nothing
    Private _reports As Reports.ReportCollection = Nothing
    Private _autoSignup As AutoSignup = Nothing
    ''' <summary>
    ''' Set from the constructor and through IsSignUp, which, unlike the other setters, does not
    ''' check permissions.
    ''' </summary>
    Private _isSignup As Boolean
    Private _onlineServices As HelmObjectList(Of OnlineService) = Nothing
    Private _pluginData As PluginData = Nothing

#End Region

    ''' <summary>
    ''' Copies the persisted values into fields without validating them. Creation and modification
    ''' dates go to the base class.
    ''' </summary>
    Friend Sub New(ByVal ParentAccountId As Integer, _
        ByVal AccountId As Integer, _
        ByVal AccountName As String, _
        ByVal Status As Enumerators.AccountStatusEnum, _
        ByVal AccountRoleId As Integer, _
        ByVal EmailAddress As String, _
        ByVal CompanyName As String, _
        ByVal AddressLine1 As String, _
        ByVal AddressLine2 As String, _
        ByVal AddressLine3 As String, _
        ByVal Town As String, _
        ByVal CountyCode As String, _
        ByVal CountryCode As String, _
        ByVal Postcode As String, _
        ByVal IsSignup As Boolean, _
        ByVal CreationDate As Date, _
        ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, _
        LastModifiedDate)

        Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _parentAccountId = ParentAccountId
        _accountId = AccountId
        _accountName = AccountName
        _accountStatus = Status
        _accountRoleId = AccountRoleId
        _emailAddress = EmailAddress
        _companyName = CompanyName
        _addressLine1 = AddressLine1
        _addressLine2 = AddressLine2
        _addressLine3 = AddressLine3
        _town = Town
        _countyCode = CountyCode
        _countryCode = CountryCode
        _postcode = Postcode
        _isSignup = IsSignup

        ' The id -1 marks an account that is not yet stored. For example, an id of 42 gives IsNew
        ' = False, while -1 gives True.
        Me.IsNew = (_accountId = -1)

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Queries the transaction debit engine on every read and does not cache the result. Any
    ''' non-success status is rethrown as the exception carried in the Result, so callers get either
    ''' the full list or an exception.
    ''' </summary>
    Public ReadOnly Property NotAffiliatedTransactions() As Billing.TransactionDebitCollection
        Get
            Dim r As Result
            Dim list As New Billing.TransactionDebitCollection
            Dim engine As Billing.TransactionDebitEngine = Global.SOLTAVIK.Helm.Core.Billing.TransactionDebitEngine.GetInstance()
            r = engine.GetNotAffiliatedTransactionDebits(Me, list)
            If r.Status = ResponseStatus.Success Then
                Return list
            Else
                Throw r.ResponseException
            End If
        End Get
    End Property

    Public ReadOnly Property AccountId() As Integer
        Get
            Return _accountId
        End Get
    End Property

    ''' <summary>
    ''' Reads the "AccountNumberPrefix" account property and returns an empty string when that
    ''' property does not exist.
    ''' </summary>
    Public ReadOnly Property AccountNumberPrefix() As String
        Get
            Dim value As String = String.Empty
            Dim property1 As AccountProperty = Nothing

            property1 = Me.GetProperty("AccountNumberPrefix")
            If Not property1 Is Nothing Then
                value = property1.Value
            End If

            Return value
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _accountName
        End Get
        Set(ByVal Value As String)
            ' String.Compare is case-sensitive here, so changing only the case counts as a change.
            ' AndAlso means the permission check runs only when the value actually differs. If
            ' CheckPermission returns False, the assignment is dropped and IsDirty is left
            ' unchanged. The setters below follow the same pattern.
            If (String.Compare(Value, _accountName) <> 0) AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then
                _accountName = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerators.AccountStatusEnum
        Get
            Return _accountStatus
        End Get
    End Property

    Public Property EmailAddress() As String
        Get
            Return _emailAddress
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _emailAddress) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _emailAddress = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _companyName
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _companyName) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _companyName = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property AddressLine1() As String
        Get
            Return _addressLine1
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _addressLine1) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _addressLine1 = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property AddressLine2() As String
        Get
            Return _addressLine2
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _addressLine2) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _addressLine2 = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property AddressLine3() As String
        Get
            Return _addressLine3
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _addressLine3) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _addressLine3 = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property Town() As String
        Get
            Return _town
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _town) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _town = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Property CountyCode() As String
        Get
            Return _countyCode
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _countyCode) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _countyCode = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the county name from one of two sources, depending on whether the county code holds
    ''' the marker string.
    ''' </summary>
    Public Property CountyName() As String
        Get
            'support slow migrations
            Dim value As String = String.Empty
            ' With the marker, the name comes from the "County" entry in Properties for this
            ' account id. Without it, the name comes from the County object looked up by code. A
            ' missing property or county gives an empty string.
            If (String.Compare(_countyCode, "!$%NULL%$!") = 0) Then
                Dim p As AccountProperty = _
                Properties.Entry("County", _accountId)
                If Not p Is Nothing Then
                    value = p.Value
                End If
            Else
                Dim c As County = Me.County
                If Not c Is Nothing Then
                    value = c.Name
                End If
            End If

            Return value
        End Get
        Set(ByVal Value As String)
            ' Compares against the current CountyName getter, so this comparison may load
            ' Properties or the County record. The setter does not touch IsDirty because it saves
            ' through the property store right away.
            If (String.Compare(Value, CountyName) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                ' A value is stored only when the county code holds the marker. For an ordinary
                ' code the assignment has no effect, and the name follows CountyCode instead.
                If (String.Compare(_countyCode, "!$%NULL%$!") = 0) Then
                    'save as property
                    Dim p As AccountProperty = _
                        Properties.Entry("County", _accountId)
                    ' With no existing "County" property, SetProperty creates one. With an
                    ' existing one, its Value is replaced and saved straight away.
                    If p Is Nothing Then
                        Me.SetProperty("County", Base.Enumerators.DataTypeEnum.String, Value)
                    Else
                        p.Value = Value
                        p.Save()
                    End If
                Else
                    'should not to be set

                End If

            End If
        End Set
    End Property

    Public Property CountryCode() As String
        Get
            Return _countryCode
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _countryCode) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _countryCode = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property County() As County
        Get
            ' The marker code skips the lookup entirely, so County returns Nothing for accounts
            ' whose county is kept as a property. _county keeps the first loaded value even if
            ' CountyCode or CountryCode change later.
            If (_county Is Nothing) AndAlso (String.Compare(_countyCode, "!$%NULL%$!") <> 0) Then
                CountyEngine.GetCounty(_countyCode, _countryCode, _county)
            End If
            Return _county
        End Get
    End Property

    Public ReadOnly Property Country() As Country
        Get
            If (_country Is Nothing) Then
                ' The cached country is not reset when CountryCode is assigned, so after a change
                ' this property still returns the country loaded before it.
                CountryEngine.GetInstance.GetCountry(_countryCode, _country)
            End If
            Return _country
        End Get
    End Property

    Public ReadOnly Property CountryName() As String
        Get
            ' Uses the same cached _country as Country. When the lookup finds nothing, the result
            ' is an empty string instead of an exception.
            If (_country Is Nothing) Then
                CountryEngine.GetInstance.GetCountry(_countryCode, _country)
            End If
            If (_country Is Nothing) Then
                Return String.Empty
            End If
            Return _country.Name
        End Get

    End Property

    Public Property Postcode() As String
        Get
            Return _postcode
        End Get
        Set(ByVal Value As String)
            If (String.Compare(Value, _postcode) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                _postcode = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property Billing() As Billing.AccountBilling
        Get
            If (_accountBilling Is Nothing) Then
                ' Created once with the account id it has at first read and reused for every later
                ' read.
                _accountBilling = New Billing.AccountBilling(_accountId)
            End If
            Return _accountBilling
        End Get
    End Property

    Public ReadOnly Property Role() As AccountRole
        Get
            If (_accountRole Is Nothing) Then
                ' Looked up by the role id given at construction. If the lookup leaves the field
                ' Nothing, the next read tries again.
                AccountRoleEngine.GetInstance().GetAccountRole(_accountRoleId, _accountRole)
            End If
            Return _accountRole
        End Get
    End Property

    Public ReadOnly Property CreatedRoles() As AccountRoleCollection
        Get
            ' Loads the account roles stored under this account's id. It uses the same
            ' cache-then-Clean pattern as the other collections.
            If (_createdAccountRoles Is Nothing) Then
                _createdAccountRoles = New AccountRoleCollection
                AccountRoleEngine.GetInstance.GetAccountRoles(_accountId, _createdAccountRoles)
            Else
                _createdAccountRoles.Clean()
            End If
            Return _createdAccountRoles
            
        End Get
    End Property

    Public ReadOnly Property HasParent() As Boolean
        Get
            ' Reading this triggers the Parent lookup when the parent has not been loaded yet.
            Return Not (Me.Parent Is Nothing)
        End Get
    End Property

    Public ReadOnly Property HasCustomers() As Boolean
        Get
            ' Counts only direct customers, because Customers with no argument passes False.
            Return (Me.Customers.Count > 0)
        End Get
    End Property

    Public ReadOnly Property Parent() As Account
        Get
            ' Skips the lookup when the parent id equals VoidInteger, so a top-level account
            ' returns Nothing.
            If (_parent Is Nothing) AndAlso (_parentAccountId <> Structures.VoidValue.VoidInteger) Then
                AccountEngine.GetInstance().GetAccount(_parentAccountId, _parent)
            End If
            Return _parent
        End Get
    End Property

#Region "Customer"

    Default Public ReadOnly Property Customer(ByVal AccountId As Integer) As Account
        Get
            Return Me.Customer(AccountId, False)
        End Get
    End Property

    Default Public ReadOnly Property Customer(ByVal AccountId As Integer, ByVal IncludeAll As Boolean) As Account
        Get
            ' With IncludeAll True, the search covers the whole customer tree below this account
            ' rather than only direct customers.
            Return Me.Customers(IncludeAll).Entry(AccountId)
        End Get
    End Property

    ''' <summary>
    ''' Returns the first customer whose name matches, ignoring case under the invariant culture,
    ''' and Nothing when no customer matches.
    ''' </summary>
    Default Public ReadOnly Property Customer(ByVal Name As String, ByVal IncludeAll As Boolean) As Account
        Get
            Dim currentCustomer As Account = Nothing
            For Each acct As Account In Me.Customers(IncludeAll)
                If (String.Compare(acct.Name, Name, True, System.Globalization.CultureInfo.InvariantCulture) = 0) Then
                    currentCustomer = acct
                    Exit For
                End If
            Next
            Return currentCustomer
        End Get
    End Property

    Default Public ReadOnly Property Customer(ByVal Name As String) As Account
        Get
            Return Me.Customer(Name, False)
        End Get
    End Property

#End Region

    Public ReadOnly Property Customers() As AccountCollection
        Get
            Return Me.Customers(False)
        End Get
    End Property

    ''' <summary>
    ''' Always returns a new AccountCollection, so callers can change the returned list without
    ''' changing the cached _childAccounts.
    ''' </summary>
    Public ReadOnly Property Customers(ByVal GetAllCustomers As Boolean) As AccountCollection
        Get
            Dim list As New AccountCollection
            If (_childAccounts Is Nothing) Then
                _childAccounts = New AccountCollection
                AccountEngine.GetInstance().GetCustomers(_accountId, _childAccounts)
            Else
                _childAccounts.Clean()
            End If
            list.AddRange(_childAccounts)
            ' Recurses depth-first through each direct customer. For example, if this account has
            ' direct customers B and C, and B has customer D, then True gives B, C, D and False
            ' gives B, C.
            If GetAllCustomers Then
                For Each customer As Account In _childAccounts
                    list.AddRange(customer.Customers(True))
                Next
            End If
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Friend because it includes logins flagged as auto-signup, which the public Logins property
    ''' filters out.
    ''' </summary>
    Friend ReadOnly Property AllLogins() As LoginCollection
        Get
            If (_accountLogins Is Nothing) Then
                _accountLogins = New LoginCollection
                LoginEngine.GetInstance.GetAccountLogins(_accountId, _accountLogins)
            Else
                _accountLogins.Clean()
            End If
            Return _accountLogins
        End Get
    End Property

    Public ReadOnly Property Logins() As LoginCollection
        Get
            Dim list As New LoginCollection
            For Each l As Login In Me.AllLogins
                ' Keeps a login when it has no "IsAutoSignup" property or when that property
                ' parses as False. Boolean.Parse throws if the stored text is not "True" or
                ' "False".
                If (l.GetProperty("IsAutoSignup") Is Nothing OrElse Boolean.Parse(l.GetProperty("IsAutoSignup").Value) = False) Then
                    list.Add(l)
                End If
            Next
            Return list
        End Get
    End Property

    Public ReadOnly Property CreatedLoginRoles() As LogInRoleCollection
        Get
            If (_createdLoginRoles Is Nothing) Then
                _createdLoginRoles = New LogInRoleCollection
                LogInRoleEngine.GetInstance.GetLoginRoles(_accountId, _createdLoginRoles)
            Else
                _createdLoginRoles.Clean()
            End If
            Return _createdLoginRoles
        End Get
    End Property

    ''' <summary>
    ''' Permission set by position in the account tree. A top-level account gets the engine's full
    ''' permission list. A child account gets its parent's role permissions, or the parent's own
    ''' Permissions when the parent has no role.
    ''' </summary>
    Public ReadOnly Property Permissions() As PermissionCollection
        Get
            If (_permissions Is Nothing) Then
                If (Me.Parent Is Nothing) Then
                    _permissions = New PermissionCollection
                    PermissionEngine.GetInstance.GetPermissions(_permissions)
                Else
                    If (Me.Parent.Role Is Nothing) Then
                        ' Assigns the parent's collection object rather than a copy, so this
                        ' account and its parent hold the same instance.
                        _permissions = Me.Parent.Permissions
                    Else
                        _permissions = Me.Parent.Role.Permissions
                    End If

                End If
            Else
                _permissions.Clean()

            End If
            Return _permissions
        End Get
    End Property

    Public ReadOnly Property Domains() As DomainCollection
        Get
            Return Me.Domains(False, False)
        End Get
    End Property

    ''' <summary>
    ''' Not cached; each read replaces _domains with a newly fetched collection.
    ''' </summary>
    Public ReadOnly Property Domains(ByVal GetCustomerDomains As Boolean, ByVal ShowAllLevels As Boolean) As DomainCollection
        Get
            ' Including customers but not all levels adds the domains of direct customers only.
            If GetCustomerDomains AndAlso Not ShowAllLevels Then
                _domains = New DomainCollection
                DomainEngine.GetDomains(_accountId, _domains)
                For Each accnt As Account In Me.Customers
                    Dim subDomains As New DomainCollection
                    DomainEngine.GetDomains(accnt.AccountId, subDomains)
                    If (subDomains.Count > 0) Then
                        _domains.AddRange(subDomains)
                    End If
                Next
            ElseIf GetCustomerDomains AndAlso ShowAllLevels Then
                _domains = New DomainCollection
                DomainEngine.GetDomains(_accountId, _domains)
                If Not Me.Customers Is Nothing Then
                    Dim subCustomerDomains As New DomainCollection
                    For Each accnt As Account In Me.Customers
                        subCustomerDomains.AddRange(accnt.Domains(GetCustomerDomains, ShowAllLevels))
                    Next
                    _domains.AddRange(subCustomerDomains)
                End If
            Else
                _domains = New DomainCollection
                DomainEngine.GetDomains(_accountId, _domains)
            End If

            Return _domains
        End Get
    End Property

    ''' <summary>
    ''' Searches only this account's own domains, because Domains with no arguments passes False,
    ''' False.
    ''' </summary>
    Public ReadOnly Property Domain(ByVal DomainId As Integer) As Domain
        Get
            Return Me.Domains.Entry(DomainId)
        End Get
    End Property

    Public ReadOnly Property Profile() As ProfileCollection
        Get
            If (_profile Is Nothing) Then
                _profile = New ProfileCollection
                ProfileEngine.GetInstance.GetAccountProfile(_accountId, _profile)
            Else
                _profile.Clean()
            End If
            Return _profile
        End Get
    End Property

    Public ReadOnly Property ProfileItems() As ProfileItemCollection
        Get
            If (_profileItems Is Nothing) Then
                _profileItems = New ProfileItemCollection
                ProfileItemEngine.GetInstance.GetAccountProfileItems(_accountId, _profileItems)
            Else
                _profileItems.Clean()
            End If
            Return _profileItems
        End Get
    End Property

    Public ReadOnly Property PlanTemplates() As PlanTemplateCollection
        Get
            If (_planTemplates Is Nothing) Then
                _planTemplates = New PlanTemplateCollection
                ' A top-level account gets the templates stored under VoidInteger. A child account
                ' gets the templates of every package assigned to it.
                If (Me.Parent Is Nothing) Then
                    PlanTemplateEngine.GetPlanTemplates(Structures.VoidValue.VoidInteger, _planTemplates)
                Else
                    For Each pack As Package In Me.Packages
                        _planTemplates.AddRange(pack.PlanTemplates)
                    Next
                End If
            Else
                _planTemplates.Clean()
            End If
            Return _planTemplates
        End Get
    End Property

    Public ReadOnly Property Plans() As PlanCollection
        Get
            If (_accountPlans Is Nothing) Then
                _accountPlans = New PlanCollection
                PlanEngine.GetPlans(_accountId, _accountPlans)
            Else
                _accountPlans.Clean()
            End If
            Return _accountPlans
        End Get
    End Property

    ''' <summary>
    ''' Only an account with a parent gets plans. A top-level account gets an empty collection that
    ''' is cached like any other result.
    ''' </summary>
    Public ReadOnly Property AvailablePlans() As PlanCollection
        Get
            If (_availablePlans Is Nothing) Then
                Dim filter As New HelmCollectionFilter
                Dim subcriteria As HelmCollectionFilterCriteria = Nothing
                _availablePlans = New PlanCollection
                If Me.HasParent Then
                    ' The parent's plans are filtered down to those that are available, have
                    ' initialised limits, belong to an active parent and fall inside their start
                    ' and end dates. The date window uses the time of the first read, because the
                    ' result is cached.
                    filter.Criteria.Add(New HelmCollectionFilterCriteria("IsAvailable", Base.FilterOperators.Equals_e, Boolean.TrueString))
                    filter.Criteria.Add(New HelmCollectionFilterCriteria("Limits.Initialised.Count", Base.FilterOperators.NotEquals_e, "0"))
                    'only plans available from active parents are retrieved
                    filter.Criteria.Add(New HelmCollectionFilterCriteria("ParentAccount.Status", Base.FilterOperators.Equals_e, CInt(Enumerators.AccountStatusEnum.Active)))
                    filter.Criteria.Add(New HelmCollectionFilterCriteria("StartDateUTC.Ticks", Base.FilterOperators.IsSmallerOrEqual_e, _
                                         Date.UtcNow.Ticks.ToString))
                    filter.Criteria.Add(New HelmCollectionFilterCriteria("EndDateTicks", Base.FilterOperators.IsBiggerOrEqual_e, Date.UtcNow.Ticks.ToString))
                    ' The role criterion is an Or group. A plan passes if it is open to all roles,
                    ' or if its Roles list contains this account's role id formatted as a string.
                    subcriteria = New HelmCollectionFilterCriteria("IsAvailableToAllRoles", Base.FilterOperators.Equals_e, Boolean.TrueString)
                    subcriteria.AddCriteria(New HelmCollectionFilterCriteria(String.Format("Roles.Contains({0}|String)", _accountRoleId), _
                                                                             Base.FilterOperators.Equals_e, _
                                                                             Boolean.TrueString), _
                                                                             Base.FilterAssociationEnum.Or_e)
                    filter.Criteria.Add(subcriteria)

                    ' When the parent has billing enabled, plans that have no cost entries are
                    ' left out as well.
                    If (Me.Parent.Billing.IsBillingEnabled) Then
                        'show only plans that have costs assigned to...
                        filter.Criteria.Add(New HelmCollectionFilterCriteria("Billing.PlanCosts.Count", Base.FilterOperators.NotEquals_e, "0"))
                    End If

                    Me.Parent.Plans.Filter(filter, _availablePlans)
                End If
            Else
                _availablePlans.Clean()
            End If
            Return _availablePlans
        End Get
    End Property

    Public ReadOnly Property Packages() As PackageCollection
        Get
            If (_packages Is Nothing) Then
                _packages = New PackageCollection
                AccountEngine.GetInstance.GetPackages(_accountId, _packages)
            Else
                _packages.Clean()
            End If
            Return _packages
        End Get
    End Property

    ''' <summary>
    ''' Flattens the extra features of all packages into a new list on every read.
    ''' </summary>
    Public ReadOnly Property PackageExtraFeatures() As PackageExtraFeatureCollection
        Get
            Dim list As New PackageExtraFeatureCollection
            For Each pack As Package In Me.Packages
                For Each pExtra As PackageExtraFeature In pack.ExtraFeatures
                    list.Add(pExtra)
                Next
            Next
            Return list

        End Get
    End Property

    Public ReadOnly Property Note(ByVal NoteId As Integer) As AccountNote
        Get
            ' Uses the same marker page id that the parameterless Notes passes, so the note is
            ' looked up in the same default set.
            Return Me.Notes("!$%NULL%$!").Entry(NoteId)
        End Get
    End Property

    Public ReadOnly Property Notes() As AccountNoteCollection
        Get
            Dim list As New AccountNoteCollection
            AccountNoteEngine.GetInstance.GetAccountNotes(_accountId, "!$%NULL%$!", list)
            Return list
        End Get
    End Property

    Public ReadOnly Property Notes(ByVal PageId As String) As AccountNoteCollection
        Get
            Dim list As New AccountNoteCollection
            AccountNoteEngine.GetInstance.GetAccountNotes(_accountId, PageId, list)
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Returns notes only when ChildAccountId is a direct customer of this account. For any other
    ''' id the result is an empty list, so accounts outside the customer list cannot be read through
    ''' this path.
    ''' </summary>
    Public ReadOnly Property Notes(ByVal ChildAccountId As Integer, ByVal PageId As String) As AccountNoteCollection
        Get
            Dim list As New AccountNoteCollection
            If (Me.Customers.Contains(ChildAccountId)) Then
                AccountNoteEngine.GetInstance.GetAccountNotes(ChildAccountId, PageId, list)
            End If
            Return list
        End Get
    End Property

    Public ReadOnly Property Message(ByVal MessageId As Integer) As AccountMessage
        Get
            ' The False flag matches the one used to load Messages, and SentMessage passes True to
            ' match SentMessages, so each lookup runs against its own collection.
            Return Me.Messages.Entry(MessageId, _accountId, False)
        End Get
    End Property

    Public ReadOnly Property Messages() As AccountMessageCollection
        Get
            If (_messages Is Nothing) Then
                _messages = New AccountMessageCollection
                AccountMessageEngine.GetInstance.GetMessages(_accountId, False, _messages)
            Else
                _messages.Clean()
            End If
            Return _messages
        End Get
    End Property

    Public ReadOnly Property SentMessage(ByVal MessageId As Integer) As AccountMessage
        Get
            Return Me.SentMessages.Entry(MessageId, _accountId, True)
        End Get
    End Property

    Public ReadOnly Property SentMessages() As AccountMessageCollection
        Get
            If (_sentMessages Is Nothing) Then
                _sentMessages = New AccountMessageCollection
                AccountMessageEngine.GetInstance.GetMessages(_accountId, True, _sentMessages)
            Else
                _sentMessages.Clean()
            End If
            Return _sentMessages
        End Get
    End Property

    Public ReadOnly Property MessagePlugin(ByVal PluginGuid As System.Guid) As MessagePlugin
        Get
            Return Me.MessagePlugins.Entry(PluginGuid, _accountId)
        End Get
    End Property

    Public ReadOnly Property MessagePlugins() As MessagePluginCollection
        Get
            If (_messagePlugins Is Nothing) Then
                _messagePlugins = New MessagePluginCollection
                MessagePluginEngine.GetInstance.GetMessagePlugins(_accountId, _messagePlugins)
            Else
                _messagePlugins.Clean()
            End If
            Return _messagePlugins
        End Get
    End Property

    ''' <summary>
    ''' When no stored property exists, a temporary AccountProperty with an empty value is built
    ''' only to return that empty string. Nothing is saved.
    ''' </summary>
    Public Property PersonalNameServerMask() As String
        Get
            Dim prop As AccountProperty = Me.GetProperty("PersonalNameServerMask")
            If prop Is Nothing Then
                prop = New AccountProperty("PersonalNameServerMask", _
                                           Base.Enumerators.DataTypeEnum.String, _
                                           String.Empty, _
                                           _accountId, _
                                           Date.Now, _
                                           Date.Now)

            End If
            Return prop.Value
        End Get
        Set(ByVal Value As String)
            ' Unlike the other setters, this comparison is case-sensitive under the invariant
            ' culture.
            If (String.Compare(Value, PersonalNameServerMask, False, System.Globalization.CultureInfo.InvariantCulture) <> 0) AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateAccount") Then
                Dim r As Result = Nothing
                ' Ensures a stored mask starts with a dot unless it is empty. For example, "ns" is
                ' saved as ".ns", while ".ns" and "" are saved unchanged.
                If Value.StartsWith(".") OrElse Value.Length = 0 Then
                    r = Me.SetProperty("PersonalNameServerMask", _
                                       Base.Enumerators.DataTypeEnum.String, _
                                       Value)
                Else
                    r = Me.SetProperty("PersonalNameServerMask", _
                                       Base.Enumerators.DataTypeEnum.String, _
                                       "." + Value)
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property NameServers() As NameServerCollection
        Get
            If (_nameServers Is Nothing) Then
                ' Filled from GetNameServers on first read rather than from an engine call made
                ' directly here.
                _nameServers = Me.GetNameServers
            Else
                _nameServers.Clean()
            End If
            Return _nameServers
        End Get
    End Property

    ''' <summary>
    ''' Used by CountyName and its setter for the "County" entry, so those members also load this
    ''' collection.
    ''' </summary>
    Public ReadOnly Property Properties() As AccountPropertyCollection
        Get
            If (_accountProperties Is Nothing) Then
                _accountProperties = New AccountPropertyCollection
                AccountPropertyEngine.GetInstance.GetAccountProperties(_accountId, _accountProperties)
            Else
                _accountProperties.Clean()
            End If
            Return _accountProperties
        End Get
    End Property

    Public ReadOnly Property ActionNotifications() As ActionNotificationTemplateCollection
        Get
            If (_actionNotificationTemplates Is Nothing) Then
                _actionNotificationTemplates = New ActionNotificationTemplateCollection
                ActionNotificationTemplateEngine.GetInstance.GetActionNotificationTemplates(_accountId, _actionNotificationTemplates)
            Else
                _actionNotificationTemplates.Clean()
            End If
            Return _actionNotificationTemplates
        End Get
    End Property

    Public ReadOnly Property Registrar(ByVal RegistrarId As Integer) As DomainRegistration.Registrar
        Get
            Return Me.Registrars.Entry(RegistrarId)
        End Get
    End Property

    Public ReadOnly Property Registrars() As DomainRegistration.RegistrarCollection
        Get
            If (_registrars Is Nothing) Then
                _registrars = New DomainRegistration.RegistrarCollection
                Global.SOLTAVIK.Helm.Core.DomainRegistration.RegistrarEngine.GetInstance().GetRegistrars(_accountId, _registrars)
            Else
                _registrars.Clean()
            End If
            Return _registrars
        End Get
    End Property

    Public ReadOnly Property DomainRegistration() As DomainRegistration.AccountDomainRegistration
        Get
            If (_domainRegistration Is Nothing) Then
                _domainRegistration = New DomainRegistration.AccountDomainRegistration(_accountId)
            End If
            Return _domainRegistration
        End Get
    End Property

    ''' <summary>
    ''' Returns a new collection on every read. It combines this account's cached reports with
    ''' whatever GetParentReports adds for this account, so changing the returned list leaves
    ''' _reports unchanged.
    ''' </summary>
    Public ReadOnly Property Reports() As Reports.ReportCollection
        Get
            Dim innerCollection As New Reports.ReportCollection
            If _reports Is Nothing Then
                _reports = New Reports.ReportCollection
                Global.SOLTAVIK.Helm.Core.Reports.ReportEngine.GetInstance().GetReports(_accountId, _reports)
            Else
                _reports.Clean()
            End If
            innerCollection.AddRange(_reports)
            Global.SOLTAVIK.Helm.Core.Reports.ReportEngine.GetParentReports(Me, innerCollection)
            Return innerCollection


        End Get
    End Property

    Public ReadOnly Property Report(ByVal ReportName As String) As Reports.Report
        Get
            ' Because it goes through Reports, the lookup also finds reports added by
            ' GetParentReports, not only this account's own.
            Return Me.Reports.Entry(ReportName)
        End Get
    End Property

    Public ReadOnly Property AccountSignup() As AutoSignup
        Get
            If (_autoSignup Is Nothing) Then
                ' Built once from the account id and reused afterwards.
                _autoSignup = New AutoSignup(_accountId)
            End If
            Return _autoSignup
        End Get
    End Property

    Public Property IsSignUp() As Boolean
        Get
            Return _isSignup
        End Get
        Set(ByVal Value As Boolean)
            ' Marks the object dirty only on an actual change, without the permission check used
            ' by the other setters.
            If (_isSignup <> Value) Then
                _isSignup = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property CustomTags() As Base.TagTextValueCollection
        Get
            ' Adds a "password" tag holding the decrypted password of PrimaryLogin. This happens
            ' only while p_customTags is still Nothing and the account has at least one login.
            ' AllLogins also counts auto-signup logins, so an account whose only logins are
            ' auto-signup still qualifies.
            If (p_customTags Is Nothing) AndAlso (Me.AllLogins.Count <> 0) Then
                MyBase.CustomTags.Add(New Base.TagTextValue("password", CoreEngine.SymmetricEncryptionLib.Decrypt(Me.PrimaryLogin.Password)))
            End If
            Return MyBase.CustomTags
        End Get
    End Property

#End Region

End Class
