' Wraps account stored procedures for notes, profile items, properties, roles and role permissions
' as shared functions on the Helm4DB partial class. Each function calls the procedure of the same
' name on a connection the caller supplies. Every function follows one shape: build a SqlCommand,
' bind typed input parameters plus an @return ReturnValue parameter, execute, read the procedure's
' integer status, then clear and dispose the command and return that status. Write functions use
' ExecuteNonQuery and report the row count through RecordsAffected, while read functions hand rows
' back through the ByRef dr after passing ExecuteReader's reader through BufferReader. The calls
' share no state except the COMMAND_TIMEOUT value, and none of them opens or closes the
' connection.
#Region "Imports"

Imports System.Data.SqlClient
Imports System.Exception
Imports SOLTAVIK.Helm.Registrar
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Base
Imports SOLTAVIK

#End Region

Partial Public NotInheritable Class Helm4DB

#Region " Members"


#End Region


#Region "Account Notes Methods"

    ''' <summary>
    ''' Sends the note fields to AccountNoteUpdate and gives back two separate signals: the
    ''' procedure's RETURN status as the function result and the row count in RecordsAffected.
    ''' Neither is checked here, so deciding whether a status other than 0 or a count of 0 means
    ''' failure is left to the caller.
    ''' </summary>
    Public Shared Function AccountNoteUpdate(ByRef Connection As SqlConnection, _
    ByVal NoteId_param As Integer, _
ByVal AccountId_param As Integer, _
ByVal NoteBody_param As String, _
ByVal NotificationDate_param As Long, _
ByVal ExpiryDate_param As Long, _
ByVal PageId_param As String, _
ByVal UrlParameters_param As String, _
ByVal LastModifiedDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        ' A fresh command per call keeps each call's parameters apart; the connection is the only
        ' object carried from call to call.
        Dim cmd As New SqlCommand()

        ' Connection is taken ByRef but never reassigned. It must already be open, because
        ' ExecuteNonQuery and ExecuteReader throw InvalidOperationException on a closed
        ' connection. cmd.Transaction is never set, so the execute also throws if the connection
        ' has a local transaction pending from BeginTransaction.
        cmd.Connection = Connection
        ' CommandTimeout is in seconds. When the procedure runs longer, SqlClient cancels it and
        ' throws a SqlException, which propagates out of this function.
        cmd.CommandTimeout = COMMAND_TIMEOUT

        ' With CommandType.StoredProcedure, CommandText is the bare procedure name and parameters
        ' are matched by name, so each name added below must match one the procedure declares.
        cmd.CommandText = "AccountNoteUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        ' Setting Input explicitly matches the SqlParameter default; only @return (and
        ' @AccountRoleId in AccountRoleAdd) use another direction.
        cmd.Parameters.Add("@NoteId", SqlDbType.Int).Value = NoteId_param
        cmd.Parameters("@NoteId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' NVarChar sends the body as Unicode. With no size given, SqlClient sizes the parameter
        ' from the string, so a 300-character note goes as nvarchar(300). A Nothing string leaves
        ' Value null, which SqlClient treats as an unsupplied parameter, so the procedure's
        ' default applies or it raises an error; sending SQL NULL needs DBNull.Value.
        cmd.Parameters.Add("@NoteBody", SqlDbType.NVarChar).Value = NoteBody_param
        cmd.Parameters("@NoteBody").Direction = ParameterDirection.Input

        ' Dates are passed through as BigInt integers with no conversion in this layer, so the
        ' caller and the procedure must agree on their encoding.
        cmd.Parameters.Add("@NotificationDate", SqlDbType.BigInt).Value = NotificationDate_param
        cmd.Parameters("@NotificationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ExpiryDate", SqlDbType.BigInt).Value = ExpiryDate_param
        cmd.Parameters("@ExpiryDate").Direction = ParameterDirection.Input

        ' PageId and UrlParameters go as VarChar rather than NVarChar, so they travel as
        ' non-Unicode text, and characters outside the target code page may be replaced.
        cmd.Parameters.Add("@PageId", SqlDbType.VarChar).Value = PageId_param
        cmd.Parameters("@PageId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@UrlParameters", SqlDbType.VarChar).Value = UrlParameters_param
        cmd.Parameters("@UrlParameters").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        ' @return receives the integer from the procedure's RETURN statement; SQL Server returns 0
        ' when a procedure ends without one.
        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the total rows touched by the procedure's INSERT, UPDATE and
        ' DELETE statements. For example, it returns 2 if the procedure updates the note and
        ' writes one other row, and -1 if the procedure sets NOCOUNT ON. A SqlException from the
        ' procedure propagates, and RecordsAffected keeps its earlier value.
        RecordsAffected = cmd.ExecuteNonQuery

        ' The status must be read after execution, because SqlClient fills ReturnValue and Output
        ' parameters only once the command has finished.
        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        ' The status has already been copied into returnValue, so clearing the parameters and
        ' disposing the command loses nothing the caller receives.
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

#End Region



#Region " Account Profile Methods"

    ''' <summary>
    ''' Adds a profile item value for an account, naming it by the same ProfileItemId and AccountId
    ''' pair that AccountProfileDelete, AccountProfileItemGet and AccountProfileUpdate take. How a
    ''' duplicate pair is handled is up to the procedure and shows only in the returned status or an
    ''' exception.
    ''' </summary>
    Public Shared Function AccountProfileAdd(ByRef Connection As SqlConnection, _
    ByVal ProfileItemId_param As Integer, _
ByVal AccountId_param As Integer, _
ByVal ItemValue_param As String, _
ByVal CreationDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountProfileAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' ItemValue is VarChar here and in AccountProfileUpdate, unlike the NVarChar property
        ' values, so profile values are sent as non-Unicode text.
        cmd.Parameters.Add("@ItemValue", SqlDbType.VarChar).Value = ItemValue_param
        cmd.Parameters("@ItemValue").Direction = ParameterDirection.Input

        ' CreationDate comes from the caller; this layer never stamps a time itself.
        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Removes a profile item by the ProfileItemId and AccountId pair. When row counts are not
    ''' suppressed, a RecordsAffected of 0 alongside a normal status means the procedure deleted
    ''' nothing.
    ''' </summary>
    Public Shared Function AccountProfileDelete(ByRef Connection As SqlConnection, _
    ByVal ProfileItemId_param As Integer, _
ByVal AccountId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountProfileDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' The reader is handed to the caller still open, and the caller owns it and must close it.
    ''' CommandBehavior.Default means closing the reader leaves the connection open.
    ''' </summary>
    Public Shared Function AccountProfileGet(ByRef Connection As SqlConnection, _
    ByVal AccountId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountProfileGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller receives whatever BufferReader returns rather than the SqlDataReader
        ' directly. While a SqlDataReader stays open, the connection cannot run another command
        ' unless MARS is enabled.
        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        ' SqlClient fills @return only after the reader from ExecuteReader is closed, so this
        ' status reflects the procedure only if that reader has been closed by the time
        ' BufferReader returns. Reading it any earlier would not see the procedure's value.
        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Follows AccountProfileGet but adds ProfileItemId as a second filter parameter. Reader
    ''' ownership and the rule that the status is read after the reader closes are the same.
    ''' </summary>
    Public Shared Function AccountProfileItemGet(ByRef Connection As SqlConnection, _
    ByVal ProfileItemId_param As Integer, _
ByVal AccountId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountProfileItemGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Updates the value for a ProfileItemId and AccountId pair. It sends LastModifiedDate where
    ''' AccountProfileAdd sends CreationDate, so the add and update procedures take different date
    ''' parameters.
    ''' </summary>
    Public Shared Function AccountProfileUpdate(ByRef Connection As SqlConnection, _
    ByVal ProfileItemId_param As Integer, _
ByVal AccountId_param As Integer, _
ByVal ItemValue_param As String, _
ByVal LastModifiedDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountProfileUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ProfileItemId", SqlDbType.Int).Value = ProfileItemId_param
        cmd.Parameters("@ProfileItemId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@ItemValue", SqlDbType.VarChar).Value = ItemValue_param
        cmd.Parameters("@ItemValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

#End Region

#Region "Account Property Methods"

    ''' <summary>
    ''' Deletes by AccountId alone, so it reaches every property row the procedure ties to that
    ''' account, whereas AccountPropertyDelete limits the delete to one PropertyName. With counts
    ''' not suppressed, RecordsAffected gives the total, for example 5 for five removed rows.
    ''' </summary>
    Public Shared Function AccountPropertiesDelete(ByRef Connection As SqlConnection, _
    ByVal AccountId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountPropertiesDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Returns an account's property rows through dr; AccountPropertyGet is the single-name
    ''' variant. Reader ownership and the order of reading the status follow AccountProfileGet.
    ''' </summary>
    Public Shared Function AccountPropertiesGet(ByRef Connection As SqlConnection, _
    ByVal AccountId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountPropertiesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Properties are named by PropertyName plus AccountId rather than a numeric id, and carry a
    ''' PropertyType integer beside the value. This layer passes the type through without checking
    ''' it against PropertyValue.
    ''' </summary>
    Public Shared Function AccountPropertyAdd(ByRef Connection As SqlConnection, _
    ByVal PropertyName_param As String, _
ByVal AccountId_param As Integer, _
ByVal PropertyType_param As Integer, _
ByVal PropertyValue_param As String, _
ByVal CreationDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountPropertyAdd"
        cmd.CommandType = CommandType.StoredProcedure

        ' PropertyName is NVarChar in the add, delete, get and update functions. Lookups compare
        ' it as the procedure does, with case sensitivity set by the database collation.
        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        cmd.Parameters("@PropertyType").Direction = ParameterDirection.Input

        ' PropertyValue is Unicode text whatever PropertyType says; any typed meaning is applied
        ' outside this layer.
        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Removes one named property from an account. A Nothing PropertyName reaches the procedure as
    ''' an unsupplied parameter, not as NULL.
    ''' </summary>
    Public Shared Function AccountPropertyDelete(ByRef Connection As SqlConnection, _
    ByVal PropertyName_param As String, _
ByVal AccountId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountPropertyDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Reads one named property for an account through dr, with the same close-before-status
    ''' ordering as AccountProfileGet.
    ''' </summary>
    Public Shared Function AccountPropertyGet(ByRef Connection As SqlConnection, _
    ByVal PropertyName_param As String, _
ByVal AccountId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountPropertyGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Takes the same fields as AccountPropertyAdd, with LastModifiedDate in place of CreationDate.
    ''' PropertyType is sent on every update, so callers must supply it even when only the value
    ''' changes.
    ''' </summary>
    Public Shared Function AccountPropertyUpdate(ByRef Connection As SqlConnection, _
    ByVal PropertyName_param As String, _
ByVal AccountId_param As Integer, _
ByVal PropertyType_param As Integer, _
ByVal PropertyValue_param As String, _
ByVal LastModifiedDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountPropertyUpdate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        cmd.Parameters("@PropertyName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        cmd.Parameters("@PropertyType").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
        cmd.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        cmd.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

#End Region


#Region "Account Roles Methods"

    ''' <summary>
    ''' Creates a role under an account and returns the new role's id through AccountRoleId_param.
    ''' AccountRoleGet, AccountRoleDelete and the permission functions then take that id and no
    ''' AccountId.
    ''' </summary>
    Public Shared Function AccountRoleAdd(ByRef Connection As SqlConnection, _
    ByVal AccountId_param As Integer, _
ByVal Name_param As String, _
ByVal Description_param As String, _
ByVal IsPublic_param As Boolean, _
ByVal TemplateName_param As String, _
ByVal CreationDate_param As Long, _
    ByRef AccountRoleId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRoleAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Name_param
        cmd.Parameters("@Name").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@Description", SqlDbType.NVarChar).Value = Description_param
        cmd.Parameters("@Description").Direction = ParameterDirection.Input

        ' SqlDbType.Bit maps True to 1 and False to 0.
        cmd.Parameters.Add("@IsPublic", SqlDbType.Bit).Value = IsPublic_param
        cmd.Parameters("@IsPublic").Direction = ParameterDirection.Input

        ' TemplateName is sent as non-Unicode VarChar, unlike the NVarChar Name and Description.
        cmd.Parameters.Add("@TemplateName", SqlDbType.VarChar).Value = TemplateName_param
        cmd.Parameters("@TemplateName").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' InputOutput sends the caller's current AccountRoleId value in and lets the procedure
        ' overwrite it.
        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.InputOutput

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        ' This is read after ExecuteNonQuery because output values arrive only when execution
        ' ends. If the procedure leaves the parameter NULL, Value is DBNull, CInt throws
        ' InvalidCastException, and the caller's variable keeps its earlier value.
        AccountRoleId_param = CInt(cmd.Parameters("@AccountRoleId").Value)

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Deletes a role by id only. Role permissions have their own deletes in
    ''' AccountRolePermissionDelete and AccountRolePermissionsDelete, and this layer enforces no
    ''' order between those deletes and this one.
    ''' </summary>
    Public Shared Function AccountRoleDelete(ByRef Connection As SqlConnection, _
    ByVal AccountRoleId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRoleDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Reads one role by AccountRoleId through dr; the status is read after BufferReader returns,
    ''' as in AccountProfileGet.
    ''' </summary>
    Public Shared Function AccountRoleGet(ByRef Connection As SqlConnection, _
    ByVal AccountRoleId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRoleGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Links one PermissionId to one role. AccountRolePermissionDelete removes a pair by the same
    ''' two ids, and AccountRolePermissionsGet lists a role's pairs.
    ''' </summary>
    Public Shared Function AccountRolePermissionAdd(ByRef Connection As SqlConnection, _
    ByVal PermissionId_param As Integer, _
ByVal AccountRoleId_param As Integer, _
ByVal CreationDate_param As Long, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRolePermissionAdd"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PermissionId", SqlDbType.Int).Value = PermissionId_param
        cmd.Parameters("@PermissionId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        cmd.Parameters("@CreationDate").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Removes the single PermissionId and AccountRoleId pair. When counts are not suppressed,
    ''' RecordsAffected reports whether the procedure found anything to delete.
    ''' </summary>
    Public Shared Function AccountRolePermissionDelete(ByRef Connection As SqlConnection, _
    ByVal PermissionId_param As Integer, _
ByVal AccountRoleId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRolePermissionDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@PermissionId", SqlDbType.Int).Value = PermissionId_param
        cmd.Parameters("@PermissionId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function


    ''' <summary>
    ''' Clears a whole role's permissions in one call, where AccountRolePermissionDelete removes one
    ''' pair. Replacing a role's permission set means this call followed by one
    ''' AccountRolePermissionAdd per permission. These calls set no transaction, so if one fails
    ''' partway the earlier calls stay applied unless an enclosing TransactionScope rolls them back.
    ''' </summary>
    Public Shared Function AccountRolePermissionsDelete(ByRef Connection As SqlConnection, _
    ByVal AccountRoleId_param As Integer, _
    ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRolePermissionsDelete"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = cmd.ExecuteNonQuery

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Lists a role's permissions through dr; the caller owns and must close the returned reader
    ''' before the connection can run another command without MARS.
    ''' </summary>
    Public Shared Function AccountRolePermissionsGet(ByRef Connection As SqlConnection, _
    ByVal AccountRoleId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRolePermissionsGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountRoleId", SqlDbType.Int).Value = AccountRoleId_param
        cmd.Parameters("@AccountRoleId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Lists the roles under an account through dr. The status is read after BufferReader returns,
    ''' under the same reader-closing rule as AccountProfileGet.
    ''' </summary>
    Public Shared Function AccountRolesGet(ByRef Connection As SqlConnection, _
    ByVal AccountId_param As Integer, _
    ByRef dr As IDataReader) As Integer

        Dim cmd As New SqlCommand()

        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT

        cmd.CommandText = "AccountRolesGet"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        cmd.Parameters("@AccountId").Direction = ParameterDirection.Input

        cmd.Parameters.Add("@return", SqlDbType.Int)
        cmd.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(cmd.ExecuteReader(CommandBehavior.Default))

        Dim returnValue As Integer = CInt(cmd.Parameters("@return").Value)

        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

        Return returnValue

    End Function

#End Region






End Class
