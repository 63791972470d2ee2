' Serves package requests for a login. Delete removes one package from the login's own account.
' Create fills this collection with one APIPackage record per package, either of the login's
' account or of one named customer of it. AddNew creates a named package from a plan offered by
' the account above the target account. Each method resets ResultCode and ResultDescription to "0"
' and "OK" and stores the login, while the returned Result carries the actual outcome. ResultsXML
' turns the collection and its two result properties into XML, and APIPackage is the read-only
' record type that Create adds.
Imports System.Globalization
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Holder class for APIPackage objects.
''' </summary>
<System.Xml.Serialization.XmlType("ResultData")> _
Public Class APIPackages
    Inherits CollectionBase
    Implements IResultsBase

#Region "Private variables"

    ''' <summary>
    ''' Backs ResultCode; the methods in this class only ever set it to "0".
    ''' </summary>
    Private _ResultsCode As String
    Private _ResultsDescription As String
    ''' <summary>
    ''' Login passed to the most recent Delete, Create or AddNew call on this instance.
    ''' </summary>
    Private _LoginRef As Login

#End Region

#Region "Methods"

    ''' <summary>
    ''' Delete the specified package (From the specified account)
    ''' </summary>
    Public Function [Delete](ByVal LoginRef As Login, ByVal Params As Hashtable) As Result

        Dim returnValue As New Result
        Dim packageId As Integer
        Dim paramValue As String
        Dim customerAccountName As String = ""
        Dim customerAccount As Account = Nothing
        Dim apiUserObj As New Helm.Core.APIUser

        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef

        ' The login's own account is resolved first; a failed lookup is returned as it is and no
        ' parameter is read.
        returnValue = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, customerAccount)

        If returnValue.Status = ResponseStatus.Success Then

            Dim i As String
            ' Presets a failure with code 4. A missing, non-numeric or non-positive PackageId, or
            ' an id not among the account's packages, therefore returns this failure instead of
            ' the lookup's success.
            returnValue.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8ED" & _
                 "CCF70", "API")

            For Each ele As String In Params.Keys
                paramValue = CStr(Params(ele))
                i = ele.ToUpper(System.Globalization.CultureInfo.InvariantCulture)

                ' Extract parameters
                Select Case i
                    Case "PACKAGEID"
                        ' TryParse leaves 0 for a value such as "x12", which the check below
                        ' treats as no id.
                        Integer.TryParse(paramValue, packageId)
                End Select
            Next

            If packageId > 0 Then

                Dim packageObj As Helm.Core.Package

                ' Only the login's own account is searched, so a package belonging to one of its
                ' customers cannot be reached through this call.
                packageObj = customerAccount.Packages.Entry(packageId)
                If packageObj IsNot Nothing Then
                    ' The Result of the package's own Delete becomes the method's result, success
                    ' or failure.
                    returnValue = packageObj.Delete
                End If

            End If

        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Retrieve a list of packages for the specified account
    ''' </summary>
    Public Function Create(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result
        Dim returnValue As New Result
        Dim customerAccount As Account = Nothing
        Dim FriendlyName As String = ""
        Dim acctName As String = ""
        Dim acctNo As String = ""
        Dim matchFound As Boolean

        ' -- Set the result code and description up front.
        ResultCode = "0"
        ResultDescription = "OK"
        Me._LoginRef = LoginRef

        ' Extract parameters
        For Each ele As String In Params.Keys
            Dim paramValue As String = CStr(Params(ele))
            Select Case ele.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "CUSTOMERACCOUNTNUMBER"
                    ' The account number is upper-cased here and then compared case-insensitively,
                    ' so "c100" and "C100" select the same customer.
                    acctNo = paramValue.ToUpper
            End Select
        Next

        returnValue = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, customerAccount)

        If returnValue.Status = ResponseStatus.Success Then

            ' With an account number, only the direct Customers of the login's account are
            ' searched, and the first matching name wins. When no name matches, nothing is listed
            ' and the lookup's success is still returned.
            If acctNo.Length > 0 Then
                For Each customer As Account In customerAccount.Customers
                    If String.Compare(customer.Name, acctNo, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        customerAccount = customer
                        matchFound = True
                        Exit For
                    End If
                Next
            Else
                matchFound = True
            End If

            ' -- If no account no is provided, then assume reseller account
            If matchFound Then
                Dim resellerAccount As Account = customerAccount.Parent
                Dim resellerName As String = ""

                If resellerAccount IsNot Nothing Then
                    resellerName = resellerAccount.Name
                End If

                ' Packages come from the selected account, which after a match is the customer
                ' rather than the login's account.
                For Each packageObj As Package In customerAccount.Packages

                    ' The plan is read for its owning account, whose name fills each record's
                    ' ResellerAccountNumber.
                    Dim packagePlan As Plan = packageObj.ParentPlan

                    ' PackageId, PackageTypeId (the plan id), AccountNumber (the selected
                    ' account's name), FriendlyName (the package name), ResellerAccountNumber and
                    ' NumDomains carry data. NumDomains is the domain count as text, e.g. two
                    ' domains give "2". Every other field, including PackageStatus and all service
                    ' flags and resource ids, is an empty string.
                    Dim newAPIPackage As New APIPackage(packageObj.AccountId.ToString, _
                                                   packageObj.PackageId.ToString, _
                                                   packageObj.PlanId.ToString, _
                                                   customerAccount.Name, _
                                                   "", _
                                                   packageObj.Name, _
                                                   packagePlan.ParentAccount.Name, _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   "", _
                                                   packageObj.Domains.Count.ToString)

                    ' Appended to the inherited list without clearing, so repeated calls on one
                    ' instance accumulate records.
                    List.Add(newAPIPackage)
                Next

            End If

        Else
            ' A failed account lookup is replaced by this fixed failure with code 1, so the
            ' lookup's own status description is not passed on.
            returnValue.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8ED" & _
                 "CCF70", "API")
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Add a new package.  Delegate call to Plan.AddPackage()
    ''' </summary>
    Public Function AddNew(ByVal LoginRef As Login, ByVal Params As Hashtable, ByRef NewPackageObj As Helm.Core.Package) As Result

        Dim returnValue As New Result
        Dim pkgName As String = ""
        Dim planName As String = ""
        Dim acctNo As String = ""
        Dim planObj As Plan
        ' Starts from the login's parent account; a matching USERACCOUNTNUMBER below may switch it
        ' to one of that account's customers.
        Dim parentAcct As Account = LoginRef.ParentAccount
        Dim parentPlan As Account = Nothing

        ' -- Set the result code and description up front.
        ResultCode = "0"
        ResultDescription = "OK"
        Me._LoginRef = LoginRef
        ' Preset failure with code 666, returned when there is no parent account, no PACKAGENAME,
        ' no account above the target, or no plan whose name matches.
        returnValue.SetResponse(ResponseStatus.Failure, 666, "", "")

        If parentAcct IsNot Nothing Then

            ' Extract parameters
            For Each ele As String In Params.Keys
                Dim paramValue As String = CStr(Params(ele))
                Select Case ele.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "PACKAGENAME"
                        ' The names are upper-cased with the current culture, so the package name
                        ' handed to CreatePackage is e.g. "WEB01" for "web01".
                        pkgName = paramValue.ToUpper
                    Case "PLANNAME"
                        planName = paramValue.ToUpper
                    Case "USERACCOUNTNUMBER"
                        acctNo = paramValue.ToUpper
                End Select
            Next

            ' If no customer name matches, parentAcct stays the login's parent account and the
            ' package is created there.
            If acctNo.Length > 0 Then
                For Each customer As Account In parentAcct.Customers
                    If String.Compare(customer.Name, acctNo, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        parentAcct = customer
                        Exit For
                    End If
                Next
            End If

            ' Only PACKAGENAME is checked for presence here; PLANNAME must then match an offered
            ' plan's name below.
            If pkgName.Length > 0 Then
                ' Plans are offered by the account above the target, so parentPlan holds that
                ' account, not a plan.
                parentPlan = parentAcct.Parent

                If parentPlan IsNot Nothing Then

                    For Each availablePlan As Plan In parentPlan.AvailablePlans

                        ' Plan names are compared case-insensitively, and only the first match is
                        ' used to create the package.
                        If String.Compare(availablePlan.Name, planName, True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                            ' NewPackageObj is handed on ByRef only on this path; otherwise the
                            ' method leaves it as the caller passed it.
                            returnValue = availablePlan.CreatePackage(parentAcct, pkgName, NewPackageObj)
                            Exit For
                        End If

                    Next

                End If

            End If

        End If

        Return returnValue
    End Function

#End Region

#Region "Properties"

    <System.Xml.Serialization.XmlElement("ResultCode")> _
    Public Property ResultCode() As String Implements IResultsBase.ResultCode
        Get
            Return _ResultsCode
        End Get
        Set(ByVal value As String)
            _ResultsCode = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement("ResultDescription")> _
    Public Property ResultDescription() As String Implements IResultsBase.ResultDescription
        Get
            Return _ResultsDescription
        End Get
        Set(ByVal value As String)
            _ResultsDescription = value
        End Set
    End Property

    Public Function ResultsXML() As String Implements IResultsBase.ResultsXML
        Dim returnXML As String = ""

        Dim reply As New Result
        ' Serializes this object, with its result properties and records, into returnXML.
        reply = HelmSerializer.PikeySerialize(Me, returnXML)

        ' On a serializer failure the caller gets a BasicResult's XML, with the serializer's
        ' status description in ResultData.
        If reply.Status = ResponseStatus.Failure Then
            Dim failXml As New BasicResult
            failXml.ResultCode = "-2147220270"
            failXml.ResultData = reply.StatusDescription
            failXml.ResultDescription = "Failed"
            returnXML = failXml.ResultsXML
        End If

        Return returnXML
    End Function

#End Region

End Class

''' <summary>
''' Holder class for the return values.  Only get Properties
''' </summary>
<System.Xml.Serialization.XmlType("Record")> _
Public Class APIPackage

#Region "Private Variables"

    ''' <summary>
    ''' Every field holds text ready for output; Create passes empty strings for the fields it has
    ''' no data for.
    ''' </summary>
    Private _PackageId As String
    Private _PackageTypeId As String
    Private _AccountNumber As String
    Private _PackageStatus As String
    Private _FriendlyName As String
    Private _ResellerAccountNumber As String
    Private _PackageTypeName As String
    Private _ResellerPackageType As String
    Private _DNSEnabled As String
    Private _WebEnabled As String
    Private _FTPEnabled As String
    Private _MailEnabled As String
    Private _StatsEnabled As String
    Private _DBEnabled As String
    Private _DNSResourceID As String
    Private _WebResourceId As String
    Private _FTPResourceId As String
    Private _MailResourceId As String
    Private _StatsResourceId As String
    Private _DBResourceId As String
    ''' <summary>
    ''' Domain count as text, filled from the package's Domains.Count.
    ''' </summary>
    Private _NumDomains As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves every field Nothing; a constructor without arguments is what XmlSerializer needs to
    ''' create the type.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each argument after AccountId is copied into the field of the same name, with no parsing or
    ''' checking. Callers rely on this long positional list, so inserting a parameter shifts every
    ''' later value.
    ''' </summary>
    Public Sub New(ByVal AccountId As String, _
                   ByVal PackageId As String, _
                   ByVal PackageTypeId As String, _
                   ByVal AccountNumber As String, _
                   ByVal PackageStatus As String, _
                   ByVal FriendlyName As String, _
                   ByVal ResellerAccountNumber As String, _
                   ByVal PackageTypeName As String, _
                   ByVal ResellerPackageType As String, _
                   ByVal DNSEnabled As String, _
                   ByVal WebEnabled As String, _
                   ByVal FTPEnabled As String, _
                   ByVal MailEnabled As String, _
                   ByVal StatsEnabled As String, _
                   ByVal DBEnabled As String, _
                   ByVal DNSResourceID As String, _
                   ByVal WebResourceId As String, _
                   ByVal FTPResourceId As String, _
                   ByVal MailResourceId As String, _
                   ByVal StatsResourceId As String, _
                   ByVal DBResourceId As String, _
                   ByVal NumDomains As String)

        _PackageId = PackageId
        _PackageTypeId = PackageTypeId
        _AccountNumber = AccountNumber
        _PackageStatus = PackageStatus
        _FriendlyName = FriendlyName
        _ResellerAccountNumber = ResellerAccountNumber
        _PackageTypeName = PackageTypeName
        _ResellerPackageType = ResellerPackageType
        _DNSEnabled = DNSEnabled
        _WebEnabled = WebEnabled
        _FTPEnabled = FTPEnabled
        _MailEnabled = MailEnabled
        _StatsEnabled = StatsEnabled
        _DBEnabled = DBEnabled
        _DNSResourceID = DNSResourceID
        _WebResourceId = WebResourceId
        _FTPResourceId = FTPResourceId
        _MailResourceId = MailResourceId
        _StatsResourceId = StatsResourceId
        _DBResourceId = DBResourceId
        _NumDomains = NumDomains
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' The properties are get-only, so a record cannot change after construction.
    ''' </summary>
    Public ReadOnly Property PackageId() As String
        Get
            Return _PackageId
        End Get
    End Property

    Public ReadOnly Property PackageTypeId() As String
        Get
            Return _PackageTypeId
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
    End Property

    Public ReadOnly Property PackageStatus() As String
        Get
            Return _PackageStatus
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            Return _FriendlyName
        End Get
    End Property

    Public ReadOnly Property ResellerAccountNumber() As String
        Get
            Return _ResellerAccountNumber
        End Get
    End Property

    Public ReadOnly Property PackageTypeName() As String
        Get
            Return _PackageTypeName
        End Get
    End Property

    Public ReadOnly Property ResellerPackageType() As String
        Get
            Return _ResellerPackageType
        End Get
    End Property

    Public ReadOnly Property DNSEnabled() As String
        Get
            Return _DNSEnabled
        End Get
    End Property

    Public ReadOnly Property WebEnabled() As String
        Get
            Return _WebEnabled
        End Get
    End Property

    Public ReadOnly Property FTPEnabled() As String
        Get
            Return _FTPEnabled
        End Get
    End Property

    Public ReadOnly Property MailEnabled() As String
        Get
            Return _MailEnabled
        End Get
    End Property

    Public ReadOnly Property StatsEnabled() As String
        Get
            Return _StatsEnabled
        End Get
    End Property

    Public ReadOnly Property DBEnabled() As String
        Get
            Return _DBEnabled
        End Get
    End Property

    Public ReadOnly Property DNSResourceID() As String
        Get
            Return _DNSResourceID
        End Get
    End Property

    Public ReadOnly Property WebResourceId() As String
        Get
            Return _WebResourceId
        End Get
    End Property

    Public ReadOnly Property FTPResourceId() As String
        Get
            Return _FTPResourceId
        End Get
    End Property

    Public ReadOnly Property MailResourceId() As String
        Get
            Return _MailResourceId
        End Get
    End Property

    Public ReadOnly Property StatsResourceId() As String
        Get
            Return _StatsResourceId
        End Get
    End Property

    Public ReadOnly Property DBResourceId() As String
        Get
            Return _DBResourceId
        End Get
    End Property

    Public ReadOnly Property NumDomains() As String
        Get
            Return _NumDomains
        End Get
    End Property

#End Region

End Class
