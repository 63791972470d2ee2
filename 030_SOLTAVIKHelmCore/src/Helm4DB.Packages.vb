' Wraps the package stored procedures (packages, their extra features, their limits, and bandwidth
' and disk-space reports) as shared methods on the partial Helm4DB class. Each method follows the
' same path: build a SqlCommand on the caller's connection, bind typed parameters, execute, copy
' output values into ByRef arguments, clear and dispose the command, and return the procedure's
' RETURN code. Write methods report rows touched through RecordsAffected; read methods hand rows
' back through a ByRef IDataReader produced by BufferReader. PackageLimitsGet alone reads and
' fills the shared PackLimitCache, and the three limit write methods invalidate that cache after
' they succeed.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Inserts a package through the PackageAdd procedure and writes the new id back into
    ''' PackageId_param. The connection must already be open, because SqlCommand execution throws
    ''' InvalidOperationException on a closed connection. The Integer result is the procedure's
    ''' RETURN value, which SQL Server sets to 0 when the procedure ends without an explicit RETURN;
    ''' callers should test it as well as RecordsAffected.
    ''' </summary>
    Public Shared Function PackageAdd(ByRef Connection As SqlConnection, ByVal AccountId_param As System.Int32, ByVal PlanId_param As System.Int32, ByVal PackageName_param As System.String, ByVal Shared_param As System.Boolean, ByVal CreationDate_param As System.Int64, ByRef PackageId_param As System.Int32, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageAdd"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@AccountId", System.Data.SqlDbType.Int).Value = AccountId_param
        SqlComm.Parameters("@AccountId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PlanId", System.Data.SqlDbType.Int).Value = PlanId_param
        SqlComm.Parameters("@PlanId").Direction = System.Data.ParameterDirection.Input

        ' NVarChar keeps Unicode characters in the package name. No size is given, so SqlClient
        ' takes the parameter length from the string value.
        SqlComm.Parameters.Add("@PackageName", System.Data.SqlDbType.NVarChar).Value = PackageName_param
        SqlComm.Parameters("@PackageName").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Shared", System.Data.SqlDbType.Bit).Value = Shared_param
        SqlComm.Parameters("@Shared").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        SqlComm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input

        ' InputOutput sends the caller's current PackageId_param to the procedure and lets the
        ' procedure overwrite it. Whatever the procedure assigns is what ends up in the ByRef
        ' argument below.
        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.InputOutput

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the row count reported by the server. It is -1 when the
        ' procedure runs with SET NOCOUNT ON or performs no insert, update or delete.
        RecordsAffected = SqlComm.ExecuteNonQuery()

        ' The output value is read only after ExecuteNonQuery has completed, because that is when
        ' SqlClient fills it in. If the procedure leaves @PackageId as NULL, the value is DBNull
        ' and CType throws InvalidCastException.
        PackageId_param = CType(SqlComm.Parameters("@PackageId").Value, System.Int32)

        ' With no size or value given, the @return parameter is filled by SqlClient from the
        ' procedure's RETURN statement once execution ends.
        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Returns bandwidth rows for one package between StartDate and EndDate through dr. The reader
    ''' is left open for the caller, who must close it.
    ''' </summary>
    Public Shared Function PackageBandwidthGet(ByRef Connection As SqlConnection, ByVal StartDate_param As System.Int64, ByVal EndDate_param As System.Int64, ByVal PackageId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageBandwidthGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt).Value = StartDate_param
        SqlComm.Parameters("@StartDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt).Value = EndDate_param
        SqlComm.Parameters("@EndDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))

        ' SqlClient fills return and output parameters only when the data reader from
        ' ExecuteReader is closed. The value read here therefore depends on BufferReader having
        ' finished with that reader before this line runs.
        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Removes one package by id. The return code and RecordsAffected are the caller's only
    ''' indication of whether anything was removed, since no exception is raised for an id that
    ''' matches nothing.
    ''' </summary>
    Public Shared Function PackageDelete(ByRef Connection As SqlConnection, ByVal PackageId_param As System.Int32, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageDelete"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        ' Zero here means the procedure touched no rows, for example when the id does not exist.
        ' -1 is returned instead when the procedure suppresses row counts.
        RecordsAffected = SqlComm.ExecuteNonQuery()

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Has the same parameter shape and reader hand-off as PackageBandwidthGet, but calls the
    ''' PackageDiskspaceGet procedure. The date bounds travel as BigInt, so the procedure and the
    ''' caller must agree on how those Int64 values encode time.
    ''' </summary>
    Public Shared Function PackageDiskspaceGet(ByRef Connection As SqlConnection, ByVal StartDate_param As System.Int64, ByVal EndDate_param As System.Int64, ByVal PackageId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageDiskspaceGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt).Value = StartDate_param
        SqlComm.Parameters("@StartDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt).Value = EndDate_param
        SqlComm.Parameters("@EndDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        ' The caller receives the buffered reader through dr and is responsible for closing it.
        ' The @return read below follows the same timing rule as in PackageBandwidthGet.
        dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Attaches an extra feature with a quantity to a package through PackageExtraFeatureAdd. The
    ''' id of the new link row is returned in PackageExtraFeatureId_param, in the same InputOutput
    ''' way that PackageAdd returns PackageId_param.
    ''' </summary>
    Public Shared Function PackageExtraFeatureAdd(ByRef Connection As SqlConnection, ByVal PackageId_param As System.Int32, ByVal ExtraFeatureId_param As System.Int32, ByVal Quantity_param As System.Int32, ByVal CreationDate_param As System.Int64, ByRef PackageExtraFeatureId_param As System.Int32, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageExtraFeatureAdd"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ExtraFeatureId", System.Data.SqlDbType.Int).Value = ExtraFeatureId_param
        SqlComm.Parameters("@ExtraFeatureId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Quantity", System.Data.SqlDbType.Int).Value = Quantity_param
        SqlComm.Parameters("@Quantity").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        SqlComm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageExtraFeatureId", System.Data.SqlDbType.Int).Value = PackageExtraFeatureId_param
        SqlComm.Parameters("@PackageExtraFeatureId").Direction = System.Data.ParameterDirection.InputOutput

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        RecordsAffected = SqlComm.ExecuteNonQuery()

        ' As in PackageAdd, this throws InvalidCastException if the procedure leaves the output
        ' parameter NULL.
        PackageExtraFeatureId_param = CType(SqlComm.Parameters("@PackageExtraFeatureId").Value, System.Int32)

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Deletes a single package-to-feature link by its own id, not by package id. To remove every
    ''' feature of a package, the caller must first list them with PackageExtraFeaturesGet.
    ''' </summary>
    Public Shared Function PackageExtraFeatureDelete(ByRef Connection As SqlConnection, ByVal PackageExtraFeatureId_param As System.Int32, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageExtraFeatureDelete"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageExtraFeatureId", System.Data.SqlDbType.Int).Value = PackageExtraFeatureId_param
        SqlComm.Parameters("@PackageExtraFeatureId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        RecordsAffected = SqlComm.ExecuteNonQuery()

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Fetches one feature link by its link id. This differs from PackageExtraFeaturesGet, which
    ''' takes a package id and returns every link for that package.
    ''' </summary>
    Public Shared Function PackageExtraFeatureGet(ByRef Connection As SqlConnection, ByVal PackageExtraFeatureId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageExtraFeatureGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageExtraFeatureId", System.Data.SqlDbType.Int).Value = PackageExtraFeatureId_param
        SqlComm.Parameters("@PackageExtraFeatureId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Returns all extra-feature links for one package through dr. The PackageExtraFeatureId values
    ''' in these rows are the ids that PackageExtraFeatureGet, PackageExtraFeatureUpdate and
    ''' PackageExtraFeatureDelete expect.
    ''' </summary>
    Public Shared Function PackageExtraFeaturesGet(ByRef Connection As SqlConnection, ByVal PackageId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageExtraFeaturesGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Changes only the quantity of an existing feature link and stamps LastModifiedDate. The
    ''' package and the feature themselves cannot be changed through this call.
    ''' </summary>
    Public Shared Function PackageExtraFeatureUpdate(ByRef Connection As SqlConnection, ByVal PackageExtraFeatureId_param As System.Int32, ByVal Quantity_param As System.Int32, ByVal LastModifiedDate_param As System.Int64, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageExtraFeatureUpdate"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageExtraFeatureId", System.Data.SqlDbType.Int).Value = PackageExtraFeatureId_param
        SqlComm.Parameters("@PackageExtraFeatureId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Quantity", System.Data.SqlDbType.Int).Value = Quantity_param
        SqlComm.Parameters("@Quantity").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt).Value = LastModifiedDate_param
        SqlComm.Parameters("@LastModifiedDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        RecordsAffected = SqlComm.ExecuteNonQuery()

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    Public Shared Function PackageGet(ByRef Connection As SqlConnection, ByVal PackageId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Inserts a limit row. A limit is addressed by the five values LimitName, PackageId,
    ''' ProviderGuid, ProviderTypeCode and OnlineServiceTypeCode, and PackageLimitDelete and
    ''' PackageLimitUpdate take the same five. After the insert this method invalidates
    ''' PackLimitCache so that PackageLimitsGet stops serving rows cached before the change.
    ''' </summary>
    Public Shared Function PackageLimitAdd(ByRef Connection As SqlConnection, ByVal LimitName_param As System.String, ByVal PackageId_param As System.Int32, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As System.Int32, ByVal OnlineServiceTypeCode_param As System.Int32, ByVal Limit_param As System.Int64, ByVal ExtendedLimit_param As System.Int64, ByVal Usage_param As System.Int64, ByVal Unlimited_param As System.Boolean, ByVal LastUsageNotificationPercent_param As System.Int32, ByVal NextUsageNotificationDate_param As System.Int64, ByVal CreationDate_param As System.Int64, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageLimitAdd"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        ' VarChar is non-Unicode, so SqlClient converts the limit name to the server code page.
        ' Any character that code page cannot hold is not preserved.
        SqlComm.Parameters.Add("@LimitName", System.Data.SqlDbType.VarChar).Value = LimitName_param
        SqlComm.Parameters("@LimitName").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderGuid", System.Data.SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        SqlComm.Parameters("@ProviderGuid").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderTypeCode", System.Data.SqlDbType.Int).Value = ProviderTypeCode_param
        SqlComm.Parameters("@ProviderTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@OnlineServiceTypeCode", System.Data.SqlDbType.Int).Value = OnlineServiceTypeCode_param
        SqlComm.Parameters("@OnlineServiceTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Limit", System.Data.SqlDbType.BigInt).Value = Limit_param
        SqlComm.Parameters("@Limit").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ExtendedLimit", System.Data.SqlDbType.BigInt).Value = ExtendedLimit_param
        SqlComm.Parameters("@ExtendedLimit").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Usage", System.Data.SqlDbType.BigInt).Value = Usage_param
        SqlComm.Parameters("@Usage").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Unlimited", System.Data.SqlDbType.Bit).Value = Unlimited_param
        SqlComm.Parameters("@Unlimited").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@LastUsageNotificationPercent", System.Data.SqlDbType.Int).Value = LastUsageNotificationPercent_param
        SqlComm.Parameters("@LastUsageNotificationPercent").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@NextUsageNotificationDate", System.Data.SqlDbType.BigInt).Value = NextUsageNotificationDate_param
        SqlComm.Parameters("@NextUsageNotificationDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt).Value = CreationDate_param
        SqlComm.Parameters("@CreationDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        ' If this call throws, the invalidation below is never reached. The cache is only cleared
        ' after a write that completed.
        RecordsAffected = SqlComm.ExecuteNonQuery()

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)

        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If

        ' The invalidation runs after the command has been disposed and whether or not caching is
        ' enabled, because the singleton instance is fetched here without checking
        ' CacheConfig.IsCacheEnabled.
        SingletonProvider(Of PackLimitCache).Instance.Invalidate()

        Return (RetVal)

    End Function

    ''' <summary>
    ''' Deletes the limit matching all five key values. After the delete it invalidates
    ''' PackLimitCache, for the same reason as PackageLimitAdd.
    ''' </summary>
    Public Shared Function PackageLimitDelete(ByRef Connection As SqlConnection, ByVal LimitName_param As System.String, ByVal PackageId_param As System.Int32, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As System.Int32, ByVal OnlineServiceTypeCode_param As System.Int32, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageLimitDelete"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@LimitName", System.Data.SqlDbType.VarChar).Value = LimitName_param
        SqlComm.Parameters("@LimitName").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderGuid", System.Data.SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        SqlComm.Parameters("@ProviderGuid").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderTypeCode", System.Data.SqlDbType.Int).Value = ProviderTypeCode_param
        SqlComm.Parameters("@ProviderTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@OnlineServiceTypeCode", System.Data.SqlDbType.Int).Value = OnlineServiceTypeCode_param
        SqlComm.Parameters("@OnlineServiceTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        RecordsAffected = SqlComm.ExecuteNonQuery()

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)

        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If

        ' This keeps PackageLimitsGet from returning a deleted limit until its ten-minute cached
        ' entry would otherwise expire.
        SingletonProvider(Of PackLimitCache).Instance.Invalidate()

        Return (RetVal)

    End Function

    ''' <summary>
    ''' Reads a single limit by its five key values plus ParentPlanTemplateId. Unlike
    ''' PackageLimitsGet it never consults or fills PackLimitCache, so it always queries the
    ''' database.
    ''' </summary>
    Public Shared Function PackageLimitGet(ByRef Connection As SqlConnection, ByVal LimitName_param As System.String, ByVal PackageId_param As System.Int32, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As System.Int32, ByVal OnlineServiceTypeCode_param As System.Int32, ByVal ParentPlanTemplateId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageLimitGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@LimitName", System.Data.SqlDbType.VarChar).Value = LimitName_param
        SqlComm.Parameters("@LimitName").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderGuid", System.Data.SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        SqlComm.Parameters("@ProviderGuid").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderTypeCode", System.Data.SqlDbType.Int).Value = ProviderTypeCode_param
        SqlComm.Parameters("@ProviderTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@OnlineServiceTypeCode", System.Data.SqlDbType.Int).Value = OnlineServiceTypeCode_param
        SqlComm.Parameters("@OnlineServiceTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ParentPlanTemplateId", System.Data.SqlDbType.Int).Value = ParentPlanTemplateId_param
        SqlComm.Parameters("@ParentPlanTemplateId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Returns all limits for a package and plan template, using PackLimitCache when
    ''' CacheConfig.IsCacheEnabled is true. On a cache hit no command runs and Connection is not
    ''' used, and the cached RETURN code is replayed. On a miss the procedure runs, the caller reads
    ''' through a caching wrapper, and the same wrapper is stored for ten minutes. Entries are
    ''' invalidated by PackageLimitAdd, PackageLimitDelete and PackageLimitUpdate.
    ''' </summary>
    Public Shared Function PackageLimitsGet(ByRef Connection As SqlConnection, ByVal PackageId_param As System.Int32, ByVal PlanTemplateId_param As System.Int32, ByRef dr As System.Data.IDataReader) As Integer

        ' Cache Reader
        Dim c As PackLimitCache = Nothing
        Dim key As String = Nothing
        Dim cc As CacheContainer = Nothing

        ' When caching is disabled, c stays Nothing. That single check then drives the branch at
        ' the reader and at the cache writer further down.
        If CacheConfig.IsCacheEnabled Then
            c = SingletonProvider(Of PackLimitCache).Instance
            ' The key joins both arguments with an underscore. For example, PackageId 12 with
            ' PlanTemplateId 3 gives "12_3", so each pair has its own entry.
            key = String.Format("{0}_{1}", PackageId_param, PlanTemplateId_param)
            ' Lookups are done under the read lock on the cache's LockObj, so that they do not
            ' overlap a writer adding an entry.
            Using Lock As ReadLock = New ReadLock(c.LockObj, -1)
                cc = c.Dict.GetData(key)
                If cc IsNot Nothing Then
                    ' Each hit wraps the stored CacheDataReaderInt in a new CacheDataReader
                    ' instead of handing out the stored object. The cached RetVal is returned
                    ' unchanged, including a non-zero code.
                    dr = New CacheDataReader(cc.CacheDataReader)
                    Return cc.RetVal
                End If
            End Using
        End If
        ' End Cache Reader

        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageLimitsGet"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PlanTemplateId", System.Data.SqlDbType.Int).Value = PlanTemplateId_param
        SqlComm.Parameters("@PlanTemplateId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        ' caching_dr is kept outside the If so that the cache writer below can store the same
        ' instance the caller is reading through.
        Dim caching_dr As CacheDataReaderInt = Nothing
        If c IsNot Nothing Then
            ' The buffered procedure result is wrapped twice. CacheDataReaderInt is the object
            ' that goes into the cache, and CacheDataReader is what the caller gets in dr.
            caching_dr = New CacheDataReaderInt(BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default)))
            dr = New CacheDataReader(caching_dr)
        Else
            ' With caching off, this path matches the other read methods in this class: a buffered
            ' reader with no cache wrapper.
            dr = BufferReader(SqlComm.ExecuteReader(System.Data.CommandBehavior.Default))
        End If

        ' The RETURN code is read here so that it can be stored alongside the rows. A later cache
        ' hit then returns the same code without asking the database.
        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)

        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If

        ' Cache Writer
        If c IsNot Nothing Then
            ' A write lock is taken before Contains and Add are checked together. Another thread
            ' may have missed the same key and queried in the time since the read lock was
            ' released.
            Using Lock As WriteLock = New WriteLock(c.LockObj, -1)
                ' When two threads both miss, only the first one to get the write lock stores its
                ' result. The second keeps its own freshly read rows but does not replace the
                ' entry.
                If Not c.Dict.Contains(key) Then
                    ' Uses Enterprise Library Caching with Normal priority, no refresh action and
                    ' an absolute ten-minute expiry. An entry added at 10:00 is dropped by 10:10
                    ' even if it is read often, unless a limit write invalidates the cache sooner.
                    c.Dict.Add(key, New CacheContainer(caching_dr, RetVal), Microsoft.Practices.EnterpriseLibrary.Caching.CacheItemPriority.Normal, Nothing, New Microsoft.Practices.EnterpriseLibrary.Caching.Expirations.AbsoluteTime(TimeSpan.FromMinutes(10)))
                End If
            End Using
        End If
        ' End Cache Writer

        Return (RetVal)

    End Function

    ''' <summary>
    ''' Overwrites every non-key column of the limit named by the five key values, including Usage
    ''' and the notification fields, and stamps LastModifiedDate. Callers must pass the current
    ''' values for any field they do not mean to change.
    ''' </summary>
    Public Shared Function PackageLimitUpdate(ByRef Connection As SqlConnection, ByVal LimitName_param As System.String, ByVal PackageId_param As System.Int32, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As System.Int32, ByVal OnlineServiceTypeCode_param As System.Int32, ByVal Limit_param As System.Int64, ByVal ExtendedLimit_param As System.Int64, ByVal Usage_param As System.Int64, ByVal Unlimited_param As System.Boolean, ByVal LastUsageNotificationPercent_param As System.Int32, ByVal NextUsageNotificationDate_param As System.Int64, ByVal LastModifiedDate_param As System.Int64, ByRef RecordsAffected As Integer) As Integer
        Dim SqlComm As New System.Data.SqlClient.SqlCommand

        SqlComm.Connection = Connection
        SqlComm.CommandTimeout = COMMAND_TIMEOUT

        SqlComm.CommandText = "PackageLimitUpdate"
        SqlComm.CommandType = System.Data.CommandType.StoredProcedure

        SqlComm.Parameters.Add("@LimitName", System.Data.SqlDbType.VarChar).Value = LimitName_param
        SqlComm.Parameters("@LimitName").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@PackageId", System.Data.SqlDbType.Int).Value = PackageId_param
        SqlComm.Parameters("@PackageId").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderGuid", System.Data.SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        SqlComm.Parameters("@ProviderGuid").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ProviderTypeCode", System.Data.SqlDbType.Int).Value = ProviderTypeCode_param
        SqlComm.Parameters("@ProviderTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@OnlineServiceTypeCode", System.Data.SqlDbType.Int).Value = OnlineServiceTypeCode_param
        SqlComm.Parameters("@OnlineServiceTypeCode").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Limit", System.Data.SqlDbType.BigInt).Value = Limit_param
        SqlComm.Parameters("@Limit").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@ExtendedLimit", System.Data.SqlDbType.BigInt).Value = ExtendedLimit_param
        SqlComm.Parameters("@ExtendedLimit").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Usage", System.Data.SqlDbType.BigInt).Value = Usage_param
        SqlComm.Parameters("@Usage").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@Unlimited", System.Data.SqlDbType.Bit).Value = Unlimited_param
        SqlComm.Parameters("@Unlimited").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@LastUsageNotificationPercent", System.Data.SqlDbType.Int).Value = LastUsageNotificationPercent_param
        SqlComm.Parameters("@LastUsageNotificationPercent").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@NextUsageNotificationDate", System.Data.SqlDbType.BigInt).Value = NextUsageNotificationDate_param
        SqlComm.Parameters("@NextUsageNotificationDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt).Value = LastModifiedDate_param
        SqlComm.Parameters("@LastModifiedDate").Direction = System.Data.ParameterDirection.Input

        SqlComm.Parameters.Add("@return", System.Data.SqlDbType.Int)
        SqlComm.Parameters("@return").Direction = System.Data.ParameterDirection.ReturnValue

        RecordsAffected = SqlComm.ExecuteNonQuery()

        Dim RetVal As System.Int32 = CType(SqlComm.Parameters("@return").Value, Integer)
        If SqlComm IsNot Nothing Then
            SqlComm.Parameters.Clear()
            SqlComm.Dispose()
        End If

        ' Invalidating after the update completes makes the next PackageLimitsGet for any key go
        ' back to the database rather than return a cached row that shows the old limit or usage.
        SingletonProvider(Of PackLimitCache).Instance.Invalidate()

        Return (RetVal)

    End Function

End Class
