' Lists the plans of the login's account. Create resolves the account, then adds one APIPlan
' record per plan, filled from the plan's name, first billing cost, availability, last-modified
' date and package count, plus the name of the account above it. ResultCode and ResultDescription
' are set to "0" and "OK" before any work, and the returned Result, not these properties, tells
' whether the lookup succeeded. ResultsXML serializes the collection with those two properties and
' falls back to a BasicResult error document if serialization fails. APIPlan is the read-only
' record type the list holds.
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Holder class for APIPlan objects.
''' </summary>
<System.Xml.Serialization.XmlType("ResultData")> _
Public Class APIPlans
    Inherits CollectionBase
    Implements IResultsBase

#Region "Private Variables"

    ''' <summary>
    ''' Backs ResultCode; Create only ever sets it to "0".
    ''' </summary>
    Private _ResultsCode As String
    Private _ResultsDescription As String
    ''' <summary>
    ''' Login passed to the most recent Create call on this instance.
    ''' </summary>
    Private _LoginRef As Login

#End Region

#Region "Methods"

    ''' <summary>
    ''' Retrieve a list of Plans for the specified account
    ''' </summary>
    Public Function Create(ByVal LoginRef As Login, ByVal Params As Hashtable) As Result
        Dim returnValue As New Result
        Dim acct As Account = Nothing

        ' -- Set the result code and description up front.
        ResultCode = "0"
        ResultDescription = "OK"
        Me._LoginRef = LoginRef

        ' A failed account lookup is returned unchanged and adds no records, unlike
        ' APIPackages.Create, which swaps in its own failure code.
        returnValue = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, acct)

        If returnValue.Status = ResponseStatus.Success Then
            ' The parent's name goes into each record's ResellerAccountNumber; an account without
            ' a parent gives an empty string.
            Dim parentAcct As Account = acct.Parent
            Dim parentName As String = ""

            If parentAcct IsNot Nothing Then
                parentName = parentAcct.Name
            End If

            For Each planObj As Plan In acct.Plans

                Dim SetupFee, RecurringFee As String
                Dim RecurrenceInterval, RecurrenceIntervalType, ActiveFlag As String

                ' -- Get the first recurrence arrangement
                SetupFee = ""
                RecurringFee = ""
                RecurrenceInterval = ""
                RecurrenceIntervalType = ""

                ' Any further cost entries are ignored, and a plan without costs keeps the empty
                ' fee and recurrence strings set above.
                If planObj.Billing.PlanCosts.Count > 0 Then
                    ' -- Get the first recurrence
                    Dim firstCost As SOLTAVIK.Helm.Core.Billing.PlanCost = planObj.Billing.PlanCosts.Item(0)

                    ' Fees are formatted with "0.00", e.g. 5 becomes "5.00" and 19.9 becomes
                    ' "19.90".
                    SetupFee = firstCost.SetupFee.ToString("0.00")
                    RecurringFee = firstCost.RecurringFee.ToString("0.00")
                    RecurrenceInterval = firstCost.Recurrence.ToString()
                    RecurrenceIntervalType = firstCost.RecurrenceType.ToString()

                End If

                ' Positional mapping: PlanId goes to PackageTypeId, parentName to
                ' ResellerAccountNumber, and the plan name to PackageTypeName. The four billing
                ' strings fill SetupFee through RecurrenceIntervalType, Availability goes to
                ' Active, the short date to LastModified and the package count to NumPackages.
                ' ResellerPackageType, the service flags and the resource ids are empty. The date
                ' uses the current culture's short pattern, so it reads differently under
                ' different cultures.
                Dim newAPIPlan As New APIPlan(planObj.PlanId.ToString, _
                                               "", _
                                               parentName, _
                                               planObj.Name, _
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
                                               SetupFee, _
                                               RecurringFee, _
                                               RecurrenceInterval, _
                                               RecurrenceIntervalType, _
                                               "", _
                                               "", _
                                               planObj.Availability, _
                                               planObj.LastModifiedDateLocal.ToShortDateString, _
                                               planObj.Packages.Count.ToString)

                ' Records are appended without clearing, so calling Create twice on one instance
                ' lists every plan twice.
                List.Add(newAPIPlan)
            Next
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
        ' Serializes this object, its records and the two result properties into returnXML.
        reply = HelmSerializer.PikeySerialize(Me, returnXML)

        ' When serialization fails, returnXML is replaced by a BasicResult document whose
        ' ResultData holds the serializer's status description.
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
Public Class APIPlan

#Region "Private Variables"

    ''' <summary>
    ''' Every field holds text; Create supplies empty strings for the fields it has no data for.
    ''' </summary>
    Private _PackageTypeId As String
    Private _ResellerPackageType As String
    Private _ResellerAccountNumber As String
    Private _PackageTypeName As String
    Private _DNSEnabled As String
    Private _WebEnabled As String
    Private _FTPEnabled As String
    Private _MailEnabled As String
    Private _StatsEnabled As String
    Private _DNSResourceID As String
    Private _WebResourceId As String
    Private _FTPResourceId As String
    Private _MailResourceId As String
    Private _StatsResourceId As String
    ''' <summary>
    ''' The four billing fields come from the plan's first cost, or stay empty when it has none.
    ''' </summary>
    Private _SetupFee As String
    Private _RecurringFee As String
    Private _RecurrenceInterval As String
    Private _RecurrenceIntervalType As String
    Private _DBEnabled As String
    Private _DBResourceId As String
    ''' <summary>
    ''' Receives the plan's Availability value from Create.
    ''' </summary>
    Private _Active As String
    ''' <summary>
    ''' Short date text in the current culture's format.
    ''' </summary>
    Private _LastModified As String
    ''' <summary>
    ''' Number of packages on the plan, as text.
    ''' </summary>
    Private _NumPackages As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves every field Nothing; a constructor without arguments is what XmlSerializer needs to
    ''' create the type.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies each argument into the field of the same name, with no parsing or checking. Callers
    ''' depend on this positional order, so inserting a parameter shifts every later value.
    ''' </summary>
    Public Sub New(ByVal PackageTypeId As String, _
                   ByVal ResellerPackageType As String, _
                   ByVal ResellerAccountNumber As String, _
                   ByVal PackageTypeName As String, _
                   ByVal DNSEnabled As String, _
                   ByVal WebEnabled As String, _
                   ByVal FTPEnabled As String, _
                   ByVal MailEnabled As String, _
                   ByVal StatsEnabled As String, _
                   ByVal DNSResourceID As String, _
                   ByVal WebResourceId As String, _
                   ByVal FTPResourceId As String, _
                   ByVal MailResourceId As String, _
                   ByVal StatsResourceId As String, _
                   ByVal SetupFee As String, _
                   ByVal RecurringFee As String, _
                   ByVal RecurrenceInterval As String, _
                   ByVal RecurrenceIntervalType As String, _
                   ByVal DBEnabled As String, _
                   ByVal DBResourceId As String, _
                   ByVal Active As String, _
                   ByVal LastModified As String, _
                   ByVal NumPackages As String)

        _PackageTypeId = PackageTypeId
        _ResellerPackageType = ResellerPackageType
        _ResellerAccountNumber = ResellerAccountNumber
        _PackageTypeName = PackageTypeName
        _DNSEnabled = DNSEnabled
        _WebEnabled = WebEnabled
        _FTPEnabled = FTPEnabled
        _MailEnabled = MailEnabled
        _StatsEnabled = StatsEnabled
        _DNSResourceID = DNSResourceID
        _WebResourceId = WebResourceId
        _FTPResourceId = FTPResourceId
        _MailResourceId = MailResourceId
        _StatsResourceId = StatsResourceId
        _SetupFee = SetupFee
        _RecurringFee = RecurringFee
        _RecurrenceInterval = RecurrenceInterval
        _RecurrenceIntervalType = RecurrenceIntervalType
        _DBEnabled = DBEnabled
        _DBResourceId = DBResourceId
        _Active = Active
        _LastModified = LastModified
        _NumPackages = NumPackages
    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' The properties are get-only, so a record is fixed once it is constructed.
    ''' </summary>
    Public ReadOnly Property PackageTypeId() As String
        Get
            Return _PackageTypeId
        End Get
    End Property

    Public ReadOnly Property ResellerPackageType() As String
        Get
            Return _ResellerPackageType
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

    Public ReadOnly Property SetupFee() As String
        Get
            Return _SetupFee
        End Get
    End Property

    Public ReadOnly Property RecurringFee() As String
        Get
            Return _RecurringFee
        End Get
    End Property

    Public ReadOnly Property RecurrenceInterval() As String
        Get
            Return _RecurrenceInterval
        End Get
    End Property

    Public ReadOnly Property RecurrenceIntervalType() As String
        Get
            Return _RecurrenceIntervalType
        End Get
    End Property

    Public ReadOnly Property DBEnabled() As String
        Get
            Return _DBEnabled
        End Get
    End Property

    Public ReadOnly Property DBResourceId() As String
        Get
            Return _DBResourceId
        End Get
    End Property

    Public ReadOnly Property Active() As String
        Get
            Return _Active
        End Get
    End Property

    Public ReadOnly Property LastModified() As String
        Get
            Return _LastModified
        End Get
    End Property

    Public ReadOnly Property NumPackages() As String
        Get
            Return _NumPackages
        End Get
    End Property

#End Region

End Class
