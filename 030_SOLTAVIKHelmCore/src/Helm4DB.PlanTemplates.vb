' Wraps the plan, plan-template, limit and provisioning stored procedures in shared functions on
' the Helm4DB partial class. Each function builds a new SqlCommand on the caller's already-open
' connection and calls the procedure with the same name as the function. It binds its arguments as
' typed parameters, runs the procedure, and returns the procedure's integer RETURN value as the
' function result. Query functions pass the raw SqlDataReader through BufferReader and hand the
' result back in the ByRef dr argument. Write functions return the ExecuteNonQuery row count in
' RecordsAffected, plus any generated id in a ByRef argument. No state is kept between calls;
' Option Strict Off relaxes narrowing checks file-wide, though every parameter value read back
' here is converted with an explicit CType.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports SOLTAVIK
Imports SOLTAVIK.Data
Imports SOLTAVIK.Security
Imports SOLTAVIK.SecurityClient
Imports SOLTAVIK.Constants
Imports SOLTAVIK.Common.BaseObjects
Imports SOLTAVIK.RemoteObjects
Imports SOLTAVIK.Exceptions
Imports SOLTAVIK.Helm.RegistrarBase.Data
Imports SOLTAVIK.Helm.GatewayBase.Data
Imports SOLTAVIK.Helm.Broker.Constants
Imports SOLTAVIK.Helm.Broker.Exceptions
Imports SOLTAVIK.Helm.Security.SecurityLogic


Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Opens a reader over the limits for one plan and one plan template. The connection must
    ''' already be open, or ExecuteReader throws InvalidOperationException. The caller owns dr
    ''' and must close it. CommandBehavior.Default means closing dr leaves the connection open
    ''' for the caller.
    ''' </summary>
    Public Shared Function PlanLimitsGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanId_param As Int32, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        ' A new command per call keeps parameter collections from leaking between calls and
        ' between threads sharing these shared functions.
        Dim cmd As New SqlCommand()
        ' The command is bound to the caller's connection but its Transaction is never set, so
        ' SqlClient refuses to execute it while a local transaction is pending on that connection.
        cmd.Connection = Connection
        ' CommandTimeout is counted in seconds for each execution; a value of 0 would make
        ' SqlClient wait without limit.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanLimitsGet"
        cmd.CommandType = CommandType.StoredProcedure
        ' Parameters.Add returns the new SqlParameter, so its Value is set in the same expression;
        ' the explicit Input direction on the following line restates the default.
        cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        cmd.Parameters("@PlanId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        ' This parameter receives whatever integer the procedure passes to RETURN; SqlClient
        ' matches a ReturnValue parameter by its direction rather than its name, so the name only
        ' serves the lookups below.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' SqlClient fills ReturnValue and Output parameters only once the SqlDataReader from
        ' ExecuteReader has been closed. The value read here therefore depends on BufferReader
        ' having consumed and closed that reader first. An unfilled Value is Nothing, which CType
        ' turns into 0, so a 0 result cannot be told apart from an unfilled one.
        PlanLimitsGet = CType(cmd.Parameters("@return").Value, Integer)

        ' These lines run only when execution did not throw; an exception from ExecuteReader
        ' propagates to the caller and skips this cleanup. Clearing before Dispose detaches each
        ' SqlParameter from this command.
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Writes one plan limit through the PlanLimitUpdate procedure. It passes the limit name, plan
    ''' id, provider guid, both type codes, the limit and usage amounts, the unlimited flag and
    ''' LastModifiedDate. It returns the RETURN code, with the affected-row count in
    ''' RecordsAffected, and needs no reader handling.
    ''' </summary>
    Public Shared Function PlanLimitUpdate( _
                        ByRef Connection As SqlConnection, _
                        ByVal LimitName_param As String, _
                        ByVal PlanId_param As Int32, _
                        ByVal ProviderGuid_param As Guid, _
                        ByVal ProviderTypeCode_param As Int32, _
                        ByVal OnlineServiceTypeCode_param As Int32, _
                        ByVal Limit_param As Int64, _
                        ByVal Usage_param As Int64, _
                        ByVal Unlimited_param As Boolean, _
                        ByVal LastModifiedDate_param As Int64, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanLimitUpdate"
        cmd.CommandType = CommandType.StoredProcedure
        ' VarChar is non-Unicode, so characters outside the server's code page may not survive.
        ' Size is left unset and inferred from the string's length. Passing Nothing leaves Value
        ' null, which SqlClient treats as not supplied rather than as DBNull, so the procedure
        ' uses its default or raises an error.
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        cmd.Parameters("@PlanId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        ' Limit and Usage are Int64 bound as BigInt, so the full 64-bit range reaches the
        ' procedure without narrowing.
        cmd.Parameters.Add("@Limit", SqlDbType.BigInt).Value = Limit_param
        cmd.Parameters("@Limit").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Usage", SqlDbType.BigInt).Value = Usage_param
        cmd.Parameters("@Usage").Direction = ParameterDirection.Input
        ' A Boolean bound as Bit is sent as 1 for True and 0 for False.
        cmd.Parameters.Add("@Unlimited", SqlDbType.Bit).Value = Unlimited_param
        cmd.Parameters("@Unlimited").Direction = ParameterDirection.Input
        ' LastModifiedDate travels as a raw Int64; nothing here converts it from or to a DateTime,
        ' so callers and the procedure must agree on its encoding.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the rows changed by every statement the procedure runs, or -1
        ' when the procedure sets NOCOUNT ON or changes no rows through DML, so -1 is not a
        ' failure signal. Unlike the reader functions, the RETURN value is already filled once
        ' this call returns.
        RecordsAffected = cmd.ExecuteNonQuery()
        PlanLimitUpdate = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over the packages of one plan. The reader-ownership rules are the same as
    ''' in PlanLimitsGet: the caller closes dr.
    ''' </summary>
    Public Shared Function PlanPackagesGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        ' Same command shape as PlanLimitsGet with a single @PlanId input, so the rows' filtering
        ' is entirely the procedure's.
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanPackagesGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        cmd.Parameters("@PlanId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' Read after BufferReader has received the reader, the ordering that PlanLimitsGet's
        ' return value also depends on.
        PlanPackagesGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader through the PlansGet procedure, passing one plan template id. The caller
    ''' closes dr, and the connection stays open afterward.
    ''' </summary>
    Public Shared Function PlansGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlansGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' When the procedure finds no rows, dr is still assigned and simply yields no records;
        ' only the RETURN code here can report anything further.
        PlansGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over the plans linked to one account id. The caller closes dr.
    ''' </summary>
    Public Shared Function PlansGetByAccountId( _
                        ByRef Connection As SqlConnection, _
                        ByVal AccountId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        ' The account id goes in as the sole input, so any difference from PlansGetByAccountRoleId
        ' lies in the procedure, not in this code.
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlansGetByAccountId"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlansGetByAccountId = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over the plans linked to one account role id. The caller closes dr.
    ''' </summary>
    Public Shared Function PlansGetByAccountRoleId( _
                        ByRef Connection As SqlConnection, _
                        ByVal AccountRoleId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        ' Identical in shape to PlansGetByAccountId except for the procedure name and the
        ' @AccountRoleId parameter; keep both in step when changing either.
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlansGetByAccountRoleId"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlansGetByAccountRoleId = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Takes the same single plan template id as PlansGet and differs from it only in the procedure
    ''' it calls. Any difference in the rows returned lies in those two procedures. The caller
    ''' closes dr.
    ''' </summary>
    Public Shared Function PlansGetByTemplateId( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlansGetByTemplateId"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlansGetByTemplateId = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Creates a plan template through the PlanTemplateAdd procedure and returns the new id through
    ''' PlanTemplateId_param. It also returns the RETURN code and the affected-row count. The three
    ''' Boolean inheritance flags are sent as Bit values.
    ''' </summary>
    Public Shared Function PlanTemplateAdd( _
                        ByRef Connection As SqlConnection, _
                        ByVal AccountId_param As Int32, _
                        ByVal PackageId_param As Int32, _
                        ByVal Name_param As String, _
                        ByVal ResourcesInherited_param As Boolean, _
                        ByVal ProvisioningInherited_param As Boolean, _
                        ByVal TemplatesInherited_param As Boolean, _
                        ByVal CreationDate_param As Int64, _
                        ByRef PlanTemplateId_param As Int32, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateAdd"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        cmd.Parameters("@PackageId").Direction = ParameterDirection.Input
        ' NVarChar keeps Unicode characters in the template name, unlike the VarChar limit names
        ' elsewhere in this class.
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ResourcesInherited", SqlDbType.Bit).Value = ResourcesInherited_param
        cmd.Parameters("@ResourcesInherited").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProvisioningInherited", SqlDbType.Bit).Value = ProvisioningInherited_param
        cmd.Parameters("@ProvisioningInherited").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@TemplatesInherited", SqlDbType.Bit).Value = TemplatesInherited_param
        cmd.Parameters("@TemplatesInherited").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput sends the caller's current value to the procedure as well. After execution
        ' the procedure's output overwrites the ByRef argument: a caller passing 0 gets back
        ' whatever id the procedure writes.
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ' If the procedure leaves the output NULL, Value is DBNull and CType throws
        ' InvalidCastException, so the RETURN code on the next line is never read.
        PlanTemplateId_param = CType(cmd.Parameters("@PlanTemplateId").Value, Integer)
        PlanTemplateAdd = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Gets a count through an output parameter rather than a reader. The resource id goes in and
    ''' the count comes back in PlanCount_param, alongside the RETURN code and RecordsAffected.
    ''' </summary>
    Public Shared Function PlanTemplateCountGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal ResourceId_param As Int32, _
                        ByRef PlanCount_param As Int32, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateCountGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param
        cmd.Parameters("@ResourceId").Direction = ParameterDirection.Input
        ' As InputOutput, the caller's incoming PlanCount_param is sent too, so the variable must
        ' hold a value even though only the returned value is meant to be used.
        cmd.Parameters.Add("@PlanCount", SqlDbType.Int).Value = PlanCount_param
        cmd.Parameters("@PlanCount").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ' The procedure's output replaces the caller's value; if it is left NULL, CType on DBNull
        ' throws InvalidCastException.
        PlanCount_param = CType(cmd.Parameters("@PlanCount").Value, Integer)
        PlanTemplateCountGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Deletes by plan template id through the PlanTemplateDelete procedure. RecordsAffected sums
    ''' the rows changed by every statement the procedure runs, so it can exceed 1, or be -1 under
    ''' NOCOUNT.
    ''' </summary>
    Public Shared Function PlanTemplateDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateDelete"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        PlanTemplateDelete = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over one plan template by id; the caller closes dr. An unknown id raises no
    ''' exception here and shows up only as an empty result or through the RETURN code.
    ''' </summary>
    Public Shared Function PlanTemplateGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlanTemplateGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over template limits matching a limit name, provider guid and the two type
    ''' codes. Its identifying arguments mirror those of PlanLimitUpdate, with PlanTemplateId in
    ''' place of PlanId. The caller closes dr.
    ''' </summary>
    Public Shared Function PlanTemplateLimitGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal LimitName_param As String, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByVal ProviderGuid_param As Guid, _
                        ByVal ProviderTypeCode_param As Int32, _
                        ByVal OnlineServiceTypeCode_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateLimitGet"
        cmd.CommandType = CommandType.StoredProcedure
        ' Bound as non-Unicode VarChar, the same type PlanLimitUpdate uses for limit names, so
        ' names written there compare the same way here.
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlanTemplateLimitGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over the limits of one plan template given only its id; PlanLimitsGet is the
    ''' variant that also takes a plan id. The caller closes dr.
    ''' </summary>
    Public Shared Function PlanTemplateLimitsGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateLimitsGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlanTemplateLimitsGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Adds one provisioning step to a plan template and returns its new id through
    ''' ProvisionId_param. RunOrder is passed through unchanged; this code neither checks it for
    ''' duplicates nor renumbers other steps.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionAdd( _
                        ByRef Connection As SqlConnection, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByVal ProviderMethodId_param As Int32, _
                        ByVal RunOrder_param As Int32, _
                        ByVal FriendlyName_param As String, _
                        ByVal CreationDate_param As Int64, _
                        ByRef ProvisionId_param As Int32, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionAdd"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@RunOrder", SqlDbType.Int).Value = RunOrder_param
        cmd.Parameters("@RunOrder").Direction = ParameterDirection.Input
        ' FriendlyName is NVarChar with its size inferred from the string; passing Nothing leaves
        ' the parameter not supplied.
        cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput: the caller's value is sent and then overwritten by the procedure's output,
        ' as with PlanTemplateAdd.
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ' Read before the RETURN code; a NULL output makes CType throw before the RETURN code is
        ' read.
        ProvisionId_param = CType(cmd.Parameters("@ProvisionId").Value, Integer)
        PlanTemplateProvisionAdd = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Deletes one provisioning step by id. Entries added through PlanTemplateProvisionParameterAdd
    ''' are not touched by this code; whether they go too is up to the procedure.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal ProvisionId_param As Int32, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionDelete"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        PlanTemplateProvisionDelete = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over one provisioning step. The caller closes dr.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal ProvisionId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        ' Same single-id reader shape as PlanTemplateGet, keyed here by the provision id returned
        ' from PlanTemplateProvisionAdd.
        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlanTemplateProvisionGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Attaches one parameter value to a provisioning step, addressed by ProvisionId and
    ''' ParameterId. No id comes back, so that pair is what PlanTemplateProvisionParameterGet and
    ''' PlanTemplateProvisionParameterDelete take to reach the same entry.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionParameterAdd( _
                        ByRef Connection As SqlConnection, _
                        ByVal ProvisionId_param As Int32, _
                        ByVal ParameterId_param As Int32, _
                        ByVal ParameterValue_param As String, _
                        ByVal CreationDate_param As Int64, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionParameterAdd"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
        ' The value is stored as NVarChar text whatever its meaning; size is left unset, so
        ' SqlClient infers it from each string's length.
        cmd.Parameters.Add("@ParameterValue", SqlDbType.NVarChar).Value = ParameterValue_param
        cmd.Parameters("@ParameterValue").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected reports what the procedure's statements changed; when the same pair is
        ' added twice, the outcome is decided by the procedure and shown only through this count
        ' or the RETURN code.
        RecordsAffected = cmd.ExecuteNonQuery()
        PlanTemplateProvisionParameterAdd = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Removes the entry addressed by the provision id and parameter id pair; RecordsAffected of 0
    ''' means the procedure changed no rows, for example when the pair does not exist.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionParameterDelete( _
                        ByRef Connection As SqlConnection, _
                        ByVal ProvisionId_param As Int32, _
                        ByVal ParameterId_param As Int32, _
                        ByRef RecordsAffected As Integer _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionParameterDelete"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        PlanTemplateProvisionParameterDelete = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over the entry for one provision id and parameter id pair; the caller closes
    ''' dr, and the connection stays open.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionParameterGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal ProvisionId_param As Int32, _
                        ByVal ParameterId_param As Int32, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionParameterGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        PlanTemplateProvisionParameterGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function


    ''' <summary>
    ''' Opens a reader over provisioning parameters, passing a provision id, a plan template id and
    ''' a module guid together. All three are sent on every call; how the procedure combines them is
    ''' not decided here. The caller closes dr.
    ''' </summary>
    Public Shared Function PlanTemplateProvisionParametersGet( _
                        ByRef Connection As SqlConnection, _
                        ByVal ProvisionId_param As Int32, _
                        ByVal PlanTemplateId_param As Int32, _
                        ByVal ModuleGuid_param As Guid, _
                        ByRef dr As IDataReader _
                        ) As Integer

        Dim cmd As New SqlCommand()
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PlanTemplateProvisionParametersGet"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ProvisionId", SqlDbType.Int).Value = ProvisionId_param
        cmd.Parameters("@ProvisionId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ModuleGuid", SqlDbType.UniqueIdentifier).Value = ModuleGuid_param
        cmd.Parameters("@ModuleGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Call executereader to return the datareader
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' As with every reader function here, this RETURN value is only filled once the underlying
        ' SqlDataReader has been closed inside BufferReader.
        PlanTemplateProvisionParametersGet = CType(cmd.Parameters("@return").Value, Integer)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If


    End Function

End Class
