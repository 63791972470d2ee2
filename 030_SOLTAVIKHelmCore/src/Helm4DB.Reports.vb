' Wraps SQL Server stored procedures for registrars, registrar properties, stored reports, usage
' and invoice reports, password-reset lookups and resources as shared functions. Each function
' builds a new SqlCommand on the caller's connection, binds arguments by name with SqlDbType
' values plus a ReturnValue parameter, executes, and returns the procedure's integer return code.
' Queries hand their rows out through a ByRef reader made by BufferReader; writes hand out the
' ExecuteNonQuery row count, and ReportAdd and ResourceAdd also hand back the id the procedure
' sets. The connection must be open, and with no Transaction set on any command, SqlClient rejects
' these calls while it has a pending local transaction.
Imports System
Imports System.Data
Imports System.Data.Odbc


Partial Public NotInheritable Class Helm4DB

    ''' <summary>
    ''' Reads one registrar property by name. The rows are buffered, and the reader in dr belongs
    ''' to the caller, who must close it. The connection is free for other commands once this
    ''' returns.
    ''' </summary>
    Public Shared Function RegistrarPropertyGet(ByRef Connection As SqlClient.SqlConnection, ByVal PropertyName_param As String, ByVal RegistrarId_param As Integer, ByRef dr As IDataReader) As Integer
        ' The same variable is reused for every parameter below: each Add returns the new
        ' SqlParameter, which is then given its value and direction before the next Add replaces
        ' the reference.
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        ' A new command is built on every call, so nothing carries over between calls except the
        ' connection, which SqlClient allows only one thread to use at a time.
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        ' COMMAND_TIMEOUT is the class-wide limit applied to every command in this group; a
        ' procedure that runs past it ends in a SqlException instead of a return code.
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "RegistrarPropertyGet"
        ' With StoredProcedure, CommandText is only the procedure name and SqlClient matches
        ' parameters by name, so the order of the Add calls does not matter but every name must
        ' match the procedure's declaration.
        cmd.CommandType = CommandType.StoredProcedure
        ' No Size is set, so SqlClient takes the size from the string's length. The name goes out
        ' as VarChar here while RegistrarPropertyUpdate sends it as NVarChar; keep each in step
        ' with its procedure's declared type.
        prm = cmd.Parameters.Add("@PropertyName", System.Data.SqlDbType.VarChar)
        prm.Value = PropertyName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@RegistrarId", System.Data.SqlDbType.Int)
        prm.Value = RegistrarId_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' The "@return" name is only the key used to read the value back below; a ReturnValue
        ' parameter is filled from the procedure's RETURN statement, not matched by name.
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' SqlClient fills the ReturnValue parameter only after the data reader is closed, so
        ' reading "@return" on the next line depends on BufferReader having read to the end and
        ' closed the reader it was given.
        dr = BufferReader(cmd.ExecuteReader)
        ' The code is passed on without being checked; what each value means is set by the
        ' procedure, so callers must inspect it as well as the rows in dr.
        RegistrarPropertyGet = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            ' Clearing removes the parameters from this command's collection before disposal. The
            ' dr handed to the caller does not depend on this command.
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Writes one named property for a registrar. Success is reported in two places:
    ''' RecordsAffected from the server's row count and the function result from the procedure's
    ''' RETURN value.
    ''' </summary>
    Public Shared Function RegistrarPropertyUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal PropertyName_param As String, ByVal RegistrarId_param As Integer, ByVal PropertyValue_param As String, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "RegistrarPropertyUpdate"
        cmd.CommandType = CommandType.StoredProcedure
        ' NVarChar keeps Unicode in both the property name and value; the read side sends the name
        ' as VarChar.
        prm = cmd.Parameters.Add("@PropertyName", System.Data.SqlDbType.NVarChar)
        prm.Value = PropertyName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@RegistrarId", System.Data.SqlDbType.Int)
        prm.Value = RegistrarId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@PropertyValue", System.Data.SqlDbType.NVarChar)
        prm.Value = PropertyValue_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' The Long goes out unchanged as a 64-bit BigInt; whatever encoding the caller uses for
        ' dates is stored as given, with no conversion here.
        prm = cmd.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt)
        prm.Value = LastModifiedDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' ExecuteNonQuery gives the count the server reports for affected rows, which is -1 when
        ' the procedure reports no count, for example under SET NOCOUNT ON. The return code is
        ' read afterwards because it is set only once execution finishes.
        RecordsAffected = cmd.ExecuteNonQuery
        RegistrarPropertyUpdate = CType(cmd.Parameters("@return").Value, Int32)
        ' If ExecuteNonQuery throws, the exception leaves the function before this point, so
        ' RecordsAffected keeps its earlier value and no return code is produced.
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the registrars for one account; the only filter passed is AccountId, and an account
    ''' with no registrars gives a reader with no rows rather than Nothing, as long as the procedure
    ''' returns a result set.
    ''' </summary>
    Public Shared Function RegistrarsGet(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "RegistrarsGet"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' Reading "@return" on the next line relies on this call having finished with the reader,
        ' as in RegistrarPropertyGet.
        dr = BufferReader(cmd.ExecuteReader)
        RegistrarsGet = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Updates a registrar row identified by RegistrarId. All seven values are sent on every call
    ''' and the wrapper cannot leave one out, so a caller changing one flag must pass the current
    ''' values of the rest.
    ''' </summary>
    Public Shared Function RegistrarUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal RegistrarId_param As Integer, ByVal RegistrarGUID_param As System.Guid, ByVal AccountId_param As Integer, ByVal Enabled_param As Boolean, ByVal AutoPay_param As Boolean, ByVal AutoProcess_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "RegistrarUpdate"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@RegistrarId", System.Data.SqlDbType.Int)
        prm.Value = RegistrarId_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' System.Guid maps to UniqueIdentifier and is sent as given, with no check on its value.
        prm = cmd.Parameters.Add("@RegistrarGUID", System.Data.SqlDbType.UniqueIdentifier)
        prm.Value = RegistrarGUID_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' Boolean values go out as Bit: True as 1 and False as 0.
        prm = cmd.Parameters.Add("@Enabled", System.Data.SqlDbType.Bit)
        prm.Value = Enabled_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AutoPay", System.Data.SqlDbType.Bit)
        prm.Value = AutoPay_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AutoProcess", System.Data.SqlDbType.Bit)
        prm.Value = AutoProcess_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt)
        prm.Value = LastModifiedDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' RecordsAffected lets the caller tell a matched update from one that found no row,
        ' provided the procedure leaves row counts on.
        RecordsAffected = cmd.ExecuteNonQuery
        RegistrarUpdate = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Inserts a report for an account. ReportId_param is both sent in and overwritten with the id
    ''' the procedure leaves in its output parameter; RecordsAffected and the return code come back
    ''' as in the other write calls.
    ''' </summary>
    Public Shared Function ReportAdd(ByRef Connection As SqlClient.SqlConnection, ByVal ReportName_param As String, ByVal AccountId_param As Integer, ByVal ReportFriendlyName_param As String, ByVal ReportBody_param As String, ByVal AvailableTocustomers_param As Boolean, ByVal CreationDate_param As Long, ByRef ReportId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ReportAdd"
        cmd.CommandType = CommandType.StoredProcedure
        ' Name and friendly name go out as VarChar, while the body at the next parameter is
        ' NVarChar, so only the body is sent as Unicode.
        prm = cmd.Parameters.Add("@ReportName", System.Data.SqlDbType.VarChar)
        prm.Value = ReportName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ReportFriendlyName", System.Data.SqlDbType.VarChar)
        prm.Value = ReportFriendlyName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ReportBody", System.Data.SqlDbType.NVarChar)
        prm.Value = ReportBody_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' The name is spelled @AvailableTocustomers here and @AvailableToCustomers in
        ' ReportUpdate; binding is by name, so each spelling must match its own procedure as the
        ' server compares names.
        prm = cmd.Parameters.Add("@AvailableTocustomers", System.Data.SqlDbType.Bit)
        prm.Value = AvailableTocustomers_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt)
        prm.Value = CreationDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' InputOutput sends the caller's current ReportId in and lets the procedure write the new
        ' one back; with plain Input the new id could not be read below.
        prm = cmd.Parameters.Add("@ReportId", System.Data.SqlDbType.Int)
        prm.Value = ReportId_param
        prm.Direction = System.Data.ParameterDirection.InputOutput
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery
        ' The output value is read only after ExecuteNonQuery has finished, when SqlClient has
        ' filled output parameters. CInt converts the boxed value returned by the server.
        ReportId_param = CInt(cmd.Parameters("@ReportId").Value)
        ReportAdd = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one report by id. A missing id is not an error here: RecordsAffected and the return
    ''' code are handed back for the caller to judge.
    ''' </summary>
    Public Shared Function ReportDelete(ByRef Connection As SqlClient.SqlConnection, ByVal ReportId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ReportDelete"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ReportId", System.Data.SqlDbType.Int)
        prm.Value = ReportId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery
        ReportDelete = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Fetches one report by id into dr; a missing id shows up as an empty reader or a return code,
    ''' depending on the procedure.
    ''' </summary>
    Public Shared Function ReportGet(ByRef Connection As SqlClient.SqlConnection, ByVal ReportId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ReportGet"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ReportId", System.Data.SqlDbType.Int)
        prm.Value = ReportId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        ReportGet = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Lists the reports for an account, the read counterpart of ReportAdd's AccountId.
    ''' </summary>
    Public Shared Function ReportsGet(ByRef Connection As SqlClient.SqlConnection, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ReportsGet"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        ReportsGet = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Rewrites a report's name, friendly name, body and visibility. AccountId is not sent, so this
    ''' call cannot move a report to another account, and ReportId is input only.
    ''' </summary>
    Public Shared Function ReportUpdate(ByRef Connection As SqlClient.SqlConnection, ByVal ReportId_param As Integer, ByVal ReportName_param As String, ByVal ReportFriendlyName_param As String, ByVal ReportBody_param As String, ByVal AvailableToCustomers_param As Boolean, ByVal LastModifiedDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ReportUpdate"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ReportId", System.Data.SqlDbType.Int)
        prm.Value = ReportId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ReportName", System.Data.SqlDbType.VarChar)
        prm.Value = ReportName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ReportFriendlyName", System.Data.SqlDbType.VarChar)
        prm.Value = ReportFriendlyName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ReportBody", System.Data.SqlDbType.NVarChar)
        prm.Value = ReportBody_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AvailableToCustomers", System.Data.SqlDbType.Bit)
        prm.Value = AvailableToCustomers_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@LastModifiedDate", System.Data.SqlDbType.BigInt)
        prm.Value = LastModifiedDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' The count and return code are the only signals of whether a report with that ReportId
        ' existed.
        RecordsAffected = cmd.ExecuteNonQuery
        ReportUpdate = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Runs a usage report over the StartDate to EndDate range for one account. The wrapper passes
    ''' both bounds as BigInt without checking their order, so reversed or equal bounds reach the
    ''' procedure unchanged.
    ''' </summary>
    Public Shared Function Report_CustomerBandwidthUsageReport(ByRef Connection As SqlClient.SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "Report_CustomerBandwidthUsageReport"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt)
        prm.Value = StartDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt)
        prm.Value = EndDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' The rows are returned through dr and the return code is read after BufferReader, in the
        ' same order as the other queries.
        dr = BufferReader(cmd.ExecuteReader)
        Report_CustomerBandwidthUsageReport = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Same three inputs and the same sequence as the bandwidth report, so only the procedure name
    ''' and the rows it returns differ.
    ''' </summary>
    Public Shared Function Report_CustomerDiskspaceUsageReport(ByRef Connection As SqlClient.SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "Report_CustomerDiskspaceUsageReport"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt)
        prm.Value = StartDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt)
        prm.Value = EndDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        Report_CustomerDiskspaceUsageReport = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Takes the same date range and account as the usage reports; any validation of the range
    ''' belongs to the procedure.
    ''' </summary>
    Public Shared Function Report_CustomerInvoiceReport(ByRef Connection As SqlClient.SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "Report_CustomerInvoiceReport"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt)
        prm.Value = StartDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt)
        prm.Value = EndDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        Report_CustomerInvoiceReport = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Takes the same date range and account as the customer-level reports, under its own procedure
    ''' name.
    ''' </summary>
    Public Shared Function Report_DomainBandwidthUsageReport(ByRef Connection As SqlClient.SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "Report_DomainBandwidthUsageReport"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt)
        prm.Value = StartDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt)
        prm.Value = EndDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        Report_DomainBandwidthUsageReport = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' The last of the five range reports, with the same parameters and the same order of execution
    ''' and cleanup.
    ''' </summary>
    Public Shared Function Report_DomainDiskspaceUsageReport(ByRef Connection As SqlClient.SqlConnection, ByVal StartDate_param As Long, ByVal EndDate_param As Long, ByVal AccountId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "Report_DomainDiskspaceUsageReport"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@StartDate", System.Data.SqlDbType.BigInt)
        prm.Value = StartDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@EndDate", System.Data.SqlDbType.BigInt)
        prm.Value = EndDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@AccountId", System.Data.SqlDbType.Int)
        prm.Value = AccountId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        Report_DomainDiskspaceUsageReport = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Looks up password-reset data by email address; the address is the only input and is sent as
    ''' VarChar sized to the string, so it is matched as passed without trimming or case folding
    ''' here.
    ''' </summary>
    Public Shared Function ResetPasswordDataGet(ByRef Connection As SqlClient.SqlConnection, ByVal EmailAddress_param As String, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ResetPasswordDataGet"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@EmailAddress", System.Data.SqlDbType.VarChar)
        prm.Value = EmailAddress_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' An unknown address yields whatever the procedure returns, typically an empty reader; the
        ' return code is the other signal, read after the reader is finished.
        dr = BufferReader(cmd.ExecuteReader)
        ResetPasswordDataGet = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Inserts a resource linked to a provider by GUID. ResourceId_param goes in and comes back
    ''' through an InputOutput parameter, the same pattern as ReportAdd.
    ''' </summary>
    Public Shared Function ResourceAdd(ByRef Connection As SqlClient.SqlConnection, ByVal ResourceName_param As String, ByVal ProviderGuid_param As System.Guid, ByVal DistributionType_param As System.Byte, ByVal IsDistributedToPrimaryResource_param As Boolean, ByVal CreationDate_param As Long, ByRef ResourceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ResourceAdd"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ResourceName", System.Data.SqlDbType.NVarChar)
        prm.Value = ResourceName_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ProviderGuid", System.Data.SqlDbType.UniqueIdentifier)
        prm.Value = ProviderGuid_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' The Byte argument maps to TinyInt, so the type already limits it to 0 through 255 before
        ' it reaches the server.
        prm = cmd.Parameters.Add("@DistributionType", System.Data.SqlDbType.TinyInt)
        prm.Value = DistributionType_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@IsDistributedToPrimaryResource", System.Data.SqlDbType.Bit)
        prm.Value = IsDistributedToPrimaryResource_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt)
        prm.Value = CreationDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        ' Without InputOutput direction the id assigned by the procedure could not be returned to
        ' the caller.
        prm = cmd.Parameters.Add("@ResourceId", System.Data.SqlDbType.Int)
        prm.Value = ResourceId_param
        prm.Direction = System.Data.ParameterDirection.InputOutput
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery
        ' Read after execution finishes; RecordsAffected and the return code are filled in the
        ' same pass.
        ResourceId_param = CInt(cmd.Parameters("@ResourceId").Value)
        ResourceAdd = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Deletes one resource by id; any ResourceServiceAdd links to it are left to the procedure,
    ''' since this call sends only the id.
    ''' </summary>
    Public Shared Function ResourceDelete(ByRef Connection As SqlClient.SqlConnection, ByVal ResourceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ResourceDelete"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ResourceId", System.Data.SqlDbType.Int)
        prm.Value = ResourceId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery
        ResourceDelete = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Fetches one resource into dr using the id returned by ResourceAdd.
    ''' </summary>
    Public Shared Function ResourceGet(ByRef Connection As SqlClient.SqlConnection, ByVal ResourceId_param As Integer, ByRef dr As IDataReader) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ResourceGet"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ResourceId", System.Data.SqlDbType.Int)
        prm.Value = ResourceId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        dr = BufferReader(cmd.ExecuteReader)
        ResourceGet = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Links a resource to a service. There is no output id, so the pair of ResourceId and
    ''' ServiceId is the only handle for later removing this link.
    ''' </summary>
    Public Shared Function ResourceServiceAdd(ByRef Connection As SqlClient.SqlConnection, ByVal ResourceId_param As Integer, ByVal ServiceId_param As Integer, ByVal CreationDate_param As Long, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ResourceServiceAdd"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ResourceId", System.Data.SqlDbType.Int)
        prm.Value = ResourceId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ServiceId", System.Data.SqlDbType.Int)
        prm.Value = ServiceId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@CreationDate", System.Data.SqlDbType.BigInt)
        prm.Value = CreationDate_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        ' A duplicate link shows up, if at all, through the return code or a server error; the
        ' wrapper does not check for one.
        RecordsAffected = cmd.ExecuteNonQuery
        ResourceServiceAdd = CType(cmd.Parameters("@return").Value, Int32)
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

    ''' <summary>
    ''' Removes the link named by the ResourceId and ServiceId pair; both ids are required, and a
    ''' pair with no link gives a row count of zero or whatever code the procedure returns.
    ''' </summary>
    Public Shared Function ResourceServiceDelete(ByRef Connection As SqlClient.SqlConnection, ByVal ResourceId_param As Integer, ByVal ServiceId_param As Integer, ByRef RecordsAffected As Integer) As Integer
        Dim cmd As System.Data.SqlClient.SqlCommand
        Dim prm As System.Data.SqlClient.SqlParameter
        cmd = New System.Data.SqlClient.SqlCommand
        cmd.Connection = Connection
        cmd.CommandTimeout = COMMAND_TIMEOUT
        cmd.CommandText = "ResourceServiceDelete"
        cmd.CommandType = CommandType.StoredProcedure
        prm = cmd.Parameters.Add("@ResourceId", System.Data.SqlDbType.Int)
        prm.Value = ResourceId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@ServiceId", System.Data.SqlDbType.Int)
        prm.Value = ServiceId_param
        prm.Direction = System.Data.ParameterDirection.Input
        prm = cmd.Parameters.Add("@return", System.Data.SqlDbType.Int)
        prm.Direction = System.Data.ParameterDirection.ReturnValue
        RecordsAffected = cmd.ExecuteNonQuery
        ResourceServiceDelete = CType(cmd.Parameters("@return").Value, Int32)
        ' The same cleanup as every other function here, run only when ExecuteNonQuery returns
        ' normally.
        If Not (cmd Is Nothing) Then
            cmd.Parameters.Clear()
            cmd.Dispose()
        End If
    End Function

End Class
