' Reads and writes package data through stored procedures, turning result sets into XML elements
' or in-memory objects for the caller. Each database method follows one pattern: it takes the
' connection string from the shared data object and opens a fresh connection inside Try. It then
' calls one stored procedure through the database helper, walks any returned reader and sets a
' Result status, and the Finally block disposes the reader and closes the connection. Loaded data
' goes back through a ByRef argument and the outcome through the returned Result. GetDomains
' builds on GetOnlineServices, Create builds a Package and calls that object's Save, and Save
' chooses insert or update from the object's IsNew and IsDirty flags.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Xml

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' Every member is Shared, so no instance state exists; each call creates and owns its own
''' connection and reader, and nothing is shared between calls except the connection string source.
''' </summary>
Friend NotInheritable Class PackageEngine
#Region "Member Variables"
    ''' <summary>
    ''' Passed as the class argument of every log call so that entries from all these methods group
    ''' under one source name.
    ''' </summary>
    Private Const CLASS_NAME As String = "PackageEngine"
#End Region
#Region "Constructors"
    ''' <summary>
    ''' A Shared constructor runs once, before the first use of any member of the class, so this log
    ''' entry marks the first use of the class rather than the creation of an object.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "Constructor", "Creating a new object instance.")
    End Sub ' New
#End Region
#Region "Methods"
    'Get Diskspace usage data
    Friend Shared Function GetDiskspace( _
        ByVal StartDate As Date, ByVal EndDate As Date, _
        ByVal PackageId As Integer, _
        ByRef DiskspaceDocumentRef As XmlDocument) As Result
        ' SetResponse is called only on the zero-return path and in the SqlException handler, so a
        ' nonzero return code from the stored procedure leaves this Result as freshly constructed.
        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        ' The connection string is assigned before the Try, so a failure while fetching it is not
        ' handled here and propagates before any connection is opened.
        Dim Connection As SqlConnection = New SqlConnection
        ' Stays Nothing unless the stored-procedure call supplies a reader; the Finally block
        ' checks for Nothing before disposing it.
        Dim Reader As IDataReader = Nothing
        Dim SqlError As SqlError

        ' The wrapper element gathers one diskspace_usage child per row and is attached to the
        ' document only after the whole reader has been read, so a failure mid-read attaches
        ' nothing.
        Dim docXml As XmlElement = Nothing
        Dim xmlDiskspaceUsage As XmlElement = Nothing
        Dim xmlAttribute As XmlAttribute = Nothing

        'Hold comma-separated parameters
        Dim Parameters As New StringBuilder

        ' Retrieve the Package's diskspace usage from the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
            "Attempting to retrieve Package Diskspace usage from the database.")

        ' Retrieve the connection string from the Helm object.
        Connection.ConnectionString = _
            HelmData.GetInstance() _
                .GetConnStr()

        ' Only SqlException is caught; any other exception, such as a CLng or CInt failing on a
        ' DBNull column, still runs the Finally cleanup and then propagates to the caller.
        Try
            ' Construct the DiskspaceUsages node
            docXml = DiskspaceDocumentRef _
                .CreateElement("diskspace")

            'Open connection to the Database
            Connection.Open()

            'Build up parameter for StoredProcedure (for logging purposes)
            Parameters.AppendFormat("(@StartDate: {0}, @EndDate: {1}, ", _
                    StartDate.Ticks, EndDate.Ticks)
            ' Dates are logged and passed as Ticks, not formatted, e.g. a StartDate of
            ' 630822816000000000 ticks and an EndDate one day (864000000000 ticks) later log as
            ' "(@StartDate: 630822816000000000, @EndDate: 630823680000000000, @PackageId: 42)" for
            ' package 42.
            Parameters.AppendFormat("@PackageId: {0})", _
                    PackageId)

            'Redundant log (since we'll inevitably log successful execution)?
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                String.Format("Executing stored procedure PackageDiskspaceGet " + _
                              "with parameters {0}.", Parameters.ToString))

            'Call the Stored Procedure
            intResults = Helm4DB.PackageDiskspaceGet(Connection, StartDate.Ticks, EndDate.Ticks, PackageId, Reader)

            'Did the query succeed?
            If intResults = 0 Then
                'Iterate through the Reader in order
                'to extract the data.
                While Reader.Read
                    'Construct the Node
                    xmlDiskspaceUsage = DiskspaceDocumentRef.CreateElement("diskspace_usage")
                    'Create and set the attributes
                    'RetrievalDateTicks
                    xmlAttribute = DiskspaceDocumentRef.CreateAttribute("date")
                    ' RetrievalDate is read as a Long tick count and written out unchanged, so the
                    ' date attribute holds raw ticks such as 630822816000000000; consumers turn it
                    ' back into a date with New DateTime(ticks).
                    xmlAttribute.Value = CLng(Reader("RetrievalDate")).ToString()
                    ' Attributes are appended in this order, so a row comes out as e.g.
                    ' <diskspace_usage date="630822816000000000" serviceid="7"
                    ' used_bytes="1048576" />.
                    xmlDiskspaceUsage.Attributes.Append(xmlAttribute)
                    'Service ID
                    xmlAttribute = DiskspaceDocumentRef.CreateAttribute("serviceid")
                    ' The ServiceId column is converted with CInt, so a value outside the Int32
                    ' range or a DBNull throws here and ends the read.
                    xmlAttribute.Value = CInt(Reader("ServiceId")).ToString()
                    xmlDiskspaceUsage.Attributes.Append(xmlAttribute)
                    'BytesUsed
                    xmlAttribute = DiskspaceDocumentRef.CreateAttribute("used_bytes")
                    ' BytesUsed is kept as Long so counts above Int32's 2147483647, e.g.
                    ' 5368709120, reach the attribute with their full value.
                    xmlAttribute.Value = CLng(Reader("BytesUsed")).ToString()
                    xmlDiskspaceUsage.Attributes.Append(xmlAttribute)
                    'Append the DiskspaceUsage element
                    'to the DiskspaceUsages element.
                    docXml.AppendChild(xmlDiskspaceUsage)
                End While
                'Append the diskspace node to the document
                DiskspaceDocumentRef.AppendChild(docXml)
                ' The diskspace element has just been appended to the document itself; an
                ' XmlDocument accepts only one document element, so the document passed in must
                ' have no root yet or that append throws. A reader with zero rows still appends an
                ' empty diskspace element and reports Success.
                Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                    "The stored procedure PackageDiskspaceGet executed successfully.")
                ' Every stored-procedure response in this class uses this identifier and "Generic"
                ' category; only the status, the knowledge code and the storedprocedurename
                ' argument tell the responses apart.
                ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                    Response.ResponseKnowledgeCode.Information, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PackageDiskspaceGet")
            End If
        Catch sqlException As SqlException
            ' A header line is logged first; the loop below then adds one log line per SQL error
            ' under it.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                "The stored procedure PackageDiskspaceGet failed with the following exceptions...")
            ' The Failure status is set before the individual errors are logged, so the Result is
            ' complete even if logging itself fails later.
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                Response.ResponseKnowledgeCode.Error, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PackageDiskspaceGet")
            ' One SqlException can carry several SqlError entries; each is logged separately with
            ' its procedure, number and message.
            For Each SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' AdvancedErrors gets the stack trace only; the SQL error messages reach the log but
            ' not the Result.
            ProcedureOutput.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve the " + _
                "Diskspace usage for a Package: {0}", _
                sqlException.StackTrace)
        Finally
            ' Reader is Nothing when the call failed before supplying one, hence the check before
            ' disposing.
            If Not (Reader Is Nothing) Then
                Reader.Dispose()
            End If

            ' Close and Dispose run only while the connection is still open, which is the case
            ' whenever Open succeeded.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        ' Returned on every path; the XML data itself lives in DiskspaceDocumentRef, which this
        ' method adds to but never reassigns.
        Return ProcedureOutput
    End Function 'GetDiskspace
    'Get Bandwidth data
    Friend Shared Function GetBandWidth( _
        ByVal StartDate As Date, ByVal EndDate As Date, _
        ByVal PackageId As Integer, ByRef BandWidthDocumentRef As XmlDocument) As Result
        ' Runs the same flow as GetDiskspace against PackageBandwidthGet, producing a bandwidths
        ' wrapper with one bandwidth child per row that carries bytes_in and bytes_out instead of
        ' used_bytes.
        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        Dim Connection As SqlConnection = New SqlConnection
        Dim Reader As IDataReader = Nothing
        Dim SqlError As SqlError

        ' As in GetDiskspace, this wrapper becomes the document element, so BandWidthDocumentRef
        ' must arrive without a root element.
        Dim docXml As XmlElement = Nothing
        Dim xmlBandWidths As XmlElement = Nothing
        Dim xmlAttribute As XmlAttribute = Nothing

        'Hold comma-separated parameters
        Dim Parameters As New StringBuilder

        ' Retrieve the Package's bandwidth from the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
            "Attempting to retrieve Package Bandwidth from the database.")

        ' Retrieve the connection string from the Helm object.
        Connection.ConnectionString = _
            HelmData.GetInstance() _
                .GetConnStr()

        ' Here the parameter text is built before Open; the order does not matter because building
        ' it only formats the local arguments.
        Try
            ' Construct the bandwidths node
            docXml = BandWidthDocumentRef _
                .CreateElement("bandwidths")

            ' The same Ticks values shown in this log text are what the stored procedure receives.
            Parameters.AppendFormat("(@StartDate: {0}, @EndDate: {1}, ", _
                     StartDate.Ticks, EndDate.Ticks)
            Parameters.AppendFormat("@PackageId: {0})", _
                    PackageId)

            'Open connection to the Database
            Connection.Open()
            'Redundant log (since we'll inevitably log successful execution)?
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                String.Format("Executing stored procedure PackageBandwidthGet " + _
                              "with parameters {0}.", Parameters.ToString))
            'Call the Stored Procedure
            intResults = Helm4DB.PackageBandwidthGet(Connection, StartDate.Ticks, EndDate.Ticks, PackageId, Reader)

            'Did the query succeed?
            If intResults = 0 Then
                'Iterate through the Reader in order
                'to extract the data.
                While Reader.Read
                    'Construct the Node
                    xmlBandWidths = BandWidthDocumentRef.CreateElement("bandwidth")
                    'Create and set the attributes
                    'RetrievalDateTicks
                    xmlAttribute = BandWidthDocumentRef.CreateAttribute("date")
                    ' The date attribute holds raw ticks, e.g. <bandwidth
                    ' date="630822816000000000" serviceid="3" bytes_in="2048" bytes_out="4096" />.
                    xmlAttribute.Value = CLng(Reader("RetrievalDate")).ToString()
                    xmlBandWidths.Attributes.Append(xmlAttribute)
                    'Service ID
                    xmlAttribute = BandWidthDocumentRef.CreateAttribute("serviceid")
                    xmlAttribute.Value = CInt(Reader("ServiceId")).ToString()
                    xmlBandWidths.Attributes.Append(xmlAttribute)
                    'BytesIn
                    xmlAttribute = BandWidthDocumentRef.CreateAttribute("bytes_in")
                    ' Incoming and outgoing byte counts stay separate attributes; no total is
                    ' computed here.
                    xmlAttribute.Value = CLng(Reader("BytesIn")).ToString()
                    xmlBandWidths.Attributes.Append(xmlAttribute)
                    'BytesOut
                    xmlAttribute = BandWidthDocumentRef.CreateAttribute("bytes_out")
                    xmlAttribute.Value = CLng(Reader("BytesOut")).ToString()
                    xmlBandWidths.Attributes.Append(xmlAttribute)
                    'Append the BandWidthUsage element
                    'to the BandWidthUsages element.
                    docXml.AppendChild(xmlBandWidths)
                End While
                'Append the bandwidths node to the document
                BandWidthDocumentRef.AppendChild(docXml)
                ' An empty reader still yields an empty bandwidths element and a Success status.
                Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                    "The stored procedure PackageBandwidthGet executed successfully.")
                ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                    Response.ResponseKnowledgeCode.Information, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PackageBandwidthGet")
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                "The stored procedure PackageBandwidthGet failed with the following exceptions...")
            ' Failure status is set first, then each SQL error is logged by the loop below.
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                Response.ResponseKnowledgeCode.Error, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PackageBandwidthGet")
            For Each SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' AdvancedErrors holds the stack trace, not the SQL messages.
            ProcedureOutput.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the " + _
                        "Bandwidth for a Package {0}", sqlException.StackTrace)
        Finally
            ' Reader is Nothing if the stored-procedure call threw before supplying it.
            If Not (Reader Is Nothing) Then
                Reader.Dispose()
            End If

            ' The connection is closed and disposed only when it reached the open state.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        ' Data travels back through BandWidthDocumentRef; this Result carries only the outcome.
        Return ProcedureOutput
    End Function

    'Gets all Domains for an Account
    Friend Shared Function GetDomains(ByVal AccountId As Integer, ByRef DomainsRef As DomainCollection) As Result
        ' Holds whatever Result GetOnlineServices returns, so its status and error details are
        ' passed to the caller unchanged.
        Dim ProcedureOutput As Result = Nothing

        'The list of online services retrieved from the database
        Dim onlineServices As New HelmObjectList(Of OnlineService)

        ' Retrieve the Domains from the 
        ' Accounts database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomains", _
            "Attempting to retrieve the Domains from the database.")

        'Get All the online services for an account
        ProcedureOutput = GetOnlineServices(AccountId, onlineServices)

        ' Domains are added only on Success; with any other status the loop is skipped and
        ' DomainsRef stays as passed in.
        If ProcedureOutput.Status = Response.ResponseStatus.Success Then

            ' Filters the general online-service list down to entries whose type code equals the
            ' DOMAIN code; all other service types are dropped.
            For Each onlineService As OnlineService In onlineServices
                If onlineService.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN Then
                    ' Each match becomes a new Domain built from the service's fields, appended
                    ' without clearing DomainsRef, so a second call with the same collection adds
                    ' the entries again.
                    DomainsRef.Add(New Domain( _
                        onlineService.OnlineServiceId, onlineService.OnlineServiceType.Code, _
                        onlineService.Name, onlineService.AccountId, onlineService.PackageId, _
                        onlineService.PlanTemplateId, _
                        onlineService.CreationDateUTC, onlineService.LastModifiedDateUTC))
                End If
            Next
        End If

        ' The Result is the one from GetOnlineServices; the filtering step adds no status of its
        ' own.
        Return ProcedureOutput
    End Function

    'Gets all of the online services for a given Package
    Friend Shared Function GetOnlineServices( _
        ByVal PackageId As Integer, _
        ByRef OnlineServicesRef As HelmObjectList(Of OnlineService)) As Result
        ' As in the other readers, a nonzero return from the stored procedure leaves this Result
        ' without a response.
        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        Dim Connection As SqlConnection = New SqlConnection
        Dim Reader As IDataReader = Nothing
        Dim SqlError As SqlError
        Dim onlineService As OnlineService = Nothing

        ' These locals hold one row's values at a time; they are overwritten on each pass of the
        ' read loop.
        Dim OnlineServiceId As Integer
        Dim OnlineServiceTypeCode As Integer
        Dim Name As String
        Dim Account As Integer
        Dim Package As Integer
        Dim Template As Integer
        Dim CreationDateUTC As Date
        Dim LastModifiedDateUTC As Date

        ' Retrieve the Online Services from the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", "Attempting to retrieve Online Services from the database.")

        ' Retrieve the connection string from the Helm object.
        Connection.ConnectionString = HelmData.GetInstance() _
                .GetConnStr()

        ' Only SqlException is handled; a cast failing on an unexpected column value propagates
        ' after the Finally cleanup.
        Try

            'Open connection to the Database
            Connection.Open()

            'Redundant log (since we'll inevitably log successful execution)?
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", _
                String.Format("Executing stored procedure OnlineServicesGetByPackageId with parameters (@PackageId: {0}).", PackageId))

            'Call the Stored Procedure
            intResults = Helm4DB.OnlineServicesGetByPackageId(Connection, PackageId, Reader)

            'Did the query succeed?
            If intResults = 0 Then
                'Iterate through the Reader in order
                'to extract the data.
                While Reader.Read
                    'Append each onlineservice to the list
                    'of OnlineServices
                    OnlineServiceId = CType(Reader("OnlineServiceId"), Integer)
                    ' Column names here must match the result set of OnlineServicesGetByPackageId
                    ' exactly, since a missing name makes the reader indexer throw.
                    OnlineServiceTypeCode = CType(Reader("OnlineServiceTypeCode"), Integer)
                    Name = CType(Reader("Name"), String)
                    Account = CType(Reader("AccountId"), Integer)
                    Package = CType(Reader("PackageId"), Integer)
                    Template = CType(Reader("PlanTemplateId"), Integer)
                    ' Dates are stored as Long ticks; the DateTimeKind.Utc argument labels them as
                    ' UTC without shifting them, e.g. 630822816000000000 ticks stays at that
                    ' instant instead of being read as local time.
                    CreationDateUTC = New DateTime(CType(Reader("CreationDate"), Long), DateTimeKind.Utc)
                    LastModifiedDateUTC = New DateTime(CType(Reader("LastModifiedDate"), Long), DateTimeKind.Utc)

                    ' The argument order (id, type code, name, account, package, template,
                    ' created, modified) must match the OnlineService constructor.
                    onlineService = New OnlineService( _
                        OnlineServiceId, OnlineServiceTypeCode, Name, Account, Package, _
                        Template, CreationDateUTC, LastModifiedDateUTC)
                    ' Rows are appended to the caller's list without clearing it, so existing
                    ' entries stay in front of the new ones.
                    OnlineServicesRef.Add(onlineService)
                End While
                ' Reader closed on the success path; the Finally block still disposes it on every
                ' path.
                Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", _
                    "The stored procedure OnlineServicesGetByPackageId executed successfully.")
                ' Success is set even when the reader returned no rows, leaving OnlineServicesRef
                ' unchanged.
                ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                    Response.ResponseKnowledgeCode.Information, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=OnlineServicesGetByPackageId")
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", _
                "The stored procedure OnlineServicesGetByPackageId failed with the following exceptions...")
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                Response.ResponseKnowledgeCode.Error, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=OnlineServicesGetByPackageId")
            For Each SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetOnlineServices", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' Unlike the package-range methods, this error text also records the PackageId that
            ' was requested.
            ProcedureOutput.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve the Online Services for Package (Package Id: {0}): {1})", _
                PackageId, sqlException.StackTrace)
        Finally
            ' Reader is Nothing when the call threw before supplying it.
            If Not (Reader Is Nothing) Then
                Reader.Dispose()
            End If

            ' Closing and disposing are tied to the open state, so they happen exactly when Open
            ' had succeeded.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        ' Callers such as GetDomains test this Result's Status before using the filled list.
        Return ProcedureOutput
    End Function


    ''' <summary>
    ''' Builds a new Package from the given values and saves it; both the object and the outcome go
    ''' back to the caller.
    ''' </summary>
    Friend Shared Function Create(ByVal AccountId As Integer, ByVal PlanId As Integer, _
        ByVal PackageName As String, ByVal IsShared As Boolean, ByRef PackageRef As Package) As Result

        ' Stays Nothing until Save returns or the Catch block builds a fresh Result.
        Dim ProcedureOutput As Result = Nothing
        ' One UtcNow value is used for both dates, so a fresh package has identical creation and
        ' modification times.
        Dim Now As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
            "Attempting to create a Package.")

        Try
            ' The -1 id is passed to the constructor; PackageRef is assigned before Save, so the
            ' caller holds the new object even when Save reports failure.
            PackageRef = New Package(-1, AccountId, PlanId, PackageName, IsShared, Now, Now)

            ' On the non-exception path, Save's Result is returned exactly as it comes back.
            ProcedureOutput = PackageRef.Save()

            ' The status check only chooses the log message; it does not change the Result.
            If ProcedureOutput.Status = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("Successfully created Package (Identity: {0}, Name: {1}).", _
                                  PackageRef.PackageId, PackageRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                    String.Format("Failed to create Package {0}.", PackageName))
            End If
        Catch ex As Exception
            ' Unlike the other methods, Create catches every exception type, so a failure in the
            ' constructor or in Save never escapes to the caller.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", _
                String.Format("The exception {0} occurred while attempting to create a Package.", _
                ex.Message))

            ' A new Result is needed here because ProcedureOutput is still Nothing if the
            ' exception came before Save returned.
            ProcedureOutput = New Result

            ' This failure uses the numeric knowledge code 1 and no storedprocedurename argument,
            ' unlike the SQL-failure responses elsewhere in the class.
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, 1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' The stack trace goes into AdvancedErrors; the message only reaches the log above.
            ProcedureOutput.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Package: {0}.", ex.StackTrace)
        End Try

        Return ProcedureOutput
    End Function


    ' Retrieve from the database a specific
    ' Package belonging to an Plan.
    Friend Shared Function GetPackage(ByVal PackageId As Integer, _
        ByRef PackageRef As Package) As Result
        ' Success is reported when the stored procedure returns zero even if no row matched, so
        ' PackageRef keeps whatever the caller passed in.
        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        Dim Connection As SqlConnection = New SqlConnection
        Dim Reader As IDataReader = Nothing
        Dim SqlError As SqlError

        ' Retrieve the Package from the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackage", _
            "Attempting to retrieve a Package from the database.")

        ' Retrieve the connection string from the Helm object.
        Connection.ConnectionString = _
            HelmData.GetInstance() _
                .GetConnStr()

        ' Only SqlException is caught; a cast failing on a row value propagates after the Finally
        ' cleanup.
        Try
            'Open connection to the Database
            Connection.Open()
            'Redundant log (since we'll inevitably log successful execution)?
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackage", _
                String.Format("Executing stored procedure PackageGet " + _
                              "with parameters (@PackageId: {0}).", PackageId))

            'Call the Stored Procedure
            intResults = Helm4DB.PackageGet(Connection, PackageId, Reader)

            'Did the query succeed?
            If intResults = 0 Then
                'Does a Reader exist that is not past its first record?
                If Reader.Read Then
                    'Set the PackageRef variable by constructing
                    'a Package object from the data returned by the Stored Proce.
                    PackageRef = New Package( _
                            CType(Reader("PackageId"), Integer), _
                            CType(Reader("AccountId"), Integer), _
                            CType(Reader("PlanId"), Integer), _
                            CType(Reader("PackageName"), String), _
                            CType(Reader("Shared"), Boolean), _
                            New DateTime(CType(Reader("CreationDate"), Long), DateTimeKind.Utc), _
                            New DateTime(CType(Reader("LastModifiedDate"), Long), DateTimeKind.Utc))

                    ' Only the first row is used; any further rows are ignored. Close happens only
                    ' when a row was found, while the Finally block disposes the reader in both
                    ' cases.
                    Reader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackage", _
                    "The stored procedure PackageGet executed successfully.")
                ' Success does not mean a package was found; callers tell the two cases apart by
                ' inspecting PackageRef.
                ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                    Response.ResponseKnowledgeCode.Information, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PackageGet")
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackage", _
                "The stored procedure PackageGet failed with the following exceptions...")
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                Response.ResponseKnowledgeCode.Error, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PackageGet")
            For Each SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackage", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' The error text records the requested PackageId along with the stack trace.
            ProcedureOutput.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Package for " + _
                            "Package Id: {0}): {1}", PackageId, sqlException.StackTrace)
        Finally
            ' Reader is Nothing when the call threw before supplying it.
            If Not (Reader Is Nothing) Then
                Reader.Dispose()
            End If

            ' Close and Dispose run only when Open had succeeded.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try
        ' The loaded Package travels back through PackageRef; this Result carries only the
        ' outcome.
        Return ProcedureOutput
    End Function

    ''' <summary>
    ''' Loads every package of one plan through PlanPackagesGet and appends each to PackagesRef.
    ''' </summary>
    Friend Shared Function GetPackages( _
            ByVal PlanId As Integer, _
            ByRef PackagesRef As PackageCollection) As Result
        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        Dim Connection As SqlConnection = New SqlConnection
        Dim Reader As IDataReader = Nothing
        Dim SqlError As SqlError
        ' Reused for each row; every pass builds a new Package object before adding it.
        Dim Package As Package = Nothing

        Dim PackageId As Integer
        Dim Name As String
        Dim IsShared As Boolean
        ' PlanId2 holds each row's plan id so the PlanId argument, which is used again in the logs
        ' and error text, is not overwritten.
        Dim AccountId, PlanId2 As Integer
        Dim CreationDateUTC, LastModifiedDateUTC As Date

        ' Retrieve the Packages from the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
            "Attempting to retrieve a Plan's Packages from the database.")

        ' Retrieve the connection string from the Helm object.
        Connection.ConnectionString = _
            HelmData.GetInstance() _
                .GetConnStr()

        Try
            'Open connection to the Database
            Connection.Open()
            'Redundant log (since we'll inevitably log successful execution)?
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                String.Format("Executing stored procedure PlanPackagesGet " + _
                              "with parameters (@PlanId: {0}).", PlanId))

            'Call the Stored Procedure
            intResults = Helm4DB.PlanPackagesGet(Connection, PlanId, Reader)

            'Did the query succeed?
            If intResults = 0 Then
                'Iterate through the Reader in order
                'to extract the data.
                While Reader.Read
                    'Append each Package to the list
                    'of Packages
                    PackageId = CType(Reader("PackageId"), Integer)
                    AccountId = CType(Reader("AccountId"), Integer)
                    PlanId2 = CType(Reader("PlanId"), Integer)
                    Name = CType(Reader("PackageName"), String)
                    ' The Shared column is cast to Boolean; a DBNull value there throws and ends
                    ' the read.
                    IsShared = CType(Reader("Shared"), Boolean)
                    'The dates are read as UTC ticks.
                    CreationDateUTC = New DateTime(CType(Reader("CreationDate"), Long), DateTimeKind.Utc)
                    LastModifiedDateUTC = New DateTime(CType(Reader("LastModifiedDate"), Long), DateTimeKind.Utc)
                    ' The argument order (id, account, plan, name, shared flag, created, modified)
                    ' must match the Package constructor used in GetPackage and Create.
                    Package = New Package(PackageId, AccountId, PlanId2, Name, IsShared, _
                                          CreationDateUTC, LastModifiedDateUTC)

                    ' Packages are appended without clearing PackagesRef, so earlier contents stay
                    ' in place.
                    PackagesRef.Add(Package)
                End While
                ' Closed on the success path; the Finally block still disposes the reader on every
                ' path.
                Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                    "The stored procedure PlanPackagesGet executed successfully.")
                ' An empty result set still reports Success with PackagesRef unchanged.
                ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                    Response.ResponseKnowledgeCode.Information, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanPackagesGet")
            End If
        Catch sqlException As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                "The stored procedure PlanPackagesGet failed with the following exceptions...")
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                Response.ResponseKnowledgeCode.Error, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PlanPackagesGet")
            For Each SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPackages", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' The error text records the requested PlanId, not a row's plan id.
            ProcedureOutput.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Packages for " + _
                "Plan Id: {0}): {1}", PlanId, sqlException.StackTrace)
        Finally
            ' Reader is Nothing when the call threw before supplying it.
            If Not (Reader Is Nothing) Then
                Reader.Dispose()
            End If

            ' Closing and disposing happen only when Open had succeeded.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try
        ' The packages travel back through PackagesRef; this Result carries only the outcome.
        Return ProcedureOutput
    End Function

    ''' <summary>
    ''' Inserts when IsNew is set and updates when only IsDirty is set; a package that is neither
    ''' causes no database call at all.
    ''' </summary>
    Friend Shared Function Save(ByRef PackageRef As Package) As Result
        ' ResponseCode and ResourceString are passed to the helper calls below, and the value
        ' ResponseCode holds afterward is what the insert path reports.
        Dim ResponseCode As Integer
        Dim ResourceString As Integer

        ' When the package is neither new nor dirty, this Result is returned with no response set.
        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        Dim Connection As SqlConnection = New SqlConnection
        Dim sbParameters As New StringBuilder
        Dim SqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
            "Attempting to save Package data to the database.")

        ' IsDirty is not consulted on this branch, so a new package is always inserted whatever
        ' its dirty flag.
        If PackageRef.IsNew Then

            ' Retrieve the connection string from the Helm object.
            Connection.ConnectionString = _
                HelmData.GetInstance() _
                    .GetConnStr()

            ' Only SqlException is caught; the Finally block still closes the connection on other
            ' exceptions before they propagate.
            Try

                'Build up parameter for StoredProcedure (for logging purposes)
                sbParameters.AppendFormat("(@AccountId: {0}, @PlanId: {1}, ", _
                    PackageRef.AccountId, PackageRef.PlanId)
                sbParameters.AppendFormat("@PackageName: {0}, @Shared: {1}, ", _
                    PackageRef.Name, PackageRef.IsShared)
                ' Only CreationDateUTC is sent on insert, as ticks; LastModifiedDateUTC is not
                ' part of the PackageAdd call.
                sbParameters.AppendFormat("@CreationDate: {0})", _
                    PackageRef.CreationDateUTC.Ticks)

                'Open connection to the Database
                Connection.Open()
                'Redundant log (since we'll inevitably log successful execution)?
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                    String.Format("Executing stored procedure PackageAdd " + _
                                  "with parameters {0}.", _
                                  sbParameters.ToString()))
                'Call the Stored Procedure
                intResults = Helm4DB.PackageAdd(Connection, _
                    PackageRef.AccountId, PackageRef.PlanId, PackageRef.Name, _
                    PackageRef.IsShared, PackageRef.CreationDateUTC.Ticks, _
                    ResponseCode, ResourceString)
                ' Did the query succeed?
                If intResults = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        "The stored procedure PackageAdd executed successfully.")
                    ' SetInteger below stores ResponseCode, so callers read the inserted id from
                    ' the Result.
                    ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                        Response.ResponseKnowledgeCode.Information, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=PackageAdd")

                    'The return value from the stored procedure is the package id.
                    'Success!  Go ahead and set the new Id on the object.
                    ProcedureOutput.SetInteger(ResponseCode)

                    ' The object's PackageId is not changed here; the new id is only available
                    ' through the Result. Clearing both flags makes a second Save without changes
                    ' a no-op.
                    PackageRef.IsNew = False

                    ' Clearing IsDirty after the insert keeps the next Save from sending an update
                    ' with unchanged values.
                    PackageRef.IsDirty = False
                End If
            Catch sqlException As SqlException
                ' A header is logged first, then each SQL error on its own line below.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                    "The stored procedure PackageAdd failed with the following exceptions...")
                ' On failure the flags are left as they were, so a later Save retries the insert.
                ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                    Response.ResponseKnowledgeCode.Error, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PackageAdd")
                ' Each SqlError in the exception is logged with its procedure, number and message.
                For Each SqlError In sqlException.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                             String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                              SqlError.Procedure, SqlError.Number, SqlError.Message))
                Next
                ' AdvancedErrors holds the stack trace rather than the SQL messages.
                ProcedureOutput.AdvancedErrors = String.Format("An exception occurred while attempting to add a Package: {0}", sqlException.StackTrace)
            Finally
                ' Only the connection needs cleanup here; no reader is used by the insert or
                ' update calls.
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                    Connection.Dispose()
                End If
            End Try
        Else

            ' Only update the Package
            ' if its got new information.
            If PackageRef.IsDirty Then

                ' Retrieve the connection string from the Helm object.
                Connection.ConnectionString = _
                    HelmData.GetInstance() _
                        .GetConnStr()

                ' The update sends LastModifiedDateUTC exactly as the object holds it; Save does
                ' not stamp a new time, so the caller sets it before saving.
                Try
                    'Build up parameter for StoredProcedure (for logging purposes)
                    sbParameters.AppendFormat("(@PackageId: {0}, @AccountId: {1}, ", _
                         PackageRef.PackageId, PackageRef.AccountId)
                    ' All editable fields are sent together, so the update writes the whole
                    ' record, not just changed fields.
                    sbParameters.AppendFormat("@PlanId: {0}, @PackageName: {1}, ", _
                         PackageRef.PlanId, PackageRef.Name)
                    ' IsShared appears as True or False in the logged text, and the date as ticks.
                    sbParameters.AppendFormat("@Shared: {0}, @LastModifiedDate: {1})", _
                         PackageRef.IsShared, PackageRef.LastModifiedDateUTC.Ticks)

                    'Open connection to the Database
                    Connection.Open()
                    'Redundant log (since we'll inevitably log successful execution)?
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                           String.Format("Executing stored procedure PackageUpdate with parameters {0}.", _
                                         sbParameters.ToString()))
                    'Call the Stored Procedure
                    intResults = Helm4DB.PackageUpdate(Connection, _
                        PackageRef.PackageId, PackageRef.AccountId, PackageRef.PlanId, _
                        PackageRef.Name, PackageRef.IsShared, _
                        PackageRef.LastModifiedDateUTC.Ticks, ResourceString)
                    ' Did the query succeed?
                    If intResults = 0 Then
                        ' Success is recorded only when the helper returns zero; any other return
                        ' leaves the Result without a response and the flags unchanged.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            "The stored procedure PackageUpdate executed successfully.")
                        ' The updated package's own id is stored via SetInteger below, so callers
                        ' read the id the same way on both paths.
                        ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                            Response.ResponseKnowledgeCode.Information, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                            "storedprocedurename=PackageUpdate")

                        'Success!  Return the Id of the updated Package.
                        ProcedureOutput.SetInteger(PackageRef.PackageId)

                        ' IsNew is already False on this branch; clearing IsDirty is what stops a
                        ' repeated Save from updating again.
                        PackageRef.IsNew = False

                        PackageRef.IsDirty = False
                    End If
                Catch sqlException As SqlException
                    ' A header is logged first, then each SQL error on its own line.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        "The stored procedure PackageUpdate failed with the following exceptions...")
                    ' The flags stay set after a failed update, so a later Save tries the update
                    ' again.
                    ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                        Response.ResponseKnowledgeCode.Error, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=PackageUpdate")
                    For Each SqlError In sqlException.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                SqlError.Procedure, SqlError.Number, SqlError.Message))
                    Next
                    ' AdvancedErrors holds the stack trace only.
                    ProcedureOutput.AdvancedErrors = String.Format("An exception occurred while attempting to update a Package: {0}", sqlException.StackTrace)
                Finally
                    ' Close and Dispose run only when Open had succeeded.
                    If Connection.State = ConnectionState.Open Then
                        Connection.Close()
                        Connection.Dispose()
                    End If
                End Try
            End If
        End If
        ' Returned from both branches and from the no-op case alike.
        Return ProcedureOutput
    End Function

    ''' <summary>
    ''' Deletes the package row through PackageDelete using PackageRef's PackageId; the object's
    ''' fields and flags are left as they were.
    ''' </summary>
    Friend Shared Function Delete(ByRef PackageRef As Package) As Result
        ' Passed to the PackageDelete helper call below; the outcome reported in the Result does
        ' not use it.
        Dim ResponseCode As Integer

        Dim ProcedureOutput As Result = New Result
        Dim intResults As Integer
        Dim Connection As SqlConnection = New SqlConnection
        Dim SqlError As SqlError

        ' Delete the Package from the database.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
            "Attempting to delete a Package from the database.")

        ' Retrieve the connection string from the Helm object.
        Connection.ConnectionString = _
            HelmData.GetInstance() _
                .GetConnStr()

        ' Only SqlException is caught; the Finally block closes the connection before any other
        ' exception propagates.
        Try
            'Open connection to the Database
            Connection.Open()
            'Redundant log (since we'll inevitably log successful execution)?
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                String.Format("Executing stored procedure PackageDelete " + _
                              "with parameters (@PackageId: {0}).", PackageRef.PackageId))
            'Call the Stored Procedure
            intResults = Helm4DB.PackageDelete(Connection, _
                PackageRef.PackageId, ResponseCode)
            ' Did the query succeed?
            If intResults = 0 Then
                ' Success is recorded only when the helper returns zero; any other return leaves
                ' the Result without a response.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                    "The stored procedure PackageDelete executed successfully.")
                ' SetInteger below stores the id taken from PackageRef itself, not a value
                ' returned by the database.
                ProcedureOutput.SetResponse(Response.ResponseStatus.Success, _
                                Response.ResponseKnowledgeCode.Information, _
                                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                                "storedprocedurename=PackageDelete")

                'Return the Id of the deleted Package.
                ProcedureOutput.SetInteger(PackageRef.PackageId)
            End If
        Catch sqlException As SqlException
            ' A header line is logged first, followed by one line per SQL error.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                "The stored procedure PackageDelete failed with the following exceptions...")
            ' Failure status is set before the individual errors are logged.
            ProcedureOutput.SetResponse(Response.ResponseStatus.Failure, _
                Response.ResponseKnowledgeCode.Error, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PackageDelete")
            ' Each SqlError in the exception is logged separately.
            For Each SqlError In sqlException.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", _
                      String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next
            ' AdvancedErrors holds the stack trace rather than the SQL messages.
            ProcedureOutput.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Package: {0}", sqlException.StackTrace)
        Finally
            ' The connection is closed and disposed only when Open had succeeded.
            If Connection.State = ConnectionState.Open Then
                Connection.Close()
                Connection.Dispose()
            End If
        End Try

        ' The Result is the only output; PackageRef is not reassigned or modified by the delete.
        Return ProcedureOutput
    End Function

#End Region
End Class
