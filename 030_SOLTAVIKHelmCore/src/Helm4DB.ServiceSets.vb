' Each shared function here runs the stored procedure of the same name on a SqlConnection the
' caller supplies and has already opened. Every call follows one path: build a SqlCommand with
' COMMAND_TIMEOUT, add typed input parameters and a ReturnValue parameter, execute, copy the
' procedure's RETURN code into the function result, then clear and dispose the command. Write
' calls use ExecuteNonQuery and report the row count through RecordsAffected, and two of them also
' copy an output parameter back into a ByRef argument. Read calls pass their reader through
' BufferReader into the ByRef dr, which the caller must close. The methods share no state beyond
' the caller's connection, and each call stands alone. A small class at the end holds an e-mail
' pattern constant.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports SOLTAVIK
Imports SOLTAVIK.Helm.Core.Constants
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Gateway
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Registrar
Imports SOLTAVIK.Helm.ResponseObjects
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Language

Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Asks the procedure whether a property with this name and value exists and returns the answer
    ''' through IsFound_param; the function result is the procedure's RETURN code, not the answer.
    ''' </summary>
    Public Shared Function ServicePropertyExists( _
            ByRef Connection As SqlConnection, _
            ByVal PropertyName_param As String, _
            ByVal PropertyValue_param As String, _
            ByRef IsFound_param As Boolean, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        ' The connection is taken ByRef but never reassigned here; ExecuteNonQuery throws
        ' InvalidOperationException if it is not open, and no call in this method catches that or
        ' any SqlException.
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServicePropertyExists"
        cmd.CommandType = CommandType.StoredProcedure

        ' The parameter gets no explicit size, so SqlClient sizes it from the string; a Nothing
        ' string leaves Value unset, which SqlClient does not send as SQL NULL, so the procedure
        ' sees its default or raises a missing-parameter error.
        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        ' InputOutput sends the caller's current flag in as well, so the procedure receives it;
        ' the caller's variable is then overwritten with whatever the procedure leaves in
        ' @IsFound.
        cmd.Parameters.Add("@IsFound", SqlDbType.Bit).Value = IsFound_param
        cmd.Parameters("@IsFound").Direction = ParameterDirection.InputOutput


        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected is whatever ExecuteNonQuery counts; it is -1 when the procedure changes
        ' no rows through INSERT, UPDATE or DELETE or runs with NOCOUNT on.
        RecordsAffected = cmd.ExecuteNonQuery()
        ' Parameter.Value is an Object, so this assignment relies on late conversion; if the
        ' procedure leaves @IsFound as DBNull, converting it to Boolean throws
        ' InvalidCastException.
        IsFound_param = cmd.Parameters("@IsFound").Value
        ServicePropertyExists = cmd.Parameters("@return").Value


        ' Clearing must stay after the output reads above: once the collection is cleared,
        ' "@IsFound" and "@return" can no longer be looked up by name.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Hands back a reader in dr over rows already read in full, and the caller owns it and must
    ''' close it. The connection is free for other commands once this returns. CommandBehavior.Default
    ''' leaves the connection open when the reader closes.
    ''' </summary>
    Public Shared Function ServicePropertyGet( _
            ByRef Connection As SqlConnection, _
            ByVal PropertyName_param As String, _
            ByVal ServiceId_param As Integer, _
            ByRef dr As IDataReader) As Integer

        ' The same build pattern as the write calls, but the result comes back as rows rather than
        ' a row count, so there is no RecordsAffected argument.
        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServicePropertyGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        ' ServiceId_param is an Integer, so it can never be Nothing; whatever number the caller
        ' passes, including 0, reaches the procedure unchanged.
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader from ExecuteReader is handed straight to BufferReader, and only
        ' BufferReader's result reaches the caller through dr.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ' The RETURN code is read only after BufferReader has returned, so the reader is handled
        ' before the function result is set.
        ServicePropertyGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Sends a full property definition for one service in a single call; every one of the fifteen
    ''' values is always sent, so none is optional at this level and the caller must supply current
    ''' values for fields it means to keep.
    ''' </summary>
    Public Shared Function ServicePropertyUpdate( _
            ByRef Connection As SqlConnection, _
            ByVal PropertyName_param As String, _
            ByVal ServiceId_param As Integer, _
            ByVal FriendlyName_param As String, _
            ByVal PropertyType_param As String, _
            ByVal IsPublic_param As Boolean, _
            ByVal RegularExpression_param As String, _
            ByVal MinValue_param As Integer, _
            ByVal MaxValue_param As Integer, _
            ByVal SortOrder_param As Integer, _
            ByVal PropertyValue_param As String, _
            ByVal PossibleValues_param As String, _
            ByVal IsRequired_param As Boolean, _
            ByVal AllowTagText_param As Boolean, _
            ByVal PermittedTags_param As String, _
            ByVal LastModifiedDate_param As Long, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServicePropertyUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' FriendlyName and PropertyValue go as NVarChar and keep any Unicode text, while the type,
        ' pattern, possible values and permitted tags below go as VarChar, which carries
        ' non-Unicode text.
        cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyType", SqlDbType.VarChar).Value = PropertyType_param
        cmd.Parameters("@PropertyType").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@IsPublic", SqlDbType.Bit).Value = IsPublic_param
        cmd.Parameters("@IsPublic").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
        cmd.Parameters("@RegularExpression").Direction = ParameterDirection.Input

        ' MinValue and MaxValue are passed as given; nothing here checks that MinValue is at most
        ' MaxValue or that SortOrder is positive.
        cmd.Parameters.Add("@MinValue", SqlDbType.Int).Value = MinValue_param
        cmd.Parameters("@MinValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@MaxValue", SqlDbType.Int).Value = MaxValue_param
        cmd.Parameters("@MaxValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@SortOrder", SqlDbType.Int).Value = SortOrder_param
        cmd.Parameters("@SortOrder").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PossibleValues", SqlDbType.VarChar).Value = PossibleValues_param
        cmd.Parameters("@PossibleValues").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@IsRequired", SqlDbType.Bit).Value = IsRequired_param
        cmd.Parameters("@IsRequired").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AllowTagText", SqlDbType.Bit).Value = AllowTagText_param
        cmd.Parameters("@AllowTagText").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PermittedTags", SqlDbType.VarChar).Value = PermittedTags_param
        cmd.Parameters("@PermittedTags").Direction = ParameterDirection.Input

        ' Dates travel as 64-bit integers rather than DateTime, so the caller's encoding must
        ' match the one used for values already stored.
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If the procedure raises an error, the exception leaves here before the RETURN code is
        ' read, and RecordsAffected keeps its previous value.
        RecordsAffected = cmd.ExecuteNonQuery()
        ServicePropertyUpdate = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Records a service together with a backup service; no new id comes back, unlike SubDomainAdd,
    ''' so the pair itself is what later calls pass to name the set.
    ''' </summary>
    Public Shared Function ServiceSetAdd( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByVal BackupServiceId_param As Integer, _
            ByVal CreationDate_param As Long, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        ' BackupServiceId_param is an Integer and always sent; this method has no way to send SQL
        ' NULL for it.
        cmd.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        cmd.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ServiceSetAdd = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Names the set by the same ServiceId and BackupServiceId pair that ServiceSetAdd took, not by
    ''' a set id.
    ''' </summary>
    Public Shared Function ServiceSetDelete( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByVal BackupServiceId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        cmd.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A RecordsAffected of 0 with a normal RETURN code is possible when no row matches; the
        ' method treats that like any other result and does not raise.
        RecordsAffected = cmd.ExecuteNonQuery()
        ServiceSetDelete = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Looks up by the same pair as ServiceSetAdd and ServiceSetDelete and hands the rows back
    ''' through dr for the caller to read and close.
    ''' </summary>
    Public Shared Function ServiceSetGet( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByVal BackupServiceId_param As Integer, _
            ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        cmd.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ServiceSetGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Unlike the pair-keyed calls above, this one takes a ServiceSetId, so the caller must already
    ''' hold the id of an existing set.
    ''' </summary>
    Public Shared Function ServiceSetServiceAdd( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceSetId_param As Integer, _
            ByVal ServiceId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetServiceAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceSetId", SqlDbType.Int).Value = ServiceSetId_param
        cmd.Parameters("@ServiceSetId").Direction = ParameterDirection.Input

        ' Two integers only; adding the same service to the same set twice is left entirely to the
        ' procedure to accept or refuse.
        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ServiceSetServiceAdd = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Takes a service id alone with no set id, so the procedure decides which membership rows it
    ''' removes; RecordsAffected reports how many it counted.
    ''' </summary>
    Public Shared Function ServiceSetServiceDeleteByServiceId( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetServiceDeleteByServiceId"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ServiceSetServiceDeleteByServiceId = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Given one service id, returns rows through dr; an id with no matches still yields a reader,
    ''' just one with no rows.
    ''' </summary>
    Public Shared Function ServiceSetsGet( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ServiceSetsGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Passes the same pair used by ServiceSetAdd together with a new LastModifiedDate, encoded as
    ''' in the other calls.
    ''' </summary>
    Public Shared Function ServiceSetUpdate( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByVal BackupServiceId_param As Integer, _
            ByVal LastModifiedDate_param As Long, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceSetUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@BackupServiceId", SqlDbType.Int).Value = BackupServiceId_param
        cmd.Parameters("@BackupServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ServiceSetUpdate = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' The Boolean goes as Bit, so True reaches the procedure as 1 and False as 0.
    ''' </summary>
    Public Shared Function ServicesGet( _
            ByRef Connection As SqlConnection, _
            ByVal ServerId_param As Integer, _
            ByVal IncludeExtensions_param As Boolean, _
            ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServicesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@IncludeExtensions", SqlDbType.Bit).Value = IncludeExtensions_param
        cmd.Parameters("@IncludeExtensions").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ServicesGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' The address is passed as VarChar text exactly as given; nothing here parses or validates it,
    ''' so the caller's text format must match what is stored.
    ''' </summary>
    Public Shared Function ServicesGetByIpAddress( _
            ByRef Connection As SqlConnection, _
            ByVal IpAddress_param As String, _
            ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServicesGetByIpAddress"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
        cmd.Parameters("@IpAddress").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        ServicesGetByIpAddress = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Sends a service's server, name, provider identity and install flag in one call, all required
    ''' on every call.
    ''' </summary>
    Public Shared Function ServiceUpdate( _
            ByRef Connection As SqlConnection, _
            ByVal ServiceId_param As Integer, _
            ByVal ServerId_param As Integer, _
            ByVal FriendlyName_param As String, _
            ByVal ProviderGuid_param As Guid, _
            ByVal ProviderVersion_param As String, _
            ByVal IsInstalled_param As Boolean, _
            ByVal LastModifiedDate_param As Long, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ServiceUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
        cmd.Parameters("@ServiceId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ServerId", SqlDbType.Int).Value = ServerId_param
        cmd.Parameters("@ServerId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@FriendlyName", SqlDbType.NVarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input

        ' Guid is a value structure, so this parameter can never be Nothing and is always sent as
        ' a UniqueIdentifier.
        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input

        ' The provider version is sent as plain VarChar text; no version parsing or comparison
        ' happens here.
        cmd.Parameters.Add("@ProviderVersion", SqlDbType.VarChar).Value = ProviderVersion_param
        cmd.Parameters("@ProviderVersion").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@IsInstalled", SqlDbType.Bit).Value = IsInstalled_param
        cmd.Parameters("@IsInstalled").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ServiceUpdate = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Inserts a subdomain under DomainId_param and hands the new row's id back through
    ''' SubDomainId_param; the caller's incoming value is sent too because the parameter is
    ''' InputOutput.
    ''' </summary>
    Public Shared Function SubDomainAdd( _
            ByRef Connection As SqlConnection, _
            ByVal DomainId_param As Integer, _
            ByVal Name_param As String, _
            ByVal CreationDate_param As Long, _
            ByRef SubDomainId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "SubDomainAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input

        ' @Name goes as VarChar, so the name is sent as non-Unicode text.
        cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' Because of InputOutput, the caller's variable is replaced after execution with whatever
        ' the procedure leaves in @SubDomainId, even if the procedure never sets it.
        cmd.Parameters.Add("@SubDomainId", SqlDbType.Int).Value = SubDomainId_param
        cmd.Parameters("@SubDomainId").Direction = ParameterDirection.InputOutput


        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        ' Read before Clear below; if the procedure leaves DBNull here, the late conversion to
        ' Integer throws InvalidCastException.
        SubDomainId_param = cmd.Parameters("@SubDomainId").Value
        SubDomainAdd = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Deletes by subdomain id alone; RecordsAffected tells the caller whether any row was counted.
    ''' </summary>
    Public Shared Function SubDomainDelete( _
            ByRef Connection As SqlConnection, _
            ByVal SubDomainId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "SubDomainDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@SubDomainId", SqlDbType.Int).Value = SubDomainId_param
        cmd.Parameters("@SubDomainId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        SubDomainDelete = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Takes the parent domain id rather than a subdomain id, so one call covers every subdomain
    ''' the procedure matches under that domain.
    ''' </summary>
    Public Shared Function SubDomainDeleteAll( _
            ByRef Connection As SqlConnection, _
            ByVal DomainId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "SubDomainDeleteAll"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        SubDomainDeleteAll = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Reads one subdomain through dr, which the caller must close.
    ''' </summary>
    Public Shared Function SubDomainGet( _
            ByRef Connection As SqlConnection, _
            ByVal SubDomainId_param As Integer, _
            ByRef dr As IDataReader) As Integer

        ' The id goes in as a plain Integer input; there is no output besides dr and the RETURN
        ' code.
        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "SubDomainGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@SubDomainId", SqlDbType.Int).Value = SubDomainId_param
        cmd.Parameters("@SubDomainId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        SubDomainGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Lists by parent domain id; pair with SubDomainGet for a single row and SubDomainDeleteAll
    ''' for removing the same set.
    ''' </summary>
    Public Shared Function SubDomainsGet( _
            ByRef Connection As SqlConnection, _
            ByVal DomainId_param As Integer, _
            ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "SubDomainsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        SubDomainsGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' Sends the parent DomainId alongside the subdomain's own id, plus the new name and
    ''' LastModifiedDate, on every call.
    ''' </summary>
    Public Shared Function SubDomainUpdate( _
            ByRef Connection As SqlConnection, _
            ByVal SubDomainId_param As Integer, _
            ByVal DomainId_param As Integer, _
            ByVal Name_param As String, _
            ByVal LastModifiedDate_param As Long, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "SubDomainUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@SubDomainId", SqlDbType.Int).Value = SubDomainId_param
        cmd.Parameters("@SubDomainId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@DomainId", SqlDbType.Int).Value = DomainId_param
        cmd.Parameters("@DomainId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery()
        SubDomainUpdate = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

    ''' <summary>
    ''' The type code is passed to the procedure unchanged; its meaning is decided there, and the
    ''' rows come back through dr.
    ''' </summary>
    Public Shared Function TemplateLimitsGet( _
            ByRef Connection As SqlConnection, _
            ByVal OnlineServiceTypeCode_param As Integer, _
            ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "TemplateLimitsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@OnlineServiceTypeCode", SqlDbType.Int).Value = OnlineServiceTypeCode_param
        cmd.Parameters("@OnlineServiceTypeCode").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))
        TemplateLimitsGet = cmd.Parameters("@return").Value


        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
        cmd = Nothing

    End Function

End Class

Namespace Data
''' <summary>
''' Holds a pattern constant; being Const, it can be used in attribute arguments as well as in Regex
''' calls.
''' </summary>
Public NotInheritable Class RegularExpressions
    Public Const EMAIL_ADDRESS As String = "^([a-zA-Z0-9_'+*$%\^&!\.\-])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9:]{2,4})+$"
End Class
End Namespace
