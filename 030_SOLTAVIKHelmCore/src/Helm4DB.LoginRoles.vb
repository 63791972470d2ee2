' Wraps SQL Server stored procedures for login properties, login roles and their permissions,
' logins by role, login updates and messages, each as a Shared function on the partial Helm4DB
' class. Every function follows one sequence: build a SqlCommand on the caller's Connection with
' the shared COMMAND_TIMEOUT, add typed input parameters and an @return ReturnValue parameter,
' execute, copy any outputs back through ByRef arguments, then clear and dispose the command and
' return the procedure's RETURN code. Write functions report row counts through RecordsAffected
' from ExecuteNonQuery. Read functions hand rows back through dr, passing the live reader through
' BufferReader before @return is read. No function opens, closes or replaces Connection, so its
' lifetime stays with the caller.
Imports System.Data.SqlClient

#Region "Helm 4 database "

Partial Public NotInheritable Class Helm4DB




    ''' <summary>
    ''' Inserts one property for a login through the LoginPropertyAdd procedure and returns that
    ''' procedure's RETURN code, with the row count in RecordsAffected. The function checks no
    ''' argument itself. Duplicate names, unknown login ids or empty strings produce whatever the
    ''' procedure makes of them, either as a return code or as a SqlException thrown from
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Shared Function LoginPropertyAdd(ByRef Connection As SqlConnection, _
                                                    ByVal PropertyName_param As String, _
                                                    ByVal LoginId_param As Integer, _
                                                    ByVal PropertyType_param As Integer, _
                                                    ByVal PropertyValue_param As String, _
                                                    ByVal CreationDate_param As Long, _
                                                    ByRef RecordsAffected As Integer _
                                                   ) As Integer


        ' Each call builds its own command, so the shared functions keep no state between calls.
        ' Transaction is never set on it, so execution throws InvalidOperationException if the
        ' caller has begun a local SqlTransaction on Connection.
        Dim command As New SqlCommand()

        ' Connection must already be open, because ExecuteNonQuery and ExecuteReader throw
        ' InvalidOperationException on a closed connection. It is taken ByRef but never
        ' reassigned, so the caller's variable is left pointing at the same object.
        command.Connection = Connection
        ' CommandTimeout is in seconds, and 0 means wait without limit. When the timeout expires,
        ' a SqlException is raised, and neither RecordsAffected nor the result is set.
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginPropertyAdd"
        ' With StoredProcedure, CommandText is the procedure name and each parameter below is
        ' bound by its @ name. The names must match the procedure's declared parameters exactly,
        ' but the order in which they are added does not matter.
        command.CommandType = CommandType.StoredProcedure

        ' NVarChar sends the name as Unicode, and since no Size is set, SqlClient sizes the
        ' parameter from the string's length. A Nothing string leaves the parameter unsupplied
        ' rather than NULL, so the procedure then falls back on its default or fails with a
        ' SqlException.
        command.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        command.Parameters("@LoginId").Direction = ParameterDirection.Input

        command.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        command.Parameters("@PropertyType").Direction = ParameterDirection.Input

        ' VarChar sends the value as non-Unicode text in the database code page. Unlike the
        ' NVarChar name, characters outside that code page may not come back as they were sent.
        command.Parameters.Add("@PropertyValue", SqlDbType.VarChar).Value = PropertyValue_param
        command.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        ' The date travels as a 64-bit integer rather than a SQL date type, so whatever encoding
        ' the caller chose reaches the procedure unchanged.
        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' This parameter captures the integer from the procedure's RETURN statement. SQL Server
        ' yields 0 when the procedure ends without one.
        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery returns the summed rows affected by the procedure's statements, or -1 if
        ' the procedure sets NOCOUNT ON. For example, one inserted row gives 1 normally but -1
        ' under NOCOUNT. An error raised in the procedure surfaces here as a SqlException, and the
        ' caller's RecordsAffected then keeps its old value.
        RecordsAffected = command.ExecuteNonQuery()

        ' The return value is filled only once execution has finished, so this read has to follow
        ' ExecuteNonQuery. CType unboxes the stored Integer.
        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            ' Clearing detaches the SqlParameter objects from this command before disposal. A
            ' SqlParameter can belong to only one parameter collection at a time.
            command.Parameters.Clear()
            ' Disposing the command does not close Connection, which stays open for the caller's
            ' next call.
            command.Dispose()

        End If

        ' The RETURN code is handed back untouched, and no value is treated as an error here, so
        ' the caller alone decides what each code means.
        Return ReturnValue

    End Function

    ''' <summary>
    ''' Removes the property chosen by name and login id together. A pair that matches nothing is
    ''' not treated as an error by this function and shows only in RecordsAffected and the
    ''' procedure's return code.
    ''' </summary>
    Public Shared Function LoginPropertyDelete(ByRef Connection As SqlConnection, _
                                                       ByVal PropertyName_param As String, _
                                                       ByVal LoginId_param As Integer, _
                                                       ByRef RecordsAffected As Integer _
                                                      ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginPropertyDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        command.Parameters("@LoginId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected is 0 when nothing matched and NOCOUNT is off, and -1 whenever the
        ' procedure sets NOCOUNT ON, whatever was deleted.
        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Looks up one login property by name and login id, returning rows through dr and the RETURN
    ''' code as the result. An empty dr is not treated as an error here.
    ''' </summary>
    Public Shared Function LoginPropertyGet(ByRef Connection As SqlConnection, _
                                                    ByVal PropertyName_param As String, _
                                                    ByVal LoginId_param As Integer, _
                                                    ByRef dr As IDataReader _
                                                   ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginPropertyGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        command.Parameters("@LoginId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it. The rows are copied into memory and the server
        ' reader is closed here, with CommandBehavior.Default leaving Connection open, so the
        ' connection can run another command while dr is still in use.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' SqlClient fills output and return parameters only after the reader from ExecuteReader
        ' has been closed. This read therefore depends on BufferReader having drained and closed
        ' that reader; before then, Value does not yet hold the code.
        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Takes the same name, login, type and value arguments as LoginPropertyAdd but sends
    ''' LastModifiedDate in place of CreationDate. Name and login id identify the property; no
    ''' argument here supplies a new name.
    ''' </summary>
    Public Shared Function LoginPropertyUpdate(ByRef Connection As SqlConnection, _
                                                       ByVal PropertyName_param As String, _
                                                       ByVal LoginId_param As Integer, _
                                                       ByVal PropertyType_param As Integer, _
                                                       ByVal PropertyValue_param As String, _
                                                       ByVal LastModifiedDate_param As Long, _
                                                       ByRef RecordsAffected As Integer _
                                                      ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginPropertyUpdate"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@PropertyName", SqlDbType.NVarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        command.Parameters("@LoginId").Direction = ParameterDirection.Input

        command.Parameters.Add("@PropertyType", SqlDbType.Int).Value = PropertyType_param
        command.Parameters("@PropertyType").Direction = ParameterDirection.Input

        command.Parameters.Add("@PropertyValue", SqlDbType.VarChar).Value = PropertyValue_param
        command.Parameters("@PropertyValue").Direction = ParameterDirection.Input

        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A zero count, or -1 under NOCOUNT, is passed back without complaint. The caller must
        ' check RecordsAffected or the return code to learn whether any property matched.
        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    Public Shared Function LoginRoleAdd(ByRef Connection As SqlConnection, _
                                                ByVal LoginRoleName_param As String, _
                                                ByVal LoginRoleDescription_param As String, _
                                                ByVal AccountId_param As Integer, _
                                                ByVal CreationDate_param As Long, _
                                                ByRef LoginRoleId_param As Integer, _
                                                ByRef RecordsAffected As Integer _
                                               ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRoleAdd"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleName", SqlDbType.NVarChar).Value = LoginRoleName_param
        command.Parameters("@LoginRoleName").Direction = ParameterDirection.Input

        ' The description goes as VarChar while the name goes as NVarChar, so only the name keeps
        ' characters outside the database code page.
        command.Parameters.Add("@LoginRoleDescription", SqlDbType.VarChar).Value = LoginRoleDescription_param
        command.Parameters("@LoginRoleDescription").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        ' With InputOutput, the caller's current LoginRoleId_param is sent to the procedure as
        ' well as read back. If the procedure never assigns @LoginRoleId, the same value the
        ' caller passed in comes back unchanged.
        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.InputOutput

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = command.ExecuteNonQuery()

        ' Output parameters are filled only after ExecuteNonQuery, so this read must come after
        ' it. If the procedure leaves @LoginRoleId NULL, Value is DBNull and CType raises
        ' InvalidCastException.
        LoginRoleId_param = CType(command.Parameters("@LoginRoleId").Value, Integer)

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Deletes a role by id. This function does not call LoginRolePermissionsDelete or touch logins
    ''' that carry the role, so any such cleanup is left to the procedure or the caller.
    ''' </summary>
    Public Shared Function LoginRoleDelete(ByRef Connection As SqlConnection, _
                                                   ByVal LoginRoleId_param As Integer, _
                                                   ByRef RecordsAffected As Integer _
                                                  ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRoleDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' RecordsAffected follows the same rules as the other writers: it is the summed row count,
        ' or -1 under NOCOUNT ON.
        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads one role by id into dr. The rows are buffered, so Connection can run another
    ''' command before the caller closes dr.
    ''' </summary>
    Public Shared Function LoginRoleGet(ByRef Connection As SqlConnection, _
                                                ByVal LoginRoleId_param As Integer, _
                                                ByRef dr As IDataReader _
                                               ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRoleGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default means closing the reader does not close Connection, unlike
        ' CommandBehavior.CloseConnection.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' The RETURN code is read after BufferReader for the same reason as in LoginPropertyGet:
        ' it arrives only once the server reader is closed.
        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Links one permission id to one role id through LoginRolePermissionAdd without checking
    ''' either id. Adding a link that already exists gives whatever the procedure or the table
    ''' constraints produce, such as a SqlException from ExecuteNonQuery.
    ''' </summary>
    Public Shared Function LoginRolePermissionAdd(ByRef Connection As SqlConnection, _
                                                          ByVal PermissionId_param As Integer, _
                                                          ByVal LoginRoleId_param As Integer, _
                                                          ByVal CreationDate_param As Long, _
                                                          ByRef RecordsAffected As Integer _
                                                         ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRolePermissionAdd"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@PermissionId", SqlDbType.Int).Value = PermissionId_param
        command.Parameters("@PermissionId").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Removes one permission-role link, identified by both ids together.
    ''' LoginRolePermissionsDelete below needs only the role id.
    ''' </summary>
    Public Shared Function LoginRolePermissionDelete(ByRef Connection As SqlConnection, _
                                                             ByVal PermissionId_param As Integer, _
                                                             ByVal LoginRoleId_param As Integer, _
                                                             ByRef RecordsAffected As Integer _
                                                            ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRolePermissionDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@PermissionId", SqlDbType.Int).Value = PermissionId_param
        command.Parameters("@PermissionId").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' If no link matches both ids, nothing is thrown here. The outcome is visible only through
        ' RecordsAffected and the return code.
        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Takes only the role id, unlike LoginRolePermissionDelete, which also needs the permission
    ''' id. RecordsAffected reports every row the procedure touched, for example 3 if it deletes
    ''' three rows with NOCOUNT off.
    ''' </summary>
    Public Shared Function LoginRolePermissionsDelete(ByRef Connection As SqlConnection, _
                                                              ByVal LoginRoleId_param As Integer, _
                                                              ByRef RecordsAffected As Integer _
                                                             ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRolePermissionsDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads the permission rows of one role into dr. An unknown role id is not treated as an error
    ''' here; it gives whatever the procedure returns.
    ''' </summary>
    Public Shared Function LoginRolePermissionsGet(ByRef Connection As SqlConnection, _
                                                           ByVal LoginRoleId_param As Integer, _
                                                           ByRef dr As IDataReader _
                                                          ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRolePermissionsGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' dr is assigned before the return code is read, so the caller already holds the reader if
        ' a later line throws and must close it in that case too.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads the roles of AccountId_param into dr. The rows are buffered, so Connection can be
    ''' reused before the caller closes dr.
    ''' </summary>
    Public Shared Function LoginRolesGet(ByRef Connection As SqlConnection, _
                                                 ByVal AccountId_param As Integer, _
                                                 ByRef dr As IDataReader _
                                                ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRolesGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' The code is read only after BufferReader has returned, because SqlClient fills the
        ' return value when the reader is closed.
        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Sends the name, description and account of the role with LoginRoleId_param. All three are
    ''' required arguments, so a caller changing only the name passes the other two values as well.
    ''' </summary>
    Public Shared Function LoginRoleUpdate(ByRef Connection As SqlConnection, _
                                                   ByVal LoginRoleId_param As Integer, _
                                                   ByVal LoginRoleName_param As String, _
                                                   ByVal LoginRoleDescription_param As String, _
                                                   ByVal AccountId_param As Integer, _
                                                   ByVal LastModifiedDate_param As Long, _
                                                   ByRef RecordsAffected As Integer _
                                                  ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginRoleUpdate"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginRoleName", SqlDbType.NVarChar).Value = LoginRoleName_param
        command.Parameters("@LoginRoleName").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginRoleDescription", SqlDbType.VarChar).Value = LoginRoleDescription_param
        command.Parameters("@LoginRoleDescription").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The row count is returned as the procedure reports it. A role id that matches nothing is
        ' not an error here and shows as 0, or as -1 under NOCOUNT.
        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads the logins linked to one role into dr. It uses the same reader handling and the same
    ''' order of reading the return code as the other read functions in this class.
    ''' </summary>
    Public Shared Function LoginsGetByRoleId(ByRef Connection As SqlConnection, _
                                                     ByVal LoginRoleId_param As Integer, _
                                                     ByRef dr As IDataReader _
                                                    ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginsGetByRoleId"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default keeps Connection open when the reader is closed, so the caller
        ' can keep using it.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Sends a full set of login fields to LoginUpdate in one call. Every field is a required
    ''' argument, so even a partial change, such as a new last-login date alone, means passing all
    ''' current values, password included.
    ''' </summary>
    Public Shared Function LoginUpdate(ByRef Connection As SqlConnection, _
                                               ByVal LoginId_param As Integer, _
                                               ByVal LoginName_param As String, _
                                               ByVal AccountId_param As Integer, _
                                               ByVal LoginPassword_param As String, _
                                               ByVal FirstName_param As String, _
                                               ByVal LastName_param As String, _
                                               ByVal EmailAddress_param As String, _
                                               ByVal LoginStatus_param As Integer, _
                                               ByVal LoginCulture_param As String, _
                                               ByVal LoginRoleId_param As Integer, _
                                               ByVal IsAdministrator_param As Boolean, _
                                               ByVal IsDemo_param As Boolean, _
                                               ByVal LastModifiedDate_param As Long, _
                                               ByVal LastLogInDate_param As Long, _
                                               ByRef RecordsAffected As Integer _
                                              ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "LoginUpdate"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
        command.Parameters("@LoginId").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginName", SqlDbType.NVarChar).Value = LoginName_param
        command.Parameters("@LoginName").Direction = ParameterDirection.Input

        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        ' The password string is passed to the procedure exactly as given, as NVarChar. Nothing in
        ' this function transforms it.
        command.Parameters.Add("@LoginPassword", SqlDbType.NVarChar).Value = LoginPassword_param
        command.Parameters("@LoginPassword").Direction = ParameterDirection.Input

        command.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName_param
        command.Parameters("@FirstName").Direction = ParameterDirection.Input

        command.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName_param
        command.Parameters("@LastName").Direction = ParameterDirection.Input

        ' EmailAddress and LoginCulture go as VarChar, while the names and password go as
        ' NVarChar, so only the NVarChar fields keep characters outside the database code page.
        command.Parameters.Add("@EmailAddress", SqlDbType.VarChar).Value = EmailAddress_param
        command.Parameters("@EmailAddress").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginStatus", SqlDbType.Int).Value = LoginStatus_param
        command.Parameters("@LoginStatus").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginCulture", SqlDbType.VarChar).Value = LoginCulture_param
        command.Parameters("@LoginCulture").Direction = ParameterDirection.Input

        command.Parameters.Add("@LoginRoleId", SqlDbType.Int).Value = LoginRoleId_param
        command.Parameters("@LoginRoleId").Direction = ParameterDirection.Input

        ' Boolean maps to Bit, so True is sent as 1 and False as 0.
        command.Parameters.Add("@IsAdministrator", SqlDbType.Bit).Value = IsAdministrator_param
        command.Parameters("@IsAdministrator").Direction = ParameterDirection.Input

        command.Parameters.Add("@IsDemo", SqlDbType.Bit).Value = IsDemo_param
        command.Parameters("@IsDemo").Direction = ParameterDirection.Input

        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        ' LastLogInDate is a required argument like every other field, so the caller sends a value
        ' on each update even when it has not changed.
        command.Parameters.Add("@LastLogInDate", SqlDbType.BigInt).Value = LastLogInDate_param
        command.Parameters("@LastLogInDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    Public Shared Function MessageAdd(ByRef Connection As SqlConnection, _
                                              ByVal AuthorId_param As Integer, _
                                              ByVal Subject_param As String, _
                                              ByVal MessageType_param As Byte, _
                                              ByVal Priority_param As Byte, _
                                              ByVal MessageBody_param As String, _
                                              ByVal ExpiryDate_param As Long, _
                                              ByVal CreationDate_param As Long, _
                                              ByRef MessageId_param As Integer, _
                                              ByRef RecordsAffected As Integer _
                                             ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "MessageAdd"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@AuthorId", SqlDbType.Int).Value = AuthorId_param
        command.Parameters("@AuthorId").Direction = ParameterDirection.Input

        command.Parameters.Add("@Subject", SqlDbType.VarChar).Value = Subject_param
        command.Parameters("@Subject").Direction = ParameterDirection.Input

        ' MessageType and Priority are Byte, which covers the same 0 to 255 range as TinyInt, so
        ' no value the caller can pass is out of range for these parameters.
        command.Parameters.Add("@MessageType", SqlDbType.TinyInt).Value = MessageType_param
        command.Parameters("@MessageType").Direction = ParameterDirection.Input

        command.Parameters.Add("@Priority", SqlDbType.TinyInt).Value = Priority_param
        command.Parameters("@Priority").Direction = ParameterDirection.Input

        ' The body goes as VarChar with no Size set, so SqlClient sizes it from the string.
        ' Characters outside the database code page may not come back as they were sent.
        command.Parameters.Add("@MessageBody", SqlDbType.VarChar).Value = MessageBody_param
        command.Parameters("@MessageBody").Direction = ParameterDirection.Input

        ' ExpiryDate and CreationDate are both plain BigInt values, and nothing here compares
        ' them. An expiry below the creation value is therefore passed through as given.
        command.Parameters.Add("@ExpiryDate", SqlDbType.BigInt).Value = ExpiryDate_param
        command.Parameters("@ExpiryDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        command.Parameters("@MessageId").Direction = ParameterDirection.InputOutput

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = command.ExecuteNonQuery()

        ' This read comes after ExecuteNonQuery, when output parameters are filled, and before the
        ' return code. A NULL @MessageId arrives as DBNull, and CType then raises
        ' InvalidCastException.
        MessageId_param = CType(command.Parameters("@MessageId").Value, Integer)

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Deletes one message by id. A missing id is not treated as an error by this function and
    ''' shows only through RecordsAffected and the return code.
    ''' </summary>
    Public Shared Function MessageDelete(ByRef Connection As SqlConnection, _
                                                 ByVal MessageId_param As Integer, _
                                                 ByRef RecordsAffected As Integer _
                                                ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "MessageDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        command.Parameters("@MessageId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        RecordsAffected = command.ExecuteNonQuery()

        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Reads one message into dr. The caller must close dr; the rows are buffered, so Connection
    ''' can run another command before then.
    ''' </summary>
    Public Shared Function MessageGet(ByRef Connection As SqlConnection, _
                                              ByVal MessageId_param As Integer, _
                                              ByRef dr As IDataReader _
                                             ) As Integer


        Dim command As New SqlCommand()

        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "MessageGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
        command.Parameters("@MessageId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default leaves Connection open when the reader is closed, which matches
        ' the other read functions in this class.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' The code is read after BufferReader because SqlClient fills return values only once the
        ' server reader has been closed.
        Dim ReturnValue As Integer = CType(command.Parameters("@return").Value, Integer)

        If (Not (command) Is Nothing) Then

            command.Parameters.Clear()
            command.Dispose()

        End If

        Return ReturnValue

    End Function

End Class

#End Region
