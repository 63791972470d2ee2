' Calls a family of SQL Server stored procedures for online services: usage limits, named
' properties, linked services with their backups and extensions, and bandwidth and disk-space
' history. Every shared function follows the same steps. It builds a SqlCommand on the caller's
' connection, binds each argument as an input parameter plus an @return ReturnValue parameter,
' executes, disposes the command and returns the procedure's integer return code. Write functions
' report a row count through the ByRef RecordsAffected. Read functions pass the reader through
' BufferReader and hand the result back through the ByRef dr. Nothing is kept between calls, and
' the caller keeps the connection open and owns it.
Imports System.Data.SqlClient
Imports System.Data


Partial Public NotInheritable Class Helm4DB

#Region "       Service Related Functions       "
#Region "           Internet Services           "
#Region " Service Limit / Online Service Limit: "
    ''' <summary>
    ''' Runs OnlineServiceLimitUpdate for one limit, named by LimitName, of one online service,
    ''' sending its new Usage and LastModifiedDate along with the provider Guid and two type codes.
    ''' The connection must already be open, because ExecuteNonQuery throws
    ''' InvalidOperationException on a closed one. The method never opens, closes or reassigns it
    ''' despite the ByRef.
    ''' </summary>
    Public Shared Function OnlineServiceLimitUpdate(ByRef Connection As SqlConnection, ByVal LimitName_param As String, ByVal OnlineServiceId_param As Integer, ByVal ProviderGuid_param As System.Guid, ByVal ProviderTypeCode_param As Integer, ByVal OnlineServiceTypeCode_param As Integer, ByVal Usage_param As Long, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        ' COMMAND_TIMEOUT is counted in seconds, as SqlCommand.CommandTimeout measures it; when it
        ' runs out the call ends with a SqlException. No Transaction is set on the command, and
        ' SqlClient refuses to run a command on a connection that has an open local transaction
        ' the command does not carry.
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceLimitUpdate"
        ' With StoredProcedure the CommandText is taken as a procedure name and parameters are
        ' bound by their @ names, so each name below must match the procedure's own parameter
        ' name; the order of the Add calls does not matter.
        myCommand.CommandType = CommandType.StoredProcedure

        ' VarChar is non-Unicode, so characters outside the server collation's code page can be
        ' altered on the way in. No size is given, so SqlClient infers it from the string. A
        ' Nothing string is not sent as SQL NULL: SqlClient treats a null Value as not supplied,
        ' so the procedure's default applies or it raises an error.
        myCommand.Parameters.Add("@LimitName", SqlDbType.VarChar).Value = LimitName_param
        myCommand.Parameters("@LimitName").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        myCommand.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ProviderTypeCode", SqlDbType.Int).Value = ProviderTypeCode_param
        myCommand.Parameters("@ProviderTypeCode").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        myCommand.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        ' Usage and LastModifiedDate are passed through as 64-bit BigInt values exactly as given;
        ' the method does not check, scale or convert them.
        myCommand.Parameters.Add("@Usage", SqlDbType.BigInt).Value = Usage_param
        myCommand.Parameters("@Usage").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        myCommand.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        ' A ReturnValue parameter receives the integer from the procedure's RETURN statement, not
        ' a result column. Its name is local to this command and need not match anything in the
        ' procedure.
        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the rows touched by INSERT, UPDATE and DELETE statements in the
        ' procedure, triggers included. For example, one updated limit row plus one audit row
        ' written by a trigger gives 2. It is -1 when SET NOCOUNT ON hides the counts or no such
        ' statement runs. Any SqlException propagates to the caller before RecordsAffected is
        ' assigned.
        RecordsAffected = myCommand.ExecuteNonQuery()
        ' SqlClient fills the return value once execution has finished. The Object is converted to
        ' Integer implicitly, so Nothing becomes 0 and a DBNull would make the conversion throw.
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            ' Clear detaches the SqlParameter objects, since a parameter can belong to only one
            ' collection at a time.
            myCommand.Parameters.Clear()
            ' Disposing the command does not close the connection; that stays with the caller.
            myCommand.Dispose()
        End If

        ' The return code and RecordsAffected are separate results: the first is whatever the
        ' procedure returns, the second is the server's row count.
        Return RetVal
    End Function

#End Region
#Region " Online Service Property: "
    ''' <summary>
    ''' Opens a reader over all properties of one online service and hands it back through dr. The
    ''' caller owns the reader and must close it.
    ''' </summary>
    Public Shared Function OnlineServicePropertiesGet(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        ' The same timeout applies to the reader call, covering the time until the first results
        ' arrive.
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServicePropertiesGet"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' With CommandBehavior.Default, closing the reader leaves the connection open. The raw
        ' SqlDataReader goes through BufferReader, and whatever that returns is what the caller
        ' gets in dr. If the reader handed back is still attached to the connection, no other
        ' command can run on that connection until it is closed, unless the connection string
        ' enables MARS.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        ' SqlClient fills ReturnValue parameters only after the data reader has been closed, so
        ' this line must stay after the BufferReader call. If the raw reader is still open at this
        ' point, Value is still Nothing and converts to 0.
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Inserts one named property for an online service through OnlineServicePropertyAdd, with a
    ''' numeric type code, a text value and a creation stamp. What happens when that name already
    ''' exists for the service is decided by the procedure, not here. The outcome shows in the
    ''' return code, the row count or a SqlException.
    ''' </summary>
    Public Shared Function OnlineServicePropertyAdd(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal OnlineServiceId_param As Integer, ByVal PropertyType_param As Integer, ByVal PropertyValue_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServicePropertyAdd"
        myCommand.CommandType = CommandType.StoredProcedure

        ' Property names and values are NVarChar, so Unicode text passes through intact, unlike
        ' the VarChar limit name and IP address in this file.
        myCommand.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        myCommand.Parameters("@PropertyName").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        myCommand.Parameters("@PropertyType").Direction = ParameterDirection.Input

        ' The value is sent as text whatever PropertyType holds. The method does not convert or
        ' check it against the type code.
        myCommand.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        myCommand.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        ' The creation stamp is the same 64-bit integer form used by every date parameter in this
        ' file and is passed on unchanged.
        myCommand.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        myCommand.Parameters("@CreationDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A single-row insert with no triggers and NOCOUNT off yields 1 here.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Deletes the property matched by name and online service id. A name with no match does not
    ''' throw here. Execution completes, and RecordsAffected shows 0 unless the procedure raises an
    ''' error or hides its counts.
    ''' </summary>
    Public Shared Function OnlineServicePropertyDelete(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal OnlineServiceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServicePropertyDelete"
        myCommand.CommandType = CommandType.StoredProcedure

        ' The name is the lookup key and must be spelled as stored; the comparison rules are those
        ' of the procedure and the database, not of this code.
        myCommand.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        myCommand.Parameters("@PropertyName").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Reading RecordsAffected after the call is the only way this method reports whether a row
        ' was actually removed, apart from the return code.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns a reader for one property, selected by name and online service id. The ownership
    ''' rule of OnlineServicePropertiesGet applies: the caller must close the reader.
    ''' </summary>
    Public Shared Function OnlineServicePropertyGet(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal OnlineServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        ' Apart from the name and procedure, the setup is identical to OnlineServicePropertiesGet,
        ' so a change to one reader method's pattern usually belongs in all of them.
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServicePropertyGet"
        myCommand.CommandType = CommandType.StoredProcedure

        ' The name is added first only by habit; binding is by name, so the order of these two
        ' parameters is free.
        myCommand.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        myCommand.Parameters("@PropertyName").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' An empty result set is not an error: dr is still assigned and its first Read returns
        ' False. Callers must check for a row before reading columns.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        ' The same rule applies here: this return code is reliable only once the raw reader has
        ' been closed.
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Updates the type and value of the property chosen by name and service id and stamps
    ''' LastModifiedDate. The arguments mirror OnlineServicePropertyAdd, with LastModifiedDate in
    ''' place of CreationDate, and each @ name must still match its procedure.
    ''' </summary>
    Public Shared Function OnlineServicePropertyUpdate(ByRef Connection As SqlConnection, ByVal PropertyName_param As String, ByVal OnlineServiceId_param As Integer, ByVal PropertyType_param As Integer, ByVal PropertyValue_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServicePropertyUpdate"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        myCommand.Parameters("@PropertyName").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        myCommand.Parameters("@PropertyType").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        myCommand.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        myCommand.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If no property matches, the outcome is the procedure's choice: a 0 or -1 count, a
        ' non-zero return code or an error.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function
#End Region
#Region " Online Service Service: "
    ''' <summary>
    ''' Links a service to an online service, with an IP address and creation stamp, through
    ''' OnlineServiceServiceAdd. The pair OnlineServiceId and ServiceId is the key that every other
    ''' OnlineServiceService method in this file sends to address that link.
    ''' </summary>
    Public Shared Function OnlineServiceServiceAdd(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal IpAddress_param As String, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceAdd"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' The address goes as plain non-Unicode text; the method does not parse or validate it.
        myCommand.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        myCommand.Parameters("@IpAddress").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        myCommand.Parameters("@CreationDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Linking one service once, with no triggers, normally gives 1 here.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function
#Region " Online Service Service Backup: "
    ''' <summary>
    ''' Records BackupServiceId as a backup of the service linked by OnlineServiceId and ServiceId.
    ''' The three ids together name one backup entry, and the delete and update methods below send
    ''' the same three values to reach it.
    ''' </summary>
    Public Shared Function OnlineServiceServiceBackupAdd(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal BackupServiceId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceBackupAdd"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' This id is sent as a plain Int. The method does not check that it differs from ServiceId
        ' or that the service exists.
        myCommand.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        myCommand.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        myCommand.Parameters("@CreationDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Removes the backup entry named by all three ids. If any one id is wrong, nothing matches,
    ''' and RecordsAffected shows 0 or -1 rather than an exception, unless the procedure raises one.
    ''' </summary>
    Public Shared Function OnlineServiceServiceBackupDelete(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal BackupServiceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceBackupDelete"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        myCommand.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Only rows touched by the procedure's statements and triggers count, so cascades done by
        ' foreign keys are not included in this figure.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns a reader over the backups of one linked service. The caller must close it.
    ''' </summary>
    Public Shared Function OnlineServiceServiceBackupsGet(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        ' The reader lists backups for one link only; both ids must be given, and there is no
        ' variant here that lists backups across all links.
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceBackupsGet"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Each row is one backup entry of the link; the columns come from the procedure, so
        ' callers read them by name or ordinal as that procedure defines.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Sends the same three ids as the delete together with a new LastModifiedDate. No parameter
    ''' carries a replacement id, so this call cannot point an entry at a different backup service;
    ''' that takes a delete followed by an add.
    ''' </summary>
    Public Shared Function OnlineServiceServiceBackupUpdate(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal BackupServiceId_param As Integer, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceBackupUpdate"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        myCommand.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        myCommand.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A count of 1 means the entry the three ids named was found and restamped, given NOCOUNT
        ' off and no triggers.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

#End Region
    ''' <summary>
    ''' Reads bandwidth records for one linked service between StartDate and EndDate, both in the
    ''' file's 64-bit date form. Whether the bounds are inclusive, and what comes back when
    ''' StartDate is later than EndDate, are decided by the procedure.
    ''' </summary>
    Public Shared Function OnlineServiceServiceBandwidthGet(ByRef Connection As SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceBandwidthGet"
        myCommand.CommandType = CommandType.StoredProcedure

        ' The two bounds are passed unchanged. The method does not swap or validate them, so
        ' callers must keep StartDate no greater than EndDate if they want a normal range.
        myCommand.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        myCommand.Parameters("@StartDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        myCommand.Parameters("@EndDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Ownership matches the other reader methods: the caller receives dr, must close it, and
        ' must close it before reusing the connection if it is still attached.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Removes the link between a service and an online service. What becomes of that link's
    ''' backups and extensions is up to the procedure and any database constraints. Because triggers
    ''' count toward RecordsAffected, the figure can exceed 1.
    ''' </summary>
    Public Shared Function OnlineServiceServiceDelete(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceDelete"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A constraint that blocks the delete surfaces as a SqlException here, and the code below
        ' is then skipped.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Same shape and date handling as OnlineServiceServiceBandwidthGet, but it calls
    ''' OnlineServiceServiceDiskspaceGet, so both methods must be kept in step when parameters
    ''' change.
    ''' </summary>
    Public Shared Function OnlineServiceServiceDiskspaceGet(ByRef Connection As SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceDiskspaceGet"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@StartDate", SqlDbType.BigInt).Value = StartDate_param
        myCommand.Parameters("@StartDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@EndDate", SqlDbType.BigInt).Value = EndDate_param
        myCommand.Parameters("@EndDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' dr receives the BufferReader result; the return code read next is filled only once the
        ' raw reader has been closed.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function
#Region " Online Service Service Extension: "
    ''' <summary>
    ''' Attaches one extension, by ServiceExtensionId, to the service linked by OnlineServiceId and
    ''' ServiceId, with a creation stamp. As with backups, the three ids together name the entry
    ''' that the delete and get methods below address.
    ''' </summary>
    Public Shared Function OnlineServiceServiceExtensionAdd(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal ServiceExtensionId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceExtensionAdd"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        myCommand.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        myCommand.Parameters("@CreationDate").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Adding the same extension twice is handled by the procedure and database: a second row,
        ' an error or a return code, not a check in this method.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Removes the extension entry named by all three ids; a mismatch in any one id leaves nothing
    ''' to delete and shows as a 0 or -1 count.
    ''' </summary>
    Public Shared Function OnlineServiceServiceExtensionDelete(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal ServiceExtensionId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceExtensionDelete"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        myCommand.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected and the return code together are the only signals; the method does not
        ' interpret either.
        RecordsAffected = myCommand.ExecuteNonQuery()
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns a reader for one extension of a linked service. The caller must close it.
    ''' </summary>
    Public Shared Function OnlineServiceServiceExtensionGet(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByVal ServiceExtensionId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        ' The extension id narrows the result to one entry; OnlineServiceServiceExtensionsGet
        ' below sends only the two link ids and so returns all of them.
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceExtensionGet"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceExtensionId", SqlDbType.Int).Value = ServiceExtensionId_param
        myCommand.Parameters("@ServiceExtensionId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' An empty result means no matching extension entry, not an error; the first Read on dr
        ' then returns False.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Lists every extension of one linked service, the plural counterpart of
    ''' OnlineServiceServiceExtensionGet without the extension id. The caller owns the returned
    ''' reader and must close it.
    ''' </summary>
    Public Shared Function OnlineServiceServiceExtensionsGet(ByRef Connection As SqlConnection, ByVal OnlineServiceId_param As Integer, ByVal ServiceId_param As Integer, ByRef dr As IDataReader) As Integer
        ' Create Instance of Connection and Command Object
        Dim myCommand As New SqlCommand

        ' Set Connection and Command Properties         
        myCommand.Connection = Connection
        myCommand.CommandTimeout = COMMAND_TIMEOUT
        myCommand.CommandText = "OnlineServiceServiceExtensionsGet"
        myCommand.CommandType = CommandType.StoredProcedure

        myCommand.Parameters.Add("@OnlineServiceId", SqlDbType.Int).Value = OnlineServiceId_param
        myCommand.Parameters("@OnlineServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        myCommand.Parameters("@ServiceId").Direction = ParameterDirection.Input

        myCommand.Parameters.Add("@return", SqlDbType.Int)
        myCommand.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Each row is one extension entry of the link; an unknown link gives an empty reader
        ' unless the procedure raises an error.
        dr = BufferReader(myCommand.ExecuteReader(CommandBehavior.Default))
        Dim RetVal As Integer = myCommand.Parameters("@return").Value

        If Not myCommand Is Nothing Then
            myCommand.Parameters.Clear()
            myCommand.Dispose()
        End If

        ' The return code comes back through the same ReturnValue rule as the other reader
        ' methods, so it is only as complete as the reader's state allows.
        Return RetVal
    End Function
#End Region
#End Region
#End Region
#End Region

End Class
