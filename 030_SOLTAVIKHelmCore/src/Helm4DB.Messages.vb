' Calls SQL Server stored procedures for message plugins, message properties, messages, name
' servers, password data and notification templates. Every shared function follows the same path:
' it builds a SqlCommand on the caller's connection, binds its arguments by name, adds an
' "@return" slot for the procedure's RETURN code, runs the command and passes that code back as
' the function result. Write operations report the driver's row count through RecordsAffected.
' Read operations hand back rows through dr after BufferReader has copied them. The functions
' share only COMMAND_TIMEOUT and leave the connection open for the caller.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

#Region " Private Constants "

#End Region

#Region " Public Shared Functions "

    ''' <summary>
    ''' Inserts a plugin entry for one account through the MessagePluginAdd procedure. The Integer
    ''' result is the procedure's RETURN code, which SQL Server sets to 0 when the procedure does
    ''' not return a value itself. Connection is ByRef but is never reassigned, so the caller's
    ''' variable stays unchanged.
    ''' </summary>
    Public Shared Function MessagePluginAdd( _
        ByRef Connection As SqlConnection, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Integer, _
        ByVal CanSend_param As Boolean, _
        ByVal CanReceive_param As Boolean, _
        ByVal CanReceiveByDefault_param As Boolean, _
        ByVal CreationDate_param As Long, _
        ByRef RecordsAffected As Integer) As Integer

        ' A new command is built on each call and disposed at the end, so no command or parameter
        ' state carries over between calls.
        Dim cmd As New SqlCommand

        With cmd
            ' The connection must already be open. SqlClient raises InvalidOperationException from
            ' ExecuteNonQuery or ExecuteReader if it is closed.
            .Connection = Connection
            ' CommandTimeout is counted in seconds, and SqlClient treats 0 as no limit. The same
            ' setting applies to every function here.
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePluginAdd"
            ' With StoredProcedure, CommandText holds only the procedure name, and each parameter
            ' is matched to the procedure by its name, so the order of the Add calls below does
            ' not matter.
            .CommandType = CommandType.StoredProcedure

            ' A Guid is a value type and cannot be Nothing, so this parameter is always sent with
            ' a value.
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            ' Input is already the default direction. Setting it explicitly changes nothing, but
            ' it keeps every binding in the same form.
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input
            ' Each Boolean is sent as a Bit: True becomes 1 and False becomes 0.
            .Parameters.Add("@CanSend", SqlDbType.Bit).Value = CanSend_param
            .Parameters("@CanSend").Direction = ParameterDirection.Input
            .Parameters.Add("@CanReceive", SqlDbType.Bit).Value = CanReceive_param
            .Parameters("@CanReceive").Direction = ParameterDirection.Input
            .Parameters.Add("@CanReceiveByDefault", SqlDbType.Bit).Value = CanReceiveByDefault_param
            .Parameters("@CanReceiveByDefault").Direction = ParameterDirection.Input
            ' The Long goes through unchanged as a 64-bit BigInt, so no value can overflow. This
            ' code does not interpret the date; its encoding is whatever the callers and the
            ' procedure agree on.
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input

            ' SqlClient fills a ReturnValue parameter with the procedure's RETURN code. The
            ' "@return" name is used here only to look the parameter up again.
            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' ExecuteNonQuery returns the rows changed by INSERT, UPDATE and DELETE statements,
            ' and returns -1 if the procedure runs with SET NOCOUNT ON. So -1 does not mean
            ' failure.
            RecordsAffected = .ExecuteNonQuery
            ' Value is an Object holding an Int32 and is converted implicitly. It is read only
            ' after execution, because SqlClient fills it in only then.
            MessagePluginAdd = .Parameters("@return").Value

        End With

        ' cmd was just created with New, so this test always passes. Clearing the parameters lets
        ' them be reused elsewhere, since a SqlParameter can belong to only one collection, and
        ' Dispose then releases the command. The connection itself stays open.
        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Removes the plugin entry for one Guid and account pair. Whether zero rows counts as success
    ''' depends on how the caller reads RecordsAffected and the return code, which come back
    ''' separately.
    ''' </summary>
    Public Shared Function MessagePluginDelete( _
        ByRef Connection As SqlConnection, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Integer, _
        ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePluginDelete"
            .CommandType = CommandType.StoredProcedure

            ' The Guid and account id together identify the entry, and the Get and Update
            ' functions use the same pair.
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            ' If a server error is raised, the exception leaves the function before this line
            ' runs, so the caller never sees a return code for that call.
            MessagePluginDelete = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Reads one plugin entry by Guid and account. dr receives an in-memory reader, so the
    ''' connection can run the next command straight away. If the procedure returns no row, dr is
    ''' simply empty.
    ''' </summary>
    Public Shared Function MessagePluginGet( _
        ByRef Connection As SqlConnection, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Integer, _
        ByRef dr As System.Data.IDataReader) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePluginGet"
            .CommandType = CommandType.StoredProcedure

            ' These are the same identifying pair used by MessagePluginDelete and
            ' MessagePluginUpdate.
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The rows are copied into memory and the server reader is closed first, since
            ' SqlClient fills in the RETURN code only then. The caller should still close dr.
            ' CommandBehavior.Default leaves the connection open after the reader closes.
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            ' The return code is read on the line after the reader was buffered. Swapping the two
            ' lines would read an empty value.
            MessagePluginGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Lists every plugin entry for one account, again as a buffered reader. The caller should
    ''' check the return code and step through dr with Read, since no row count is passed back here.
    ''' </summary>
    Public Shared Function MessagePluginsGet( _
        ByRef Connection As SqlConnection, _
        ByVal AccountId_param As Integer, _
        ByRef dr As System.Data.IDataReader) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePluginsGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The same order applies here: buffer and close the server reader first, then read
            ' "@return".
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            MessagePluginsGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Rewrites the three permission flags of an existing plugin entry, using the same Guid and
    ''' account key as Add. It takes a LastModifiedDate where Add takes a CreationDate.
    ''' </summary>
    Public Shared Function MessagePluginUpdate( _
        ByRef Connection As SqlConnection, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal AccountId_param As Integer, _
        ByVal CanSend_param As Boolean, _
        ByVal CanReceive_param As Boolean, _
        ByVal CanReceiveByDefault_param As Boolean, _
        ByVal LastModifiedDate_param As Long, _
        ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePluginUpdate"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
            .Parameters("@AccountId").Direction = ParameterDirection.Input
            .Parameters.Add("@CanSend", SqlDbType.Bit).Value = CanSend_param
            .Parameters("@CanSend").Direction = ParameterDirection.Input
            .Parameters.Add("@CanReceive", SqlDbType.Bit).Value = CanReceive_param
            .Parameters("@CanReceive").Direction = ParameterDirection.Input
            .Parameters.Add("@CanReceiveByDefault", SqlDbType.Bit).Value = CanReceiveByDefault_param
            .Parameters("@CanReceiveByDefault").Direction = ParameterDirection.Input
            ' This is the only binding whose name differs from MessagePluginAdd. The procedure
            ' must declare @LastModifiedDate, or the server rejects the call.
            .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            MessagePluginUpdate = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Fetches every message property for one template id, with no plugin filter, as a buffered
    ''' reader.
    ''' </summary>
    Public Shared Function MessagePropertiesGet( _
        ByRef Connection As SqlConnection, _
        ByVal TemplateId_param As Integer, _
        ByRef dr As System.Data.IDataReader) As Integer

        Dim cmd As New SqlCommand


        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePropertiesGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
            .Parameters("@TemplateId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The rows are read into memory here, so dr stays readable after cmd is disposed
            ' below.
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            MessagePropertiesGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Stores one named property value for a plugin and template. The name, Guid and template id
    ''' form the key that MessagePropertyDelete, Get and Update pass as well.
    ''' </summary>
    Public Shared Function MessagePropertyAdd( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal TemplateId_param As Integer, _
        ByVal PropertyValue_param As String, _
        ByVal CreationDate_param As Long, _
        ByRef RecordsAffected As Integer) As Integer


        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePropertyAdd"
            .CommandType = CommandType.StoredProcedure

            ' With no Size set, SqlClient takes the parameter size from the string length. VarChar
            ' sends the name in the server's code page, so characters outside it can change on the
            ' way. A Nothing string leaves the parameter without a value, and the server then uses
            ' the procedure's default or raises an error.
            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
            .Parameters("@TemplateId").Direction = ParameterDirection.Input
            ' The value is NVarChar and keeps full Unicode, unlike the VarChar name above, so the
            ' two strings do not accept the same characters.
            .Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
            .Parameters("@PropertyValue").Direction = ParameterDirection.Input
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            MessagePropertyAdd = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Deletes one named property for a plugin and template. The name must match what Add stored
    ''' after the VarChar conversion.
    ''' </summary>
    Public Shared Function MessagePropertyDelete( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal TemplateId_param As Integer, _
        ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePropertyDelete"
            .CommandType = CommandType.StoredProcedure

            ' The same key triple as MessagePropertyAdd, bound with the same types, so a name sent
            ' through both paths converts the same way.
            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
            .Parameters("@TemplateId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            MessagePropertyDelete = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Reads one property by its name, Guid and template key into a buffered reader. A missing
    ''' property gives an empty reader rather than an exception.
    ''' </summary>
    Public Shared Function MessagePropertyGet( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal TemplateId_param As Integer, _
        ByRef dr As System.Data.IDataReader) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePropertyGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
            .Parameters("@TemplateId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The return code is taken only after the rows are buffered, as in the other read
            ' functions.
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            MessagePropertyGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Replaces the value of one existing property and stamps it with LastModifiedDate. The
    ''' parameter list mirrors MessagePropertyAdd except for the date name.
    ''' </summary>
    Public Shared Function MessagePropertyUpdate( _
        ByRef Connection As SqlConnection, _
        ByVal PropertyName_param As String, _
        ByVal PluginGuid_param As System.Guid, _
        ByVal TemplateId_param As Integer, _
        ByVal PropertyValue_param As String, _
        ByVal LastModifiedDate_param As Long, _
        ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagePropertyUpdate"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
            .Parameters("@PropertyName").Direction = ParameterDirection.Input
            .Parameters.Add("@PluginGuid", SqlDbType.UniqueIdentifier).Value = PluginGuid_param
            .Parameters("@PluginGuid").Direction = ParameterDirection.Input
            .Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
            .Parameters("@TemplateId").Direction = ParameterDirection.Input
            ' NVarChar again, so the stored value keeps Unicode text while the name key stays
            ' VarChar.
            .Parameters.Add("@PropertyValue", SqlDbType.NVarChar).Value = PropertyValue_param
            .Parameters("@PropertyValue").Direction = ParameterDirection.Input
            .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            MessagePropertyUpdate = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Lists the messages for one author id as a buffered reader. Any filtering beyond the author
    ''' is left to the procedure.
    ''' </summary>
    Public Shared Function MessagesGet( _
      ByRef Connection As SqlConnection, _
      ByVal AuthorId_param As Integer, _
      ByRef dr As System.Data.IDataReader) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessagesGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@AuthorId", SqlDbType.Int).Value = AuthorId_param
            .Parameters("@AuthorId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' Buffering lets the caller keep dr open while issuing further commands on the same
            ' connection.
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            MessagesGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Overwrites the editable fields of one message found by MessageId. ExpiryDate and
    ''' LastModifiedDate are both passed as raw Long values.
    ''' </summary>
    Public Shared Function MessageUpdate( _
        ByRef Connection As SqlConnection, _
        ByVal MessageId_param As Integer, _
        ByVal Subject_param As String, _
        ByVal MessageType_param As Byte, _
        ByVal Priority_param As Byte, _
        ByVal MessageBody_param As String, _
        ByVal ExpiryDate_param As Long, _
        ByVal LastModifiedDate_param As Long, _
        ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "MessageUpdate"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@MessageId", SqlDbType.Int).Value = MessageId_param
            .Parameters("@MessageId").Direction = ParameterDirection.Input
            ' Subject and MessageBody are VarChar, unlike the NVarChar used for property values
            ' and template text, so they go through the server's code page.
            .Parameters.Add("@Subject", SqlDbType.VarChar).Value = Subject_param
            .Parameters("@Subject").Direction = ParameterDirection.Input
            ' Byte covers 0 to 255, the same range as TinyInt, so MessageType and Priority always
            ' fit without conversion errors.
            .Parameters.Add("@MessageType", SqlDbType.TinyInt).Value = MessageType_param
            .Parameters("@MessageType").Direction = ParameterDirection.Input
            .Parameters.Add("@Priority", SqlDbType.TinyInt).Value = Priority_param
            .Parameters("@Priority").Direction = ParameterDirection.Input
            ' With no Size set, the body's size follows the length of the string, so long bodies
            ' are sent in full by the driver; any limit comes from the procedure's own parameter.
            .Parameters.Add("@MessageBody", SqlDbType.VarChar).Value = MessageBody_param
            .Parameters("@MessageBody").Direction = ParameterDirection.Input
            .Parameters.Add("@ExpiryDate", SqlDbType.BigInt).Value = ExpiryDate_param
            .Parameters("@ExpiryDate").Direction = ParameterDirection.Input
            .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            MessageUpdate = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Adds a name server entry under a name and service id. IsDefault is sent as a Bit, and
    ''' whether only one default per service is allowed is decided by the procedure.
    ''' </summary>
    Public Shared Function NameServerAdd( _
             ByRef Connection As SqlConnection, _
             ByVal Name_param As String, _
             ByVal ServiceId_param As Integer, _
             ByVal IpAddress_param As String, _
             ByVal IsDefault_param As Boolean, _
             ByVal CreationDate_param As Long, _
             ByRef RecordsAffected As Integer) As Integer


        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NameServerAdd"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
            .Parameters("@Name").Direction = ParameterDirection.Input
            .Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
            .Parameters("@ServiceId").Direction = ParameterDirection.Input
            ' The IP address is passed as plain VarChar text. No parsing or format check happens
            ' here.
            .Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
            .Parameters("@IpAddress").Direction = ParameterDirection.Input
            .Parameters.Add("@IsDefault", SqlDbType.Bit).Value = IsDefault_param
            .Parameters("@IsDefault").Direction = ParameterDirection.Input
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            NameServerAdd = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Deletes a name server entry by name and service id, the same pair that NameServerGet and
    ''' NameServerUpdate use as the key.
    ''' </summary>
    Public Shared Function NameServerDelete( _
        ByRef Connection As SqlConnection, _
        ByVal Name_param As String, _
        ByVal ServiceId_param As Integer, _
        ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NameServerDelete"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
            .Parameters("@Name").Direction = ParameterDirection.Input
            .Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
            .Parameters("@ServiceId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            NameServerDelete = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Reads one name server by name and service id. dr holds its rows in memory, so this
    ''' connection is free for another command once the method returns.
    ''' </summary>
    Public Shared Function NameServerGet( _
        ByRef Connection As SqlConnection, _
        ByVal Name_param As String, _
        ByVal ServiceId_param As Integer, _
        ByRef dr As System.Data.IDataReader) As Integer


        ' The command setup and cleanup follow the same pattern as the other read functions.
        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NameServerGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
            .Parameters("@Name").Direction = ParameterDirection.Input
            .Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
            .Parameters("@ServiceId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' The return code is read after buffering, the same order as in MessagePluginGet.
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            NameServerGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Lists every name server for one service id as a buffered reader. An unknown service id gives
    ''' an empty reader.
    ''' </summary>
    Public Shared Function NameServersGet( _
       ByRef Connection As SqlConnection, _
       ByVal ServiceId_param As Integer, _
       ByRef dr As System.Data.IDataReader) As Integer


        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NameServersGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
            .Parameters("@ServiceId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            NameServersGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Rewrites the address and default flag of the name server found by name and service id,
    ''' stamping it with LastModifiedDate.
    ''' </summary>
    Public Shared Function NameServerUpdate( _
      ByRef Connection As SqlConnection, _
      ByVal Name_param As String, _
      ByVal ServiceId_param As Integer, _
      ByVal IpAddress_param As String, _
      ByVal IsDefault_param As Boolean, _
      ByVal LastModifiedDate_param As Long, _
      ByRef RecordsAffected As Integer) As Integer


        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NameServerUpdate"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@Name", SqlDbType.VarChar).Value = Name_param
            .Parameters("@Name").Direction = ParameterDirection.Input
            .Parameters.Add("@ServiceId", SqlDbType.Int).Value = ServiceId_param
            .Parameters("@ServiceId").Direction = ParameterDirection.Input
            ' The IP address and flag bindings match NameServerAdd, so both write paths send the
            ' address through the same VarChar conversion.
            .Parameters.Add("@IpAddress", SqlDbType.VarChar).Value = IpAddress_param
            .Parameters("@IpAddress").Direction = ParameterDirection.Input
            .Parameters.Add("@IsDefault", SqlDbType.Bit).Value = IsDefault_param
            .Parameters("@IsDefault").Direction = ParameterDirection.Input
            .Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
            .Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            NameServerUpdate = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Reads the data kept for a login id into a buffered reader. The caller reads the columns from
    ''' dr and must close it.
    ''' </summary>
    Public Shared Function NewPasswordDataGet( _
        ByRef Connection As SqlConnection, _
        ByVal LoginId_param As Integer, _
        ByRef dr As System.Data.IDataReader) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NewPasswordDataGet"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@LoginId", SqlDbType.Int).Value = LoginId_param
            .Parameters("@LoginId").Direction = ParameterDirection.Input

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            ' After buffering, the same connection can serve a follow-up command without waiting
            ' for dr to close.
            dr = BufferReader(.ExecuteReader(CommandBehavior.Default))
            NewPasswordDataGet = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Inserts a notification template and passes its id back through TemplateId_param while
    ''' returning the RETURN code. Callers need that id to key the message property functions, which
    ''' take TemplateId.
    ''' </summary>
    Public Shared Function NotificationTemplateAdd( _
            ByRef Connection As SqlConnection, _
            ByVal InternalSubject_param As String, _
            ByVal InternalMessage_param As String, _
            ByVal SendInternal_param As Boolean, _
            ByVal Enabled_param As Boolean, _
            ByVal CreationDate_param As Long, _
            ByRef TemplateId_param As Integer, _
            ByRef RecordsAffected As Integer) As Integer

        Dim cmd As New SqlCommand

        With cmd
            .Connection = Connection
            .CommandTimeout = COMMAND_TIMEOUT
            .CommandText = "NotificationTemplateAdd"
            .CommandType = CommandType.StoredProcedure

            .Parameters.Add("@InternalSubject", SqlDbType.NVarChar).Value = InternalSubject_param
            .Parameters("@InternalSubject").Direction = ParameterDirection.Input
            .Parameters.Add("@InternalMessage", SqlDbType.NVarChar).Value = InternalMessage_param
            .Parameters("@InternalMessage").Direction = ParameterDirection.Input
            .Parameters.Add("@SendInternal", SqlDbType.Bit).Value = SendInternal_param
            .Parameters("@SendInternal").Direction = ParameterDirection.Input
            .Parameters.Add("@Enabled", SqlDbType.Bit).Value = Enabled_param
            .Parameters("@Enabled").Direction = ParameterDirection.Input
            .Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
            .Parameters("@CreationDate").Direction = ParameterDirection.Input

            ' InputOutput sends the caller's current value in and receives whatever the procedure
            ' leaves in @TemplateId. If the procedure does not assign it, the value sent in comes
            ' back unchanged.
            .Parameters.Add("@TemplateId", SqlDbType.Int).Value = TemplateId_param
            .Parameters("@TemplateId").Direction = ParameterDirection.InputOutput

            .Parameters.Add("@return", SqlDbType.Int)
            .Parameters("@return").Direction = ParameterDirection.ReturnValue

            RecordsAffected = .ExecuteNonQuery
            ' Output values are filled only after execution, so this line must follow
            ' ExecuteNonQuery. A NULL output arrives as DBNull, and converting that to Integer
            ' raises InvalidCastException.
            TemplateId_param = .Parameters("@TemplateId").Value
            ' The RETURN code is read after the output parameter. Both are filled by the same
            ' execution, so the order between these two lines does not matter.
            NotificationTemplateAdd = .Parameters("@return").Value

        End With

        If Not cmd Is Nothing Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If

    End Function

#End Region

End Class
