' Carries one user account as strings, in the shape that APIUsers fills from Account objects and
' reads back when it creates a customer. Every field has a read/write property, so a record can be
' built all at once through the long constructor or piece by piece through setters, as
' APIUsers.AddNew does from request keys. The nested EnumAccountType supplies the numeric codes
' that APIUsers.Create writes into AccountType as text. Nothing is validated or converted here;
' each value is kept exactly as assigned.
Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Xml.Schema

<System.Xml.Serialization.XmlType("Record")> _
Public Class APIUser
    ''' <summary>
    ''' Backed by Byte and numbered from 1, with unassigned members following the previous value:
    ''' Admin = 1, Reseller = 2, Customer = 3. APIUsers.Create stores CInt(value).ToString, so a
    ''' customer account is written as "3".
    ''' </summary>
    Public Enum EnumAccountType As Byte
        Admin = 1
        Reseller
        Customer
    End Enum

    Private _AccountNumber As String
    ''' <summary>
    ''' Holds the account type as text rather than as EnumAccountType, and nothing here checks it
    ''' against the enum's range.
    ''' </summary>
    Private _AccountType As String
    Private _AccountStatus As String
    Private _ResellerAccountNumber As String
    Private _Title As String
    Private _FirstName As String
    Private _LastName As String
    Private _CompanyName As String
    ''' <summary>
    ''' Create always leaves this empty in the records it returns, while AddNew fills it from the
    ''' NEWACCOUNTPASSWORD key and passes it on to CreateCustomer.
    ''' </summary>
    Private _AccountPassword As String
    Private _PrimaryEmail As String
    ''' <summary>
    ''' The lower-case field name is exposed through the DefaultCulture property.
    ''' </summary>
    Private _defaultCulture As String
    Private _SecondaryEmail As String
    Private _Address1 As String
    Private _Address2 As String
    Private _Address3 As String
    Private _Town As String
    ''' <summary>
    ''' Create fills this from Account.CountyCode, and AddNew passes it to CreateCustomer in the
    ''' county position.
    ''' </summary>
    Private _County As String
    Private _CountryCode As String
    Private _PostCode As String
    Private _HomePhone As String
    Private _WorkPhone As String
    Private _MobilePhone As String
    Private _FaxNumber As String
    Private _SignUpId As String
    Private _SignUpDate As String
    ''' <summary>
    ''' Create stores a long date string here and a short date string in SignUpDate, both formatted
    ''' in the current culture.
    ''' </summary>
    Private _LastModified As String
    ''' <summary>
    ''' Holds the role id as text; AddNew requires it to parse as an Int32 and to match one of the
    ''' caller's created roles.
    ''' </summary>
    Private _RoleID As String

    ''' <summary>
    ''' Leaves every field Nothing so that setters, or XmlSerializer, which needs a public
    ''' parameterless constructor, can fill the record later.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' APIUsers.Create calls this positionally, so the parameter order is part of the contract:
    ''' inserting or reordering a parameter would silently shift values between string fields,
    ''' because all of them share the String type and the compiler cannot catch the swap.
    ''' </summary>
    Public Sub New( _
        ByVal AccountNumber As String, ByVal AccountType As String, ByVal AccountStatus As String, ByVal ResellerAccountNumber As String, _
        ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal CompanyName As String, _
        ByVal AccountPassword As String, ByVal PrimaryEmail As String, ByVal DefaultCulture As String, ByVal SecondaryEmail As String, _
        ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Town As String, ByVal County As String, ByVal CountryCode As String, _
        ByVal PostCode As String, ByVal HomePhone As String, ByVal WorkPhone As String, ByVal MobilePhone As String, ByVal FaxNumber As String, _
        ByVal SignUpId As String, ByVal SignUpDate As String, ByVal LastModified As String, ByVal RoleID As String)

        _AccountNumber = AccountNumber
        _AccountType = AccountType
        _AccountStatus = AccountStatus
        _ResellerAccountNumber = ResellerAccountNumber

        _Title = Title
        _FirstName = FirstName
        _LastName = LastName
        _CompanyName = CompanyName
        _AccountPassword = AccountPassword
        _PrimaryEmail = PrimaryEmail
        _defaultCulture = DefaultCulture
        _SecondaryEmail = SecondaryEmail

        _Address1 = Address1
        _Address2 = Address2
        _Address3 = Address3
        _Town = Town
        _County = County
        _CountryCode = CountryCode
        _PostCode = PostCode
        _HomePhone = HomePhone
        _WorkPhone = WorkPhone
        _MobilePhone = MobilePhone
        _FaxNumber = FaxNumber
        _SignUpId = SignUpId
        _SignUpDate = SignUpDate
        _LastModified = LastModified
        _RoleID = RoleID

    End Sub

    Public Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
        Set(ByVal Value As String)
            _AccountNumber = Value
        End Set
    End Property

    Public Property AccountType() As String
        Get
            Return _AccountType
        End Get
        Set(ByVal Value As String)
            _AccountType = Value
        End Set
    End Property

    Public Property AccountStatus() As String
        Get
            Return _AccountStatus
        End Get
        Set(ByVal Value As String)
            _AccountStatus = Value
        End Set
    End Property

    Public Property ResellerAccountNumber() As String
        Get
            Return _ResellerAccountNumber
        End Get
        Set(ByVal Value As String)
            _ResellerAccountNumber = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Firstname while the field and constructor parameter use FirstName;
    ''' callers, and any serialized element names, follow the property spelling.
    ''' </summary>
    Public Property Firstname() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal Value As String)
            _FirstName = Value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal Value As String)
            _LastName = Value
        End Set
    End Property

    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(ByVal Value As String)
            _CompanyName = Value
        End Set
    End Property

    Public Property AccountPassword() As String
        Get
            Return _AccountPassword
        End Get
        Set(ByVal Value As String)
            _AccountPassword = Value
        End Set
    End Property

    Public Property PrimaryEmail() As String
        Get
            Return _PrimaryEmail
        End Get
        Set(ByVal Value As String)
            _PrimaryEmail = Value
        End Set
    End Property

    Public Property DefaultCulture() As String
        Get
            Return _defaultCulture
        End Get
        Set(ByVal Value As String)
            _defaultCulture = Value
        End Set
    End Property

    Public Property SecondaryEmail() As String
        Get
            Return _SecondaryEmail
        End Get
        Set(ByVal Value As String)
            _SecondaryEmail = Value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return _Address1
        End Get
        Set(ByVal Value As String)
            _Address1 = Value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return _Address2
        End Get
        Set(ByVal Value As String)
            _Address2 = Value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return _Address3
        End Get
        Set(ByVal Value As String)
            _Address3 = Value
        End Set
    End Property

    Public Property Town() As String
        Get
            Return _Town
        End Get
        Set(ByVal Value As String)
            _Town = Value
        End Set
    End Property

    Public Property County() As String
        Get
            Return _County
        End Get
        Set(ByVal Value As String)
            _County = Value
        End Set
    End Property

    Public Property CountryCode() As String
        Get
            Return _CountryCode
        End Get
        Set(ByVal Value As String)
            _CountryCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Postcode, matching the POSTCODE key that AddNew reads.
    ''' </summary>
    Public Property Postcode() As String
        Get
            Return _PostCode
        End Get
        Set(ByVal Value As String)
            _PostCode = Value
        End Set
    End Property

    Public Property HomePhone() As String
        Get
            Return _HomePhone
        End Get
        Set(ByVal Value As String)
            _HomePhone = Value
        End Set
    End Property

    Public Property WorkPhone() As String
        Get
            Return _WorkPhone
        End Get
        Set(ByVal Value As String)
            _WorkPhone = Value
        End Set
    End Property

    Public Property MobilePhone() As String
        Get
            Return _MobilePhone
        End Get
        Set(ByVal Value As String)
            _MobilePhone = Value
        End Set
    End Property

    Public Property FaxNumber() As String
        Get
            Return _FaxNumber
        End Get
        Set(ByVal Value As String)
            _FaxNumber = Value
        End Set
    End Property

    Public Property SignUpId() As String
        Get
            Return _SignUpId
        End Get
        Set(ByVal Value As String)
            _SignUpId = Value
        End Set
    End Property

    Public Property SignUpDate() As String
        Get
            Return _SignUpDate
        End Get
        Set(ByVal Value As String)
            _SignUpDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes _LastModified under the name ModifiedDate, so callers and serialized output
    ''' see ModifiedDate rather than LastModified.
    ''' </summary>
    Public Property ModifiedDate() As String
        Get
            Return _LastModified
        End Get
        Set(ByVal Value As String)
            _LastModified = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps _RoleID; AddNew sets it from the ROLEID key before looking the role up.
    ''' </summary>
    Public Property RoleId() As String
        Get
            Return _RoleID
        End Get
        Set(ByVal Value As String)
            _RoleID = Value
        End Set
    End Property


End Class
