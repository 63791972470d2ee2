' Stores DNS templates that belong to plan templates and reads them back, through one shared
' engine obtained from GetInstance. Create builds an unsaved template and hands persistence to the
' template's own Save. GetDnsTemplate, GetDnsTemplates, Save and Delete each open a fresh
' SqlConnection from HelmData's connection string, call one Helm4DB stored-procedure wrapper, and
' close the connection in a Finally block. Each data method reports its outcome in a Result
' holding a status, a code, a resource key and, after a SQL failure, the stack trace in
' AdvancedErrors. Dates go to and from the database as UTC tick counts, and the template type goes
' as a byte.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Text


''' <summary>
''' The class is sealed and its constructor is private, so instances come only from GetInstance.
''' </summary>
Friend NotInheritable Class DnsTemplateEngine

#Region "Member Variables"
    ' We only need one instance of this object
    Private Shared _engine As DnsTemplateEngine
    Private Const ClassName As String = "DnsTemplateEngine"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only GetInstance calls this, so the debug entry is normally written once, on the first
    ''' request for the engine.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

    Friend Shared Function GetInstance() As DnsTemplateEngine
        ' The first call finds Nothing and builds the engine. Later calls skip the branch and
        ' return the stored instance.
        If _engine Is Nothing Then
            _engine = New DnsTemplateEngine()
        End If
        Return _engine
    End Function
#End Region

#Region "Public Methods"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a new DnsTemplate.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Function Create(ByVal PlanTemplateId As Integer, ByVal ResourceId As Integer, _
        ByVal DnsRecordName As String, ByVal DnsRecordData As String, _
        ByVal DnsRecordPreference As Integer, _
        ByVal TemplateType As DnsTemplateTypeEnum, _
        ByRef DnsTemplateRef As DnsTemplate) As Result

        Dim objResult As Result = Nothing
        ' The timestamp is read once, so a new template gets identical creation and last-modified
        ' dates, both in UTC.
        Dim dtNow As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
            "Create", "Attempting to create a DNS Template.")

        ' DnsTemplateRef is assigned before saving, with -1 as the id. The caller therefore
        ' receives the object even when Save reports a failure.
        Try
            ' Create a new DnsTemplate object.
            DnsTemplateRef = New DnsTemplate(-1, PlanTemplateId, ResourceId, DnsRecordName, DnsRecordData, DnsRecordPreference, _
                                             TemplateType, dtNow, dtNow)
            ' The Result comes from the template's own Save and is returned unchanged on both
            ' success and failure.
            objResult = DnsTemplateRef.Save()

            If objResult.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created DNS Template {0}.", DnsTemplateRef.DnsRecordName))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create DNS Template {0}.", DnsRecordName))
            End If
        Catch ex As Exception
            ' Unlike the other methods, Create catches every exception type, including one thrown
            ' while constructing the template, and turns it into a GeneralError Result.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                "Create", String.Format("The exception {0} occurred while attempting to create a DNS Template.", ex.Message))

            ' Create a general error result object and return it.
            objResult = New Result()
            objResult.SetResponse(ResponseStatus.GeneralError, _
                1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ' Only the stack trace goes into AdvancedErrors. The exception message reaches the log
            ' alone.
            objResult.AdvancedErrors = String.Format("The following exception occurred while " & _
                "attempting to create a DNS Template: {0}.", ex.StackTrace)
        End Try

        Return objResult
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get a DnsTemplate.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Function GetDnsTemplate(ByVal DnsTemplateId As Integer, ByRef DnsTemplateRef As DnsTemplate) As Result

        ' Starts as a bare Result. It gets a response only on a zero error number or on a
        ' SqlException; any other error number returns it as constructed.
        Dim objResult As New Result()
        Dim objConn As SqlConnection

        Dim objReader As IDataReader = Nothing
        Dim nErrNumber As Integer
        Dim objSqlException As SqlException
        Dim objSqlError As SqlError
        Dim dtCreationDate As DateTime
        Dim dtLastModifiedDate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
            "GetDnsTemplate", "Attempting to retrieve a DNS Template from the database.")

        ' The connection is built outside the Try, so an error while reading the connection string
        ' goes straight to the caller without a Result.
        objConn = New SqlConnection()
        objConn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            objConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplate", _
                String.Format("Executing stored procedure DnsTemplateGet with parameters (@DnsTemplateId: {0}).", _
                DnsTemplateId))

            ' The wrapper fills objReader. Only a return value of zero counts as success.
            nErrNumber = Helm4DB.DnsTemplateGet(objConn, DnsTemplateId, objReader)

            If nErrNumber = 0 Then

                ' Only the first row is read. When no row comes back, DnsTemplateRef keeps the
                ' value the caller passed in, and the Result still reports success.
                If objReader.Read() Then
                    ' Dates are stored as Int64 tick counts and rebuilt as UTC; for example,
                    ' 621355968000000000 ticks becomes 1970-01-01 00:00:00 UTC. The type column is
                    ' read as a byte and cast to DnsTemplateTypeEnum. A NULL in any column makes
                    ' the conversion throw InvalidCastException, which this method does not catch.
                    DnsTemplateRef = New DnsTemplate( _
                        CInt(objReader("DnsTemplateId")), _
                        CInt(objReader("PlanTemplateId")), _
                        CInt(objReader("ResourceId")), _
                        CStr(objReader("DnsRecordName")), _
                        CStr(objReader("DnsRecordData")), _
                        CInt(objReader("DnsRecordPreference")), _
                        CType(CByte(objReader("DnsTemplateType")), DnsTemplateTypeEnum), _
                        New DateTime(CLng(objReader("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(objReader("LastModifiedDate")), DateTimeKind.Utc))
                    objReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetDnsTemplate", "The stored procedure DnsTemplateGet executed successfully.")
                objResult.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DnsTemplateGet")

            End If

        Catch objSqlException
            ' Only SqlException is handled. Any other exception reaches the caller after the
            ' Finally block has run.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                "GetDnsTemplate", _
                "The stored procedure DnsTemplateGet failed with the following exceptions...")
            objResult.SetResponse(ResponseStatus.GeneralError, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=DnsTemplateGet")

            ' Each SqlError in the collection is logged separately, so a call that raises several
            ' errors produces several log entries after the summary line.
            For Each objSqlError In objSqlException.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetDnsTemplate", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    objSqlError.Procedure, objSqlError.Number, objSqlError.Message))
            Next

            objResult.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve a DNS Template: {0}", _
                objSqlException.StackTrace)
        Finally
            ' The reader is disposed whether or not it was closed above. This covers the no-row
            ' path and the exception path.
            If Not objReader Is Nothing Then
                objReader.Dispose()
            End If

            ' Close and Dispose run only while the connection is open. If Open threw, the state is
            ' not Open and neither call is made.
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

        Return objResult

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get all DnsTemplates for a Plan Template.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Function GetDnsTemplates(ByVal PlanTemplateId As Integer, ByRef DnsTemplatesRef As DnsTemplateCollection) As Result

        Dim objResult As New Result()
        ' The connection is created before the Try, as in GetDnsTemplate, so a failure reading the
        ' connection string is not turned into a Result.
        Dim objConn As New SqlConnection()

        Dim objReader As IDataReader = Nothing
        Dim objDnsTemplate As DnsTemplate = Nothing
        Dim nErrNumber As Integer
        Dim objSqlException As SqlException
        Dim objSqlError As SqlError
        Dim dtCreationDate As DateTime
        Dim dtLastModifiedDate As DateTime

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
            "GetDnsTemplates", "Attempting to retrieve DNS Templates from the database.")

        objConn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try
            objConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplates", _
                String.Format("Executing stored procedure DnsTemplatesGet with parameters (@PlanTemplateId: {0}).", _
                PlanTemplateId))

            ' The wrapper fills objReader with every template row for the plan template. A
            ' non-zero return leaves the Result bare.
            nErrNumber = Helm4DB.DnsTemplatesGet(objConn, PlanTemplateId, objReader)

            If nErrNumber = 0 Then

                ' Rows are appended to the caller's collection, which must already exist, since
                ' Add on Nothing throws a NullReferenceException. An empty result set leaves the
                ' collection as it was and still reports success.
                While objReader.Read()
                    ' The tick columns are converted before the template is built. A stored value
                    ' of 0 becomes 0001-01-01 00:00:00 UTC.
                    dtCreationDate = New DateTime(CLng(objReader("CreationDate")), DateTimeKind.Utc)
                    dtLastModifiedDate = New DateTime(CLng(objReader("LastModifiedDate")), DateTimeKind.Utc)
                    objDnsTemplate = New DnsTemplate( _
                        CInt(objReader("DnsTemplateId")), _
                        CInt(objReader("PlanTemplateId")), _
                        CInt(objReader("ResourceId")), _
                        CStr(objReader("DnsRecordName")), _
                        CStr(objReader("DnsRecordData")), _
                        CInt(objReader("DnsRecordPreference")), _
                        CType(CByte(objReader("DnsTemplateType")), DnsTemplateTypeEnum), _
                        dtCreationDate, _
                        dtLastModifiedDate)
                    DnsTemplatesRef.Add(objDnsTemplate)
                End While
                ' The reader is closed only after the last row, before success is recorded. The
                ' Finally block then disposes it.
                objReader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetDnsTemplates", "The stored procedure DnsTemplatesGet executed successfully.")
                objResult.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DnsTemplatesGet")
            End If

        Catch objSqlException
            ' As in the single-row read, only SqlException is converted into a GeneralError
            ' Result. A conversion error on any row propagates with the rows added so far still in
            ' the collection.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                "GetDnsTemplates", _
                "The stored procedure DnsTemplatesGet failed with the following exceptions...")
            objResult.SetResponse(ResponseStatus.GeneralError, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=DnsTemplatesGet")

            For Each objSqlError In objSqlException.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "GetDnsTemplates", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    objSqlError.Procedure, objSqlError.Number, objSqlError.Message))
            Next

            objResult.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve DNS Templates: {0}", _
                objSqlException.StackTrace)
        Finally
            If Not objReader Is Nothing Then
                objReader.Dispose()
            End If

            If objConn.State = ConnectionState.Open Then
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

        Return objResult

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Save a DnsTemplate.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Function Save(ByRef DnsTemplateRef As DnsTemplate) As Result

        Dim objResult As New Result()
        Dim objConn As New SqlConnection()
        Dim nErrNumber As Integer
        ' The builder only assembles the parameter text for the debug log. The stored procedure
        ' receives the values directly.
        Dim builder As New StringBuilder()
        Dim nId As Integer
        Dim nIdentity As Integer
        Dim objSqlException As SqlException
        Dim objSqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
            "Save", "Attempting to save DNS Template data to the database.")

        ' IsNew is checked first, so a template that is both new and dirty is inserted. A template
        ' that is neither goes to no database and returns the bare Result.
        If DnsTemplateRef.IsNew = True Then

            objConn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                ' In this log text TemplateType appears as its enum name, while the database call
                ' receives CByte of the same value.
                builder.AppendFormat("(@PlanTemplateId: {0}, @ResourceId: {1}, ", _
                    DnsTemplateRef.PlanTemplateId, DnsTemplateRef.ResourceId)
                builder.AppendFormat("@DnsRecordName: {0}, @DnsRecordData: {1}, ", _
                    DnsTemplateRef.DnsRecordName, DnsTemplateRef.DnsRecordData)
                builder.AppendFormat("@DnsRecordPreference: {0}, @TemplateType: {1}, ", _
                    DnsTemplateRef.DnsRecordPreference, DnsTemplateRef.TemplateType)
                ' The creation date is logged as ticks, the same Int64 that is passed to
                ' DnsTemplateAdd.
                builder.AppendFormat("@CreationDate: {0})", DnsTemplateRef.CreationDateUTC.Ticks)

                objConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", String.Format("Executing stored procedure DnsTemplateAdd with parameters {0}.", builder.ToString()))

                ' The insert sends only the creation ticks. The object's last-modified date is not
                ' passed to DnsTemplateAdd.
                nErrNumber = Helm4DB.DnsTemplateAdd(objConn, DnsTemplateRef.PlanTemplateId, _
                    DnsTemplateRef.ResourceId, DnsTemplateRef.DnsRecordName, _
                    DnsTemplateRef.DnsRecordData, DnsTemplateRef.DnsRecordPreference, _
                    CByte(DnsTemplateRef.TemplateType), DnsTemplateRef.CreationDateUTC.Ticks, _
                    nId, nIdentity)

                If nErrNumber = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", "The stored procedure DnsTemplateAdd executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, _
                        2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=DnsTemplateAdd")
                    ' The id produced by the insert reaches the caller through the Result's
                    ' integer. This method does not change the object's DnsTemplateId.
                    objResult.SetInteger(nId)
                    ' The flags are cleared only after a zero error number, so a failed insert
                    ' leaves the template new and the next Save tries the insert again.
                    DnsTemplateRef.IsNew = False
                    DnsTemplateRef.IsDirty = False
                End If

            Catch objSqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", _
                    "The stored procedure DnsTemplateAdd failed with the following exceptions...")
                objResult.SetResponse(ResponseStatus.GeneralError, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DnsTemplateAdd")

                For Each objSqlError In objSqlException.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        objSqlError.Procedure, objSqlError.Number, objSqlError.Message))
                Next

                objResult.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to add a DNS Template: {0}", _
                    objSqlException.StackTrace)
            Finally
                If objConn.State = ConnectionState.Open Then
                    objConn.Close()
                    objConn.Dispose()
                End If
            End Try
        ElseIf DnsTemplateRef.IsDirty = True Then
            objConn.ConnectionString = HelmData.GetInstance().GetConnStr()

            Try
                ' This branch runs only for an existing template marked dirty. Its log text
                ' includes DnsTemplateId, which identifies the row to change.
                builder.AppendFormat("(@DnsTemplateId: {0}, @PlanTemplateId: {1}, ", _
                    DnsTemplateRef.DnsTemplateId, DnsTemplateRef.PlanTemplateId)
                builder.AppendFormat("@ResourceId: {0} @DnsRecordName: {1}, ", _
                    DnsTemplateRef.ResourceId, DnsTemplateRef.DnsRecordName)
                builder.AppendFormat("@DnsRecordData: {0} @DnsRecordPreference: {1}, ", _
                    DnsTemplateRef.DnsRecordData, DnsTemplateRef.DnsRecordPreference)
                builder.AppendFormat("@DnsTemplateType: {0}, @LastModifiedDate: {1})", _
                    DnsTemplateRef.TemplateType, DnsTemplateRef.LastModifiedDateUTC.Ticks)

                objConn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", String.Format("Executing stored procedure DnsTemplateUpdate with parameters {0}).", builder.ToString()))

                ' The object's LastModifiedDateUTC is sent as it stands, converted to ticks. This
                ' method does not refresh it before the update.
                nErrNumber = Helm4DB.DnsTemplateUpdate(objConn, DnsTemplateRef.DnsTemplateId, DnsTemplateRef.PlanTemplateId, _
                    DnsTemplateRef.ResourceId, DnsTemplateRef.DnsRecordName, _
                    DnsTemplateRef.DnsRecordData, DnsTemplateRef.DnsRecordPreference, _
                    CByte(DnsTemplateRef.TemplateType), DnsTemplateRef.LastModifiedDateUTC.Ticks, _
                    nIdentity)

                If nErrNumber = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure DnsTemplateUpdate executed successfully.")
                    objResult.SetResponse(ResponseStatus.Success, _
                        2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=DnsTemplateUpdate")
                    ' The existing id is echoed in the Result, so callers read the id the same way
                    ' after an insert or an update.
                    objResult.SetInteger(DnsTemplateRef.DnsTemplateId)
                    DnsTemplateRef.IsNew = False
                    ' Clearing IsDirty after a successful update means a second Save with no
                    ' further changes writes nothing.
                    DnsTemplateRef.IsDirty = False
                End If
            Catch objSqlException
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Save", _
                    "The stored procedure DnsTemplateUpdate failed with the following exceptions...")
                objResult.SetResponse(ResponseStatus.GeneralError, _
                    3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                    "Generic", _
                    "storedprocedurename=DnsTemplateUpdate")

                For Each objSqlError In objSqlException.Errors
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                        "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        objSqlError.Procedure, objSqlError.Number, objSqlError.Message))
                Next

                objResult.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to update a DNS Template: {0}", _
                    objSqlException.StackTrace)
            Finally
                ' As in the insert branch, the connection is closed only if Open succeeded. Both
                ' branches share this single connection object.
                If objConn.State = ConnectionState.Open Then
                    objConn.Close()
                    objConn.Dispose()
                End If
            End Try
        End If

        Return objResult

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Delete a DnsTemplate.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Function Delete(ByRef DnsTemplateRef As DnsTemplate) As Result

        ' DnsTemplateRef is only read here. Its IsNew and IsDirty flags are left as they were
        ' after the delete.
        Dim objResult As New Result()
        Dim objConn As New SqlConnection()
        Dim nRowsAffected As Integer
        Dim nErrNumber As Integer
        Dim objSqlException As SqlException
        Dim objSqlError As SqlError

        Log.Debug("SOLTAVIK.Helm.Core.dll", _
            ClassName, "Delete", "Attempting to delete a DNS Template from the database.")
        objConn.ConnectionString = HelmData.GetInstance().GetConnStr()

        Try

            objConn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Executing stored procedure DnsTemplateDelete with parameters (@DnsTemplateId: {0}).", _
                DnsTemplateRef.DnsTemplateId))

            ' The wrapper fills nRowsAffected, but the count is not checked. Success depends only
            ' on the returned error number.
            nErrNumber = Helm4DB.DnsTemplateDelete(objConn, DnsTemplateRef.DnsTemplateId, nRowsAffected)

            If nErrNumber = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure DnsTemplateDelete executed successfully.")
                objResult.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=DnsTemplateDelete")
                ' The deleted template's id is returned in the Result, matching how Save reports
                ' the id it worked on.
                objResult.SetInteger(DnsTemplateRef.DnsTemplateId)
            End If
        Catch objSqlException
            ' Only SqlException is handled. Any other failure, such as a Nothing DnsTemplateRef,
            ' reaches the caller after Finally closes an open connection.
            Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                "Delete", _
                "The stored procedure DnsTemplateDelete failed with the following exceptions...")
            objResult.SetResponse(ResponseStatus.GeneralError, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=DnsTemplateDelete")

            For Each objSqlError In objSqlException.Errors
                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, _
                    "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    objSqlError.Procedure, objSqlError.Number, objSqlError.Message))
            Next

            objResult.AdvancedErrors = _
                String.Format("An exception occurred while attempting to delete a DNS Template: {0}", _
                objSqlException.StackTrace)
        Finally
            ' Close and Dispose follow the same rule as the other methods: they run only if the
            ' connection reached the Open state.
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
                objConn.Dispose()
            End If
        End Try

        Return objResult

    End Function

#End Region

End Class
