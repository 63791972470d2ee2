' Shared helpers on the partial Helm4DB class, each running one stored procedure of the same name.
' They cover domain registration extensions, the periods under an extension, a registration lookup
' and the manual properties of an extension. Every method follows one path: build a SqlCommand on
' the caller's connection, bind typed input parameters plus a "@return" ReturnValue slot, and run
' it. Writes go through ExecuteNonQuery and report the row count through RecordsAffected; reads go
' through ExecuteReader wrapped by BufferReader and hand a reader back through dr. The method then
' copies the return code, clears and disposes the command and returns the code. The methods keep
' no state between calls beyond the shared COMMAND_TIMEOUT constant and BufferReader; opening,
' closing and transactions on the connection stay with the caller.
Imports System.Data.SqlClient

Partial Public NotInheritable Class Helm4DB

#Region "Constants"

#End Region

#Region "Domain Registration Extension Child Status"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will check various children status under a specific 
    ''' domain registration extension.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtCheckChildStatus(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal IsAvailable_param As Boolean, ByVal IsTransferable_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByRef dr As IDataReader) As Integer

        ' Sends the extension id together with candidate availability, transfer and date values to
        ' the procedure, and returns two things: rows through dr and the procedure's integer code
        ' as the function result. A fresh command is built per call, so calls on different
        ' connections share nothing but COMMAND_TIMEOUT and BufferReader.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        ' The connection must already be open, or execution throws InvalidOperationException. It
        ' is passed ByRef but only read, so the caller's variable is never replaced.
        ' command.Transaction is never set, so if the caller has begun a SqlTransaction on this
        ' connection, SqlClient refuses to execute the command.
        command.Connection = Connection
        ' CommandTimeout is measured in seconds, and 0 would mean wait without limit. Every method
        ' in this class applies the same COMMAND_TIMEOUT, so changing it changes them all.
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtCheckChildStatus"
        ' With StoredProcedure, CommandText holds only the procedure name and arguments bind by
        ' name. The "@" names below must therefore match the procedure's parameter names exactly,
        ' while the order in which they are added does not matter.
        command.CommandType = CommandType.StoredProcedure

        ' Input is already the default direction, so each Direction line restates it. The lookup
        ' by name in the following line throws if the string differs from the one given to Add, so
        ' the two spellings must change together.
        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        ' Booleans go out as bit, True as 1 and False as 0. This flag and IsTransferable are only
        ' passed to the procedure; nothing in this method compares them with the stored row.
        command.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        command.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsTransferable", SqlDbType.Bit).Value = IsTransferable_param
        command.Parameters("@IsTransferable").Direction = ParameterDirection.Input
        ' Both dates travel as 64-bit integers exactly as the caller gives them. No conversion
        ' happens here, so caller and procedure must agree on what the numbers mean. Nothing here
        ' checks that the start precedes the end.
        command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
        command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

        ' Receives the integer from the procedure's RETURN statement; a procedure that ends
        ' without an explicit RETURN yields 0. The name "@return" is local to this command and is
        ' used only to read the value back.
        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' CommandBehavior.Default means closing the reader does not close the connection. The
        ' caller owns the returned reader and must close it. The rows are copied into memory, so
        ' the connection is free for other commands once this returns.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' SqlClient fills return and output parameters only once the data reader is closed. This
        ' value is therefore set here only if the reader from ExecuteReader is already closed at
        ' this point; otherwise Value is still Nothing, and CType turns Nothing into 0.
        Dim intDomainRegistrationChildStatus As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            ' Clearing must come after the code has been copied into the local above, because
            ' looking up "@return" once the collection is empty would throw.
            command.Parameters.Clear()
            ' Disposing the command leaves the connection as it was, open and owned by the caller,
            ' along with the reader already handed out through dr.
            command.Dispose()
        End If

        ' The meaning of the code is defined by the procedure. This method passes it on without
        ' interpreting it, so the caller decides what counts as success.
        Return (intDomainRegistrationChildStatus)

    End Function

#End Region

#Region "Domain Registration Extension"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will delete a domain registration extension.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtDelete(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Removes one extension by id through the procedure. Unlike the reading methods it opens
        ' no reader, and reports the affected row count through RecordsAffected beside the return
        ' code.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtDelete"
        command.CommandType = CommandType.StoredProcedure

        ' Only the id is sent. Any handling of rows that depend on this extension is left to the
        ' procedure.
        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' ExecuteNonQuery counts the rows touched by INSERT, UPDATE and DELETE statements in the
        ' procedure, including triggers, or gives -1 if the procedure sets NOCOUNT ON. For
        ' example, one DELETE matching one row gives 1, and one matching nothing gives 0.
        RecordsAffected = command.ExecuteNonQuery()

        ' With ExecuteNonQuery no reader is left open, so the return code is already filled in
        ' when this line runs.
        Dim intDomainRegistrationExtDelete As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            ' The return code has been copied by now, so clearing the parameters loses nothing the
            ' method still needs.
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The return code and RecordsAffected come from separate sources: one from RETURN, one
        ' from row counting. A caller may need both to tell a missing id from a refused delete.
        Return (intDomainRegistrationExtDelete)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will fetch the details of a domain registration extension.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByRef dr As IDataReader) As Integer

        ' Fetches one extension by id into an open reader that the caller must close.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        ' Same precondition as every method here: an open connection with no SqlTransaction
        ' pending on it that this command would have to join.
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtGet"
        command.CommandType = CommandType.StoredProcedure

        ' The single key for the lookup. Whether an unknown id produces an empty result or a
        ' nonzero code is decided by the procedure.
        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The SqlDataReader opened by ExecuteReader holds the connection busy until it is closed.
        ' Unless MultipleActiveResultSets is enabled, another command on the same connection fails
        ' meanwhile, so when the connection is free again depends on what BufferReader does with
        ' that reader.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' Read only after BufferReader has returned. Moving this line above the ExecuteReader call
        ' would read an unset parameter and yield 0.
        Dim intDomainRegistrationExtGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' Return code and dr are both produced by this one execution; dr is assigned before the
        ' code is read.
        Return (intDomainRegistrationExtGet)

    End Function

#End Region

#Region "Domain Registration Extension Period"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will add a domain registration extension period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtPeriodAdd(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal ParentDomainRegistrationExtPeriodId_param As Integer, ByVal Years_param As Integer, ByVal IsAvailable_param As Boolean, ByVal IsRenewable_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal RenewalFee_param As Decimal, ByVal RegistrationFee_param As Decimal, ByVal CreationDate_param As Long, ByRef DomainRegistrationExtPeriodId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Inserts a period under an extension. The id of the new period comes back through the
        ' ByRef DomainRegistrationExtPeriodId_param, and the row count through RecordsAffected.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtPeriodAdd"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        ' Sent as a plain Int with no mapping to NULL, so "no parent" can only be expressed by
        ' whatever integer the procedure treats that way.
        command.Parameters.Add("@ParentDomainRegistrationExtPeriodId", SqlDbType.Int).Value = ParentDomainRegistrationExtPeriodId_param
        command.Parameters("@ParentDomainRegistrationExtPeriodId").Direction = ParameterDirection.Input
        ' Years goes out as given, with no range check here; zero or negative values reach the
        ' procedure unchanged.
        command.Parameters.Add("@Years", SqlDbType.Int).Value = Years_param
        command.Parameters("@Years").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        command.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsRenewable", SqlDbType.Bit).Value = IsRenewable_param
        command.Parameters("@IsRenewable").Direction = ParameterDirection.Input
        ' The availability window is passed as two raw 64-bit integers, and their order is not
        ' checked in this method.
        command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
        command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input
        ' Money keeps four decimal places, so the Decimal fees must fit that type's scale and
        ' range on the server side.
        command.Parameters.Add("@RenewalFee", SqlDbType.Money).Value = RenewalFee_param
        command.Parameters("@RenewalFee").Direction = ParameterDirection.Input
        command.Parameters.Add("@RegistrationFee", SqlDbType.Money).Value = RegistrationFee_param
        command.Parameters("@RegistrationFee").Direction = ParameterDirection.Input
        ' The creation timestamp is supplied by the caller rather than taken from a clock here.
        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input
        ' InputOutput sends the caller's current value in and takes back whatever the procedure
        ' leaves in it. If the procedure never assigns it, the value sent in comes back.
        command.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        command.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.InputOutput

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Output parameters are available right after ExecuteNonQuery, because no reader stays
        ' open.
        RecordsAffected = command.ExecuteNonQuery()

        ' Written back into the caller's variable before the return code is read. If the procedure
        ' sets the output to NULL, Value is DBNull.Value and this CType throws
        ' InvalidCastException.
        DomainRegistrationExtPeriodId_param = CType(command.Parameters("@DomainRegistrationExtPeriodId").Value, Integer)

        ' This code is separate from the new id; a caller should check both rather than treat a
        ' nonzero id alone as success.
        Dim intDomainRegistrationExtPeriodAdd As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' After this, the caller holds three results of one insert: the return code, the new id
        ' and RecordsAffected.
        Return (intDomainRegistrationExtPeriodAdd)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will check various children status under a specific 
    ''' domain registration extension period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtPeriodCheckChildStatus(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtPeriodId_param As Integer, ByVal IsAvailable_param As Boolean, ByVal IsRenewable_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByRef dr As IDataReader) As Integer

        ' Mirrors DomainRegistrationExtCheckChildStatus one level down. It is keyed by a period id
        ' and sends IsRenewable where the extension version sends IsTransferable.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtPeriodCheckChildStatus"
        command.CommandType = CommandType.StoredProcedure

        ' The period id is the only key; the remaining parameters are candidate values handed to
        ' the procedure for its checks.
        command.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        command.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        command.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        ' Sent as bit like the other flags; this method adds no logic linking renewable to
        ' available.
        command.Parameters.Add("@IsRenewable", SqlDbType.Bit).Value = IsRenewable_param
        command.Parameters("@IsRenewable").Direction = ParameterDirection.Input
        ' Same raw 64-bit date convention as the extension-level check, so both checks must be fed
        ' values in the same representation.
        command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
        command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' As in the other reading methods, the reader returned through dr must be closed by the
        ' caller. The return code below depends on the underlying reader being closed first.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' If the underlying reader were still open here, Value would be Nothing and the caller
        ' would receive 0 whatever the procedure returned.
        Dim intDomainRegistrationExtPeriodChildStatus As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The code is returned as is, for the caller to compare against the procedure's own
        ' values.
        Return (intDomainRegistrationExtPeriodChildStatus)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will delete a domain registration extension period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtPeriodDelete(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtPeriodId_param As Integer, ByRef RecordsAffected As Integer) As Integer

        ' Deletes one period by id; it has the same shape as DomainRegistrationExtDelete, with the
        ' period key in place of the extension key.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtPeriodDelete"
        command.CommandType = CommandType.StoredProcedure

        ' Only the period id is sent. The owning extension is not needed, so an id belonging to
        ' any extension is accepted at this layer.
        command.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        command.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A result of -1 here means the procedure suppresses row counts, not that the delete
        ' failed.
        RecordsAffected = command.ExecuteNonQuery()

        ' Read after execution; the order of ExecuteNonQuery, this read and the Clear below must
        ' stay as it is.
        Dim intDomainRegistrationExtPeriodDelete As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' Both the return code and RecordsAffected are set whenever execution completes without an
        ' exception.
        Return (intDomainRegistrationExtPeriodDelete)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will fetch the details of a domain registration extension period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtPeriodGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtPeriodId_param As Integer, ByRef dr As IDataReader) As Integer

        ' Fetches one period by its own id; DomainRegistrationExtPeriodsGet fetches every period
        ' of an extension instead.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtPeriodGet"
        command.CommandType = CommandType.StoredProcedure

        ' The period id alone selects the row; no extension id is sent.
        command.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        command.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller must close dr, and until the underlying SqlDataReader is closed the
        ' connection cannot run other commands unless MARS is on.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' Relies on the reader from ExecuteReader being closed by now; otherwise this yields 0.
        Dim intDomainRegistrationExtPeriodGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' dr and the return code describe the same call; a caller should not read dr for a code
        ' that signals failure.
        Return (intDomainRegistrationExtPeriodGet)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will fetch the details of all the periods within a domain registration
    ''' extension.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtPeriodsGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByRef dr As IDataReader) As Integer

        ' Keyed by extension id, not period id, so the reader can hold any number of rows, none
        ' included. This method does not count or check them.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtPeriodsGet"
        command.CommandType = CommandType.StoredProcedure

        ' The extension id filters the periods; the same id also keys DomainRegistrationExtGet and
        ' DomainRegistrationManualPropertiesGet.
        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The rows go to the caller through dr; an extension with no periods still yields a
        ' reader, possibly empty, rather than Nothing from this line.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' Read after BufferReader returns, for the same reason as in the other reading methods.
        Dim intDomainRegistrationExtPeriodsGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' A zero code with an empty reader and a nonzero code are different outcomes and are
        ' passed on unchanged.
        Return (intDomainRegistrationExtPeriodsGet)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will update the details of a domain registration extension period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtPeriodUpdate(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtPeriodId_param As Integer, ByVal DomainRegistrationExtId_param As Integer, ByVal Years_param As Integer, ByVal IsAvailable_param As Boolean, ByVal IsRenewable_param As Boolean, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal RenewalFee_param As Decimal, ByVal RegistrationFee_param As Decimal, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

        ' Updates a period by sending every column value at once. This method cannot leave a field
        ' out, so the caller passes current values for the fields it does not mean to change.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtPeriodUpdate"
        command.CommandType = CommandType.StoredProcedure

        ' Both the period id and the extension id are sent; how the procedure uses the pair to
        ' locate or reassign the row is its own business.
        command.Parameters.Add("@DomainRegistrationExtPeriodId", SqlDbType.Int).Value = DomainRegistrationExtPeriodId_param
        command.Parameters("@DomainRegistrationExtPeriodId").Direction = ParameterDirection.Input
        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        ' Years and the two flags go out unchecked, exactly as in DomainRegistrationExtPeriodAdd.
        command.Parameters.Add("@Years", SqlDbType.Int).Value = Years_param
        command.Parameters("@Years").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        command.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsRenewable", SqlDbType.Bit).Value = IsRenewable_param
        command.Parameters("@IsRenewable").Direction = ParameterDirection.Input
        ' Raw 64-bit dates with no ordering check, matching the add method's convention.
        command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
        command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input
        ' Both fees use Money with four decimal places, the same as on insert, so values
        ' round-trip consistently between add and update.
        command.Parameters.Add("@RenewalFee", SqlDbType.Money).Value = RenewalFee_param
        command.Parameters("@RenewalFee").Direction = ParameterDirection.Input
        command.Parameters.Add("@RegistrationFee", SqlDbType.Money).Value = RegistrationFee_param
        command.Parameters("@RegistrationFee").Direction = ParameterDirection.Input
        ' LastModifiedDate stands where the add method has CreationDate; the creation time is not
        ' sent and so is not changed by this call.
        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A count of 0 with a zero return code can mean no row matched the given ids; a caller
        ' should check RecordsAffected as well as the code.
        RecordsAffected = command.ExecuteNonQuery()

        ' Copied before the parameters are cleared below.
        Dim intDomainRegistrationExtPeriodUpdate As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' Returns the procedure's code; RecordsAffected is already set for the caller.
        Return (intDomainRegistrationExtPeriodUpdate)

    End Function

#End Region

#Region "Domain Registration Extensions"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will get domain registration supported extensions for a given
    ''' registrar.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtsGet(ByRef Connection As SqlConnection, ByVal RegistrarId_param As Integer, ByRef dr As IDataReader) As Integer

        ' Lists the extensions for one registrar; the reader can hold any number of rows.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtsGet"
        command.CommandType = CommandType.StoredProcedure

        ' The registrar id is the only filter; an id with no extensions yields whatever the
        ' procedure returns for that case.
        command.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
        command.Parameters("@RegistrarId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The caller owns dr and must close it; the connection remains with the caller.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' Valid only if the underlying reader is closed by this point; otherwise 0.
        Dim intDomainRegistrationExtsGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The code comes straight from the procedure without interpretation.
        Return (intDomainRegistrationExtsGet)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : SOLTAVIK.Helm.Core.Helm4DB
    ''' Class	 : Helm4DB
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function will update an extension supported by the Helm implementation
    ''' for Domain Registration.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function DomainRegistrationExtUpdate(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal RegistrarId_param As Integer, ByVal Extension_param As String, ByVal IsAvailable_param As Boolean, ByVal IsTransferable_param As Boolean, ByVal TransferExtPeriodId_param As Integer, ByVal AvailableStartDate_param As Long, ByVal AvailableEndDate_param As Long, ByVal TransferFee_param As Decimal, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer

        ' Updates an extension by sending every column, including the registrar and the extension
        ' text. As with the period update, any field not meant to change must be passed with its
        ' current value.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationExtUpdate"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        command.Parameters.Add("@RegistrarId", SqlDbType.Int).Value = RegistrarId_param
        command.Parameters("@RegistrarId").Direction = ParameterDirection.Input
        ' VarChar with no size, so SqlClient infers the size from the string. If Extension_param
        ' is Nothing, the parameter carries no value and SqlClient leaves it out of the call, so
        ' the procedure uses its default or fails; SQL NULL would need DBNull.Value.
        command.Parameters.Add("@Extension", SqlDbType.VarChar).Value = Extension_param
        command.Parameters("@Extension").Direction = ParameterDirection.Input
        ' The availability and transfer flags go out as bits with no cross-check between them
        ' here.
        command.Parameters.Add("@IsAvailable", SqlDbType.Bit).Value = IsAvailable_param
        command.Parameters("@IsAvailable").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsTransferable", SqlDbType.Bit).Value = IsTransferable_param
        command.Parameters("@IsTransferable").Direction = ParameterDirection.Input
        ' A plain Int referring to a period; this method does not confirm that the period belongs
        ' to this extension.
        command.Parameters.Add("@TransferExtPeriodId", SqlDbType.Int).Value = TransferExtPeriodId_param
        command.Parameters("@TransferExtPeriodId").Direction = ParameterDirection.Input
        ' The window travels as raw 64-bit integers, the same representation the
        ' check-child-status methods use.
        command.Parameters.Add("@AvailableStartDate", SqlDbType.BigInt).Value = AvailableStartDate_param
        command.Parameters("@AvailableStartDate").Direction = ParameterDirection.Input
        command.Parameters.Add("@AvailableEndDate", SqlDbType.BigInt).Value = AvailableEndDate_param
        command.Parameters("@AvailableEndDate").Direction = ParameterDirection.Input
        ' TransferFee uses Money like the period fees, so four decimal places are kept.
        command.Parameters.Add("@TransferFee", SqlDbType.Money).Value = TransferFee_param
        command.Parameters("@TransferFee").Direction = ParameterDirection.Input
        command.Parameters.Add("@LastModifiedDate", SqlDbType.BigInt).Value = LastModifiedDate_param
        command.Parameters("@LastModifiedDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' As elsewhere, -1 means row counts are suppressed by the procedure.
        RecordsAffected = command.ExecuteNonQuery()

        ' Read after ExecuteNonQuery and before the Clear below.
        Dim intDomainRegistrationExtUpdate As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' Returns the procedure's code; RecordsAffected is already set.
        Return (intDomainRegistrationExtUpdate)

    End Function

#End Region

#Region "Domain Registrations"

    ''' <summary>
    ''' Reads one registration using both a registration id and an account id; how the procedure
    ''' combines the two, for example as a pair that must match, is decided there. The caller closes
    ''' dr.
    ''' </summary>
    Public Shared Function DomainRegistrationGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationId_param As Integer, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationGet"
        command.CommandType = CommandType.StoredProcedure

        ' Both ids are plain Int inputs with no NULL mapping, so "any account" cannot be expressed
        ' except by an integer the procedure treats that way.
        command.Parameters.Add("@DomainRegistrationId", SqlDbType.Int).Value = DomainRegistrationId_param
        command.Parameters("@DomainRegistrationId").Direction = ParameterDirection.Input
        command.Parameters.Add("@AccountId", SqlDbType.Int).Value = AccountId_param
        command.Parameters("@AccountId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' The reader that ExecuteReader opens keeps the connection busy until it is closed, so
        ' other commands on it wait on BufferReader's handling of that reader.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' Yields 0 if the return value has not yet been delivered because the underlying reader is
        ' still open.
        Dim intDomainRegistrationGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The code is handed back unchanged.
        Return (intDomainRegistrationGet)

    End Function

#End Region

#Region "Domain Registration Manual Properties"

    ''' <summary>
    ''' Lists the manual properties of one extension; the reader may hold none or many rows, and the
    ''' caller closes it.
    ''' </summary>
    Public Shared Function DomainRegistrationManualPropertiesGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByRef dr As IDataReader) As Integer

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationManualPropertiesGet"
        command.CommandType = CommandType.StoredProcedure

        ' Keyed by the extension id only. Single properties within it are addressed by the id plus
        ' PropertyName in the Get and Delete methods below.
        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' Same reader ownership as the other reading methods: dr is the caller's to close.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' Read after BufferReader returns, so it depends on the underlying reader being closed by
        ' then.
        Dim intDomainRegistrationManualPropertiesGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The code comes from the procedure without interpretation.
        Return (intDomainRegistrationManualPropertiesGet)

    End Function

    ''' <summary>
    ''' Adds a manual property to an extension. There is no output id: the row is addressed later by
    ''' extension id plus PropertyName, which is what DomainRegistrationManualPropertyDelete and
    ''' DomainRegistrationManualPropertyGet take.
    ''' </summary>
    Public Shared Function DomainRegistrationManualPropertyAdd(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal PropertyName_param As String, ByVal FriendlyName_param As String, ByVal PropertyType_param As Short, ByVal DataType_param As String, ByVal RegularExpression_param As String, ByVal MinimumValue_param As Integer, ByVal MaximumValue_param As Integer, ByVal DefaultValue_param As String, ByVal Required_param As Boolean, ByVal IsTransferProperty_param As Boolean, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationManualPropertyAdd"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        ' VarChar rather than NVarChar, so the text is converted to a non-Unicode code page on the
        ' way and characters it lacks are replaced. A Nothing string is omitted from the call, not
        ' sent as NULL.
        command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input
        command.Parameters.Add("@FriendlyName", SqlDbType.VarChar).Value = FriendlyName_param
        command.Parameters("@FriendlyName").Direction = ParameterDirection.Input
        ' SmallInt matches the Short argument, range -32768 to 32767; the code is not interpreted
        ' here.
        command.Parameters.Add("@PropertyType", SqlDbType.SmallInt).Value = PropertyType_param
        command.Parameters("@PropertyType").Direction = ParameterDirection.Input
        command.Parameters.Add("@DataType", SqlDbType.VarChar).Value = DataType_param
        command.Parameters("@DataType").Direction = ParameterDirection.Input
        ' The pattern is stored as text only; nothing in this method compiles or tests it.
        command.Parameters.Add("@RegularExpression", SqlDbType.VarChar).Value = RegularExpression_param
        command.Parameters("@RegularExpression").Direction = ParameterDirection.Input
        ' Minimum and maximum go out unchecked; a minimum above the maximum reaches the procedure
        ' as given.
        command.Parameters.Add("@MinimumValue", SqlDbType.Int).Value = MinimumValue_param
        command.Parameters("@MinimumValue").Direction = ParameterDirection.Input
        command.Parameters.Add("@MaximumValue", SqlDbType.Int).Value = MaximumValue_param
        command.Parameters("@MaximumValue").Direction = ParameterDirection.Input
        ' DefaultValue is text regardless of DataType, so any typed default must be written as a
        ' string by the caller.
        command.Parameters.Add("@DefaultValue", SqlDbType.VarChar).Value = DefaultValue_param
        command.Parameters("@DefaultValue").Direction = ParameterDirection.Input
        command.Parameters.Add("@Required", SqlDbType.Bit).Value = Required_param
        command.Parameters("@Required").Direction = ParameterDirection.Input
        command.Parameters.Add("@IsTransferProperty", SqlDbType.Bit).Value = IsTransferProperty_param
        command.Parameters("@IsTransferProperty").Direction = ParameterDirection.Input
        ' The creation time comes from the caller, as in DomainRegistrationExtPeriodAdd.
        command.Parameters.Add("@CreationDate", SqlDbType.BigInt).Value = CreationDate_param
        command.Parameters("@CreationDate").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A duplicate PropertyName for the same extension is not checked here; the result depends
        ' on the procedure and table constraints and surfaces as a SqlException, a code or a
        ' count.
        RecordsAffected = command.ExecuteNonQuery()

        ' Copied before the parameters are cleared below.
        Dim intDomainRegistrationManualPropertyAdd As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' Returns the procedure's code; RecordsAffected is already set.
        Return (intDomainRegistrationManualPropertyAdd)

    End Function

    ''' <summary>
    ''' Deletes one property identified by the extension id and PropertyName together, the same pair
    ''' used to look it up.
    ''' </summary>
    Public Shared Function DomainRegistrationManualPropertyDelete(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal PropertyName_param As String, ByRef RecordsAffected As Integer) As Integer

        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationManualPropertyDelete"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        ' PropertyName must be spelled as stored; whether the match ignores case depends on the
        ' database collation, not on this code.
        command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' A result of 0 with NOCOUNT off means no property matched the pair.
        RecordsAffected = command.ExecuteNonQuery()

        ' Read after execution and before the Clear that follows.
        Dim intDomainRegistrationManualPropertyDelete As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' The caller gets the code here and the row count through RecordsAffected.
        Return (intDomainRegistrationManualPropertyDelete)

    End Function

    ''' <summary>
    ''' Looks up one manual property by extension id and property name. The reader is returned open,
    ''' and the caller must close it.
    ''' </summary>
    Public Shared Function DomainRegistrationManualPropertyGet(ByRef Connection As SqlConnection, ByVal DomainRegistrationExtId_param As Integer, ByVal PropertyName_param As String, ByRef dr As IDataReader) As Integer

        ' Takes the same connection preconditions as every method here.
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
        command.Connection = Connection
        command.CommandTimeout = COMMAND_TIMEOUT
        command.CommandText = "DomainRegistrationManualPropertyGet"
        command.CommandType = CommandType.StoredProcedure

        command.Parameters.Add("@DomainRegistrationExtId", SqlDbType.Int).Value = DomainRegistrationExtId_param
        command.Parameters("@DomainRegistrationExtId").Direction = ParameterDirection.Input
        ' Same VarChar conversion and Nothing handling as in DomainRegistrationManualPropertyAdd,
        ' so an add and a get match only when both send the same converted name.
        command.Parameters.Add("@PropertyName", SqlDbType.VarChar).Value = PropertyName_param
        command.Parameters("@PropertyName").Direction = ParameterDirection.Input

        command.Parameters.Add("@return", SqlDbType.Int)
        command.Parameters("@return").Direction = ParameterDirection.ReturnValue

        ' While the underlying SqlDataReader stays open, the connection cannot run other commands
        ' without MARS.
        dr = BufferReader(command.ExecuteReader(CommandBehavior.Default))

        ' If that reader is not yet closed here, this is 0 regardless of the procedure's RETURN.
        Dim intDomainRegistrationManualPropertyGet As Integer = CType(command.Parameters("@return").Value, Integer)

        If Not command Is Nothing Then
            command.Parameters.Clear()
            command.Dispose()
        End If

        ' Returns the code; dr was already assigned by the ExecuteReader line above.
        Return (intDomainRegistrationManualPropertyGet)

    End Function

#End Region

End Class
