' Turns result objects into XML strings for API responses, and defines APIDomains, a collection of
' APIDomain records built from an account's domains. HelmSerializer has two paths: Serialize hands
' the object to the framework XmlSerializer, while PikeySerialize walks public properties by
' reflection, with SerializeCollection and SerializeObject calling each other so collections can
' nest inside records. Each APIDomains operation reads case-insensitive keys from a Hashtable of
' string values, sets ResultCode and ResultDescription to "0" and "OK" on entry, and then acts on
' accounts, domains or subdomains. ResultsXML sends the collection through PikeySerialize, so
' Create has to run first for any records to appear.
Option Strict On
Option Explicit On

Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Response
Imports System.Xml.Serialization
Imports System.Xml
Imports System.IO

''' <summary>
''' Holds no state: every member is Shared, and the XmlTextWriter is passed from call to call
''' instead of being kept in a field.
''' </summary>
Public Class HelmSerializer

    ''' <summary>
    ''' Serializes Obj with XmlSerializer for its runtime type and returns the text through the
    ''' ByRef XML argument. XML is cleared first, so it stays empty if anything throws before the
    ''' final assignment.
    ''' </summary>
    Public Shared Function Serialize(ByVal Obj As Object, ByRef XML As String) As SOLTAVIK.Helm.Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Try
            XML = ""
            Dim objDoc As New System.Xml.XmlDocument
            ' A Nothing Obj throws here inside the Try, so control goes to the Catch and XML stays
            ' empty.
            Dim objXMLSerializer As XmlSerializer = New XmlSerializer(Obj.GetType)
            Dim objMemoryStream As New MemoryStream
            Dim objTextWriter As New System.Xml.XmlTextWriter(objMemoryStream, System.Text.Encoding.UTF8)
            
            Dim objXMLNameSpaces As New XmlSerializerNamespaces
            'this says to omit the namespace on the root element
            objXMLNameSpaces.Add("", "")

            objXMLSerializer.Serialize(objTextWriter, Obj, objXMLNameSpaces)

            Dim byteArray() As Byte
            byteArray = objMemoryStream.ToArray

            ' Decoding the UTF-8 bytes as ASCII turns every byte above 127 into '?'. The
            ' three-byte UTF-8 byte order mark at the start becomes "???", which the next line
            ' removes. Every "???" run is removed, not only the leading one.
            XML = System.Text.Encoding.ASCII.GetString(byteArray)
            XML = XML.Replace("???", "")
        Catch ex As Exception
            ' The exception is dropped, and the caller sees only the fixed values set here.
            theResult.SetResponse(ResponseStatus.Success, 666, "Generic", "Generic")
        End Try
        Return theResult
    End Function


    ''' <summary>
    ''' Writes Obj as indented, hand-built XML under a Results root and returns it through the ByRef
    ''' XML argument. CollectionBase subclasses go through SerializeCollection and all other objects
    ''' through SerializeObject.
    ''' </summary>
    Public Shared Function PikeySerialize(ByVal Obj As Object, ByRef XML As String) As SOLTAVIK.Helm.Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Dim byteArray() As Byte
        Try
            'Just creating it this way since XMLSerializer sucks ass! 

            XML = ""
            Dim objDoc As New System.Xml.XmlDocument


            Dim objMemoryStream As New MemoryStream
            Dim objTextWriter As New System.Xml.XmlTextWriter(objMemoryStream, System.Text.Encoding.UTF8)
            Dim objXMLNameSpaces As New XmlSerializerNamespaces
            'this says to omit the namespace on the root element
            objXMLNameSpaces.Add("", "")
            objTextWriter.Formatting = Formatting.Indented
            objTextWriter.WriteStartElement("Results")
            ' For an APIDomains instance this branch produces Results > ResultCode,
            ' ResultDescription, ResultData(recordcount) > Record.
            If Obj.GetType.IsSubclassOf(GetType(CollectionBase)) Then
                SerializeCollection(CType(Obj, CollectionBase), objTextWriter)
            Else
                SerializeObject(Obj, objTextWriter)
            End If
            objTextWriter.WriteEndElement()
            ' Close flushes the writer's buffer into the MemoryStream. ToArray has to come after
            ' it, or the end of the document would be missing from the bytes.
            objTextWriter.Close()
            byteArray = objMemoryStream.ToArray

            ' Uses the same ASCII decode and "???" removal as Serialize, which strips the byte
            ' order mark the UTF-8 writer emits.
            XML = System.Text.Encoding.ASCII.GetString(byteArray)
            XML = XML.Replace("???", "")
        Catch ex As Exception
            Dim msg As String = ex.Message
            If ex.InnerException IsNot Nothing Then
                msg &= ", " & ex.InnerException.Message
            End If
            theResult.SetResponse(ResponseStatus.Success, 666, "Generic", "Generic")
        End Try
        Return theResult
    End Function

    ''' <summary>
    ''' Writes a collection in two parts. First, each String property carrying XmlElementAttribute
    ''' becomes a sibling element. Then a wrapper element holds one child per item, each written by
    ''' SerializeObject.
    ''' </summary>
    Private Shared Sub SerializeCollection(ByVal CollectionObj As CollectionBase, ByVal xw As XmlTextWriter)

        For Each currProp As System.Reflection.PropertyInfo In CollectionObj.GetType.GetProperties()
            Dim xaProp() As Object = currProp.GetCustomAttributes(GetType(XmlElementAttribute), False)
            If xaProp.Length > 0 Then
                ' Matching is on the type name "String", so properties of other types are skipped
                ' even when they carry the attribute. For APIDomains this writes ResultCode and
                ' ResultDescription as <ResultCode>0</ResultCode> and
                ' <ResultDescription>OK</ResultDescription>.
                If currProp.PropertyType.Name = "String" Then
                    Dim key As String = CType(xaProp(0), XmlElementAttribute).ElementName
                    Dim val As String = CType(currProp.GetValue(CollectionObj, Nothing), String)
                    xw.WriteElementString(key, val)
                End If
            End If
        Next
        ' The wrapper name comes from XmlTypeAttribute.TypeName when present and otherwise from
        ' the class name, so APIDomains is written as "ResultData".
        Dim TypeName As String = CollectionObj.GetType.Name
        Dim xA() As Object = CollectionObj.GetType.GetCustomAttributes(GetType(XmlTypeAttribute), False)
        If xA.Length > 0 Then
            TypeName = CType(xA(0), XmlTypeAttribute).TypeName
        End If
        xw.WriteStartElement(TypeName)
        ' Count is taken before the items are written. A collection of three domains gives
        ' recordcount="3" followed by three child elements.
        xw.WriteAttributeString("recordcount", CollectionObj.Count.ToString())
        For Each obj1 As Object In CollectionObj
            SerializeObject(obj1, xw)
        Next

        xw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one object as an element named by its XmlTypeAttribute or class name. Each public
    ''' property becomes a field element, or a nested collection when the property's type derives
    ''' from CollectionBase.
    ''' </summary>
    Private Shared Sub SerializeObject(ByVal DataObj As Object, ByVal xw As XmlTextWriter)
        Dim TypeName As String = DataObj.GetType.Name
        Dim xA() As Object = DataObj.GetType.GetCustomAttributes(GetType(XmlTypeAttribute), False)
        If xA.Length > 0 Then
            TypeName = CType(xA(0), XmlTypeAttribute).TypeName
        End If
        xw.WriteStartElement(TypeName)
        For Each pi As System.Reflection.PropertyInfo In DataObj.GetType.GetProperties
            ' A collection-typed property recurses back into SerializeCollection, so nested
            ' collections appear inside the parent record element and not as a field.
            If pi.PropertyType.IsSubclassOf(GetType(CollectionBase)) Then
                Dim oColl As Object = pi.GetValue(DataObj, Nothing)
                SerializeCollection(CType(oColl, CollectionBase), xw)
            Else
                Dim PropertyName As String = pi.Name
                ' CStr converts the property value to text under VB conversion rules, so integers,
                ' dates and enums are all written as plain strings.
                Dim PropertyValue As String = CStr(pi.GetValue(DataObj, Nothing))
                ' Each property becomes <field
                ' name="DomainName"><Value>EXAMPLE.COM</Value></field>. Element order follows the
                ' order in which reflection returns the properties.
                xw.WriteStartElement("field")
                xw.WriteAttributeString("name", PropertyName)
                xw.WriteElementString("Value", PropertyValue)
                xw.WriteEndElement()
            End If
        Next

        xw.WriteEndElement()
    End Sub

End Class

''' <summary>
''' Lists the domains of one account as APIDomain records. XmlType gives the collection element the
''' name "ResultData" in both serializer paths that read the attribute.
''' </summary>
<System.Xml.Serialization.XmlType("ResultData")> Public Class APIDomains
    Inherits System.Collections.CollectionBase
    Implements SOLTAVIK.Helm.Core.IResultsBase

    Private _ResultsCode As String
    Private _ResultsDescription As String
    Private _LoginRef As SOLTAVIK.Helm.Core.Login
    ''' <summary>
    ''' Fills the list with the domains of the logged-in account, or of one of its customers when
    ''' CUSTOMERACCOUNTNUMBER is supplied. Returns the GetAccount result, or a Failed/NotAvailable
    ''' result when that lookup fails.
    ''' </summary>
    Public Function Create(ByVal LoginRef As SOLTAVIK.Helm.Core.Login, ByVal Params As Hashtable) As Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Dim CustomerAccountNumber As String = "", PackageName As String = "", CustomersMasterAccount As String = ""
        Dim CustomerAccount As Account = Nothing
        Dim SubDomainId As Integer, DomainAliasId As Integer
        'Grab Parameters
        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef
        ' Keys are matched after upper-casing, so "customerAccountNumber" and
        ' "CUSTOMERACCOUNTNUMBER" are treated the same. The value is upper-cased too.
        For Each strKey As String In Params.Keys
            Dim strValue As String = CType(Params.Item(strKey), String)
            Select Case strKey.ToUpper
                Case "CUSTOMERACCOUNTNUMBER" : CustomerAccountNumber = strValue.ToUpper
            End Select
        Next
        theResult = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, CustomerAccount)
        If theResult.Status = Response.ResponseStatus.Success Then
            Dim bOK As Boolean
            If CustomerAccountNumber.Length > 0 Then
                For Each CustomerAccountLoopThru As Account In CustomerAccount.Customers
                    ' The compare is case-sensitive (ignoreCase False) against the upper-cased
                    ' input, so only a customer whose Name is stored in upper case can match. With
                    ' no match, bOK stays False and the list is left unchanged.
                    If String.Compare(CustomerAccountLoopThru.Name, CustomerAccountNumber, False, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        CustomerAccount = CustomerAccountLoopThru
                        bOK = True
                        Exit For
                    End If
                Next
            Else
                ' With no account number given, the domains listed are those of the logged-in
                ' account itself.
                bOK = True
            End If

            If bOK Then
                ' The parent account's name fills ResellerAccountNumber, and it is left empty for
                ' an account with no parent.
                Dim Parent As Account = CustomerAccount.Parent
                CustomersMasterAccount = ""
                If Not Parent Is Nothing Then
                    CustomersMasterAccount = Parent.Name
                End If
                For Each objDomain As Domain In CustomerAccount.Domains
                    ' A PackageId with no matching package in this account gives an empty
                    ' FriendlyName rather than an error.
                    Dim oPackage As Package = CustomerAccount.Packages.Entry(objDomain.PackageId)
                    If Not oPackage Is Nothing Then
                        PackageName = oPackage.Name
                    Else
                        PackageName = ""
                    End If
                    ' Only the first subdomain id is kept. A domain with none gets VoidInteger,
                    ' and the first alias id is handled the same way below.
                    If objDomain.SubDomains.Count > 0 Then
                        SubDomainId = objDomain.SubDomains.Item(0).SubDomainId
                    Else
                        SubDomainId = Structures.VoidValue.VoidInteger
                    End If
                    If objDomain.Aliases.Count > 0 Then
                        DomainAliasId = objDomain.Aliases.Item(0).DomainAliasId
                    Else
                        DomainAliasId = Structures.VoidValue.VoidInteger
                    End If
                    ' Constructor arguments in order: domain id from OnlineServiceId, package id,
                    ' name, numeric status, first subdomain, first alias, last modified,
                    ' VoidInteger for WebSiteInterfaceId, disk space, empty FP user name and
                    ' password, package name, account name, and parent account name.
                    Dim NewAPIDomain As New APIDomain(objDomain.OnlineServiceId.ToString, objDomain.PackageId.ToString, objDomain.Name, CInt(objDomain.Status).ToString, SubDomainId.ToString, DomainAliasId.ToString, objDomain.LastModifiedDateLocal.ToString, Structures.VoidValue.VoidInteger.ToString, _
                     objDomain.GetDiskspace.GetInteger.ToString, "", "", PackageName, CustomerAccount.Name, CustomersMasterAccount)
                    ' Nothing clears List beforehand, so calling Create twice on the same instance
                    ' appends the domains again.
                    Me.List.Add(NewAPIDomain)
                Next
            End If
        Else
            theResult.SetResponse(ResponseStatus.Failed, ResponseType.NotAvailable, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")
        End If
        Return theResult
    End Function

    ''' <summary>
    ''' Creates a domain named by DOMAINNAME in package PACKAGEID. It uses the login's parent
    ''' account, or the customer matched by USERACCOUNTNUMBER, which is a different key from the one
    ''' Create reads.
    ''' </summary>
    Public Function AddNew(ByVal LoginRef As SOLTAVIK.Helm.Core.Login, ByVal Params As Hashtable, ByRef NewDomainObj As Domain) As Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Dim DomainName As String = "", CustomerAccountNumber As String = "", CustomerAccount As Account = Nothing
        Dim PackageId As Integer, PackageObj As Package = Nothing
        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef
        ' Starts as Failed/Unknown, and that result is returned unchanged unless CreateDomain is
        ' reached.
        theResult.SetResponse(ResponseStatus.Failed, ResponseType.Unknown,, "API")


        For Each strKey As String In Params.Keys
            Dim strValue As String = CType(Params.Item(strKey), String)
            Select Case strKey.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "DOMAINNAME" : DomainName = strValue.ToUpper
                Case "USERACCOUNTNUMBER" : CustomerAccountNumber = strValue.ToUpper
                ' A non-numeric PACKAGEID leaves PackageId at 0, which skips creation below.
                Case "PACKAGEID" : Integer.TryParse(strValue, PackageId)
            End Select
        Next
        ' When no customer name matches, CustomerAccount stays the login's parent account.
        CustomerAccount = LoginRef.ParentAccount
        If CustomerAccountNumber.Length > 0 Then
            For Each CustomerAccountLoopThru As Account In CustomerAccount.Customers
                If String.Compare(CustomerAccountLoopThru.Name, CustomerAccountNumber, False, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                    CustomerAccount = CustomerAccountLoopThru
                    Exit For
                End If
            Next
        End If

        ' Both conditions must hold: PackageId above 0 and a non-empty DomainName. The returned
        ' result is then whatever CreateDomain reports.
        If PackageId > 0 Then
            PackageObj = CustomerAccount.Packages.Entry(PackageId)
            If DomainName.Length > 0 Then
                theResult = PackageObj.CreateDomain(DomainName, Nothing)
            End If
        End If

        Return theResult
    End Function
    ''' <summary>
    ''' Creates subdomain SUBDOMAINNAME under domain DOMAINID, looked up among the domains of the
    ''' login's parent account. The result stays Failed/Unknown if the id is missing, not numeric,
    ''' not above 0 or not found.
    ''' </summary>
    Public Function AddNewSubDomain(ByVal LoginRef As SOLTAVIK.Helm.Core.Login, ByVal Params As Hashtable, ByRef NewSubDomainObj As SubDomain) As Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Dim DomainId As Integer
        Dim SubDomainName As String = ""
        Dim MasterAccount As Account = Nothing, DomainObj As Domain = Nothing
        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef
        theResult.SetResponse(ResponseStatus.Failed, ResponseType.Unknown,, "API")
        For Each strKey As String In Params.Keys
            Dim strValue As String = CType(Params.Item(strKey), String)
            Select Case strKey.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                Case "DOMAINID" : Integer.TryParse(strValue, DomainId)
                Case "SUBDOMAINNAME" : SubDomainName = strValue.ToUpper
            End Select
        Next
        MasterAccount = LoginRef.ParentAccount
        If DomainId > 0 Then
            DomainObj = MasterAccount.Domains.Entry(DomainId)
            If Not DomainObj Is Nothing Then
                theResult = DomainObj.CreateSubDomain(SubDomainName)
            End If
        End If

        Return theResult
    End Function
    ''' <summary>
    ''' Deletes the domain given by DOMAINID from the logged-in account. A failed GetAccount result
    ''' is returned as is.
    ''' </summary>
    Public Function Delete(ByVal LoginRef As SOLTAVIK.Helm.Core.Login, ByVal Params As Hashtable) As SOLTAVIK.Helm.Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Dim APIUsername As String = "", CustomerAccount As Account = Nothing
        Dim APIUser As New APIUser
        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef
        theResult = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, CustomerAccount)
        If theResult.Status = ResponseStatus.Success Then
            ' The Failed/InvalidPermissions result is set in advance and stays in place when
            ' DOMAINID is absent or not above 0.
            theResult.SetResponse(ResponseStatus.Failed, ResponseType.InvalidPermissions, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")
            Dim intDomainId As Integer
            For Each strKey As String In Params.Keys
                Dim strValue As String = CType(Params.Item(strKey), String)
                Select Case strKey.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "DOMAINID" : Integer.TryParse(strValue, intDomainId)
                End Select
            Next
            If intDomainId > 0 Then
                Dim result As Domain = CustomerAccount.Domains.Entry(intDomainId)
                theResult = result.Delete
            End If
        End If
        Return theResult
    End Function
    ''' <summary>
    ''' Deletes the subdomain given by SUBDOMAINID. The result stays Failed/InvalidPermissions
    ''' unless a domain of the logged-in account contains that id.
    ''' </summary>
    Public Function DeleteSubDomain(ByVal LoginRef As SOLTAVIK.Helm.Core.Login, ByVal Params As Hashtable) As SOLTAVIK.Helm.Response.Result
        Dim theResult As New SOLTAVIK.Helm.Response.Result
        Dim APIUsername As String = "", CustomerAccount As Account = Nothing
        Dim APIUser As New APIUser
        ResultCode = "0"
        ResultDescription = "OK"
        _LoginRef = LoginRef
        theResult = AccountEngine.GetInstance.GetAccount(LoginRef.AccountId, CustomerAccount)
        If theResult.Status = ResponseStatus.Success Then
            theResult.SetResponse(ResponseStatus.Failed, ResponseType.InvalidPermissions, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "API")
            Dim intSubDomainId As Integer
            For Each strKey As String In Params.Keys
                Dim strValue As String = CType(Params.Item(strKey), String)
                Select Case strKey.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "SUBDOMAINID" : Integer.TryParse(strValue, intSubDomainId)
                End Select
            Next
            If intSubDomainId > 0 Then
                ' Domains are searched in order, and the first one whose SubDomains has the id
                ' wins; the loop stops after that delete.
                For Each DomainLoopThru As Domain In CustomerAccount.Domains
                    Dim subDomain As SubDomain = DomainLoopThru.SubDomains.Entry(intSubDomainId)
                    If Not subDomain Is Nothing Then
                        theResult = subDomain.Delete
                        Exit For
                    End If
                Next
            End If
        End If
        Return theResult
    End Function
    ''' <summary>
    ''' The XmlElement attribute makes SerializeCollection write this as a &lt;ResultCode&gt;
    ''' element ahead of the record list.
    ''' </summary>
    <System.Xml.Serialization.XmlElement("ResultCode")> Public Property ResultCode() As String Implements SOLTAVIK.Helm.Core.IResultsBase.ResultCode
        Get
            Return Me._ResultsCode
        End Get
        Set(ByVal value As String)
            Me._ResultsCode = value
        End Set
    End Property

    <System.Xml.Serialization.XmlElement("ResultDescription")> Public Property ResultDescription() As String Implements SOLTAVIK.Helm.Core.IResultsBase.ResultDescription
        Get
            Return Me._ResultsDescription
        End Get
        Set(ByVal value As String)
            Me._ResultsDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the response text with PikeySerialize.
    ''' </summary>
    Public Function ResultsXML() As String Implements SOLTAVIK.Helm.Core.IResultsBase.ResultsXML
        Dim xml As String = ""
        Dim res As New SOLTAVIK.Helm.Response.Result
        res = SOLTAVIK.Helm.Core.HelmSerializer.PikeySerialize(Me, xml)
        ' On a Failed status, the XML of a BasicResult is returned instead, with the status
        ' description as its data.
        If res.Status = SOLTAVIK.Helm.Response.ResponseStatus.Failed Then
            Dim bRes As New SOLTAVIK.Helm.Core.BasicResult
            bRes.ResultCode = "-2147220270"
            bRes.ResultData = res.StatusDescription
            bRes.ResultDescription = "Failed"
            xml = bRes.ResultsXML()
        End If
        Return xml
    End Function
End Class

''' <summary>
''' A flat record of one domain, all as strings, exposed through read-only properties. XmlType names
''' each element "Record", and SerializeObject writes every property as a field.
''' </summary>
<System.Xml.Serialization.XmlType("Record")> Public Class APIDomain
    Private _DomainId As String
    Private _PackageId As String
    Private _DomainName As String
    Private _DomainStatus As String
    Private _SubDomainId As String
    Private _DomainAliasId As String
    Private _LastModified As String
    Private _WebSiteInterfaceId As String
    Private _CurrentDiskSpaceUsage As String
    Private _FPUserName As String
    Private _FPPassword As String
    Private _FriendlyName As String
    Private _AccountNumber As String
    Private _ResellerAccountNumber As String

    ''' <summary>
    ''' A public parameterless constructor lets XmlSerializer build the type. It leaves every field
    ''' Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal DomainId As String, ByVal PackageId As String, ByVal DomainName As String, ByVal DomainStatus As String, ByVal SubDomainId As String, ByVal DomainAliasId As String, ByVal LastModified As String, _
    ByVal WebSiteInterfaceId As String, ByVal CurrentDiskSpaceUsage As String, ByVal FPUserName As String, ByVal FPPassword As String, ByVal FriendlyName As String, ByVal AccountNumber As String, ByVal ResellerAccountNumber As String)
        _DomainId = DomainId
        _PackageId = PackageId
        _DomainName = DomainName
        _DomainStatus = DomainStatus
        _SubDomainId = SubDomainId
        _DomainAliasId = DomainAliasId
        _LastModified = LastModified
        _WebSiteInterfaceId = WebSiteInterfaceId
        _CurrentDiskSpaceUsage = CurrentDiskSpaceUsage
        _FPUserName = FPUserName
        _FPPassword = FPPassword
        _FriendlyName = FriendlyName
        _AccountNumber = AccountNumber
        _ResellerAccountNumber = ResellerAccountNumber
    End Sub
    Public ReadOnly Property DomainId() As String
        Get
            Return _DomainId
        End Get
    End Property
    Public ReadOnly Property PackageId() As String
        Get
            Return _PackageId
        End Get
    End Property

    Public ReadOnly Property DomainName() As String
        Get
            Return _DomainName
        End Get
    End Property

    Public ReadOnly Property DomainStatus() As String
        Get
            Return _DomainStatus
        End Get
    End Property

    Public ReadOnly Property SubDomainId() As String
        Get
            Return _SubDomainId
        End Get
    End Property

    Public ReadOnly Property DomainAliasId() As String
        Get
            Return _DomainAliasId
        End Get
    End Property

    Public ReadOnly Property LastModified() As String
        Get
            Return _LastModified
        End Get
    End Property

    Public ReadOnly Property WebSiteInterfaceId() As String
        Get
            Return _WebSiteInterfaceId
        End Get
    End Property

    Public ReadOnly Property CurrentDiskSpaceUsage() As String
        Get
            Return _CurrentDiskSpaceUsage
        End Get
    End Property

    Public ReadOnly Property FPUserName() As String
        Get
            Return _FPUserName
        End Get
    End Property

    Public ReadOnly Property FPPassword() As String
        Get
            Return _FPPassword
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            Return _FriendlyName
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
    End Property

    Public ReadOnly Property ResellerAccountNumber() As String
        Get
            Return _ResellerAccountNumber
        End Get
    End Property
End Class
