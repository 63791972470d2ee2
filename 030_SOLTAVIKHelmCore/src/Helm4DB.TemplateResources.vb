' These functions are thin wrappers over SQL Server stored procedures for plan templates, their
' provisioning steps and parameters, their resources, plans, and per-account plugin data. Each one
' builds a fresh SqlCommand on the caller's connection and adds typed input parameters plus an
' "@return" ReturnValue parameter. Write calls run ExecuteNonQuery and report the row count
' through RecordsAffected. Read calls pass the ExecuteReader result through BufferReader and hand
' it back in dr. Every function then reads the procedure's integer return code, clears the
' parameters, disposes the command and returns that code, leaving the connection open and owned by
' the caller.
#If SQL2005 = "0" Then
Imports System.Data.OleDb
#Else
Imports System.Data.SqlClient
#End If

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.ReportEngine

Partial Public NotInheritable Class Helm4DB


#Region "PlanTemplateProvisionParameter"

    ''' <summary>
    ''' Sends one parameter value for one provisioning step to the procedure. The result is the
    ''' procedure's return code, and RecordsAffected receives the row count that ExecuteNonQuery
    ''' reports. Connection is passed ByRef but is never reassigned here, so the caller's reference
    ''' is left as it was.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionParameterUpdate(ByRef Connection As SqlConnection, ByVal ProvisionId_param As Integer, ByVal ParameterId_param As Integer, ByVal ParameterValue_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        ' COMMAND_TIMEOUT is shared by every function in this class. SqlCommand.CommandTimeout
        ' counts in seconds, and 0 means wait without limit, so changing the constant changes
        ' every call here at once.
        Command.CommandTimeout = COMMAND_TIMEOUT
        ' With CommandType.StoredProcedure, CommandText is taken as a procedure name, not as SQL
        ' text, so it must match the procedure's name in the database exactly.
        Command.CommandText = "PlanTemplateProvisionParameterUpdate"
        Command.CommandType = CommandType.StoredProcedure

        ' SqlClient binds stored procedure parameters by name, so the order of these Add calls
        ' does not matter. Each "@..." string must match a parameter the procedure declares, or
        ' the call fails when it runs.
        Command.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        Command.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        Command.Parameters("@ParameterId").Direction = ParameterDirection.Input
        ' No size is given for the NVarChar parameter, so SqlClient takes it from the string's
        ' length. A value of Nothing is not DBNull.Value: SqlClient leaves such a parameter out,
        ' and the procedure then uses its default or raises a missing-parameter error.
        Command.Parameters.Add("@ParameterValue", SqlDbType.NVarChar).Value = ParameterValue_param
        Command.Parameters("@ParameterValue").Direction = ParameterDirection.Input
        ' The Long goes into BigInt with no conversion, so the whole 64-bit range reaches the
        ' procedure unchanged.
        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        ' No value is set on "@return" because SqlClient fills it after execution. The lookups
        ' further down use the same "@return" string, so a rename must change them all together.
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery needs an open connection and throws otherwise. For a stored procedure it
        ' returns the total rows touched by its INSERT, UPDATE and DELETE statements, for example
        ' 1 when one parameter row is updated. It returns -1 when the procedure runs with SET
        ' NOCOUNT ON, so callers should not read -1 as an error.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            ' Clearing and disposing release only the command. The connection stays open for the
            ' caller's next call.
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        ' The value is whatever the procedure passes to RETURN. SQL Server returns 0 for a
        ' procedure that ends without an explicit RETURN.
        Return retVal
    End Function

#End Region


#Region "PlanTemplateProvisionServiceParameters"

    ''' <summary>
    ''' Opens a reader over the service parameters of one provision for one service. The caller
    ''' owns dr and must close it.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionServiceParametersGet(ByRef Connection As SqlConnection, ByVal ServiceId_param As Integer, ByVal ProvisionId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Reads the parameter rows of one provision for one service. The order of the arguments is
        ' ServiceId then ProvisionId, which is the reverse of the update above. Both are Integer,
        ' so swapped arguments at a call site compile without warning.
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateProvisionServiceParametersGet"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        Command.Parameters("@ServiceId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        Command.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default leaves the connection open when the reader closes, so the caller
        ' may keep using it. SqlClient fills a ReturnValue parameter only after the reader from
        ' ExecuteReader has been closed, so reading "@return" must stay after BufferReader has
        ' returned.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            ' The reader returned in dr is what BufferReader produced. The command disposed here
            ' is not needed again by this function.
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        ' For a read, the return code is separate from the rows. An empty result set and a
        ' non-zero code can arrive together, so callers should check both.
        Return retVal
    End Function

#End Region


#Region "PlanTemplateProvisions"

    ''' <summary>
    ''' Opens a reader over the provisioning steps of one plan template. As with every reader
    ''' here, the caller must close dr.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionsGet(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Reads the provisioning steps of one plan template, looked up by its id alone. An id that
        ' matches nothing still completes normally, and dr then holds whatever rows the procedure
        ' returns.
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateProvisionsGet"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The order here is the same as in the other readers. The reader is opened, then
        ' BufferReader is applied, then "@return" is read, because the return value is only filled
        ' once the underlying reader is closed.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        ' The caller gets back the procedure's code. The rows themselves arrive through dr, not
        ' through this return value.
        Return retVal
    End Function

    ''' <summary>
    ''' Updates one provisioning step. It can move the step to a template id, change its run order
    ''' and friendly name, and stamp the modification date.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionUpdate(ByRef Connection As SqlConnection, ByVal ProvisionId_param As Integer, ByVal PlanTemplateId_param As Integer, ByVal RunOrder_param As Integer, ByVal FriendlyName_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateProvisionUpdate"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        Command.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        ' RunOrder is passed as given, with no range or uniqueness check here. Negative or
        ' duplicate orders reach the procedure, and its own rules decide what is accepted.
        Command.Parameters.Add("@RunOrder", SqlDbType.Int).Value = RunOrder_param
        Command.Parameters("@RunOrder").Direction = ParameterDirection.Input
        ' The friendly name follows the same NVarChar rules as the other strings: the size is
        ' taken from the value, and Nothing means the parameter is omitted.
        Command.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        Command.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count is reported as ExecuteNonQuery gives it. A step id that matches no row
        ' gives 0, or -1 under NOCOUNT.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        ' The procedure's return code is handed back unchanged.
        Return retVal
    End Function

#End Region


#Region "PlanTemplateResources"

    ''' <summary>
    ''' Links one resource to one plan template with four Boolean options and a creation date. The
    ''' shape matches PlanTemplateResourceUpdate except that this one takes a creation date where
    ''' the update takes a last-modified date.
    ''' </summary>
    Public Shared Function PlanTemplateResourceAdd(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByVal ResourceId_param As Integer, ByVal AllowStaticIPs_param As Boolean, ByVal IsPrimary_param As Boolean, ByVal CollectBandwidth_param As Boolean, ByVal CollectDiskspace_param As Boolean, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateResourceAdd"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Command.Parameters("@ResourceId").Direction = ParameterDirection.Input
        ' A Boolean bound to a Bit parameter is sent as 1 for True and 0 for False. Being a value
        ' type, it can never be Nothing or null here.
        Command.Parameters.Add("@AllowStaticIPs", SqlDbType.Bit).Value = AllowStaticIPs_param
        Command.Parameters("@AllowStaticIPs").Direction = ParameterDirection.Input
        Command.Parameters.Add("@IsPrimary", SqlDbType.Bit).Value = IsPrimary_param
        Command.Parameters("@IsPrimary").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CollectBandwidth", SqlDbType.Bit).Value = CollectBandwidth_param
        Command.Parameters("@CollectBandwidth").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CollectDiskspace", SqlDbType.Bit).Value = CollectDiskspace_param
        Command.Parameters("@CollectDiskspace").Direction = ParameterDirection.Input
        ' CreationDate is the only date sent by this add call. Any last-modified value is left to
        ' the procedure.
        Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' On success RecordsAffected is usually 1. If the procedure inserts nothing, for example
        ' for an existing pair under its own rules, the count says so, or it is -1 under NOCOUNT.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Removes a single template-resource link, identified by the pair of template id and resource
    ''' id.
    ''' </summary>
    Public Shared Function PlanTemplateResourceDelete(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByVal ResourceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateResourceDelete"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Command.Parameters("@ResourceId").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A pair that does not exist is not an error here. RecordsAffected comes back 0, or -1
        ' under NOCOUNT, and the return code is whatever the procedure chooses.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reads one template-resource link by the same pair key that PlanTemplateResourceDelete uses.
    ''' </summary>
    Public Shared Function PlanTemplateResourceGet(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByVal ResourceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateResourceGet"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Command.Parameters("@ResourceId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The return value is read after the reader is buffered, for the same ReturnValue timing
        ' reason as in the other readers.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' This delete is keyed by the template id only, unlike PlanTemplateResourceDelete which also
    ''' takes a resource id. It therefore acts on every row the procedure matches for that template,
    ''' and RecordsAffected can be greater than 1.
    ''' </summary>
    Public Shared Function PlanTemplateResourcesDelete(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateResourcesDelete"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' For example, a template linked to three resources would report 3 here when the procedure
        ' deletes them all and NOCOUNT is off.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reads all resource links for one template. It is the list counterpart of
    ''' PlanTemplateResourceGet.
    ''' </summary>
    Public Shared Function PlanTemplateResourcesGet(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateResourcesGet"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' As in the other readers, dr holds the BufferReader result and must be closed by the
        ' caller.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Rewrites the four options on one existing template-resource link, identified by template id
    ''' and resource id, and stamps LastModifiedDate.
    ''' </summary>
    Public Shared Function PlanTemplateResourceUpdate(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByVal ResourceId_param As Integer, ByVal AllowStaticIPs_param As Boolean, ByVal IsPrimary_param As Boolean, ByVal CollectBandwidth_param As Boolean, ByVal CollectDiskspace_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateResourceUpdate"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Command.Parameters("@ResourceId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@AllowStaticIPs", SqlDbType.Bit).Value = AllowStaticIPs_param
        Command.Parameters("@AllowStaticIPs").Direction = ParameterDirection.Input
        Command.Parameters.Add("@IsPrimary", SqlDbType.Bit).Value = IsPrimary_param
        Command.Parameters("@IsPrimary").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CollectBandwidth", SqlDbType.Bit).Value = CollectBandwidth_param
        Command.Parameters("@CollectBandwidth").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CollectDiskspace", SqlDbType.Bit).Value = CollectDiskspace_param
        Command.Parameters("@CollectDiskspace").Direction = ParameterDirection.Input
        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A pair with no existing row gives 0, or -1 under NOCOUNT. Nothing here adds the link, so
        ' PlanTemplateResourceAdd must be called first.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

#End Region


#Region "PlanTemplates"

    ''' <summary>
    ''' Lists plan templates filtered by a resource id, not by a template id.
    ''' </summary>
    Public Shared Function PlanTemplatesGet(ByRef Connection As SqlConnection, ByVal ResourceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplatesGet"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        Command.Parameters("@ResourceId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The return code and the buffered rows are independent, so a caller may get rows together
        ' with a non-zero code.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Lists the plan templates for one package id. The caller closes dr.
    ''' </summary>
    Public Shared Function PlanTemplatesGetByPackageId(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByRef dr As IDataReader) As Integer
        ' The package id is the only filter sent to the procedure.
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplatesGetByPackageId"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        Command.Parameters("@PackageId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Reading "@return" after this line depends on the underlying SqlDataReader already being
        ' closed, just as in the other readers.
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    Public Shared Function PlanTemplateUpdate(ByRef Connection As SqlConnection, ByVal PlanTemplateId_param As Integer, ByVal AccountId_param As Integer, ByVal PackageId_param As Integer, ByVal Name_param As String, ByVal ResourcesInherited_param As Boolean, ByVal ProvisioningInherited_param As Boolean, ByVal TemplatesInherited_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanTemplateUpdate"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        Command.Parameters("@PackageId").Direction = ParameterDirection.Input
        ' Name follows the NVarChar rules used throughout: the size comes from the value, and
        ' Nothing means the parameter is omitted.
        Command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        Command.Parameters("@Name").Direction = ParameterDirection.Input
        ' The three inheritance flags are independent Bit parameters. Any combination of True and
        ' False values is passed through without checks.
        Command.Parameters.Add("@ResourcesInherited", SqlDbType.Bit).Value = ResourcesInherited_param
        Command.Parameters("@ResourcesInherited").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ProvisioningInherited", SqlDbType.Bit).Value = ProvisioningInherited_param
        Command.Parameters("@ProvisioningInherited").Direction = ParameterDirection.Input
        Command.Parameters.Add("@TemplatesInherited", SqlDbType.Bit).Value = TemplatesInherited_param
        Command.Parameters("@TemplatesInherited").Direction = ParameterDirection.Input
        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count tells whether the template id matched. 1 means the row was updated, 0
        ' means no such template, and -1 means NOCOUNT is on.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

#End Region


#Region "Plans"

    ''' <summary>
    ''' Updates one plan with eleven inputs, covering its template, name, availability, per-account
    ''' limit, date window, sharing and role flags, and LastModifiedDate.
    ''' </summary>
    Public Shared Function PlanUpdate(ByRef Connection As SqlConnection, ByVal PlanId_param As Integer, ByVal AccountId_param As Integer, ByVal PlanTemplateId_param As Integer, ByVal Name_param As String, ByVal Available_param As Boolean, ByVal LimitPerAccount_param As Integer, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal IsShared_param As Boolean, ByVal IsAvailableToAllRoles_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PlanUpdate"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        Command.Parameters("@PlanId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        Command.Parameters("@Name").Direction = ParameterDirection.Input
        Command.Parameters.Add("@Available", SqlDbType.Bit).Value = Available_param
        Command.Parameters("@Available").Direction = ParameterDirection.Input
        ' LimitPerAccount is sent as a plain Int, so any meaning given to 0 or to negative values
        ' is decided by the procedure, not here.
        Command.Parameters.Add("@LimitPerAccount", SqlDbType.Int).Value = LimitPerAccount_param
        Command.Parameters("@LimitPerAccount").Direction = ParameterDirection.Input
        ' StartDate and EndDate are sent as raw 64-bit values with no ordering check. A start
        ' later than the end reaches the procedure unchanged.
        Command.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        Command.Parameters("@StartDate").Direction = ParameterDirection.Input
        Command.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        Command.Parameters("@EndDate").Direction = ParameterDirection.Input
        Command.Parameters.Add("@IsShared", SqlDbType.Bit).Value = IsShared_param
        Command.Parameters("@IsShared").Direction = ParameterDirection.Input
        Command.Parameters.Add("@IsAvailableToAllRoles", SqlDbType.Bit).Value = IsAvailableToAllRoles_param
        Command.Parameters("@IsAvailableToAllRoles").Direction = ParameterDirection.Input
        Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected reflects only the procedure's data changes. It is 0 when PlanId matches
        ' no plan and NOCOUNT is off.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

#End Region


#Region "PluginData"

    ''' <summary>
    ''' Stores one property value for a plugin under an account. The value is addressed by plugin
    ''' Guid, category name, item name and property name.
    ''' </summary>
    Public Shared Function PluginDataAdd(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PluginGuid_param As Guid, ByVal CategoryName_param As String, ByVal ItemName_param As String, ByVal PropertyName_param As String, ByVal PropertyValue_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PluginDataAdd"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input
        ' A Guid is a structure, so this parameter always carries a value, unlike the string
        ' parameters that are dropped when they are Nothing.
        Command.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Command.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CategoryName", SqlDbType.NVarChar).Value = CategoryName_param
        Command.Parameters("@CategoryName").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ItemName", SqlDbType.NVarChar).Value = ItemName_param
        Command.Parameters("@ItemName").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        Command.Parameters("@PropertyName").Direction = ParameterDirection.Input
        ' PropertyValue is the only payload. The account, Guid, category, item and property name
        ' form the address that PluginDataDelete uses without the value.
        Command.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        Command.Parameters("@PropertyValue").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        Command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Whether a second add with the same address inserts, updates or fails is decided by the
        ' procedure. RecordsAffected reports the result.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reads the plugin data categories for one account and plugin Guid. It is the only plugin-data
    ''' reader in this file.
    ''' </summary>
    Public Shared Function PluginDataCategoriesGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PluginGuid_param As Guid, ByRef dr As IDataReader) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PluginDataCategoriesGet"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Command.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The return code becomes available only because the reader from ExecuteReader has been
        ' consumed by BufferReader before this function reads "@return".
        dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Deletes plugin data addressed by account, plugin Guid, category, item and property name.
    ''' These are the same keys as PluginDataAdd, without the value and the date.
    ''' </summary>
    Public Shared Function PluginDataDelete(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PluginGuid_param As Guid, ByVal CategoryName_param As String, ByVal ItemName_param As String, ByVal PropertyName_param As String, ByRef RecordsAffected As Integer) As Integer
        Dim Command As New SqlCommand
        Dim retVal As Integer

        Command.Connection = Connection
        Command.CommandTimeout = COMMAND_TIMEOUT
        Command.CommandText = "PluginDataDelete"
        Command.CommandType = CommandType.StoredProcedure

        Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        Command.Parameters("@AccountId").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        Command.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        Command.Parameters.Add("@CategoryName", SqlDbType.NVarChar).Value = CategoryName_param
        Command.Parameters("@CategoryName").Direction = ParameterDirection.Input
        Command.Parameters.Add("@ItemName", SqlDbType.NVarChar).Value = ItemName_param
        Command.Parameters("@ItemName").Direction = ParameterDirection.Input
        Command.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        Command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        Command.Parameters.Add("@return", SqlDbType.Int)
        Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If any of the three names is Nothing, SqlClient omits that parameter, and the
        ' procedure's default or error decides the outcome. An address that matches no row gives
        ' 0.
        RecordsAffected = Command.ExecuteNonQuery()

        ' Set output parameters
        retVal = Command.Parameters("@return").Value

        ' Clear the parameter list. All ADO.NET dBs cache based upon
        ' command and the collection of parameter information, if you
        ' change parameters - you get a new plan.
        If (Command IsNot Nothing) Then
            Command.Parameters.Clear()
            Command.Dispose()
        End If

        ' As with every function here, the integer code comes from the procedure, and the
        ' connection stays open for the caller.
        Return retVal
    End Function

#End Region


End Class
