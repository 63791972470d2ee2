' Shared wrappers that run SQL Server stored procedures for packages, package resources,
' permissions, plans, plan account roles and plan limits, each method calling the procedure of its
' own name. Every method builds a SqlCommand on the caller's connection, binds typed parameters by
' name along with a ReturnValue parameter, executes once, copies the results out and disposes the
' command. Write methods report row counts through the ByRef RecordsAffected, read methods hand
' rows back through the ByRef dr after passing the raw reader through BufferReader, and PlanAdd
' also returns the plan id through an InputOutput parameter. All of them return the procedure's
' RETURN status and share the COMMAND_TIMEOUT setting; none opens or closes the connection, so the
' caller owns its lifetime and the order of calls.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

#Region "DBHelper constant"
#End Region

''' <summary>
''' PackageResourceAdd()
''' </summary>
Public Shared Function PackageResourceAdd(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByVal ResourceId_param As Integer, ByVal AllowStaticIPs_param As Boolean, ByVal IsPrimary_param As Boolean, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

	' Runs PackageResourceAdd and returns the procedure's RETURN status, while RecordsAffected
	' receives the row count from ExecuteNonQuery; the two values are independent of each other.
	' Connection is ByRef but never reassigned, so the caller's variable is left as it was.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	' The command uses the caller's connection as it stands; it must already be open, because
	' SqlClient refuses to execute on a closed connection. No Transaction is assigned, so
	' SqlClient also rejects the call when the connection has a pending local SqlTransaction.
	Command.Connection = Connection
	' COMMAND_TIMEOUT is in seconds; when it runs out SqlClient raises a SqlException and none of
	' the statements after the execute call run.
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackageResourceAdd" 
	' With CommandType.StoredProcedure the parameters below bind by name, so each string such as
	' @PackageId must match the procedure's declared parameter exactly; the order of the Add calls
	' does not matter.
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param 
	Command.Parameters("@PackageId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param 
	Command.Parameters("@ResourceId").Direction = ParameterDirection.Input 
	' Booleans go out as Bit, so True arrives as 1 and False as 0.
	Command.Parameters.Add("@AllowStaticIPs", SqlDbType.Bit).Value = AllowStaticIPs_param 
	Command.Parameters("@AllowStaticIPs").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@IsPrimary", SqlDbType.Bit).Value = IsPrimary_param 
	Command.Parameters("@IsPrimary").Direction = ParameterDirection.Input 
	' CreationDate travels as a BigInt taken from a Long; this layer passes the number through
	' unchanged and does not interpret it.
	Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param 
	Command.Parameters("@CreationDate").Direction = ParameterDirection.Input 
	' The ReturnValue parameter captures the integer from the procedure's RETURN statement; it
	' carries no value going in and is filled by SqlClient after execution.
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	' ExecuteNonQuery reports the rows affected by the procedure's statements, or -1 when the
	' procedure runs with NOCOUNT ON, so a RecordsAffected of -1 does not by itself mean failure.
	RecordsAffected = Command.ExecuteNonQuery()
	' The status can only be read after execution, since until then the ReturnValue parameter
	' holds nothing; Option Strict On forbids the implicit narrowing from Object, hence the
	' explicit CType.
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		' Clearing the collection drops its references to the parameter objects before the command
		' is disposed; the results have already been copied into Retval and the ByRef arguments by
		' this point.
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PackageResourceDelete()
''' </summary>
Public Shared Function PackageResourceDelete(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByVal ResourceId_param As Integer, ByRef RecordsAffected As Integer) As Integer

	' Deletion is keyed by the PackageId and ResourceId pair, the same two ids that
	' PackageResourceGet and PackageResourceUpdate take, so a resource is addressed within one
	' package rather than on its own.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackageResourceDelete" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param 
	Command.Parameters("@PackageId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param 
	Command.Parameters("@ResourceId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	' ExecuteNonQuery raises nothing for zero affected rows, so unless the procedure raises an
	' error itself, callers learn about a pair that matched nothing only from RecordsAffected and
	' the returned status.
	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PackageResourceGet()
''' </summary>
Public Shared Function PackageResourceGet(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByVal ResourceId_param As Integer, ByRef dr As IDataReader) As Integer

	' Reads one package/resource link; unlike the write methods it fills the ByRef dr instead of
	' RecordsAffected.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackageResourceGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param 
	Command.Parameters("@PackageId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param 
	Command.Parameters("@ResourceId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	' The reader stays open after the command is disposed below, and the caller owns dr and must
	' close it. With CommandBehavior.Default, closing dr leaves the connection open.
	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	' SqlClient fills ReturnValue and output parameters only once the SqlDataReader returned by
	' ExecuteReader has been closed, so the status read here depends on that reader being finished
	' by the time BufferReader returns.
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PackageResourcesGet()
''' </summary>
Public Shared Function PackageResourcesGet(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByRef dr As IDataReader) As Integer

	' Collection form of PackageResourceGet: it takes only the PackageId, so dr can hold zero, one
	' or many rows and the caller has to loop over Read rather than expect a single row.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackageResourcesGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param 
	Command.Parameters("@PackageId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PackageResourceUpdate()  
''' </summary>
Public Shared Function PackageResourceUpdate(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByVal ResourceId_param As Integer, ByVal AllowStaticIPs_param As Boolean, ByVal IsPrimary_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

	' Takes the same arguments as PackageResourceAdd except that LastModifiedDate replaces
	' CreationDate; PackageId and ResourceId pick the row, while AllowStaticIPs and IsPrimary
	' carry the values to store.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackageResourceUpdate" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param 
	Command.Parameters("@PackageId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ResourceId", SqlDbType.Int).Value = ResourceId_param 
	Command.Parameters("@ResourceId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@AllowStaticIPs", SqlDbType.Bit).Value = AllowStaticIPs_param 
	Command.Parameters("@AllowStaticIPs").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@IsPrimary", SqlDbType.Bit).Value = IsPrimary_param 
	Command.Parameters("@IsPrimary").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param 
	Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	' As in the other write methods, RecordsAffected and the returned status are the only results;
	' nothing is read back into the arguments.
	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PackagesGet()
''' </summary>
Public Shared Function PackagesGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer

	' Reads the packages for one account into dr, which the caller must close.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackagesGet" 
	Command.CommandType = CommandType.StoredProcedure

	' AccountId is the only input besides the status parameter, so this read cannot be narrowed by
	' plan or package from the calling side.
	Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param 
	Command.Parameters("@AccountId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PackageUpdate()
''' </summary>
Public Shared Function PackageUpdate(ByRef Connection As SqlConnection, ByVal PackageId_param As Integer, ByVal AccountId_param As Integer, ByVal PlanId_param As Integer, ByVal PackageName_param As String, ByVal Shared_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

	' Sends a package's account, plan, name and shared flag in one call keyed by PackageId; every
	' field is sent on each call, and there is no way through this wrapper to leave one out.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PackageUpdate" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param 
	Command.Parameters("@PackageId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param 
	Command.Parameters("@AccountId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	' NVarChar with no size lets SqlClient size the parameter from the string's length; a Nothing
	' name leaves Value null, which SqlClient treats as an omitted parameter rather than as SQL
	' NULL.
	Command.Parameters.Add("@PackageName", SqlDbType.NVarChar).Value = PackageName_param 
	Command.Parameters("@PackageName").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@Shared", SqlDbType.Bit).Value = Shared_param 
	Command.Parameters("@Shared").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param 
	Command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PermissionCategoryGet()
''' </summary>
Public Shared Function PermissionCategoryGet(ByRef Connection As SqlConnection, ByVal CategoryId_param As Integer, ByRef dr As IDataReader) As Integer

	' Looks up one permission category by CategoryId; like every reader here it returns both dr
	' and the procedure's status, so the caller has two things to check.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PermissionCategoryGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@CategoryId", SqlDbType.Int).Value = CategoryId_param 
	Command.Parameters("@CategoryId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PermissionGet()
''' </summary>
Public Shared Function PermissionGet(ByRef Connection As SqlConnection, ByVal PermissionId_param As Integer, ByRef dr As IDataReader) As Integer

	' Same shape as PermissionCategoryGet but keyed by PermissionId.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PermissionGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PermissionId", SqlDbType.Int).Value = PermissionId_param 
	Command.Parameters("@PermissionId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PermissionsGet()
''' </summary>
Public Shared Function PermissionsGet(ByRef Connection As SqlConnection, ByRef dr As IDataReader) As Integer

	' The only method here with no input parameters: the command carries just the ReturnValue
	' parameter, so what dr receives can't be filtered from this side.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PermissionsGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanAccountRoleAdd()
''' </summary>
Public Shared Function PlanAccountRoleAdd(ByRef Connection As SqlConnection, ByVal PlanId_param As Integer, ByVal AccountRoleId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

	' Links a plan to an account role; PlanAccountRoleDelete takes the same PlanId and
	' AccountRoleId to remove the link, and PlanAccountRolesGet lists the links for one plan.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanAccountRoleAdd" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param 
	Command.Parameters("@AccountRoleId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param 
	Command.Parameters("@CreationDate").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanAccountRoleDelete()
''' </summary>
Public Shared Function PlanAccountRoleDelete(ByRef Connection As SqlConnection, ByVal PlanId_param As Integer, ByVal AccountRoleId_param As Integer, ByRef RecordsAffected As Integer) As Integer

	' No CreationDate is needed to remove a link; the two ids are the whole key sent.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanAccountRoleDelete" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param 
	Command.Parameters("@AccountRoleId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanAccountRolesGet()
''' </summary>
Public Shared Function PlanAccountRolesGet(ByRef Connection As SqlConnection, ByVal PlanId_param As Integer, ByRef dr As IDataReader) As Integer

	' Takes only PlanId, so it returns the role links for one plan across all roles, with zero
	' rows possible.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanAccountRolesGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanAdd()
''' </summary>
Public Shared Function PlanAdd(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PlanTemplateId_param As Integer, ByVal Name_param As String, ByVal Available_param As Boolean, ByVal LimitPerAccount_param As Integer, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal IsShared_param As Boolean, ByVal IsAvailableToAllRoles_param As Boolean, ByVal CreationDate_param As Long, ByRef PlanId_param As Integer, ByRef RecordsAffected As Integer) As Integer

	' Creates a plan and hands its id back through the ByRef PlanId_param; every other argument is
	' input only, and RecordsAffected and the returned status come out as in the other write
	' methods.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanAdd" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param 
	Command.Parameters("@AccountId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param 
	Command.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param 
	Command.Parameters("@Name").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@Available", SqlDbType.Bit).Value = Available_param 
	Command.Parameters("@Available").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@LimitPerAccount", SqlDbType.Int).Value = LimitPerAccount_param 
	Command.Parameters("@LimitPerAccount").Direction = ParameterDirection.Input 
	' StartDate and EndDate go out as two independent BigInt values; nothing here compares them,
	' so any rule about their order is left to the caller or the procedure.
	Command.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param 
	Command.Parameters("@StartDate").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param 
	Command.Parameters("@EndDate").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@IsShared", SqlDbType.Bit).Value = IsShared_param 
	Command.Parameters("@IsShared").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@IsAvailableToAllRoles", SqlDbType.Bit).Value = IsAvailableToAllRoles_param 
	Command.Parameters("@IsAvailableToAllRoles").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param 
	Command.Parameters("@CreationDate").Direction = ParameterDirection.Input 
	' InputOutput sends the caller's current value in and brings back whatever the procedure
	' leaves in the parameter; a caller passing 0 to a procedure that sets @PlanId to 42 ends up
	' with 42 in PlanId_param.
	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.InputOutput

	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	RecordsAffected = Command.ExecuteNonQuery()
	' Copied back only after ExecuteNonQuery, the point at which output values exist; if the
	' procedure leaves @PlanId NULL, Value is DBNull and the CType raises InvalidCastException, so
	' the method throws before returning its status.
	PlanId_param = CType(Command.Parameters("@PlanId").Value, Integer)
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanDelete()
''' </summary>
Public Shared Function PlanDelete(ByRef Connection As SqlConnection, ByVal PlanId_param As Integer, ByRef RecordsAffected As Integer) As Integer

	' Removes a plan by PlanId alone; the wrapper sends only that id, and anything else the
	' deletion touches is decided inside the procedure.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanDelete" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanGet()
''' </summary>
Public Shared Function PlanGet(ByRef Connection As SqlConnection, ByVal PlanId_param As Integer, ByRef dr As IDataReader) As Integer

	' Reads a single plan by PlanId; the status and dr come back together from one execution.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanLimitAdd()
''' </summary>
Public Shared Function PlanLimitAdd(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal PlanId_param As Integer, ByVal ProviderGuid_param As Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByVal Limit_param As Long, ByVal Usage_param As Long, ByVal Unlimited_param As Boolean, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

	' Stores one limit for a plan. LimitName, PlanId, ProviderGuid, ProviderTypeCode and
	' OnlineServiceTypeCode are the five values that PlanLimitDelete and PlanLimitGet also send,
	' so together they address one limit, while Limit, Usage and Unlimited are the values stored.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanLimitAdd" 
	Command.CommandType = CommandType.StoredProcedure

	' LimitName goes out as VarChar, not the NVarChar used for names in PackageUpdate and PlanAdd,
	' so the text is converted to the database's non-Unicode code page and characters outside it
	' are not kept.
	Command.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param 
	Command.Parameters("@LimitName").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	' Guid is a value type and can't be Nothing, so this parameter always carries a value, unlike
	' the string parameters.
	Command.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param 
	Command.Parameters("@ProviderGuid").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param 
	Command.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param 
	Command.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input 
	' Limit and Usage are both 64-bit and always sent; a caller setting Unlimited still has to
	' pass some number for Limit, since a Long argument can't be left out.
	Command.Parameters.Add("@Limit", SqlDbType.BigInt).Value = Limit_param 
	Command.Parameters("@Limit").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@Usage", SqlDbType.BigInt).Value = Usage_param 
	Command.Parameters("@Usage").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@Unlimited", SqlDbType.Bit).Value = Unlimited_param 
	Command.Parameters("@Unlimited").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param 
	Command.Parameters("@CreationDate").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanLimitDelete()
''' </summary>
Public Shared Function PlanLimitDelete(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal PlanId_param As Integer, ByVal ProviderGuid_param As Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByREf RecordsAffected As integer) as Integer

	' Addresses the limit with the same five values PlanLimitAdd uses; the stored Limit, Usage and
	' Unlimited are not needed to delete it.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanLimitDelete" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param 
	Command.Parameters("@LimitName").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param 
	Command.Parameters("@ProviderGuid").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param 
	Command.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param 
	Command.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	' The status and row count behave as in PlanLimitAdd, and a key that matches nothing raises no
	' exception at this level.
	RecordsAffected = Command.ExecuteNonQuery()
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function

''' <summary>
''' PlanLimitGet()
''' </summary>
Public Shared Function PlanLimitGet(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal PlanId_param As Integer, ByVal ProviderGuid_param As Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByVal ParentPlanTemplateId_param As Integer, ByRef dr As IDataReader) As Integer

	' Takes the five limit-addressing values plus ParentPlanTemplateId, an input that only this
	' read receives and that neither PlanLimitAdd nor PlanLimitDelete sends.
	Dim Command As SqlCommand
	Dim Retval As Integer
	Command = New SqlCommand()
	Command.Connection = Connection
	Command.CommandTimeout = COMMAND_TIMEOUT
	Command.CommandText =  "PlanLimitGet" 
	Command.CommandType = CommandType.StoredProcedure

	Command.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param 
	Command.Parameters("@LimitName").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param 
	Command.Parameters("@PlanId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param 
	Command.Parameters("@ProviderGuid").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param 
	Command.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param 
	Command.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@ParentPlanTemplateId", SqlDbType.Int).Value = ParentPlanTemplateId_param 
	Command.Parameters("@ParentPlanTemplateId").Direction = ParameterDirection.Input 
	Command.Parameters.Add("@return", SqlDbType.Int) 
	Command.Parameters("@return").Direction = ParameterDirection.ReturnValue

	' As in the other readers, dr stays open after the command is disposed.
	dr = BufferReader(Command.ExecuteReader(CommandBehavior.Default))
	' The status comes from the same ReturnValue mechanism as the other readers, so the same rule
	' applies about when SqlClient fills it relative to closing the reader.
	Retval = CType(Command.Parameters("@return").Value, Integer)
	If Not Command Is Nothing Then
		Command.Parameters.Clear()
		Command.Dispose()
	End If
	Return Retval

End Function
End Class
