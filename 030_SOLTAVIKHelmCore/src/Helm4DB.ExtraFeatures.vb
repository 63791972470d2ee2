' Wraps stored procedures that manage extra features, their limits, lists of extra features by
' plan or account role, a service set count and IP address records, with one shared function per
' procedure. Every function takes the same path: it builds a SqlCommand on the caller's
' connection, names the procedure, adds typed input parameters and a @return ReturnValue slot, and
' executes. It then copies output values back through ByRef arguments, clears and disposes the
' command, and returns the procedure's return code. Read functions pass back a reader wrapped by
' BufferReader through dr, and write functions pass back ExecuteNonQuery's row count through
' RecordsAffected.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB


    ''' <summary>
    ''' Runs ExtraFeatureAccountRolesGet for one extra feature and passes the open reader back
    ''' through dr. The caller owns dr and must close it. Connection must already be open, or
    ''' ExecuteReader throws.
    ''' </summary>
    Public Shared Function ExtraFeatureAccountRolesGet(ByRef Connection As SqlConnection, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByRef dr As IDataReader) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        ' CommandTimeout is counted in seconds. A procedure that runs longer raises a SqlException
        ' out of this function, and the caller's connection stays as it was passed in.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        ' In StoredProcedure mode this text is sent as the name of the procedure to execute, not
        ' as SQL, so it must match the procedure name on the server exactly.
        cmd.CommandText = "ExtraFeatureAccountRolesGet"
        ' In StoredProcedure mode SqlClient binds parameters by name. The order of the Add calls
        ' below therefore does not matter, but each name must match a parameter the procedure
        ' declares.
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        ' Input is already the default Direction of a new SqlParameter, so these Direction lines
        ' only make the intent explicit. Removing them would not change what is sent.
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        ' The ReturnValue slot takes no input value. It receives the integer from the procedure's
        ' RETURN statement, which is 0 when the procedure ends without an explicit RETURN value.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        ' A ReturnValue parameter can sit anywhere in the collection. SqlClient does not pass it
        ' as an argument, so it does not clash with the procedure's declared parameters.
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))


        ' Return the Output Parameters
        Dim res As Integer
        ' ADO.NET fills ReturnValue and output parameters only once the data reader has been
        ' closed. The value read here depends on BufferReader having finished with the reader; if
        ' it has not, Value is still Nothing, which CInt turns into 0.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        ' The result is whatever status the procedure returned. This method does not interpret it,
        ' so a non-zero code must be checked by the caller, and a SqlException, not this value,
        ' signals a server error.
        Return res


    End Function


    ''' <summary>
    ''' Calls ExtraFeatureAdd with the feature's plan and template ids, text, availability flags,
    ''' date values and addition and deletion template ids. The procedure's feature id comes back
    ''' through ExtraFeatureId_param and the row count through RecordsAffected. The method never
    ''' reassigns Connection, so passing it ByRef has no effect on the caller's variable.
    ''' </summary>
    Public Shared Function ExtraFeatureAdd(ByRef Connection As SqlConnection, _
                                ByVal PlanId_param As Integer, _
                                ByVal PlanTemplateId_param As Integer, _
                                ByVal Name_param As String, _
                                ByVal Description_param As String, _
                                ByVal IsAvailable_param As Boolean, _
                                ByVal StartDate_param As Long, _
                                ByVal EndDate_param As Long, _
                                ByVal IsAvailableToAllRoles_param As Boolean, _
                                ByVal AdditionTemplateId_param As Integer, _
                                ByVal DeletionTemplateId_param As Integer, _
                                ByVal CreationDate_param As Long, _
                                ByRef ExtraFeatureId_param As Integer, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        cmd.Parameters("@PlanId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        ' NVarChar keeps Unicode text. With no Size set, SqlClient sizes the parameter from the
        ' string length. A Nothing string leaves the parameter without a value, so the procedure's
        ' default applies, or the call fails if the procedure has none.
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        cmd.Parameters("@Description").Direction = ParameterDirection.Input
        ' A Boolean is sent as Bit: True becomes 1 and False becomes 0.
        cmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        cmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        ' Dates are sent as 64-bit integers in BigInt parameters. No conversion to DateTime
        ' happens here, so the caller must supply values in the same form the procedure expects.
        cmd.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        cmd.Parameters("@StartDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmd.Parameters("@EndDate").Direction = ParameterDirection.Input
        ' This flag is sent next to the role-specific data that ExtraFeatureAccountRolesGet reads.
        ' Nothing in this method links the two, so the flag alone decides nothing on the client
        ' side.
        cmd.Parameters.Add("@IsAvailableToAllRoles", SqlDbType.Bit).Value = IsAvailableToAllRoles_param
        cmd.Parameters("@IsAvailableToAllRoles").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AdditionTemplateId", SqlDbType.Int).Value = AdditionTemplateId_param
        cmd.Parameters("@AdditionTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DeletionTemplateId", SqlDbType.Int).Value = DeletionTemplateId_param
        cmd.Parameters("@DeletionTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' The caller's current value is sent in as well, so whatever the variable holds before the
        ' call reaches the procedure as the initial @ExtraFeatureId.
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        ' InputOutput lets the procedure overwrite the value, which is copied back into
        ' ExtraFeatureId_param after execution. For example, passing 0 and having the procedure
        ' set 42 leaves 42 in the caller's variable. If the procedure leaves it NULL, CInt on
        ' DBNull throws InvalidCastException after the procedure has already run.
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        ExtraFeatureId_param = CInt(cmd.Parameters("@ExtraFeatureId").Value)
        ' All output values have to be read before Parameters.Clear in the cleanup line. After
        ' clearing, a name lookup such as "@return" throws because the collection is empty.
        Dim res As Integer
        ' ExecuteNonQuery has returned at this point, so the return value is already filled. This
        ' is unlike the reader-based functions, where it depends on the reader being closed.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        ' The caller sees three results from one call: this return code, the new id through
        ' ExtraFeatureId_param and the row count through RecordsAffected.
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeatureDelete for one feature id. RecordsAffected is the sum of rows changed by
    ''' the procedure's INSERT, UPDATE and DELETE statements, and it is -1 if the procedure sets
    ''' NOCOUNT ON. A 0 count therefore does not tell the caller whether the id existed unless the
    ''' procedure counts rows.
    ''' </summary>
    Public Shared Function ExtraFeatureDelete(ByRef Connection As SqlConnection, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureDelete"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        ' The feature id is the only key sent. Any limits or role links tied to the feature are
        ' left to the procedure, because this method sends nothing about them.
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' This value is the procedure's RETURN code, read after ExecuteNonQuery completed. It is
        ' separate from RecordsAffected, so a caller can receive a zero row count together with a
        ' zero return code.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        ' The command is disposed, but Connection stays open for the caller's next call on the
        ' same connection.
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeatureGet for one feature id and passes its result set back through dr. The same
    ''' ownership and open-connection rules apply as for ExtraFeatureAccountRolesGet.
    ''' </summary>
    Public Shared Function ExtraFeatureGet(ByRef Connection As SqlConnection, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByRef dr As IDataReader) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        ' The id is sent as Int. A caller passing an id with no matching row gets back whatever
        ' the procedure returns for that case, often an empty reader, and no exception from this
        ' method.
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))


        ' Return the Output Parameters
        Dim res As Integer
        ' CInt turns a return value that was never filled (Nothing) into 0. A 0 result from a
        ' reader-based call therefore does not by itself show that the procedure ran to a RETURN
        ' 0.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Calls ExtraFeatureLimitAdd for one limit. The limit is identified by limit name, feature id,
    ''' provider guid, provider type code and online service type code, the same five values that
    ''' ExtraFeatureLimitDelete, ExtraFeatureLimitGet and ExtraFeatureLimitUpdate send in the same
    ''' order.
    ''' </summary>
    Public Shared Function ExtraFeatureLimitAdd(ByRef Connection As SqlConnection, _
                                ByVal LimitName_param As String, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal ProviderGuid_param As Guid, _
                                ByVal ProviderTypeCode_param As Integer, _
                                ByVal OnlineServiceTypeCode_param As Integer, _
                                ByVal IsUnlimited_param As Boolean, _
                                ByVal Quantity_param As Long, _
                                ByVal CreationDate_param As Long, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureLimitAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        ' A Guid maps directly to UniqueIdentifier with no string conversion, so comparisons on
        ' the server are by value.
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        ' Type codes are plain integers. This method checks no range, so any Integer reaches the
        ' procedure as given.
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        ' Nothing here ties Quantity to IsUnlimited. A caller passing True still sends its
        ' Quantity value unchanged.
        cmd.Parameters.Add("@IsUnlimited", SqlDbType.Bit).Value = IsUnlimited_param
        cmd.Parameters("@IsUnlimited").Direction = ParameterDirection.Input
        ' BigInt carries the full Long range, so no quantity a caller can pass overflows on the
        ' way to the server.
        cmd.Parameters.Add("@Quantity", SqlDbType.BigInt).Value = Quantity_param
        cmd.Parameters("@Quantity").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' The return code is read after ExecuteNonQuery, so it is already filled by the time CInt
        ' runs.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeatureLimitDelete with only the five identifying values. No quantity or date is
    ''' sent, so deletion depends on nothing but those keys matching.
    ''' </summary>
    Public Shared Function ExtraFeatureLimitDelete(ByRef Connection As SqlConnection, _
                                ByVal LimitName_param As String, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal ProviderGuid_param As Guid, _
                                ByVal ProviderTypeCode_param As Integer, _
                                ByVal OnlineServiceTypeCode_param As Integer, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureLimitDelete"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' RecordsAffected and this code are the only feedback. A delete that matched nothing
        ' returns normally, without an exception from this method.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeatureLimitGet with the five identifying values plus ParentPlanTemplateId, which
    ''' the add, update and delete calls do not send. The result set comes back through dr under the
    ''' same ownership rule as the other reader functions.
    ''' </summary>
    Public Shared Function ExtraFeatureLimitGet(ByRef Connection As SqlConnection, _
                                ByVal LimitName_param As String, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal ProviderGuid_param As Guid, _
                                ByVal ProviderTypeCode_param As Integer, _
                                ByVal OnlineServiceTypeCode_param As Integer, _
                                ByVal ParentPlanTemplateId_param As Integer, _
                                ByRef dr As IDataReader) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureLimitGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        ' ParentPlanTemplateId appears only in the two limit read functions. The write functions
        ' never receive it, so it serves only as a filter or join input on the read side.
        cmd.Parameters.Add("@ParentPlanTemplateId", SqlDbType.Int).Value = ParentPlanTemplateId_param
        cmd.Parameters("@ParentPlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))


        ' Return the Output Parameters
        Dim res As Integer
        ' As in the other reader functions, this depends on the buffered reader having been
        ' closed. Otherwise the result is 0 from CInt on Nothing.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeatureLimitsGet for all limits of one feature under one parent plan template and
    ''' passes the rows back through dr. The caller closes dr, as with every reader here.
    ''' </summary>
    Public Shared Function ExtraFeatureLimitsGet(ByRef Connection As SqlConnection, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal ParentPlanTemplateId_param As Integer, _
                                ByRef dr As IDataReader) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureLimitsGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParentPlanTemplateId", SqlDbType.Int).Value = ParentPlanTemplateId_param
        ' Both ids are sent as Int with no check. A 0 or negative id reaches the procedure
        ' unchanged.
        cmd.Parameters("@ParentPlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))


        ' Return the Output Parameters
        Dim res As Integer
        ' The return code is only meaningful if the reader has been closed before this read, as
        ' noted for the other reader functions.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Calls ExtraFeatureLimitUpdate with the same five identifying values and new IsUnlimited and
    ''' Quantity values as ExtraFeatureLimitAdd. LastModifiedDate replaces CreationDate, so an
    ''' update does not send a creation date.
    ''' </summary>
    Public Shared Function ExtraFeatureLimitUpdate(ByRef Connection As SqlConnection, _
                                ByVal LimitName_param As String, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal ProviderGuid_param As Guid, _
                                ByVal ProviderTypeCode_param As Integer, _
                                ByVal OnlineServiceTypeCode_param As Integer, _
                                ByVal IsUnlimited_param As Boolean, _
                                ByVal Quantity_param As Long, _
                                ByVal LastModifiedDate_param As Long, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureLimitUpdate"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        cmd.Parameters("@LimitName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        cmd.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input
        ' IsUnlimited and Quantity are both sent on every update. A caller that wants to change
        ' one of them must pass the current value of the other.
        cmd.Parameters.Add("@IsUnlimited", SqlDbType.Bit).Value = IsUnlimited_param
        cmd.Parameters("@IsUnlimited").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Quantity", SqlDbType.BigInt).Value = Quantity_param
        cmd.Parameters("@Quantity").Direction = ParameterDirection.Input
        ' LastModifiedDate uses the same BigInt form as the creation dates, so callers must encode
        ' it the same way.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' If the five identifying values match no limit, ExecuteNonQuery still returns normally.
        ' The caller has to inspect RecordsAffected or this code to notice.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeaturesGet filtered by plan id and plan template id and passes the rows back
    ''' through dr. The same reader rules apply as for ExtraFeatureGet.
    ''' </summary>
    Public Shared Function ExtraFeaturesGet(ByRef Connection As SqlConnection, _
                                ByVal PlanId_param As Integer, _
                                ByVal PlanTemplateId_param As Integer, _
                                ByRef dr As IDataReader) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeaturesGet"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        cmd.Parameters("@PlanId").Direction = ParameterDirection.Input
        ' Both filters are always sent as Int values. This method has no way to send NULL for
        ' either, so a "no filter" value has to be one the procedure treats specially.
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))


        ' Return the Output Parameters
        Dim res As Integer
        ' The return code is read after BufferReader, so it is subject to the same reader-closing
        ' condition as the other reader functions.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs ExtraFeaturesGetByAccountRoleId for one account role and passes the matching features
    ''' back through dr. It is the reverse lookup of ExtraFeatureAccountRolesGet, which goes from
    ''' feature to roles.
    ''' </summary>
    Public Shared Function ExtraFeaturesGetByAccountRoleId(ByRef Connection As SqlConnection, _
                                ByVal AccountRoleId_param As Integer, _
                                ByRef dr As IDataReader) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeaturesGetByAccountRoleId"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))


        ' Return the Output Parameters
        Dim res As Integer
        ' If the reader has not been closed yet, this yields 0 through CInt on Nothing, as
        ' explained at ExtraFeatureAccountRolesGet.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Calls ExtraFeatureUpdate with the same fields as ExtraFeatureAdd. Here ExtraFeatureId is
    ''' Input-only and names the feature to change, and LastModifiedDate replaces CreationDate.
    ''' Every field is sent on each call, so the caller must pass current values for fields it does
    ''' not mean to change.
    ''' </summary>
    Public Shared Function ExtraFeatureUpdate(ByRef Connection As SqlConnection, _
                                ByVal ExtraFeatureId_param As Integer, _
                                ByVal PlanId_param As Integer, _
                                ByVal PlanTemplateId_param As Integer, _
                                ByVal Name_param As String, _
                                ByVal Description_param As String, _
                                ByVal IsAvailable_param As Boolean, _
                                ByVal StartDate_param As Long, _
                                ByVal EndDate_param As Long, _
                                ByVal IsAvailableToAllRoles_param As Boolean, _
                                ByVal AdditionTemplateId_param As Integer, _
                                ByVal DeletionTemplateId_param As Integer, _
                                ByVal LastModifiedDate_param As Long, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ExtraFeatureUpdate"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@ExtraFeatureId", SqlDbType.Int).Value = ExtraFeatureId_param
        ' Input only, unlike ExtraFeatureAdd. The id the caller passes is never overwritten by
        ' this call.
        cmd.Parameters("@ExtraFeatureId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanId", SqlDbType.Int).Value = PlanId_param
        cmd.Parameters("@PlanId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PlanTemplateId", SqlDbType.Int).Value = PlanTemplateId_param
        cmd.Parameters("@PlanTemplateId").Direction = ParameterDirection.Input
        ' Name and Description use NVarChar, as in ExtraFeatureAdd, so Unicode text is kept the
        ' same way on update as on insert.
        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        cmd.Parameters("@Description").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        cmd.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        cmd.Parameters("@StartDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmd.Parameters("@EndDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsAvailableToAllRoles", SqlDbType.Bit).Value = IsAvailableToAllRoles_param
        cmd.Parameters("@IsAvailableToAllRoles").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AdditionTemplateId", SqlDbType.Int).Value = AdditionTemplateId_param
        cmd.Parameters("@AdditionTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DeletionTemplateId", SqlDbType.Int).Value = DeletionTemplateId_param
        cmd.Parameters("@DeletionTemplateId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' RecordsAffected tells whether any row changed, while this value is the procedure's own
        ' status. The two can disagree, so callers should check whichever the procedure sets.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs GetServiceSetCount for one backup service id and returns the count through Count_param
    ''' and the row count through RecordsAffected. No reader is involved, so the output and return
    ''' values are filled as soon as ExecuteNonQuery returns.
    ''' </summary>
    Public Shared Function GetServiceSetCount(ByRef Connection As SqlConnection, _
                                ByVal BackupServiceId_param As Integer, _
                                ByRef Count_param As Integer, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "GetServiceSetCount"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        cmd.Parameters("@BackupServiceId").Direction = ParameterDirection.Input
        ' The caller's current Count_param is sent as the initial @Count, because the parameter is
        ' InputOutput rather than Output.
        cmd.Parameters.Add("@Count", SqlDbType.Int).Value = Count_param
        ' After execution the procedure's @Count overwrites Count_param. For example, a caller
        ' passing 0 whose procedure sets @Count to 3 ends with 3. A NULL @Count makes CInt throw
        ' InvalidCastException.
        cmd.Parameters("@Count").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Count_param = CInt(cmd.Parameters("@Count").Value)
        Dim res As Integer
        ' Count_param has been copied out just above this line. Both values must be read before
        ' Parameters.Clear runs, or the name lookups throw.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Calls IpAddressAdd with an address, its server id, mask, NAT, DNS and gateway strings, a
    ''' static flag and a creation date, and returns the row count through RecordsAffected. No
    ''' format check is made on any address string before it is sent.
    ''' </summary>
    Public Shared Function IpAddressAdd(ByRef Connection As SqlConnection, _
                                ByVal IpAddress_param As String, _
                                ByVal ServerId_param As Integer, _
                                ByVal SubnetMask_param As String, _
                                ByVal NatAddress_param As String, _
                                ByVal DnsAddress1_param As String, _
                                ByVal DnsAddress2_param As String, _
                                ByVal GatewayAddress_param As String, _
                                ByVal StaticIpAddress_param As Boolean, _
                                ByVal CreationDate_param As Long, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "IpAddressAdd"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@SubnetMask", SqlDbType.VarChar).Value = SubnetMask_param
        cmd.Parameters("@SubnetMask").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@NatAddress", SqlDbType.VarChar).Value = NatAddress_param
        cmd.Parameters("@NatAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsAddress1", SqlDbType.VarChar).Value = DnsAddress1_param
        cmd.Parameters("@DnsAddress1").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DnsAddress2", SqlDbType.VarChar).Value = DnsAddress2_param
        cmd.Parameters("@DnsAddress2").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@GatewayAddress", SqlDbType.VarChar).Value = GatewayAddress_param
        cmd.Parameters("@GatewayAddress").Direction = ParameterDirection.Input
        ' The static-address flag goes over as Bit, 1 for True and 0 for False.
        cmd.Parameters.Add("@StaticIpAddress", SqlDbType.Bit).Value = StaticIpAddress_param
        cmd.Parameters("@StaticIpAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' No id is returned for the new address. The address string itself is the value later
        ' passed to IpAddressDelete.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        Return res


    End Function


    ''' <summary>
    ''' Runs IpAddressDelete keyed only by the address string. The string must match the stored text
    ''' exactly, as sent through VarChar, for the procedure to find it.
    ''' </summary>
    Public Shared Function IpAddressDelete(ByRef Connection As SqlConnection, _
                                ByVal IpAddress_param As String, _
                                ByRef RecordsAffected As Integer) As Integer


        ' Create Instance of Connection and Command Object
        Dim cmd As New SqlCommand

        ' Mark the Command as a SPROC
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "IpAddressDelete"
        cmd.CommandType = System.Data.CommandType.StoredProcedure


        ' Add Parameters to SPROC
        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        ' No server id is sent, so this call cannot tell apart two records with the same address
        ' text, if the table allows them.
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue


        ' Execute the command
        RecordsAffected = cmd.ExecuteNonQuery()


        ' Return the Output Parameters
        Dim res As Integer
        ' Read after ExecuteNonQuery, so the return code is already filled. RecordsAffected
        ' carries the count of rows the procedure removed.
        res = CInt(cmd.Parameters("@return").Value)
        'Clean up command object 
        If Not (cmd Is Nothing) Then cmd.Parameters.Clear() : cmd.Dispose()
        ' Like every function here, this one leaves Connection open and returns only the
        ' procedure's status code to the caller.
        Return res


    End Function


End Class
