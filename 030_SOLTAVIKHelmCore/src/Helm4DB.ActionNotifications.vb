' Wraps SQL Server stored procedures so the rest of the program can call them as Shared functions.
' Every function binds a new SqlCommand to the caller's connection and adds typed input parameters
' plus a ReturnValue parameter named "@return". It then executes the command, copies any output
' values back into ByRef arguments, disposes the command and returns the procedure's integer
' return value. The caller opens and closes the connection; these functions never do. AccountsGet
' keeps results in the AccsCache singleton, keyed by its two arguments, and AccountUpdate clears
' that cache. AccountTotalBandwidthGet builds its command but hands it back unexecuted.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.ServiceManagement
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports Microsoft.Practices.EnterpriseLibrary.Caching.Expirations

Partial Public NotInheritable Class Helm4DB

#Region " AccountRoleUpdate "
    ''' <summary>
    ''' Sends the role's fields to the AccountRoleUpdate procedure and returns that procedure's
    ''' return value. The affected-row count comes back through RecordsAffected. Unlike
    ''' AccountUpdate, this does not touch AccsCache, so cached AccountsGet results are left as they
    ''' are.
    ''' </summary>
    Public Shared Function AccountRoleUpdate(ByRef [Connection] As SqlClient.SqlConnection, ByVal AccountRoleId_param As Int32, ByVal AccountId_param As Int32, ByVal Name_param As String, ByVal Description_param As String, ByVal IsPublic_param As Boolean, ByVal TemplateName_param As String, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        ' The connection must already be open when the command executes. Transaction is never set
        ' on the command, so if the connection has a pending local SqlTransaction, ADO.NET throws
        ' when the command runs.
        cmdToExecute.Connection = [Connection]
        ' CommandTimeout is in seconds. A value of 0 makes ADO.NET wait with no limit.
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "AccountRoleUpdate"
        ' With StoredProcedure, CommandText is taken as the procedure name and parameters are
        ' matched by their "@" names. The order in which they are added does not decide the
        ' binding.
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmdToExecute.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' No size is given, so ADO.NET sizes the NVarChar from the string passed in. If the string
        ' is Nothing, the parameter is not sent at all: the procedure then uses its declared
        ' default, or fails if it has none. To send SQL NULL, the value has to be DBNull.Value.
        cmdToExecute.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmdToExecute.Parameters("@Name").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        cmdToExecute.Parameters("@Description").Direction = ParameterDirection.Input

        ' The Boolean maps to Bit, so True is sent as 1 and False as 0.
        cmdToExecute.Parameters.Add("@IsPublic", SqlDbType.Bit).Value = IsPublic_param
        cmdToExecute.Parameters("@IsPublic").Direction = ParameterDirection.Input

        ' VarChar sends TemplateName as non-Unicode text. Characters outside the server's code
        ' page can be altered on the way in, unlike the NVarChar fields above.
        cmdToExecute.Parameters.Add("@TemplateName", SqlDbType.VarChar).Value = TemplateName_param
        cmdToExecute.Parameters("@TemplateName").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmdToExecute.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        ' The name "@return" is arbitrary for a ReturnValue parameter. SQL Server procedure return
        ' values are always int, and the value is 0 when the procedure ends without an explicit
        ' RETURN.
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' The return value is only filled once ExecuteNonQuery has completed, so this read has to
        ' come after the call.
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            ' The parameters are cleared before disposal so they are detached from this command's
            ' collection. None of this cleanup is in a Finally block: if ExecuteNonQuery throws,
            ' the exception reaches the caller before these lines run.
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If

        ' The code returns the procedure's status unchanged. The caller has to interpret its
        ' values, because nothing here checks them.
        Return retVal
    End Function
#End Region

#Region " AccountsGet "
    ''' <summary>
    ''' Returns the sub-accounts of ParentAccountId, filtered by IsSignUp, through dr, along
    ''' with the procedure's return value. When CacheConfig.IsCacheEnabled is set, results are
    ''' shared per parameter pair. On a hit no command runs and Connection is never touched. The
    ''' caller must close dr in every case. The rows are read in full before the return value
    ''' is taken, so Connection is free once this returns.
    ''' </summary>
    Public Shared Function AccountsGet(ByRef [Connection] As SqlClient.SqlConnection, ByVal ParentAccountId_param As Int32, ByVal IsSignUp_param As Boolean, ByRef dr As System.Data.IDataReader) As Int32
        ' cacheAccounts stays Nothing when caching is off. The later branches test cacheAccounts
        ' rather than useCache, so this variable alone decides whether anything is stored.
        Dim cacheAccounts As AccsCache = Nothing
        Dim cacheItem As CacheContainer = Nothing
        Dim key As String = Nothing
        ' The flag is read once per call. A change to CacheConfig partway through the call does
        ' not switch paths.
        Dim useCache As Boolean = CacheConfig.IsCacheEnabled
        If useCache Then
            cacheAccounts = SingletonProvider(Of AccsCache).Instance
            ' The key joins the two arguments with an underscore. For example, ParentAccountId 5
            ' with IsSignUp True gives "5_True", and the same parent with False gives "5_False", a
            ' separate entry.
            key = String.Format("{0}_{1}", ParentAccountId_param, IsSignUp_param)
            ' The read lock covers only the lookup, so concurrent callers can check the cache at
            ' the same time. It is released before any database work starts.
            Using readLock As New ReadLock(cacheAccounts.LockObj, -1)
                cacheItem = cacheAccounts.Dict.GetData(key)
                If cacheItem IsNot Nothing Then
                    ' On a hit, the stored CacheDataReaderInt is wrapped in a new CacheDataReader
                    ' for each call. Callers receive separate reader objects over the shared
                    ' cached data.
                    dr = New CacheDataReader(cacheItem.CacheDataReader)
                    ' On a hit, the cached return value is replayed and no command is built. The
                    ' Connection argument is not used at all on this path.
                    Return cacheItem.RetVal
                End If
            End Using
        End If
        ' Reached on a cache miss or when caching is disabled. The stored procedure always runs
        ' here.
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "AccountsGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@ParentAccountId", SqlDbType.Int).Value = ParentAccountId_param
        cmdToExecute.Parameters("@ParentAccountId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@IsSignUp", SqlDbType.Bit).Value = IsSignUp_param
        cmdToExecute.Parameters("@IsSignUp").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return a reader over the results
        Dim accountsCache As CacheDataReaderInt = Nothing
        If cacheAccounts IsNot Nothing Then
            ' On the caching path, the buffered rows are wrapped once in a CacheDataReaderInt.
            ' That same object is handed to the caller inside a CacheDataReader and is later
            ' stored in the cache, so the caller's rows and the cached rows come from one object.
            accountsCache = New CacheDataReaderInt(BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default)))
            dr = New CacheDataReader(accountsCache)
        Else
            ' Without caching, the caller gets the buffered reader directly, with no cache
            ' wrappers.
            dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))
        End If
        ' ADO.NET fills return and output values only once the reader is closed, which
        ' BufferReader has done on both paths. The value taken here is the one that gets cached.
        Dim retVal As Int32 = Common.ConvertDBNullToNull(cmdToExecute.Parameters("@return").Value)

        ' Setting the local to Nothing only drops this method's reference. It has no effect on the
        ' caller.
        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End If
        If cacheAccounts IsNot Nothing Then
            ' Two threads can both miss for the same key and both run the query. The Contains
            ' check under the write lock means only the first result is stored. A later thread's
            ' rows are still returned to its own caller but are not kept, and the stored entry is
            ' never replaced here.
            Using writeLock As New WriteLock(cacheAccounts.LockObj, -1)
                If Not cacheAccounts.Dict.Contains(key) Then
                    ' The entry expires ten minutes after it is added, however often it is read,
                    ' because AbsoluteTime does not slide. Until then, changes made through
                    ' AccountUpdate are hidden only until that method invalidates the cache.
                    ' Changes made in other ways stay hidden for up to the full ten minutes.
                    cacheAccounts.Dict.Add(key, _
                                           New CacheContainer(accountsCache, retVal), _
                                           CacheItemPriority.Normal, _
                                           Nothing,
                                           New AbsoluteTime(TimeSpan.FromMinutes(10)))
                End If
            End Using
        End If
        ' On a miss, the value returned is the same one stored alongside the rows. Later hits
        ' therefore report the status of the call that filled the entry.
        Return retVal
    End Function
#End Region

#Region " AccountTotalBandwidthGet "
    Public Shared Function AccountTotalBandwidthGet(ByRef [Connection] As SqlClient.SqlConnection, ByVal AccountId_param As Int32, ByVal CalculationMode_param As Byte, ByVal StartDate_param As Int64, ByVal EndDate_param As Int64) As IDbCommand
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "AccountTotalBandwidthGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' TinyInt carries a Byte, so CalculationMode is limited to 0 through 255 by its .NET type.
        cmdToExecute.Parameters.Add("@CalculationMode", SqlDbType.TinyInt).Value = CalculationMode_param
        cmdToExecute.Parameters("@CalculationMode").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        cmdToExecute.Parameters("@StartDate").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        cmdToExecute.Parameters("@EndDate").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        ' The command is returned with "@return" already attached. After execution,
        ' Parameters("@return").Value holds the procedure's status.
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Return the prepared command object to the caller
        Return cmdToExecute
    End Function
#End Region

#Region " AccountUpdate "
    ''' <summary>
    ''' Sends every account field to the AccountUpdate procedure. Unlike the other writers here, it
    ''' then clears the AccsCache singleton so that later AccountsGet calls go back to the database.
    ''' </summary>
    Public Shared Function AccountUpdate(ByRef [Connection] As SqlClient.SqlConnection, ByVal ParentAccountId_param As Int32, ByVal AccountId_param As Int32, ByVal AccountName_param As String, ByVal AccountStatus_param As Int32, ByVal AccountRoleId_param As Int32, ByVal EmailAddress_param As String, ByVal CompanyName_param As String, ByVal AddressLine1_param As String, ByVal AddressLine2_param As String, ByVal AddressLine3_param As String, ByVal Town_param As String, ByVal CountyCode_param As String, ByVal CountryCode_param As String, ByVal Postcode_param As String, ByVal IsSignUp_param As Boolean, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "AccountUpdate"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@ParentAccountId", SqlDbType.Int).Value = ParentAccountId_param
        cmdToExecute.Parameters("@ParentAccountId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountName", SqlDbType.NVarChar).Value = AccountName_param
        cmdToExecute.Parameters("@AccountName").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountStatus", SqlDbType.Int).Value = AccountStatus_param
        cmdToExecute.Parameters("@AccountStatus").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmdToExecute.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@EmailAddress", SqlDbType.NVarChar).Value = EmailAddress_param
        cmdToExecute.Parameters("@EmailAddress").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@CompanyName", SqlDbType.NVarChar).Value = CompanyName_param
        cmdToExecute.Parameters("@CompanyName").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AddressLine1", SqlDbType.NVarChar).Value = AddressLine1_param
        cmdToExecute.Parameters("@AddressLine1").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AddressLine2", SqlDbType.NVarChar).Value = AddressLine2_param
        cmdToExecute.Parameters("@AddressLine2").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AddressLine3", SqlDbType.NVarChar).Value = AddressLine3_param
        cmdToExecute.Parameters("@AddressLine3").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Town", SqlDbType.NVarChar).Value = Town_param
        cmdToExecute.Parameters("@Town").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@CountyCode", SqlDbType.VarChar).Value = CountyCode_param
        cmdToExecute.Parameters("@CountyCode").Direction = ParameterDirection.Input

        ' CountryCode is sent as fixed-length Char. Values shorter than the procedure's declared
        ' length are padded with spaces by SQL Server.
        cmdToExecute.Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
        cmdToExecute.Parameters("@CountryCode").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Postcode", SqlDbType.VarChar).Value = Postcode_param
        cmdToExecute.Parameters("@Postcode").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@IsSignUp", SqlDbType.Bit).Value = IsSignUp_param
        cmdToExecute.Parameters("@IsSignUp").Direction = ParameterDirection.Input

        ' LastModifiedDate is passed as an Int64 value, just as it was given. No conversion
        ' happens here.
        cmdToExecute.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmdToExecute.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        ' Invalidate runs after the command is disposed. It runs whatever retVal or
        ' RecordsAffected turned out to be, even 0 rows. It also runs when
        ' CacheConfig.IsCacheEnabled is off, because the singleton is fetched unconditionally. It
        ' is skipped only when ExecuteNonQuery throws, since the exception leaves the method
        ' before this line.
        SingletonProvider(Of AccsCache).Instance.Invalidate()
        Return retVal
    End Function
#End Region

#Region " ActionNotificationTemplateAdd "
    ''' <summary>
    ''' Adds a notification template through the ActionNotificationTemplateAdd procedure. The
    ''' identifier the procedure reports comes back through ActionNotificationTemplateId_param, and
    ''' the status comes back as the return value.
    ''' </summary>
    Public Shared Function ActionNotificationTemplateAdd(ByRef [Connection] As SqlClient.SqlConnection, ByVal TemplateId_param As Int32, ByVal AccountId_param As Int32, ByVal Description_param As String, ByVal Action_param As String, ByVal CreationDate_param As Int64, ByRef ActionNotificationTemplateId_param As Int32, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "ActionNotificationTemplateAdd"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
        cmdToExecute.Parameters("@TemplateId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        cmdToExecute.Parameters("@Description").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Action", SqlDbType.VarChar).Value = Action_param
        cmdToExecute.Parameters("@Action").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmdToExecute.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' InputOutput sends the caller's current value into the procedure as well as reading one
        ' back. Whatever the caller passes in is visible to the procedure.
        cmdToExecute.Parameters.Add("@ActionNotificationTemplateId", SqlDbType.Int).Value = ActionNotificationTemplateId_param
        cmdToExecute.Parameters("@ActionNotificationTemplateId").Direction = ParameterDirection.InputOutput

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' The output value is only available after ExecuteNonQuery completes. If the procedure
        ' leaves the parameter NULL, CInt on DBNull throws InvalidCastException.
        ActionNotificationTemplateId_param = CInt(cmdToExecute.Parameters("@ActionNotificationTemplateId").Value)
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region " ActionNotificationTemplateDelete "
    ''' <summary>
    ''' Deletes one template by its identifier. Whether any row matched shows in RecordsAffected;
    ''' nothing here treats 0 as an error.
    ''' </summary>
    Public Shared Function ActionNotificationTemplateDelete(ByRef [Connection] As SqlClient.SqlConnection, ByVal ActionNotificationTemplateId_param As Int32, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "ActionNotificationTemplateDelete"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@ActionNotificationTemplateId", SqlDbType.Int).Value = ActionNotificationTemplateId_param
        cmdToExecute.Parameters("@ActionNotificationTemplateId").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' The return value is read with CInt here, while some other methods in this class pass it
        ' through Common.ConvertDBNullToNull first.
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region " ActionNotificationTemplateGet "
    ''' <summary>
    ''' Returns one template through dr. The rows are buffered before the return value is read,
    ''' so Connection is free once this returns. The caller must still close dr.
    ''' </summary>
    Public Shared Function ActionNotificationTemplateGet(ByRef [Connection] As SqlClient.SqlConnection, ByVal ActionNotificationTemplateId_param As Int32, ByRef dr As System.Data.IDataReader) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "ActionNotificationTemplateGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@ActionNotificationTemplateId", SqlDbType.Int).Value = ActionNotificationTemplateId_param
        cmdToExecute.Parameters("@ActionNotificationTemplateId").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return a reader over the results
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))
        ' The return value is read after BufferReader has run on the reader, the same order
        ' AccountsGet follows.
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region " ActionNotificationTemplatesGet "
    ''' <summary>
    ''' Lists the templates for one account through dr, with the same buffering and return-value
    ''' order as ActionNotificationTemplateGet. Unlike AccountsGet, these results are never cached,
    ''' so every call runs the procedure.
    ''' </summary>
    Public Shared Function ActionNotificationTemplatesGet(ByRef [Connection] As SqlClient.SqlConnection, ByVal AccountId_param As Int32, ByRef dr As System.Data.IDataReader) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "ActionNotificationTemplatesGet"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return a reader over the results
        dr = BufferReader(cmdToExecute.ExecuteReader(CommandBehavior.Default))
        ' The return value is taken only after the reader has been passed through BufferReader.
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        ' The caller must still close dr, even though the command is already disposed.
        Return retVal
    End Function
#End Region

#Region " ActionNotificationTemplateUpdate "
    ''' <summary>
    ''' Rewrites a template's fields, including its owning AccountId, through the
    ''' ActionNotificationTemplateUpdate procedure. Whether a row matched shows in RecordsAffected.
    ''' </summary>
    Public Shared Function ActionNotificationTemplateUpdate(ByRef [Connection] As SqlClient.SqlConnection, ByVal ActionNotificationTemplateId_param As Int32, ByVal TemplateId_param As Int32, ByVal AccountId_param As Int32, ByVal Description_param As String, ByVal Action_param As String, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "ActionNotificationTemplateUpdate"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@ActionNotificationTemplateId", SqlDbType.Int).Value = ActionNotificationTemplateId_param
        cmdToExecute.Parameters("@ActionNotificationTemplateId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
        cmdToExecute.Parameters("@TemplateId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmdToExecute.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        cmdToExecute.Parameters("@Description").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Action", SqlDbType.VarChar).Value = Action_param
        cmdToExecute.Parameters("@Action").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmdToExecute.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' The value is read after ExecuteNonQuery, when ADO.NET has filled it.
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region "BandwidthAdd"
    ''' <summary>
    ''' Adds one bandwidth record through the BandwidthAdd procedure. Long and Integer are the same
    ''' types as Int64 and Int32, so the mixed spellings in the signature change nothing. Byte
    ''' counts and dates go out as BigInt.
    ''' </summary>
    Public Shared Function BandwidthAdd(ByRef [Connection] As SqlClient.SqlConnection, ByVal RetrievalDate_param As Long, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Int32, ByVal PackageId_param As Int32, ByVal BytesIn_param As Long, ByVal BytesOut_param As Long, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "BandwidthAdd"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        ' RetrievalDate, OnlineServiceId and ServiceId are the three values BandwidthDelete also
        ' takes, so they are the fields a caller uses to address a record later.
        cmdToExecute.Parameters.Add("@RetrievalDate", SqlDbType.BigInt).Value = RetrievalDate_param
        cmdToExecute.Parameters("@RetrievalDate").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmdToExecute.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmdToExecute.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        cmdToExecute.Parameters("@PackageId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@BytesIn", SqlDbType.BigInt).Value = BytesIn_param
        cmdToExecute.Parameters("@BytesIn").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@BytesOut", SqlDbType.BigInt).Value = BytesOut_param
        cmdToExecute.Parameters("@BytesOut").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmdToExecute.Parameters("@CreationDate").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region "BandwidthDelete"
    ''' <summary>
    ''' Removes bandwidth data matched by RetrievalDate, OnlineServiceId and ServiceId. No package
    ''' or byte values are needed to identify the rows.
    ''' </summary>
    Public Shared Function BandwidthDelete(ByRef [Connection] As SqlClient.SqlConnection, ByVal RetrievalDate_param As Long, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByRef RecordsAffected As Integer) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "BandwidthDelete"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@RetrievalDate", SqlDbType.BigInt).Value = RetrievalDate_param
        cmdToExecute.Parameters("@RetrievalDate").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmdToExecute.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmdToExecute.Parameters("@ServiceId").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region "BandwidthUpdate"
    ''' <summary>
    ''' Takes the same parameters as BandwidthAdd, except that LastModifiedDate replaces
    ''' CreationDate. Callers can therefore reuse the same values when switching between adding and
    ''' updating a record.
    ''' </summary>
    Public Shared Function BandwidthUpdate(ByRef [Connection] As SqlClient.SqlConnection, ByVal RetrievalDate_param As Long, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Int32, ByVal PackageId_param As Int32, ByVal BytesIn_param As Long, ByVal BytesOut_param As Long, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "BandwidthUpdate"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@RetrievalDate", SqlDbType.BigInt).Value = RetrievalDate_param
        cmdToExecute.Parameters("@RetrievalDate").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmdToExecute.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmdToExecute.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@PackageId", SqlDbType.Int).Value = PackageId_param
        cmdToExecute.Parameters("@PackageId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@BytesIn", SqlDbType.BigInt).Value = BytesIn_param
        cmdToExecute.Parameters("@BytesIn").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@BytesOut", SqlDbType.BigInt).Value = BytesOut_param
        cmdToExecute.Parameters("@BytesOut").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmdToExecute.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        Dim retVal As Int32 = CInt(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
        End If
        Return retVal
    End Function
#End Region

#Region " CheckCountyIsAssigned "
    ''' <summary>
    ''' Asks the CheckCountyIsAssigned procedure about a county and country pair. The answer comes
    ''' back through IsAssigned_param, and the status comes back as the return value.
    ''' </summary>
    Public Shared Function CheckCountyIsAssigned(ByRef [Connection] As SqlClient.SqlConnection, ByVal CountyCode_param As String, ByVal CountryCode_param As String, ByRef IsAssigned_param As Boolean, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "CheckCountyIsAssigned"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@CountyCode", SqlDbType.VarChar).Value = CountyCode_param
        cmdToExecute.Parameters("@CountyCode").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@CountryCode", SqlDbType.Char).Value = CountryCode_param
        cmdToExecute.Parameters("@CountryCode").Direction = ParameterDirection.Input

        ' Because the direction is InputOutput, the caller's starting IsAssigned_param value is
        ' sent to the procedure. It stays the result only if the procedure does not assign the
        ' parameter.
        cmdToExecute.Parameters.Add("@IsAssigned", SqlDbType.Bit).Value = IsAssigned_param
        cmdToExecute.Parameters("@IsAssigned").Direction = ParameterDirection.InputOutput

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' CType to Boolean throws InvalidCastException on DBNull, so the procedure has to leave
        ' @IsAssigned non-NULL for this line to succeed.
        IsAssigned_param = CType(cmdToExecute.Parameters("@IsAssigned").Value, System.Boolean)
        ' Here the return value passes through Common.ConvertDBNullToNull before it is converted
        ' to Int32, instead of being read with CInt.
        Dim retVal As Int32 = Common.ConvertDBNullToNull(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
            ' Clearing the local reference has no effect outside this method.
            cmdToExecute = Nothing
        End If
        Return retVal
    End Function
#End Region

#Region " CheckDomainAliasExists "
    ''' <summary>
    ''' Checks whether a domain alias name exists within one OnlineServiceId through the
    ''' CheckDomainAliasExists procedure. The result comes back through IsFound_param.
    ''' </summary>
    Public Shared Function CheckDomainAliasExists(ByRef [Connection] As SqlClient.SqlConnection, ByVal OnlineServiceId_param As Int32, ByVal Name_param As String, ByRef IsFound_param As Boolean, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        cmdToExecute.CommandText = "CheckDomainAliasExists"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        cmdToExecute.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmdToExecute.Parameters("@Name").Direction = ParameterDirection.Input

        ' The caller's starting IsFound_param value is sent in because the direction is
        ' InputOutput.
        cmdToExecute.Parameters.Add("@IsFound", SqlDbType.Bit).Value = IsFound_param
        cmdToExecute.Parameters("@IsFound").Direction = ParameterDirection.InputOutput

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' If the procedure leaves @IsFound NULL, this conversion throws, so the result depends on
        ' the procedure always setting it.
        IsFound_param = CType(cmdToExecute.Parameters("@IsFound").Value, System.Boolean)
        Dim retVal As Int32 = Common.ConvertDBNullToNull(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' This overload has no OnlineServiceId parameter, so calls that pass three arguments before
    ''' the ByRef pair resolve here. It calls a different procedure from the overload above.
    ''' </summary>
    Public Shared Function CheckDomainAliasExists(ByRef [Connection] As SqlClient.SqlConnection, ByVal Name_param As String, ByRef IsFound_param As Boolean, ByRef RecordsAffected As Int32) As Int32
        Dim cmdToExecute As SqlCommand = New SqlCommand
        cmdToExecute.Connection = [Connection]
        cmdToExecute.CommandTimeout = COMMAND_TIMEOUT

        ' The procedure name differs from the method name. This overload runs
        ' CheckDomainAliasExists2, which receives only the alias name.
        cmdToExecute.CommandText = "CheckDomainAliasExists2"
        cmdToExecute.CommandType = CommandType.StoredProcedure

        cmdToExecute.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmdToExecute.Parameters("@Name").Direction = ParameterDirection.Input

        cmdToExecute.Parameters.Add("@IsFound", SqlDbType.Bit).Value = IsFound_param
        cmdToExecute.Parameters("@IsFound").Direction = ParameterDirection.InputOutput

        'Add a parameter to return the value from RETURN
        cmdToExecute.Parameters.Add("@return", SqlDbType.Int)
        cmdToExecute.Parameters("@return").Direction = ParameterDirection.ReturnValue
        'Execute the command and return number of records affected
        RecordsAffected = cmdToExecute.ExecuteNonQuery
        ' The same NULL rule as the overload above applies. The value is read after
        ' ExecuteNonQuery, when ADO.NET has filled in the output.
        IsFound_param = CType(cmdToExecute.Parameters("@IsFound").Value, System.Boolean)
        Dim retVal As Int32 = Common.ConvertDBNullToNull(cmdToExecute.Parameters("@return").Value)

        If Not cmdToExecute Is Nothing Then
            cmdToExecute.Parameters.Clear()
            cmdToExecute.Dispose()
            cmdToExecute = Nothing
        End If
        Return retVal
    End Function
#End Region

End Class
