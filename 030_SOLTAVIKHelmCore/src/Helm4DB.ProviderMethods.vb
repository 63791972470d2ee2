' Wraps SQL Server stored procedures, one per shared function, for plugin data, profile items,
' providers, provider methods and method parameters. Every function follows the same path. It
' builds a SqlCommand on the caller's connection using COMMAND_TIMEOUT and binds each argument by
' name as a typed parameter, plus one ReturnValue parameter. It then executes, copies any output
' into ByRef arguments, disposes the command and returns the procedure's integer return code. Read
' functions pass their rows back through BufferReader as an IDataReader in dr. Write functions
' report ExecuteNonQuery's row count in RecordsAffected. No function opens, closes or transacts
' the connection, so the caller owns it and must pass it in already open.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

#Region "Plugin Data"

    ''' <summary>
    ''' Runs PluginDataItemsGet for one account, plugin and category. The reader is handed back open
    ''' and the caller must close it. With CommandBehavior.Default, closing the reader leaves the
    ''' connection open.
    ''' </summary>
    Public Shared Function PluginDataItemsGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PluginGuid_param As System.Guid, ByVal CategoryName_param As String, ByRef dr As IDataReader) As Integer

        ' The connection is assigned but never opened here, and ExecuteReader throws
        ' InvalidOperationException when given a closed connection. If the caller has begun a
        ' SqlTransaction on this connection, execution also throws, because the command's
        ' Transaction property is never set.
        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        ' CommandTimeout is in seconds, and SqlClient treats zero as waiting without limit.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PluginDataItemsGet"
        ' With StoredProcedure, CommandText is just the procedure name and SqlClient binds the
        ' parameters below by name. Each name must therefore match the procedure's declaration
        ' exactly, while the order in which they are added does not matter.
        cmd.CommandType = CommandType.StoredProcedure

        ' No Size is given, so SqlClient infers each length from the value. A string argument
        ' passed as Nothing leaves its parameter with no value, which is not sent as SQL NULL, and
        ' the procedure then fails unless it declares a default for it.
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CategoryName", SqlDbType.NVarChar).Value = CategoryName_param
        cmd.Parameters("@CategoryName").Direction = ParameterDirection.Input
        ' The name of a ReturnValue parameter is not matched against the procedure; only its
        ' direction makes it receive the integer from the procedure's RETURN statement.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' SqlClient fills ReturnValue and output parameters only once the data reader carrying the
        ' results has been closed. The read of @return just below therefore depends on
        ' BufferReader having consumed and closed that reader before it returns.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        ' CInt unboxes the return code. A procedure that ends without an explicit RETURN yields 0.
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            ' Clearing detaches the SqlParameter objects from this command before disposal. Values
            ' already copied into locals or ByRef arguments are unaffected.
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        ' The code never inspects this value, so any meaning of zero or non-zero comes only from
        ' the procedure.
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Same read pattern as PluginDataItemsGet, with an item name added to the account, plugin and
    ''' category keys. The rows of PluginDataPropertiesGet arrive through dr, and closing that
    ''' reader remains the caller's job.
    ''' </summary>
    Public Shared Function PluginDataPropertiesGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PluginGuid_param As System.Guid, ByVal CategoryName_param As String, ByVal ItemName_param As String, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PluginDataPropertiesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CategoryName", SqlDbType.NVarChar).Value = CategoryName_param
        cmd.Parameters("@CategoryName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ItemName", SqlDbType.NVarChar).Value = ItemName_param
        cmd.Parameters("@ItemName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' As in the other reader functions, @return is read only after this call returns, which
        ' relies on BufferReader having finished with the SqlDataReader first.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Sends one property value, keyed by account, plugin, category, item and property name, to
    ''' PluginDataUpdate. The LastModifiedDate stamp comes from the caller as a BigInt; no clock is
    ''' read here, so the caller decides its value and unit.
    ''' </summary>
    Public Shared Function PluginDataUpdate(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByVal PluginGuid_param As System.Guid, ByVal CategoryName_param As String, ByVal ItemName_param As String, ByVal PropertyName_param As String, ByVal PropertyValue_param As String, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "PluginDataUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
        cmd.Parameters("@PluginGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CategoryName", SqlDbType.NVarChar).Value = CategoryName_param
        cmd.Parameters("@CategoryName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ItemName", SqlDbType.NVarChar).Value = ItemName_param
        cmd.Parameters("@ItemName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input
        ' PropertyValue goes as NVarChar, so Unicode text survives. Its length is inferred from
        ' the string, so a value longer than the procedure's declared parameter is cut to that
        ' length by the server rather than rejected.
        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' ExecuteNonQuery returns the total rows changed by the INSERT, UPDATE and DELETE
        ' statements the procedure runs. It returns -1 if the procedure sets NOCOUNT ON, so
        ' RecordsAffected alone cannot confirm that a row changed.
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

#End Region

#Region "Profile Item"

    ''' <summary>
    ''' Inserts a profile item through ProfileItemAdd and returns its identifier through
    ''' ProfileItemId_param. Because that argument is InputOutput, the caller's current value is
    ''' sent as well. For example, passing 0 and having the procedure set 57 leaves
    ''' ProfileItemId_param = 57, while a procedure that never assigns it sends the 0 straight back.
    ''' </summary>
    Public Shared Function ProfileItemAdd(ByRef Connection As SqlConnection, ByVal ProfileItemName_param As String, ByVal ProfileItemDescription_param As String, ByVal DataType_param As Byte, ByVal IsOptional_param As Boolean, ByVal AccountId_param As Integer, ByVal SortOrder_param As Integer, ByVal Category_param As String, ByVal CreationDate_param As Int64, ByRef ProfileItemId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProfileItemAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemName", SqlDbType.NVarChar).Value = ProfileItemName_param
        cmd.Parameters("@ProfileItemName").Direction = ParameterDirection.Input
        ' The description travels as VarChar while the name and category travel as NVarChar, so
        ' only the name and category keep characters outside the server's code page.
        cmd.Parameters.Add("@ProfileItemDescription", SqlDbType.VarChar).Value = ProfileItemDescription_param
        cmd.Parameters("@ProfileItemDescription").Direction = ParameterDirection.Input
        ' TinyInt spans 0 to 255, exactly the range of a Byte, so every DataType_param value fits.
        cmd.Parameters.Add("@DataType", SqlDbType.TinyInt).Value = DataType_param
        cmd.Parameters("@DataType").Direction = ParameterDirection.Input
        ' The Boolean maps to Bit: True is sent as 1 and False as 0.
        cmd.Parameters.Add("@IsOptional", SqlDbType.Bit).Value = IsOptional_param
        cmd.Parameters("@IsOptional").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@SortOrder", SqlDbType.Int).Value = SortOrder_param
        cmd.Parameters("@SortOrder").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Category", SqlDbType.NVarChar).Value = Category_param
        cmd.Parameters("@Category").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' A SqlException raised here propagates before either ByRef assignment runs, so the
        ' caller's RecordsAffected and ProfileItemId_param keep the values they had before the
        ' call.
        RecordsAffected = cmd.ExecuteNonQuery()
        ' Output values are available once ExecuteNonQuery has returned. CInt throws
        ' InvalidCastException if the procedure sets the identifier to NULL, because DBNull cannot
        ' be converted.
        ProfileItemId_param = CInt(cmd.Parameters("@ProfileItemId").Value)

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Removes one profile item by identifier through ProfileItemDelete. With NOCOUNT off, a
    ''' RecordsAffected of 0 means the procedure's statements matched no rows; with NOCOUNT ON it is
    ''' -1 either way.
    ''' </summary>
    Public Shared Function ProfileItemDelete(ByRef Connection As SqlConnection, ByVal ProfileItemId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProfileItemDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Reads one profile item by identifier. Whatever the procedure returns for an unknown
    ''' identifier, whether an empty result or a particular return code, is passed through to the
    ''' caller unchanged.
    ''' </summary>
    Public Shared Function ProfileItemGet(ByRef Connection As SqlConnection, ByVal ProfileItemId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProfileItemGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Lists profile items keyed only by AccountId. The reader in dr is the caller's to close, and
    ''' the connection remains open afterwards for further calls.
    ''' </summary>
    Public Shared Function ProfileItemsGet(ByRef Connection As SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProfileItemsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Rewrites a profile item keyed by ProfileItemId. Every column value is passed on each call,
    ''' and there is no parameter for leaving a field unchanged. LastModifiedDate takes the place of
    ''' the CreationDate that ProfileItemAdd sends.
    ''' </summary>
    Public Shared Function ProfileItemUpdate(ByRef Connection As SqlConnection, ByVal ProfileItemId_param As Integer, ByVal ProfileItemName_param As String, ByVal ProfileItemDescription_param As String, ByVal DataType_param As Byte, ByVal IsOptional_param As Boolean, ByVal AccountId_param As Integer, ByVal SortOrder_param As Integer, ByVal Category_param As String, ByVal LastModifiedDate_param As Int64, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProfileItemUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProfileItemName", SqlDbType.NVarChar).Value = ProfileItemName_param
        cmd.Parameters("@ProfileItemName").Direction = ParameterDirection.Input
        ' As in ProfileItemAdd, the description is VarChar while the name and category are
        ' NVarChar.
        cmd.Parameters.Add("@ProfileItemDescription", SqlDbType.VarChar).Value = ProfileItemDescription_param
        cmd.Parameters("@ProfileItemDescription").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@DataType", SqlDbType.TinyInt).Value = DataType_param
        cmd.Parameters("@DataType").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsOptional", SqlDbType.Bit).Value = IsOptional_param
        cmd.Parameters("@IsOptional").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@SortOrder", SqlDbType.Int).Value = SortOrder_param
        cmd.Parameters("@SortOrder").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@Category", SqlDbType.NVarChar).Value = Category_param
        cmd.Parameters("@Category").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' RecordsAffected follows the same rule as in the other write functions: a row count with
        ' NOCOUNT off, -1 with it on.
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

#End Region

#Region "Provider"

    ''' <summary>
    ''' Deletes a provider identified by its Guid through ProviderDelete. This function issues only
    ''' this single call, so whether the provider's methods and parameters are removed too depends
    ''' on the procedure.
    ''' </summary>
    Public Shared Function ProviderDelete(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Registers a method under a provider Guid and returns the new method identifier through
    ''' ProviderMethodId_param. Because that argument is InputOutput, it also carries the caller's
    ''' prior value into the procedure.
    ''' </summary>
    Public Shared Function ProviderMethodAdd(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByVal MethodName_param As String, ByVal FriendlyName_param As String, ByVal IsReadOnly_param As Boolean, ByVal CreationDate_param As Int64, ByRef ProviderMethodId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        ' MethodName and FriendlyName go as VarChar here, while ProviderMethodGetByName sends
        ' MethodName as NVarChar. Only names within the server's code page are therefore stored
        ' unchanged.
        cmd.Parameters.Add("@MethodName", SqlDbType.VarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@IsReadOnly", SqlDbType.Bit).Value = IsReadOnly_param
        cmd.Parameters("@IsReadOnly").Direction = ParameterDirection.Input
        ' CreationDate is an Int64 chosen by the caller and sent as BigInt, the same shape as
        ' every other date argument in these functions.
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery()
        ' Copied back only after ExecuteNonQuery returns. An exception from the procedure leaves
        ' ProviderMethodId_param and RecordsAffected as the caller passed them, and CInt throws if
        ' the procedure outputs NULL.
        ProviderMethodId_param = CInt(cmd.Parameters("@ProviderMethodId").Value)

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Deletes one provider method by its integer identifier through ProviderMethodDelete.
    ''' RecordsAffected is ExecuteNonQuery's count, or -1 under NOCOUNT ON.
    ''' </summary>
    Public Shared Function ProviderMethodDelete(ByRef Connection As SqlConnection, ByVal ProviderMethodId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Reads one provider method by the identifier that ProviderMethodAdd hands back.
    ''' ProviderMethodGetByName offers the lookup by provider Guid and method name instead.
    ''' </summary>
    Public Shared Function ProviderMethodGet(ByRef Connection As SqlConnection, ByVal ProviderMethodId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Looks up a method by provider Guid and method name, for callers that hold the name rather
    ''' than the integer identifier. The reader comes back through dr and must be closed by the
    ''' caller.
    ''' </summary>
    Public Shared Function ProviderMethodGetByName(ByRef Connection As SqlConnection, ByVal ProviderGuid_param As System.Guid, ByVal MethodName_param As String, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodGetByName"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderGuid", SqlDbType.UniqueIdentifier).Value = ProviderGuid_param
        cmd.Parameters("@ProviderGuid").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@MethodName", SqlDbType.NVarChar).Value = MethodName_param
        cmd.Parameters("@MethodName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Adds one parameter definition to a provider method and returns its identifier through
    ''' ParameterId_param. Every input is forwarded exactly as given and none is checked here.
    ''' MinimumValue above MaximumValue, or a DefaultValue not listed in PossibleValues, therefore
    ''' reaches the procedure as is.
    ''' </summary>
    Public Shared Function ProviderMethodParameterAdd(ByRef Connection As SqlConnection, ByVal ProviderMethodId_param As Integer, ByVal ParameterName_param As String, ByVal FriendlyName_param As String, ByVal ParameterType_param As String, ByVal ReferenceGuid_param As System.Guid, ByVal RegularExpression_param As String, ByVal MinimumValue_param As Integer, ByVal MaximumValue_param As Integer, ByVal DefaultValue_param As String, ByVal PossibleValues_param As String, ByVal IsRequired_param As Boolean, ByVal AllowTagText_param As Boolean, ByVal PermittedTags_param As String, ByVal CreationDate_param As Int64, ByRef ParameterId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodParameterAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParameterName", SqlDbType.VarChar).Value = ParameterName_param
        cmd.Parameters("@ParameterName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
        cmd.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParameterType", SqlDbType.VarChar).Value = ParameterType_param
        cmd.Parameters("@ParameterType").Direction = ParameterDirection.Input
        ' ReferenceGuid is a non-nullable Guid, so some Guid value is always sent and this
        ' signature offers no way to send SQL NULL.
        cmd.Parameters.Add("@ReferenceGuid", SqlDbType.UniqueIdentifier).Value = ReferenceGuid_param
        cmd.Parameters("@ReferenceGuid").Direction = ParameterDirection.Input
        ' The pattern is only passed along as VarChar text; nothing in this function compiles or
        ' tests it.
        cmd.Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
        cmd.Parameters("@RegularExpression").Direction = ParameterDirection.Input
        ' Both bounds are Integer, so the Int parameters take any value the caller can pass
        ' without overflow.
        cmd.Parameters.Add("@MinimumValue", SqlDbType.Int).Value = MinimumValue_param
        cmd.Parameters("@MinimumValue").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@MaximumValue", SqlDbType.Int).Value = MaximumValue_param
        cmd.Parameters("@MaximumValue").Direction = ParameterDirection.Input
        ' DefaultValue is the only string here sent as NVarChar. ParameterName, FriendlyName,
        ' ParameterType, RegularExpression, PossibleValues and PermittedTags all go as VarChar.
        cmd.Parameters.Add("@DefaultValue", SqlDbType.NVarChar).Value = DefaultValue_param
        cmd.Parameters("@DefaultValue").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PossibleValues", SqlDbType.VarChar).Value = PossibleValues_param
        cmd.Parameters("@PossibleValues").Direction = ParameterDirection.Input
        ' IsRequired and AllowTagText are independent Bit flags, each sent as 1 for True and 0 for
        ' False.
        cmd.Parameters.Add("@IsRequired", SqlDbType.Bit).Value = IsRequired_param
        cmd.Parameters("@IsRequired").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@AllowTagText", SqlDbType.Bit).Value = AllowTagText_param
        cmd.Parameters("@AllowTagText").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@PermittedTags", SqlDbType.VarChar).Value = PermittedTags_param
        cmd.Parameters("@PermittedTags").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.InputOutput
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery()
        ' Same read-back rule as the other Add functions: the value is available once
        ' ExecuteNonQuery has returned, and DBNull here makes CInt throw.
        ParameterId_param = CInt(cmd.Parameters("@ParameterId").Value)

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Deletes one method parameter by the ParameterId that ProviderMethodParameterAdd returns. As
    ''' with the other deletes, RecordsAffected depends on the procedure's NOCOUNT setting.
    ''' </summary>
    Public Shared Function ProviderMethodParameterDelete(ByRef Connection As SqlConnection, ByVal ParameterId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodParameterDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery()

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Fetches one parameter definition by ParameterId into dr, returning the procedure's code as
    ''' the function result.
    ''' </summary>
    Public Shared Function ProviderMethodParameterGet(ByRef Connection As SqlConnection, ByVal ParameterId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodParameterGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ParameterId", SqlDbType.Int).Value = ParameterId_param
        cmd.Parameters("@ParameterId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

    ''' <summary>
    ''' Lists the parameter definitions of one provider method, keyed by the ProviderMethodId that
    ''' ProviderMethodAdd returns. Rows arrive through dr and the caller closes them.
    ''' </summary>
    Public Shared Function ProviderMethodParametersGet(ByRef Connection As SqlConnection, ByVal ProviderMethodId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ProviderMethodParametersGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProviderMethodId", SqlDbType.Int).Value = ProviderMethodId_param
        cmd.Parameters("@ProviderMethodId").Direction = ParameterDirection.Input
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue
        ' As in every reader function in this class, the return code read next is valid only if
        ' BufferReader has already closed the underlying SqlDataReader.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim iReturnValue As Integer
        iReturnValue = CInt(cmd.Parameters("@return").Value)
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
            cmd = Nothing
        End If
        Return iReturnValue

    End Function

#End Region

End Class
