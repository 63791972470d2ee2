' Reads and writes service DNS templates through Helm4DB stored-procedure wrappers, turning each
' outcome into a Result. Each database method opens its own SqlConnection from the HelmData
' connection string and calls one procedure. It treats error code 0 as Success with code 2, and it
' closes the connection in Finally. A SqlException becomes Failure code 3, with one log line per
' SqlError and the stack trace in AdvancedErrors. Only Create catches every exception type, and it
' reports code 1. Dates are stored as DateTime ticks and rebuilt as UTC on read.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Data.SqlClient
Imports System.Text

Friend NotInheritable Class ServiceDnsTemplateEngine

#Region "  Variables  "

    ' Standard Variables
    Private Const ClassName As String = "ServiceDnsTemplateEngine"

#End Region

#Region "  Constructor's  "

    ''' <summary>
    ''' Being a shared constructor, this runs once before the type is first used, not on every call.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "  Function's (Application)  "

    ''' <summary>
    ''' The new template gets the same UtcNow value for both its creation and last-modified dates.
    ''' The Result comes from the template's own Save. Any exception becomes Failure code 1, and
    ''' DnsServiceTemplateRef may already be assigned when that happens.
    ''' </summary>
    Friend Shared Function Create(ByVal ServiceId As Integer, ByVal IsDynamic As Boolean, ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As Enumerators.DnsTemplateTypeEnum, ByRef DnsServiceTemplateRef As ServiceDnsTemplate) As Result
        Dim dateUtc As DateTime = DateTime.UtcNow()
        Dim responseRef As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Service DNS Template.")

        Try
            ' The id -1 is passed because the row does not exist yet; the real identity comes from
            ' the insert.
            DnsServiceTemplateRef = New ServiceDnsTemplate(-1, ServiceId, IsDynamic, DnsRecordName, DnsRecordData, DnsRecordPreference, TemplateType, dateUtc, dateUtc)
            responseRef = DnsServiceTemplateRef.Save()

            ' Success and failure are only logged here; the caller decides from the returned
            ' Result.
            If responseRef.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Successfully created Service Dns Template (Identity: {0}, Service Id: {1}).", _
                    DnsServiceTemplateRef.DnsTemplateId, DnsServiceTemplateRef.ServiceId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Failed to create Service Dns Template for Service Id {0}.", ServiceId))
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                String.Format("The exception {0} occurred while attempting to create a " & _
                "Service Dns Template.", _
                ex.Message))

            'Return a General Error
            responseRef = New Result
            ' Code 1 separates an unexpected exception from the stored-procedure failure code 3
            ' used elsewhere in this class.
            responseRef.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            responseRef.AdvancedErrors = String.Format("The following exception occurred while " & _
                "attempting to create a Service Dns Template: {0}.", ex.StackTrace)
        End Try

        Return responseRef
    End Function

#End Region

#Region "  Function's (Private)  "

    ''' <summary>
    ''' Fills ServiceDnsTemplateRef only when the procedure returns a row. With no row, the Result
    ''' is still Success and the reference keeps whatever the caller passed in, which is why the
    ''' collection checks for Nothing as well as the status.
    ''' </summary>
    Friend Shared Function GetDnsTemplate(ByVal DnsTemplateId As Integer, ByRef ServiceDnsTemplateRef As ServiceDnsTemplate) As Result
        Dim responseRef As New Result
        Dim cnn As New SqlConnection
        Dim dr As IDataReader = Nothing
        Dim errorCode As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplate", "Attempting to retrieve a Service Dns Template from the database.")

        ' This line sits outside Try, and the Try catches only SqlException, so any other
        ' exception here or below propagates to the caller after Finally runs.
        cnn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            cnn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplate", _
                String.Format("Executing stored procedure ServiceDnsTemplateGet with parameters (@DnsTemplateId: {0}).", _
                DnsTemplateId))

            ' The wrapper hands back the open reader through the ByRef dr.
            errorCode = Helm4DB.ServiceDnsTemplateGet(cnn, DnsTemplateId, dr)

            ' A nonzero error code calls no SetResponse, so the caller receives the Result in the
            ' state New Result left it.
            If errorCode = 0 Then
                If dr.Read() Then
                    ' Columns are cast directly, so a DBNull in any of them throws
                    ' InvalidCastException, which this method does not catch. The dates are stored
                    ' as ticks: a stored 0 becomes 0001-01-01 00:00 UTC.
                    ServiceDnsTemplateRef = New ServiceDnsTemplate( _
                        CInt(dr("DnsTemplateId")), CInt(dr("ServiceId")), CBool(dr("IsDynamic")), _
                        CStr(dr("DnsRecordName")), CStr(dr("DnsRecordData")), CInt(dr("DnsRecordPreference")), _
                        CByte(dr("DnsTemplateType")), _
                        New DateTime(CLng(dr("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(dr("LastModifiedDate")), DateTimeKind.Utc))
                    ' The reader is closed early only after a successful read; Finally disposes it
                    ' in every case.
                    dr.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplate", _
                    "The stored procedure ServiceDnsTemplateGet executed successfully.")

                'SProc Call Successful
                responseRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServiceDnsTemplateGet")
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplate", _
                "The stored procedure ServiceDnsTemplateGet failed with the following exceptions...")

            'SProc Call Failure
            responseRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ServiceDnsTemplateGet")
            ' A single SqlException can carry several SqlError entries, and each one is logged
            ' separately.
            For Each sqlErr As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplate", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            'Append advanced error
            responseRef.AdvancedErrors = String.Format("An exception occurred while attempting " & _
                "to retrieve a Service Dns Template (Dns Template Id: {0}): {1}", _
                DnsTemplateId, ex.StackTrace)
        Finally
            ' The reader is disposed before the connection is closed, because it depends on that
            ' connection.
            If Not dr Is Nothing Then dr.Dispose()
            ' Close and Dispose run only when the connection actually reached the Open state.
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
                cnn.Dispose()
            End If
        End Try

        Return responseRef
    End Function

    ''' <summary>
    ''' Appends one template per returned row to the collection the caller supplies. That collection
    ''' must not be Nothing, and it is not cleared first. Zero rows still give Success with the
    ''' collection unchanged. If a cast fails partway through, the rows read before it stay in the
    ''' collection.
    ''' </summary>
    Friend Shared Function GetDnsTemplates(ByVal ServiceId As Integer, ByRef ServiceDnsTemplatesRef As ServiceDnsTemplateCollection) As Result
        Dim responseRef As New Result
        Dim cnn As New SqlConnection
        Dim dr As IDataReader = Nothing
        Dim errorCode As Integer
        Dim serviceDnsTemplateRef As ServiceDnsTemplate = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplates", "Attempting to retrieve Dns Templates from the database.")

        cnn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            cnn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplates", _
                String.Format("Executing stored procedure ServiceDnsTemplatesGet with parameters (@ServiceId: {0}).", _
                ServiceId))

            errorCode = Helm4DB.ServiceDnsTemplatesGet(cnn, ServiceId, dr)

            If errorCode = 0 Then
                Do While dr.Read()
                    ' The row mapping matches GetDnsTemplate, so a schema change has to be made in
                    ' both places.
                    serviceDnsTemplateRef = New ServiceDnsTemplate( _
                        CInt(dr("DnsTemplateId")), CInt(dr("ServiceId")), CBool(dr("IsDynamic")), _
                        CStr(dr("DnsRecordName")), CStr(dr("DnsRecordData")), CInt(dr("DnsRecordPreference")), _
                        CByte(dr("DnsTemplateType")), _
                        New DateTime(CLng(dr("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(dr("LastModifiedDate")), DateTimeKind.Utc))
                    ServiceDnsTemplatesRef.Add(serviceDnsTemplateRef)
                Loop
                ' The loop has consumed every row by the time the reader is closed; Finally then
                ' disposes it.
                dr.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplates", _
                    "The stored procedure ServiceDnsTemplatesGet executed successfully.")

                'SProc Call Successful
                responseRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServiceDnsTemplatesGet")
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplates", _
                "The stored procedure ServiceDnsTemplatesGet failed with the following exceptions...")

            'SProc Call Failure
            responseRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ServiceDnsTemplatesGet")
            For Each sqlErr As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDnsTemplates", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            'Append advanced error
            responseRef.AdvancedErrors = String.Format("An exception occurred while attempting " & _
                "to retrieve Dns Templates (Service Id: {0}): {1}", _
                ServiceId, ex.StackTrace)
        Finally
            If Not dr Is Nothing Then dr.Dispose()
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
                cnn.Dispose()
            End If
        End Try

        Return responseRef
    End Function

    ''' <summary>
    ''' Chooses insert when IsNew is set, otherwise update when IsDirty is set. If neither flag is
    ''' set, nothing touches the database and a fresh Result with no response set is returned. An
    ''' insert sends only CreationDateUTC ticks, while an update sends only LastModifiedDateUTC
    ''' ticks.
    ''' </summary>
    Friend Shared Function Save(ByRef ServiceDnsTemplateRef As ServiceDnsTemplate) As Result
        Dim responseRef As New Result
        Dim cnn As New SqlConnection
        Dim sb As New StringBuilder
        Dim identity As Integer
        Dim affectedRows As Integer
        Dim errorCode As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Service Dns Template data to the database.")

        'Execute Sproc
        If ServiceDnsTemplateRef.IsNew Then
            cnn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                'Just incase we need to log the params.
                sb.AppendFormat("(@ServiceId: {0}, @IsDynamic: {1}, ", _
                    ServiceDnsTemplateRef.ServiceId, ServiceDnsTemplateRef.IsDynamic)
                sb.AppendFormat("@DnsRecordName: {0},  @DnsRecordData: {1}, ", _
                    ServiceDnsTemplateRef.DnsRecordName, ServiceDnsTemplateRef.DnsRecordData)
                sb.AppendFormat("@DnsRecordPreference: {0}, @DnsTemplateType: {1}, ", _
                    ServiceDnsTemplateRef.DnsRecordPreference, ServiceDnsTemplateRef.TemplateType)
                sb.AppendFormat("@CreationDate: {0})", _
                    ServiceDnsTemplateRef.CreationDateUTC.Ticks)

                cnn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure ServiceDnsTemplateAdd with parameters {0}.", _
                    sb.ToString))

                ' The wrapper returns identity and affectedRows through its last two arguments.
                errorCode = Helm4DB.ServiceDnsTemplateAdd(cnn, ServiceDnsTemplateRef.ServiceId, ServiceDnsTemplateRef.IsDynamic, _
                    ServiceDnsTemplateRef.DnsRecordName, ServiceDnsTemplateRef.DnsRecordData, ServiceDnsTemplateRef.DnsRecordPreference, _
                    ServiceDnsTemplateRef.TemplateType, ServiceDnsTemplateRef.CreationDateUTC.Ticks, identity, affectedRows)

                If errorCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure ServiceDnsTemplateAdd executed successfully.")

                    'SProc Call Successful
                    responseRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=ServiceDnsTemplateAdd")

                    ' The identity of the inserted row reaches the caller through the Result's
                    ' integer value.
                    responseRef.SetInteger(identity)

                    ' Both flags are cleared only when error code 0 comes back, so a failed save
                    ' leaves the template marked for the next Save.
                    ServiceDnsTemplateRef.IsNew = False
                    ServiceDnsTemplateRef.IsDirty = False
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure ServiceDnsTemplateAdd failed with the following exceptions...")

                'SProc Call Failure
                responseRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServiceDnsTemplateAdd")
                For Each sqlErr As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                'Append advanced error
                responseRef.AdvancedErrors = String.Format("An exception occurred while attempting to " & _
                    "add Service Dns Template: {0}", ex.StackTrace)
            Finally
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If
            End Try
        ElseIf ServiceDnsTemplateRef.IsDirty Then
            ' The update branch runs only for templates that are already stored, and it identifies
            ' the row by DnsTemplateId.
            cnn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try
                'Just incase we need to log the params.
                sb.AppendFormat("(@DnsTemplateId: {0}, @ServiceId: {1}, ", _
                    ServiceDnsTemplateRef.DnsTemplateId, ServiceDnsTemplateRef.ServiceId)
                sb.AppendFormat("@IsDynamic: {0}, @DnsRecordName: {1}, ", _
                    ServiceDnsTemplateRef.IsDynamic, ServiceDnsTemplateRef.DnsRecordName)
                sb.AppendFormat("@DnsRecordData: {0}, @DnsRecordPreference: {1}, ", _
                    ServiceDnsTemplateRef.DnsRecordData, ServiceDnsTemplateRef.DnsRecordPreference)
                sb.AppendFormat("@DnsTemplateType: {0}, @LastModifiedDate: {1})", _
                    ServiceDnsTemplateRef.TemplateType, ServiceDnsTemplateRef.LastModifiedDateUTC.Ticks)

                cnn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure ServiceDnsTemplateUpdate with parameters {0}.", _
                    sb.ToString))

                ' affectedRows is not examined, so an update that matches no row still returns
                ' Success when the error code is 0.
                errorCode = Helm4DB.ServiceDnsTemplateUpdate(cnn, ServiceDnsTemplateRef.DnsTemplateId, ServiceDnsTemplateRef.ServiceId, _
                    ServiceDnsTemplateRef.IsDynamic, ServiceDnsTemplateRef.DnsRecordName, ServiceDnsTemplateRef.DnsRecordData, _
                    ServiceDnsTemplateRef.DnsRecordPreference, ServiceDnsTemplateRef.TemplateType, ServiceDnsTemplateRef.LastModifiedDateUTC.Ticks, _
                    affectedRows)

                If errorCode = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure ServiceDnsTemplateUpdate executed successfully.")

                    'SProc Call Successful
                    responseRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                        "storedprocedurename=ServiceDnsTemplateUpdate")

                    ' The update returns the existing id, so callers read the id from the Result
                    ' the same way after an insert or an update.
                    responseRef.SetInteger(ServiceDnsTemplateRef.DnsTemplateId)

                    ServiceDnsTemplateRef.IsNew = False
                    ServiceDnsTemplateRef.IsDirty = False
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure ServiceDnsTemplateUpdate failed with the following exceptions...")

                'SProc Call Failure
                responseRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServiceDnsTemplateUpdate")
                For Each sqlErr As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
                Next

                'Append advanced error
                responseRef.AdvancedErrors = String.Format("An exception occurred while attempting to " & _
                    "update a Service Dns Template: {0}", ex.StackTrace)
            Finally
                If cnn.State = ConnectionState.Open Then
                    cnn.Close()
                    cnn.Dispose()
                End If
            End Try
        End If

        Return responseRef
    End Function

    ''' <summary>
    ''' Deletes by DnsTemplateId only. It leaves the template's IsNew and IsDirty flags unchanged
    ''' and does not remove the template from any collection. affectedRows is ignored, so deleting
    ''' an id that has no row still returns Success on error code 0.
    ''' </summary>
    Friend Shared Function Delete(ByRef ServiceDnsTemplateRef As ServiceDnsTemplate) As Result
        Dim responseRef As New Result
        Dim cnn As New SqlConnection
        Dim affectedRows As Integer
        Dim errorCode As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Service Dns Template from the database.")

        cnn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            cnn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Executing stored procedure ServiceDnsTemplateDelete with parameters (@DnsTemplateId: {0}).", _
                ServiceDnsTemplateRef.DnsTemplateId()))

            errorCode = Helm4DB.ServiceDnsTemplateDelete(cnn, ServiceDnsTemplateRef.DnsTemplateId(), affectedRows)

            If errorCode = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    "The stored procedure ServiceDnsTemplateDelete executed successfully.")

                'SProc Call Successful
                responseRef.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                    "storedprocedurename=ServiceDnsTemplateDelete")
                ' The deleted id is returned in the Result, matching the integer that Save
                ' returns.
                responseRef.SetInteger(ServiceDnsTemplateRef.DnsTemplateId())
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                "The stored procedure ServiceDnsTemplateDelete failed with the following exceptions...")

            'SProc Call Failure
            responseRef.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=ServiceDnsTemplateDelete")
            For Each sqlErr As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

            'Append advanced error
            responseRef.AdvancedErrors = String.Format("An exception occurred while attempting to " & _
                "delete a Service Dns Template: {0}", ex.StackTrace)
        Finally
            ' No reader is opened here, so only the connection needs cleanup.
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
                cnn.Dispose()
            End If
        End Try

        Return responseRef
    End Function

#End Region

End Class
