' Creates, loads, lists, counts, saves and deletes plan templates, and loads the provisioning
' methods and online services linked to a template. Most database methods follow one pattern. Each
' opens a new SqlConnection from HelmData's connection string, calls one Helm4DB stored-procedure
' wrapper and treats a return value of 0 as success. It then copies reader rows into the caller's
' ByRef object or collection and closes the connection in Finally. Create builds a PlanTemplate
' and relies on that object's own Save, and GetDomains reuses GetOnlineServices and filters its
' list. Dates travel to and from the database as UTC tick counts stored in Long values.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text

Imports SOLTAVIK
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Holds only Shared members and keeps no state between calls apart from a constant, so each method
''' opens and closes its own connection and the methods can be called in any order.
''' </summary>
Friend NotInheritable Class PlanTemplateEngine
#Region "Variables"
    ''' <summary>
    ''' Passed as the class argument of every Log call in this file, so debug and error lines from
    ''' this engine share one label.
    ''' </summary>
    Private Const CLASS_NAME As String = "PlanTemplateEngine"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Shared constructor: the runtime runs it once, before the first Shared member of this class
    ''' is used, so this debug line appears once per application domain and not once per call.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", _
           "Creating a new object instance.")
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds an in-memory PlanTemplate for the account and package and persists it through the
    ''' template's own Save. The object is handed back through PlanTemplateRef even when the save
    ''' fails. Unlike the other methods here, it catches every exception type, not only
    ''' SqlException, and turns it into a Failure Result.
    ''' </summary>
    Friend Shared Function Create(ByVal AccountId As Integer, ByVal PlanTemplateName As String, ByVal PackageId As Integer, _
        ByVal ResourcesInherited As Boolean, ByVal ProvisioningInherited As Boolean, _
        ByVal TemplatesInherited As Boolean, ByRef PlanTemplateRef As PlanTemplate) As Result
        'Set default return object
        Create = Nothing

        'Set CreationDate
        Dim CreationDateUTC As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
         "Create", String.Format("Attempting to create a Plan Template."))

        ' The template is built with id -1, and its creation and last-modified dates both get the
        ' single UTC instant captured above, so the two dates start out equal.
        Try
            'Create a new Online Service Plan Template
            PlanTemplateRef = New PlanTemplate(-1, AccountId, PackageId, PlanTemplateName, ResourcesInherited, ProvisioningInherited, _
                TemplatesInherited, CreationDateUTC, CreationDateUTC)

            ' The Result comes straight from PlanTemplateRef.Save, so its status, integer value
            ' and error details are whatever that save reports; Create adds only logging on top.
            Create = PlanTemplateRef.Save()

            ' Only Status is inspected; if Save returned Nothing, reading Status would throw a
            ' NullReferenceException, which the Catch below turns into a Failure Result.
            If Create.Status = ResponseStatus.Success Then
                'Success! Template Saved
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                 "Create", String.Format("Successfully created Plan Template Id {0} for Account Id {1}.", _
                 PlanTemplateRef.PlanTemplateId, AccountId))
            Else 'Failed to create the template
                ' A non-success status is only logged here; the Result passes through unchanged,
                ' so the caller still receives Save's own failure details.
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                 "Create", String.Format("Failed to create Plan Template for Account Id {0}.", _
                 AccountId))
            End If

        Catch ex As Exception
            ' Any exception ends here, including one from the PlanTemplate constructor or from
            ' Save; if the constructor succeeded, PlanTemplateRef already holds the unsaved
            ' object.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "Create", String.Format("The exception {0} occurred while attempting to create a Plan Template.", _
            ex.Message))

            ' A new Result replaces whatever Save may have returned, so the caller sees a plain
            ' Failure response instead of a partly filled Result.
            Create = New Result
            Create.SetResponse(ResponseStatus.Failure, _
                1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic")
            ' The caller gets the stack trace in AdvancedErrors, while the exception message went
            ' only to the log line above.
            Create.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Plan Template: {0}.", _
                ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Loads every provisioning-method row for one plan template and appends each one as a
    ''' PlanTemplateProvision to the caller's collection. The collection must already exist, because
    ''' rows are added with Add and nothing is cleared first; calling twice with the same collection
    ''' adds the rows twice.
    ''' </summary>
    Friend Shared Function GetMethods(ByVal PlanTemplateId As Integer, ByRef PlanTemplateProvisionsRef As PlanTemplateProvisionCollection) As Result
#Region "Variables"
        ' The Result is created up front, so the method returns a non-Nothing object on every
        ' path, including a nonzero procedure status where no response is ever set.
        GetMethods = New Result

        Dim cnnConnection As New SqlConnection
        Dim drdReader As IDataReader = Nothing
        Dim intReturnValue As Integer
        Dim intProvisionId As Integer
        Dim intPlanTemplateId As Integer
        Dim intRunOrder As Integer
        Dim intProviderMethodId As Integer
        Dim strFriendlyName As String
        Dim ptdCreationDate As DateTime
        Dim ptdLastModifiedDate As DateTime

        Dim ptpPlanTemplateProvision As PlanTemplateProvision = Nothing
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetMethods", String.Format("Attempting to retrieve Provisioning Methods from the database."))

        ' The connection string is read again on every call, and Open sits inside the Try, so a
        ' SqlException raised while connecting is reported as a Failure Result.
        cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cnnConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetMethods", String.Format("Executing stored procedure PlanTemplateProvisionsGet with parameters " & _
                "(@PlanTemplateId: {0}).", PlanTemplateId))

            ' Helm4DB returns the procedure status and hands back the reader through drdReader;
            ' only 0 counts as success, and any other value leaves the collection unchanged and
            ' the Result without a response.
            intReturnValue = Helm4DB.PlanTemplateProvisionsGet(cnnConnection, PlanTemplateId, drdReader)

            If intReturnValue = 0 Then
                ' Each column is converted with CInt or CStr; a DBNull value makes these
                ' conversions throw InvalidCastException, which is not a SqlException, so it
                ' leaves the method after Finally has cleaned up.
                While drdReader.Read()
                    intProvisionId = CInt(drdReader.Item("ProvisionId"))
                    intPlanTemplateId = CInt(drdReader.Item("PlanTemplateId"))
                    intProviderMethodId = CInt(drdReader.Item("ProviderMethodId"))
                    intRunOrder = CInt(drdReader.Item("RunOrder"))
                    strFriendlyName = CStr(drdReader.Item("FriendlyName"))
                    ' Dates are stored as tick counts and rebuilt as UTC values, so 864000000000
                    ' ticks becomes one day after DateTime.MinValue, tagged DateTimeKind.Utc so
                    ' later local-time conversions treat it correctly.
                    ptdCreationDate = New DateTime(CLng(drdReader.Item("CreationDate")), DateTimeKind.Utc)
                    ptdLastModifiedDate = New DateTime(CLng(drdReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    ptpPlanTemplateProvision = New PlanTemplateProvision(intProvisionId, intPlanTemplateId, intProviderMethodId, _
                        intRunOrder, strFriendlyName, ptdCreationDate, ptdLastModifiedDate)

                    ' Rows are appended in the order the reader returns them; the loop does not
                    ' sort, so any ordering by RunOrder has to come from the query.
                    PlanTemplateProvisionsRef.Add(ptpPlanTemplateProvision)
                End While
                ' This Close is reached only after a full read; the Finally block disposes the
                ' reader on every path, including when an exception stops the loop part way.
                drdReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetMethods", String.Format("The stored procedure PlanTemplateProvisionsGet executed successfully."))

                ' Success is set only after all rows were added, so a Success Result means the
                ' collection holds every row the procedure returned.
                GetMethods.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=PlanTemplateProvisionsGet")
            End If
        Catch ex As SqlException
            ' A SqlException can come from Open, from the procedure call or from a Read, and rows
            ' added before the failure stay in the collection because nothing is removed.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetMethods", String.Format("The stored procedure PlanTemplateProvisionsGet failed with the " & _
                "following exceptions..."))
            GetMethods.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=PlanTemplateProvisionsGet")

            ' One SqlException can carry several server errors, so each is logged on its own line
            ' with its procedure name and number.
            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetMethods", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        err.Procedure, err.Number, err.Message))
            Next

            ' The caller receives the stack trace; the SQL error numbers and messages exist only
            ' in the log.
            GetMethods.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve Plan Template Provisions (Plan Template Id: {0}): {1}", PlanTemplateId, ex.StackTrace)
        Finally
            ' The reader is disposed first, while the connection is still open; it is still
            ' Nothing when the failure came before Helm4DB assigned it.
            If Not drdReader Is Nothing Then
                drdReader.Dispose()
            End If

            ' Close and Dispose run only when the connection reached the Open state; a connection
            ' whose Open failed skips both.
            If cnnConnection.State = ConnectionState.Open Then
                cnnConnection.Close()
                cnnConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Loads a single plan template by id into PlanTemplateRef. When the procedure returns no row,
    ''' PlanTemplateRef keeps whatever the caller passed in and the Result still reports Success.
    ''' Callers must therefore check PlanTemplateRef, not the status, to learn whether the template
    ''' exists.
    ''' </summary>
    Friend Shared Function GetPlanTemplate(ByVal TemplateId As Integer, ByRef PlanTemplateRef As PlanTemplate) As Result
#Region "Variables"
        GetPlanTemplate = New Result

        Dim cnnConnection As New SqlConnection
        Dim drdReader As IDataReader = Nothing
        Dim intReturnValue As Integer
        Dim intPlanTemplateId As Integer
        Dim intAccountId As Integer
        Dim intPackageId As Integer
        Dim strName As String
        Dim blResourcesInherited As Boolean
        Dim blProvisioningInherited As Boolean
        Dim blDnsTemplatesInherited As Boolean
        Dim ptdCreationDate As DateTime
        Dim ptdLastModifiedDate As DateTime
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetPlanTemplate", String.Format("Attempting to retrieve a Plan Template from the database."))

        cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cnnConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetPlanTemplate", String.Format("Executing stored procedure PlanTemplateGet with parameters " & _
                "(@PlanTemplateId: {0}).", TemplateId))

            intReturnValue = Helm4DB.PlanTemplateGet(cnnConnection, TemplateId, drdReader)

            If intReturnValue = 0 Then
                ' Read is called once, so any further rows the procedure returns are ignored.
                If drdReader.Read() Then
                    intPlanTemplateId = CInt(drdReader.Item("PlanTemplateId"))
                    intAccountId = CInt(drdReader.Item("AccountId"))
                    intPackageId = CInt(drdReader.Item("PackageId"))
                    strName = CStr(drdReader.Item("Name"))
                    blResourcesInherited = CBool(drdReader.Item("ResourcesInherited"))
                    blProvisioningInherited = CBool(drdReader.Item("ProvisioningInherited"))
                    ' The TemplatesInherited column feeds the constructor argument held here as
                    ' the DNS templates flag, the same value Save sends back as
                    ' @TemplatesInherited from IsDnsTemplatesInherited.
                    blDnsTemplatesInherited = CBool(drdReader.Item("TemplatesInherited"))
                    ptdCreationDate = New DateTime(CLng(drdReader.Item("CreationDate")), DateTimeKind.Utc)
                    ptdLastModifiedDate = New DateTime(CLng(drdReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    PlanTemplateRef = New PlanTemplate(intPlanTemplateId, intAccountId, intPackageId, strName, _
                        blResourcesInherited, blProvisioningInherited, blDnsTemplatesInherited, ptdCreationDate, _
                        ptdLastModifiedDate)

                    ' The reader is closed here only when a row was found; on an empty result it
                    ' stays open until the Finally block disposes it.
                    drdReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetPlanTemplate", String.Format("The stored procedure PlanTemplateGet executed successfully."))

                ' Success means the procedure ran with status 0, not that a template was found.
                GetPlanTemplate.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=PlanTemplateGet")
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetPlanTemplate", String.Format("The stored procedure PlanTemplateGet failed with the " & _
                "following exceptions..."))
            GetPlanTemplate.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=PlanTemplateGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetPlanTemplate", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        err.Procedure, err.Number, err.Message))
            Next

            ' The message includes the requested id, so failures for different templates can be
            ' told apart in the caller's error details.
            GetPlanTemplate.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve a Plan Template Id: {0}: {1}", TemplateId, ex.StackTrace)
        Finally
            If Not drdReader Is Nothing Then
                drdReader.Dispose()
            End If

            If cnnConnection.State = ConnectionState.Open Then
                cnnConnection.Close()
                cnnConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists every plan template the procedure returns for one package and appends each to the
    ''' caller's collection, which is not cleared first. The row-to-object mapping repeats the one
    ''' in GetPlanTemplate, so a change to the columns has to be made in both places.
    ''' </summary>
    Friend Shared Function GetPlanTemplates(ByVal PackageId As Integer, ByRef PlanTemplatesRef As PlanTemplateCollection) As Result
#Region "Variables"
        GetPlanTemplates = New Result

        Dim cnnConnection As New SqlConnection
        ' One variable is reused across rows, but each loop pass assigns a new PlanTemplate before
        ' Add, so the collection holds separate objects.
        Dim PlanTemplateRef As PlanTemplate = Nothing
        Dim drdReader As IDataReader = Nothing
        Dim intReturnValue As Integer
        Dim intPlanTemplateId As Integer
        Dim intAccountId As Integer
        Dim intPackageId As Integer
        Dim strName As String
        Dim blResourcesInherited As Boolean
        Dim blProvisioningInherited As Boolean
        Dim blDnsTemplatesInherited As Boolean
        Dim ptdCreationDate As DateTime
        Dim ptdLastModifiedDate As DateTime
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetPlanTemplates", String.Format("Attempting to retrieve Plan Templates from the database."))

        cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cnnConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetPlanTemplates", String.Format("Executing stored procedure PlanTemplatesGetByPackageId with parameters " & _
                "(@PackageId: {0}).", PackageId))

            ' If the procedure returns status 0 with no rows for the package, the collection stays
            ' unchanged and the Result still reports Success.
            intReturnValue = Helm4DB.PlanTemplatesGetByPackageId(cnnConnection, PackageId, drdReader)

            If intReturnValue = 0 Then
                While drdReader.Read()
                    intPlanTemplateId = CInt(drdReader.Item("PlanTemplateId"))
                    intAccountId = CInt(drdReader.Item("AccountId"))
                    intPackageId = CInt(drdReader.Item("PackageId"))
                    strName = CStr(drdReader.Item("Name"))
                    blResourcesInherited = CBool(drdReader.Item("ResourcesInherited"))
                    blProvisioningInherited = CBool(drdReader.Item("ProvisioningInherited"))
                    blDnsTemplatesInherited = CBool(drdReader.Item("TemplatesInherited"))
                    ptdCreationDate = New DateTime(CLng(drdReader.Item("CreationDate")), DateTimeKind.Utc)
                    ptdLastModifiedDate = New DateTime(CLng(drdReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    PlanTemplateRef = New PlanTemplate(intPlanTemplateId, intAccountId, intPackageId, strName, _
                        blResourcesInherited, blProvisioningInherited, blDnsTemplatesInherited, ptdCreationDate, _
                        ptdLastModifiedDate)

                    PlanTemplatesRef.Add(PlanTemplateRef)
                End While
                drdReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetPlanTemplates", String.Format("The stored procedure PlanTemplatesGetByPackageId executed successfully."))

                GetPlanTemplates.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=PlanTemplatesGetByPackageId")
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetPlanTemplates", String.Format("The stored procedure PlanTemplatesGetByPackageId failed with the " & _
                "following exceptions..."))
            GetPlanTemplates.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=PlanTemplatesGetByPackageId")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetPlanTemplates", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        err.Procedure, err.Number, err.Message))
            Next

            ' Unlike the other methods' messages, this one leaves out the requested id; only the
            ' debug line logged before the call records which package was queried.
            GetPlanTemplates.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve Plan Templates: {0}", ex.StackTrace)
        Finally
            If Not drdReader Is Nothing Then
                drdReader.Dispose()
            End If

            If cnnConnection.State = ConnectionState.Open Then
                cnnConnection.Close()
                cnnConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a count from the PlanTemplateCountGet procedure for a resource id. The count comes
    ''' back as the Result's integer value, not through a ByRef argument. No reader is involved, so
    ''' the Finally block only has the connection to close.
    ''' </summary>
    Friend Shared Function GetPlanTemplatesCount(ByVal ResourceId As Integer) As Result
#Region "Variables"
        GetPlanTemplatesCount = New Result

        Dim cnnConnection As New SqlConnection
        Dim intReturnValue As Integer
        Dim intCount As Integer
        Dim intRowsAffected As Integer
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetPlanTemplatesCount", String.Format("Attempting to retrieve the Plan Template count from the " & _
            "database."))

        cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cnnConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetPlanTemplatesCount", String.Format("Executing stored procedure PlanTemplateCountGet with parameters " & _
                "(@ResourceId: {0}).", ResourceId))

            ' The count comes back through the third argument and is copied into the Result only
            ' on a zero return; on any other status the Result gets neither a response nor an
            ' integer.
            intReturnValue = Helm4DB.PlanTemplateCountGet(cnnConnection, ResourceId, intCount, intRowsAffected)

            If intReturnValue = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetPlanTemplatesCount", String.Format("The stored procedure PlanTemplateCountGet executed successfully."))

                GetPlanTemplatesCount.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=PlanTemplateCountGet")

                ' Callers should read the count only when the status is Success, since this is the
                ' only place it is set.
                GetPlanTemplatesCount.SetInteger(intCount)
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetPlanTemplatesCount", String.Format("The stored procedure PlanTemplateCountGet failed with the " & _
                "following exceptions..."))
            GetPlanTemplatesCount.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=PlanTemplateCountGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetPlanTemplatesCount", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        err.Procedure, err.Number, err.Message))
            Next

            GetPlanTemplatesCount.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve the Plan Template count: {0}", ex.StackTrace)
        Finally
            If cnnConnection.State = ConnectionState.Open Then
                cnnConnection.Close()
                cnnConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Derives the domains of a plan template without touching the database itself: it loads all
    ''' the template's online services through GetOnlineServices and keeps those whose type code
    ''' equals CoreObjectType.Domain. It returns GetOnlineServices' Result unchanged, so a Success
    ''' status says nothing about how many domains were found.
    ''' </summary>
    Friend Shared Function GetDomains(ByVal PlanTemplateId As Integer, ByRef DomainsRef As DomainCollection) As Result
#Region "Variables"
        Dim oResult As Result = Nothing

        ' A local list collects services of every type; only the domain entries are copied into
        ' DomainsRef, and the rest are discarded when the method returns.
        Dim onsOnlineServices As New HelmObjectList(Of OnlineService)
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetDomains", String.Format("Attempting to retrieve Domains from the database."))

        ' There is no Try here, so any exception other than SqlException thrown inside
        ' GetOnlineServices passes straight through to the caller.
        oResult = GetOnlineServices(PlanTemplateId, onsOnlineServices)

        ' On any status other than Success the loop is skipped and DomainsRef stays as the caller
        ' supplied it.
        If oResult.Status = ResponseStatus.Success Then
            For Each osOnlineService As OnlineService In onsOnlineServices
                If osOnlineService.OnlineServiceType.Code = CoreObjectType.Domain Then
                    ' Each Domain copies the service's id, type code, name, account, package,
                    ' template and both UTC dates. For example, a template with two domain
                    ' services and one service of another type adds two Domain objects.
                    DomainsRef.Add(New Domain(osOnlineService.OnlineServiceId, osOnlineService.OnlineServiceType.Code, osOnlineService.Name, osOnlineService.AccountId, osOnlineService.PackageId, osOnlineService.PlanTemplateId, osOnlineService.CreationDateUTC, osOnlineService.LastModifiedDateUTC))
                End If
            Next
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' Reads every online service attached to a plan template, whatever its type, and appends each
    ''' one as an OnlineService to the caller's list; GetDomains depends on this method for its
    ''' data.
    ''' </summary>
    Friend Shared Function GetOnlineServices(ByVal PlanTemplateId As Integer, ByRef OnlineServicesRef As HelmObjectList(Of OnlineService)) As Result
#Region "Variables"
        GetOnlineServices = New Result

        Dim cnnConnection As New SqlConnection
        Dim drdReader As IDataReader = Nothing
        Dim intReturnValue As Integer
        Dim intOnlineServiceId As Integer
        Dim intOnlineServiceTypeCode As Integer
        Dim strName As String
        Dim intAccountId As Integer
        Dim intPackageId As Integer
        Dim intPlanTemplateId As Integer
        Dim ptdCreationDate As DateTime
        Dim ptdLastModifiedDate As DateTime

        Dim osOnlineService As OnlineService = Nothing
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "GetOnlineServices", String.Format("Attempting to retrieve Online Services from the database."))

        cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cnnConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetOnlineServices", String.Format("Executing stored procedure OnlineServicesGetByPlanTemplateId " &
                "with parameters (@PlanTemplateId: {0}).", PlanTemplateId))

            intReturnValue = Helm4DB.OnlineServicesGetByPlanTemplateId(cnnConnection, PlanTemplateId, drdReader)

            If intReturnValue = 0 Then
                While drdReader.Read()
                    intOnlineServiceId = CInt(drdReader.Item("OnlineServiceId"))
                    ' The service type is read as an integer code and passed to OnlineService;
                    ' GetDomains later compares it through OnlineServiceType.Code.
                    intOnlineServiceTypeCode = CInt(drdReader.Item("OnlineServiceTypeCode"))
                    strName = CStr(drdReader.Item("Name"))
                    intAccountId = CInt(drdReader.Item("AccountId"))
                    intPackageId = CInt(drdReader.Item("PackageId"))
                    intPlanTemplateId = CInt(drdReader.Item("PlanTemplateId"))
                    ptdCreationDate = New DateTime(CLng(drdReader.Item("CreationDate")), DateTimeKind.Utc)
                    ptdLastModifiedDate = New DateTime(CLng(drdReader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    osOnlineService = New OnlineService(intOnlineServiceId, intOnlineServiceTypeCode, strName, _
                        intAccountId, intPackageId, intPlanTemplateId, ptdCreationDate, ptdLastModifiedDate)

                    OnlineServicesRef.Add(osOnlineService)
                End While
                drdReader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetOnlineServices", String.Format("The stored procedure OnlineServicesGetByPlanTemplateId executed " & _
                    "successfully."))

                ' Success is set only after the loop completes, so when GetDomains sees Success it
                ' is filtering the full list of rows.
                GetOnlineServices.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=OnlineServicesGetByPlanTemplateId")
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "GetOnlineServices", String.Format("The stored procedure OnlineServicesGetByPlanTemplateId failed " & _
                "with the following exceptions..."))
            GetOnlineServices.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "Generic", _
                "storedprocedurename=OnlineServicesGetByPlanTemplateId")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetOnlineServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        err.Procedure, err.Number, err.Message))
            Next

            GetOnlineServices.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to retrieve Online Services for Plan Template Id {0}: {1}", _
                PlanTemplateId, ex.StackTrace)
        Finally
            If Not drdReader Is Nothing Then
                drdReader.Dispose()
            End If

            If cnnConnection.State = ConnectionState.Open Then
                cnnConnection.Close()
                cnnConnection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a PlanTemplate to the database, choosing insert or update from the object's flags.
    ''' IsNew takes the PlanTemplateAdd path; otherwise IsDirty takes PlanTemplateUpdate. A template
    ''' that is neither returns a Result with no response set and makes no database call. For
    ''' example, IsNew True and IsDirty True runs only the insert, because the branches exclude each
    ''' other.
    ''' </summary>
    Friend Shared Function Save(ByRef PlanTemplateRef As PlanTemplate) As Result
#Region "Variables"
        Save = New Result

        Dim cnnConnection As New SqlConnection
        ' The parameter text built below is used only in the debug log; the real values go to
        ' Helm4DB as separate typed arguments, so this string never reaches SQL.
        Dim stbStoredProcedureParameters As New StringBuilder
        Dim intReturnValue As Integer
        Dim intPlanTemplateId As Integer
        Dim intRowsAffected As Integer
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "Save", String.Format("Attempting to save Plan Template data to the database."))

        If PlanTemplateRef.IsNew Then
            'The template is NEW and needs added to the database
            cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                stbStoredProcedureParameters.AppendFormat("(@AccountId: {0}, @PackageId: {1}, ", _
                    PlanTemplateRef.AccountId, PlanTemplateRef.PackageId)
                stbStoredProcedureParameters.AppendFormat("@Name: {0}, @ResourcesInherited: {1}, ", _
                    PlanTemplateRef.Name, PlanTemplateRef.ResourcesInherited)
                stbStoredProcedureParameters.AppendFormat("@ProvisioningInherited: {0}, @TemplatesInherited: {1}, ", _
                    PlanTemplateRef.ProvisioningInherited, PlanTemplateRef.IsDnsTemplatesInherited)
                ' On insert only CreationDateUTC is sent, as ticks; the last-modified date is not
                ' an argument of PlanTemplateAdd here.
                stbStoredProcedureParameters.AppendFormat("@CreationDate: {0})", _
                    PlanTemplateRef.CreationDateUTC.Ticks)

                cnnConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", String.Format("Executing stored procedure PlanTemplateAdd with parameters {0}.", _
                        stbStoredProcedureParameters.ToString()))

                ' The new id comes back through intPlanTemplateId and is reported only as the
                ' Result's integer value; this method does not assign it to
                ' PlanTemplateRef.PlanTemplateId.
                intReturnValue = Helm4DB.PlanTemplateAdd(cnnConnection, PlanTemplateRef.AccountId, PlanTemplateRef.PackageId, PlanTemplateRef.Name, _
                    PlanTemplateRef.ResourcesInherited, PlanTemplateRef.ProvisioningInherited, PlanTemplateRef.IsDnsTemplatesInherited, _
                    PlanTemplateRef.CreationDateUTC.Ticks, intPlanTemplateId, intRowsAffected)

                If intReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", String.Format("The stored procedure PlanTemplateAdd executed successfully."))

                    Save.SetResponse(ResponseStatus.Success, 2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateAdd")

                    Save.SetInteger(intPlanTemplateId)

                    ' Both flags are cleared only on a zero return, so after a failed insert the
                    ' object is still new and a later Save tries the insert again.
                    PlanTemplateRef.IsNew = False
                    PlanTemplateRef.IsDirty = False
                End If
            Catch ex As SqlException
                ' Only SqlException is caught; any other exception leaves Save after Finally
                ' closes the connection, with IsNew and IsDirty unchanged.
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", String.Format("The stored procedure PlanTemplateAdd failed with the following " &
                        "exceptions..."))
                Save.SetResponse(ResponseStatus.Failure, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanTemplateAdd")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                            err.Procedure, err.Number, err.Message))
                Next

                Save.AdvancedErrors = String.Format( _
                    "An exception occurred while attempting to add a Plan Template: {0}", ex.StackTrace)
            Finally
                If cnnConnection.State = ConnectionState.Open Then
                    cnnConnection.Close()
                    cnnConnection.Dispose()
                End If
            End Try
        ElseIf PlanTemplateRef.IsDirty Then
            'the template is Dirty and needs updated
            cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

            ' The update path builds its own log text in the same StringBuilder; because the
            ' branches exclude each other, the builder is still empty at this point.
            Try
                stbStoredProcedureParameters.AppendFormat("(@PlanTemplateId: {0}, @AccountId: {1}, ", _
                    PlanTemplateRef.PlanTemplateId, PlanTemplateRef.AccountId)
                stbStoredProcedureParameters.AppendFormat("@PackageId: {0}, @Name: {1}, ", _
                    PlanTemplateRef.PackageId, PlanTemplateRef.Name)
                stbStoredProcedureParameters.AppendFormat("@ResourcesInherited: {0}, @ProvisioningInherited: {1}, ", _
                    PlanTemplateRef.ResourcesInherited, PlanTemplateRef.ProvisioningInherited)
                ' The update sends LastModifiedDateUTC exactly as it is stored on the object; Save
                ' does not refresh it, so the caller must set it first if the stored timestamp
                ' should change.
                stbStoredProcedureParameters.AppendFormat("@TemplatesInherited: {0}, @LastModifiedDate: {1})", _
                    PlanTemplateRef.IsDnsTemplatesInherited, PlanTemplateRef.LastModifiedDateUTC.Ticks)

                cnnConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", String.Format("Executing stored procedure PlanTemplateUpdate with parameters {0}.", _
                        stbStoredProcedureParameters.ToString()))

                ' Success depends only on the returned status; the rows-affected value filled in
                ' here is not consulted afterwards.
                intReturnValue = Helm4DB.PlanTemplateUpdate(cnnConnection, PlanTemplateRef.PlanTemplateId, PlanTemplateRef.AccountId, PlanTemplateRef.PackageId, _
                    PlanTemplateRef.Name, PlanTemplateRef.ResourcesInherited, PlanTemplateRef.ProvisioningInherited, PlanTemplateRef.IsDnsTemplatesInherited, _
                    PlanTemplateRef.LastModifiedDateUTC.Ticks, intRowsAffected)

                If intReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", String.Format("The stored procedure PlanTemplateUpdate executed successfully."))

                    Save.SetResponse(ResponseStatus.Success, 2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PlanTemplateUpdate")

                    ' For an update the Result's integer is the object's existing id, matching the
                    ' insert branch, which returns the new id, so callers can read the id from the
                    ' Result after either path.
                    Save.SetInteger(PlanTemplateRef.PlanTemplateId)

                    ' Clearing IsDirty only on a zero return keeps the object marked for another
                    ' update attempt if this one fails.
                    PlanTemplateRef.IsNew = False
                    PlanTemplateRef.IsDirty = False
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", String.Format("The stored procedure PlanTemplateUpdate failed with the following " &
                        "exceptions..."))
                Save.SetResponse(ResponseStatus.Failure, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=PlanTemplateUpdate")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                            err.Procedure, err.Number, err.Message))
                Next

                Save.AdvancedErrors = String.Format( _
                    "An exception occurred while attempting to update a Plan Template: {0}", ex.StackTrace)
            Finally
                If cnnConnection.State = ConnectionState.Open Then
                    cnnConnection.Close()
                    cnnConnection.Dispose()
                End If
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes the stored row for the template's id. The PlanTemplateRef object itself is not
    ''' changed: its id, IsNew and IsDirty stay as they were after the delete.
    ''' </summary>
    Friend Shared Function Delete(ByRef PlanTemplateRef As PlanTemplate) As Result
#Region "Variables"
        Delete = New Result

        Dim cnnConnection As New SqlConnection
        Dim intReturnValue As Integer
        Dim intRowsAffected As Integer
#End Region

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
            "Delete", String.Format("Attempting to delete a Plan Template from the database."))

        cnnConnection.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            cnnConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "Delete", String.Format("Executing stored procedure PlanTemplateDelete with parameters " & _
                "(@PlanTemplateId: {0}).", PlanTemplateRef.PlanTemplateId))

            ' As with the update, success depends only on the procedure's return value, not on the
            ' rows-affected count.
            intReturnValue = Helm4DB.PlanTemplateDelete(cnnConnection, PlanTemplateRef.PlanTemplateId, intRowsAffected)

            If intReturnValue = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Delete", String.Format("The stored procedure PlanTemplateDelete executed successfully."))

                Delete.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=PlanTemplateDelete")

                ' The integer value is the id that was asked to be deleted, taken from the object
                ' and not confirmed by the database.
                Delete.SetInteger(PlanTemplateRef.PlanTemplateId)
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "Delete", String.Format("The stored procedure PlanTemplateDelete failed with the following " &
                    "exceptions..."))
            Delete.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PlanTemplateDelete")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        err.Procedure, err.Number, err.Message))
            Next

            Delete.AdvancedErrors = String.Format( _
                "An exception occurred while attempting to delete a Plan Template: {0}", ex.StackTrace)
        Finally

            ' No reader is used here, so closing the connection is the only cleanup needed.
            If cnnConnection.State = ConnectionState.Open Then
                cnnConnection.Close()
                cnnConnection.Dispose()
            End If
        End Try
    End Function
#End Region

End Class
