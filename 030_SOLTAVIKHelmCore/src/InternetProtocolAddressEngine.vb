' Stores, reads and deletes IP address records through stored procedures, turning each database
' row into an InternetProtocolAddress or OnlineServiceService object and each outcome into a
' Result. Every database method follows the same path: it takes the connection string from
' HelmData, opens a SqlConnection, calls one Helm4DB wrapper and treats a return value of 0 as
' success. On a SqlException it logs each SqlError and marks the Result as failed with code 3,
' while code 2 marks success. Create builds a new object, flags it IsNew and hands it to the
' object's own Save; the Save here picks the add or update procedure from the IsNew and IsDirty
' flags. Dates travel to and from the database as DateTime tick counts read back as UTC.
Imports SOLTAVIK.Helm.Response
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Holds only Shared members and is NotInheritable and Friend, so it is used as a static helper
''' inside this assembly and is never instantiated or extended.
''' </summary>
Friend NotInheritable Class InternetProtocolAddressEngine

#Region " PROPERTIES / MEMBER VARIABLES "

    ''' <summary>
    ''' Passed as the class argument of every Log call so each log entry can be traced back to this
    ''' type.
    ''' </summary>
    Private Const CLASS_NAME As String = "InternetProtocolAddressEngine"

#End Region

#Region " CONSTRUCTOR / DISPOSE "

    ''' <summary>
    ''' A Shared constructor runs once, before the first use of any Shared member, so this debug
    ''' entry appears a single time per application domain rather than once per call.
    ''' </summary>
    Shared Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                  "Constructor", _
                  "Creating a new object instance.")
    End Sub

#End Region

#Region " FACTORY METHODS "

    ''' <summary>
    ''' Returns the Result of the save, or a failed Result with code 1 if anything throws;
    ''' InternetProtocolAddressRef is assigned before the save, so the caller holds the new object
    ''' even when the save fails.
    ''' </summary>
    Friend Shared Function Create(ByVal IpAddress As String, _
                                  ByVal ServerId As Integer, _
                                  ByVal SubnetMask As String, _
                                  ByVal NatAddress As String, _
                                  ByVal DnsAddress1 As String, _
                                  ByVal DnsAddress2 As String, _
                                  ByVal GatewayAddress As String, _
                                  ByVal DedicatedIp As Boolean, _
                                  ByRef InternetProtocolAddressRef As InternetProtocolAddress) _
        As Result
        ' Stays Nothing until Save returns or the Catch block builds a Result, so every path that
        ' reaches the Return has assigned it.
        Dim response As Result = Nothing
        ' One timestamp is read once and passed as both the creation and the last-modified date,
        ' so a freshly created record starts with the two dates equal.
        Dim modifiedDateUtc As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                              "Create", _
                              "Attempting to create an Internet Protocol Address.")

        Try
            InternetProtocolAddressRef = New InternetProtocolAddress(IpAddress, _
                                                                     ServerId, _
                                                                     SubnetMask, _
                                                                     NatAddress, _
                                                                     DnsAddress1, _
                                                                     DnsAddress2, _
                                                                     GatewayAddress, _
                                                                     DedicatedIp, _
                                                                     modifiedDateUtc, _
                                                                     modifiedDateUtc)

            ' Setting IsNew makes the save path run the add procedure instead of the update
            ' procedure.
            InternetProtocolAddressRef.IsNew = True
            ' The object's own Save performs the database write; its Result decides which log line
            ' follows and is returned unchanged to the caller.
            response = InternetProtocolAddressRef.Save

            ' Only a Success status counts; any other status falls through to the failure log, but
            ' the Result is still passed back as returned.
            If response.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Create", String.Format("Successfully created Internet Protocol Address {0}.", _
                        InternetProtocolAddressRef.Ip))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Create", String.Format("Failed to create Internet Protocol Address {0}.", _
                        IpAddress))
            End If
        Catch ex As Exception
            ' Unlike the other methods, this catches every exception type, not just SqlException,
            ' so a failure inside the constructor or the save never escapes Create.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "Create", String.Format("The exception {0} occurred while attempting to create an Internet Protocol Address.", _
                ex.Message))
            ' A new Result replaces whatever the save may have returned, so the caller sees code 1
            ' for exceptions rather than any partial save result.
            response = New Result
            response.SetResponse(ResponseStatus.Failed, _
                                 1, _
                                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                 "Generic")
            ' The stack trace, not the message, goes into AdvancedErrors; the message has already
            ' been written to the error log above.
            response.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Internet Protocol Address: {0}.", _
                                                    ex.StackTrace)
        End Try

        Return response

    End Function

#End Region


#Region " GETTER METHODS "

    ''' <summary>
    ''' Looks up one address by its IP string. The response is only set when the procedure returns 0
    ''' or a SqlException occurs; for any other return value the freshly constructed Result is
    ''' returned with no SetResponse call.
    ''' </summary>
    Friend Shared Function GetIpAddress(ByVal IpAddress As String, _
                                        ByRef InternetProtocolAddressRef As InternetProtocolAddress) _
        As Result

        Dim response As New Result
        Dim sqlConn As New SqlConnection()
        ' Starts as Nothing so the Finally block can tell whether the wrapper ever produced a
        ' reader before disposing it.
        Dim sqlReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                  "GetIpAddress", _
                  "Attempting to retrieve an Internet Protocol Address from the database.")

        ' The connection string is set before the Try, so a failure in HelmData is outside the
        ' SqlException handler and propagates to the caller.
        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                           "GetIpAddress", String.Format("Executing stored procedure IpAddressGet with parameters (@IpAddress: {0}).", _
                                                         IpAddress))

            ' The wrapper fills sqlReader through its ByRef argument; the integer it returns is
            ' the only signal used to decide whether the reader may be read.
            Dim Return_Value As Integer = Helm4DB.IpAddressGet(sqlConn, _
                                                 IpAddress, _
                                                 sqlReader)

            ' A zero return value is treated as success even if no row matches; in that case
            ' InternetProtocolAddressRef is left exactly as the caller passed it.
            If Return_Value = 0 Then
                ' Only the first row is read; if the procedure returned more than one, the rest
                ' are ignored.
                If sqlReader.Read() Then
                    ' CreationDate and LastModifiedDate are stored as Long tick counts and rebuilt
                    ' with DateTimeKind.Utc; for example 864000000000 ticks is exactly one day
                    ' after the DateTime minimum, at 10,000,000 ticks per second. A database NULL
                    ' in any column would make the CStr, CInt, CBool or CLng conversion throw, and
                    ' that is not a SqlException, so it would leave through the Finally block
                    ' uncaught.
                    InternetProtocolAddressRef = New InternetProtocolAddress( _
                        CStr(sqlReader.Item("IpAddress")), _
                        CInt(sqlReader.Item("ServerId")), _
                        CStr(sqlReader.Item("SubnetMask")), _
                        CStr(sqlReader.Item("NatAddress")), _
                        CStr(sqlReader.Item("DnsAddress1")), _
                        CStr(sqlReader.Item("DnsAddress2")), _
                        CStr(sqlReader.Item("GatewayAddress")), _
                        CBool(sqlReader.Item("StaticIpAddress")), _
                        New DateTime(CLng(sqlReader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(sqlReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ' The reader is closed here only when a row was found; when no row matches,
                    ' the Dispose in the Finally block releases it instead.
                    sqlReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetIpAddress", "The stored procedure IpAddressGet executed successfully.")
                ' Code 2 and the stored procedure name in the last argument mark a successful
                ' read; the same identifier string and "Generic" category are used by every
                ' response in this class.
                response.SetResponse(ResponseStatus.Success, _
                                    2, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "Generic", _
                                    "storedprocedurename=IpAddressGet")
            End If
        Catch sqlExp As SqlException
            ' Reached for errors raised by SQL Server or the client library, including a failed
            ' Open, since the Open call is inside the Try.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetIpAddress", _
                    "The stored procedure IpAddressGet failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Failed, _
                                 3, _
                                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                 "Generic", _
                                 "storedprocedurename=IpAddressGet")

            ' A single SqlException can carry several SqlError entries, so each is logged with its
            ' procedure, number and message to keep all of them.
            For Each sqlErr As SqlError In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                          "GetIpAddress", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        sqlErr.Procedure, _
                                                        sqlErr.Number, _
                                                        sqlErr.Message))
            Next

            ' Only the stack trace is kept in AdvancedErrors; the individual SQL errors are
            ' available in the log written above.
            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Internet Protocol Address: {0}", _
                                                    sqlExp.StackTrace)
        Finally
            ' Disposed whether or not the read succeeded; Nothing here means the wrapper was never
            ' reached or never assigned a reader.
            If Not sqlReader Is Nothing Then
                sqlReader.Dispose()
            End If
            ' Close and Dispose run only when the connection reports Open, so a connection that
            ' never opened is left as it is.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try

        Return response

    End Function


    ''' <summary>
    ''' Loads every address and appends each to the collection the caller supplies; the collection
    ''' must already exist, because it is added to but never created or cleared here, so calling
    ''' twice with the same collection adds every row twice.
    ''' </summary>
    Friend Shared Function GetIpAddresses(ByRef InternetProtocolAddressesRef As InternetProtocolAddressCollection) As Result

        Dim response As New Result
        Dim sqlConn As New SqlConnection()
        ' Stays Nothing unless the wrapper assigns a reader, which lets the Finally block skip
        ' disposal.
        Dim sqlReader As IDataReader = Nothing
        ' Reused for each row; a new object is built per row before being added, so the collection
        ' never holds the same instance twice.
        Dim address As InternetProtocolAddress = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                  "GetIpAddresses", _
                  "Attempting to retrieve Internet Protocol Addresses from the database.")

        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                           "GetIpAddresses", "Executing stored procedure IpAddressesGet with no parameters.")

            ' This wrapper takes no filter, so the reader covers whatever rows the IpAddressesGet
            ' procedure returns.
            Dim Return_Value As Integer = Helm4DB.IpAddressesGet(sqlConn, _
                                                 sqlReader)

            If Return_Value = 0 Then
                ' An empty result set skips the loop, leaves the collection unchanged and still
                ' reports success below.
                While sqlReader.Read
                    address = New InternetProtocolAddress( _
                        CStr(sqlReader.Item("IpAddress")), _
                        CInt(sqlReader.Item("ServerId")), _
                        CStr(sqlReader.Item("SubnetMask")), _
                        CStr(sqlReader.Item("NatAddress")), _
                        CStr(sqlReader.Item("DnsAddress1")), _
                        CStr(sqlReader.Item("DnsAddress2")), _
                        CStr(sqlReader.Item("GatewayAddress")), _
                        CBool(sqlReader.Item("StaticIpAddress")), _
                        New DateTime(CLng(sqlReader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(sqlReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ' If a conversion fails partway through, the rows added before it remain in
                    ' the collection while the exception propagates.
                    InternetProtocolAddressesRef.Add(address)
                End While
                ' Reached only after the loop finishes, so the reader is closed once all rows have
                ' been consumed; the Finally block still disposes it.
                sqlReader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetIpAddresses", "The stored procedure IpAddressesGet executed successfully.")
                ' Success is set after the loop, so a partly read list that throws never carries a
                ' success status.
                response.SetResponse(ResponseStatus.Success, _
                                    2, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "Generic", _
                                    "storedprocedurename=IpAddressesGet")
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetIpAddresses", _
                    "The stored procedure IpAddressesGet failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Failed, _
                                 3, _
                                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                 "Generic", _
                                 "storedprocedurename=IpAddressesGet")

            For Each sqlErr As SqlError In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                          "GetIpAddresses", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        sqlErr.Procedure, _
                                                        sqlErr.Number, _
                                                        sqlErr.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Internet Protocol Addresses: {0}", _
                                                    sqlExp.StackTrace)
        Finally
            If Not sqlReader Is Nothing Then
                sqlReader.Dispose()
            End If
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try

        Return response

    End Function


    ''' <summary>
    ''' Finds the online service bound to one IP address, filling OnlineServiceServiceRef from the
    ''' first matching row; with no match the reference is left unchanged and the response still
    ''' reports success.
    ''' </summary>
    Friend Shared Function GetOnlineServiceService(ByVal IpAddress As String, _
                                                   ByRef OnlineServiceServiceRef As OnlineServiceService) _
        As Result

        Dim response As New Result
        Dim sqlConn As New SqlConnection()
        Dim sqlReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                  "GetOnlineServiceService", "Attempting to retrieve an Online Service by Internet Protocol Address from the database.")

        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                           "GetOnlineServiceService", String.Format("Executing stored procedure OnlineServiceServiceGetByIpAddress with parameters (@IpAddress: {0}).", _
                                                                    IpAddress))

            ' The wrapper takes the IP address as its only filter and returns the reader ByRef,
            ' the same pattern as the address lookup above.
            Dim Return_Value As Integer = Helm4DB.OnlineServiceServiceGetByIpAddress(sqlConn, _
                                                 IpAddress, _
                                                 sqlReader)

            If Return_Value = 0 Then
                ' Only one row is used; any further matching rows are not read.
                If sqlReader.Read() Then
                    ' ProviderGuid is cast directly to Guid and the dates are rebuilt from tick
                    ' counts as UTC, so the columns must hold those exact types; a NULL or
                    ' mismatched value throws a non-SQL exception that is not caught here.
                    OnlineServiceServiceRef = New OnlineServiceService( _
                        CInt(sqlReader.Item("OnlineServiceId")), _
                        CInt(sqlReader.Item("ServiceId")), _
                        CStr(sqlReader.Item("IpAddress")), _
                        CInt(sqlReader.Item("ServerId")), _
                        CStr(sqlReader.Item("Name")), _
                        CStr(sqlReader.Item("FriendlyName")), _
                        CType(sqlReader.Item("ProviderGuid"), Guid), _
                        CInt(sqlReader.Item("ProviderTypeCode")), _
                        CInt(sqlReader.Item("OnlineServiceTypeCode")), _
                        CStr(sqlReader.Item("ProviderVersion")), _
                        CBool(sqlReader.Item("IsInstalled")), _
                        CStr(sqlReader.Item("ProviderFriendlyName")), _
                        CBool(sqlReader.Item("IsIpRequired")), _
                        New DateTime(CLng(sqlReader.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(sqlReader.Item("LastModifiedDate")), DateTimeKind.Utc))

                    ' As in GetIpAddress, the reader is closed here only when a row was read, and
                    ' the Finally block covers the empty case.
                    sqlReader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetOnlineServiceService", "The stored procedure OnlineServiceServiceGetByIpAddress executed successfully.")
                ' The stored procedure name is passed so the response identifies which call
                ' succeeded.
                response.SetResponse(ResponseStatus.Success, _
                                    2, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "Generic", _
                                    "storedprocedurename=OnlineServiceServiceGetByIpAddress")
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "GetOnlineServiceService", _
                    "The stored procedure OnlineServiceServiceGetByIpAddress failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Failed, _
                                 3, _
                                 "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                 "Generic", _
                                 "storedprocedurename=OnlineServiceServiceGetByIpAddress")

            For Each sqlErr As SqlError In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                          "GetOnlineServiceService", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        sqlErr.Procedure, _
                                                        sqlErr.Number, _
                                                        sqlErr.Message))
            Next

            ' Unlike the other handlers, this message also includes the IP address that was
            ' searched for.
            response.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Online Service for Internet Protocol Address {0}: {1}", _
                                                    IpAddress, sqlExp.StackTrace)
        Finally
            If Not sqlReader Is Nothing Then
                sqlReader.Dispose()
            End If
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try

        Return response

    End Function

#End Region

#Region " SERVICE METHODS "

    ''' <summary>
    ''' Writes the object by one of two procedures: IpAddressAdd when IsNew is set, otherwise
    ''' IpAddressUpdate when IsDirty is set. If neither flag is set, no connection is opened and the
    ''' new Result is returned without any SetResponse call.
    ''' </summary>
    Friend Shared Function Save(ByRef InternetProtocolAddressRef As InternetProtocolAddress) _
        As Result

        ' Passed to the add and update wrappers as an output argument, but its value is not read
        ' afterwards.
        Dim outputValue As Integer
        Dim response As New Result
        Dim sqlConn As New SqlConnection
        Dim Return_Value As Integer
        ' Collects the parameter values only for the debug log; the wrapper calls below receive
        ' the values directly, not this text.
        Dim sbValue As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                  "Save", _
                    "Attempting to save Internet Protocol Address data to the database.")

        ' IsNew takes precedence over IsDirty, so a new object is always added even if it is also
        ' flagged dirty.
        If InternetProtocolAddressRef.IsNew Then
            sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try
                ' The text is built before the connection opens, so a failure while formatting is
                ' not a SqlException and leaves this method uncaught.
                sbValue.AppendFormat("(@IpAddress: {0}, @ServerId: {1}, ", _
                                     InternetProtocolAddressRef.Ip, _
                                     InternetProtocolAddressRef.ServerId)
                sbValue.AppendFormat("@SubnetMask: {0}, @NatAddress: {1}, ", _
                                     InternetProtocolAddressRef.SubnetMask, _
                                     InternetProtocolAddressRef.NatAddress)
                sbValue.AppendFormat("@DnsAddress1: {0}, @DnsAddress2: {1}, ", _
                                     InternetProtocolAddressRef.DnsAddress1, _
                                     InternetProtocolAddressRef.DnsAddress2)
                sbValue.AppendFormat("@GatewayAddress: {0}, @StaticIpAddress: {1}, ", _
                                     InternetProtocolAddressRef.GatewayAddress, _
                                     InternetProtocolAddressRef.IsDedicated)
                ' The add path logs and sends the creation date, while the update path below uses
                ' the last-modified date instead.
                sbValue.AppendFormat("@CreationDate: {0})", _
                                     InternetProtocolAddressRef.CreationDateUTC.Ticks)

                sqlConn.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Save", String.Format("Executing stored procedure IpAddressAdd with parameters {0}.", _
                    sbValue.ToString))

                ' The creation date goes to the database as DateTime ticks, the same Long format
                ' the getters rebuild with DateTimeKind.Utc.
                Return_Value = Helm4DB.IpAddressAdd(sqlConn, _
                                     InternetProtocolAddressRef.Ip, _
                                     InternetProtocolAddressRef.ServerId, _
                                     InternetProtocolAddressRef.SubnetMask, _
                                     InternetProtocolAddressRef.NatAddress, _
                                     InternetProtocolAddressRef.DnsAddress1, _
                                     InternetProtocolAddressRef.DnsAddress2, _
                                     InternetProtocolAddressRef.GatewayAddress, _
                                     InternetProtocolAddressRef.IsDedicated, _
                                     InternetProtocolAddressRef.CreationDateUTC.Ticks, _
                                     outputValue)

                ' Only a zero return value counts; any other value leaves the response unset and
                ' the IsNew and IsDirty flags unchanged, so a later Save retries the add.
                If Return_Value = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", "The stored procedure IpAddressAdd executed successfully.")
                    response.SetResponse(ResponseStatus.Success, _
                        2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic", _
                        "storedprocedurename=IpAddressAdd")
                    ' The IP address is returned as the response string, giving the caller the key
                    ' of the row that was written.
                    response.SetString(InternetProtocolAddressRef.Ip)
                    ' Clearing IsNew means the next Save on this object goes down the update
                    ' branch, and clearing IsDirty means it writes nothing until a change sets
                    ' IsDirty again.
                    InternetProtocolAddressRef.IsNew = False
                    InternetProtocolAddressRef.IsDirty = False
                End If
            Catch sqlExp As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", _
                        "The stored procedure IpAddressAdd failed with the following exceptions...")
                response.SetResponse(ResponseStatus.Failed, _
                                     3, _
                                     "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                     "Generic", _
                                     "storedprocedurename=IpAddressAdd")

                For Each sqlErr As SqlError In sqlExp.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                              "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                            sqlErr.Procedure, _
                                                            sqlErr.Number, _
                                                            sqlErr.Message))
                Next

                response.AdvancedErrors = String.Format("An exception occurred while attempting to add an Internet Protocol Address: {0}", _
                                                        sqlExp.StackTrace)
            Finally
                If sqlConn.State = ConnectionState.Open Then
                    sqlConn.Close()
                    sqlConn.Dispose()
                End If
            End Try
        Else
            ' An object that is neither new nor dirty skips the database entirely, which avoids a
            ' write when nothing has changed.
            If InternetProtocolAddressRef.IsDirty Then
                sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr()

                Try
                    sbValue.AppendFormat("(@IpAddress: {0}, @ServerId: {1}, ", _
                                         InternetProtocolAddressRef.Ip, _
                                         InternetProtocolAddressRef.ServerId)
                    sbValue.AppendFormat("@SubnetMask: {0}, @NatAddress: {1}, ", _
                                         InternetProtocolAddressRef.SubnetMask, _
                                         InternetProtocolAddressRef.NatAddress)
                    sbValue.AppendFormat("@DnsAddress1: {0}, @DnsAddress2: {1}, ", _
                                         InternetProtocolAddressRef.DnsAddress1, _
                                         InternetProtocolAddressRef.DnsAddress2)
                    sbValue.AppendFormat("@GatewayAddress: {0}, @StaticIpAddress: {1}, ", _
                                         InternetProtocolAddressRef.GatewayAddress, _
                                         InternetProtocolAddressRef.IsDedicated)
                    ' LastModifiedDateUTC is sent as it stands; this method does not refresh it,
                    ' so the value is whatever the object carries at the time of the call.
                    sbValue.AppendFormat("@LastModifiedDate: {0})", _
                                         InternetProtocolAddressRef.LastModifiedDateUTC.Ticks)

                    sqlConn.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", _
                        String.Format("Executing stored procedure IpAddressUpdate with parameters {0}.", _
                                      sbValue.ToString))

                    ' The update wrapper receives the same fields as the add wrapper, with the
                    ' last-modified ticks in place of the creation ticks.
                    Return_Value = Helm4DB.IpAddressUpdate(sqlConn, _
                                         InternetProtocolAddressRef.Ip, _
                                         InternetProtocolAddressRef.ServerId, _
                                         InternetProtocolAddressRef.SubnetMask, _
                                         InternetProtocolAddressRef.NatAddress, _
                                         InternetProtocolAddressRef.DnsAddress1, _
                                         InternetProtocolAddressRef.DnsAddress2, _
                                         InternetProtocolAddressRef.GatewayAddress, _
                                         InternetProtocolAddressRef.IsDedicated, _
                                         InternetProtocolAddressRef.LastModifiedDateUTC.Ticks, _
                                         outputValue)

                    If Return_Value = 0 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                            "Save", _
                            "The stored procedure IpAddressUpdate executed successfully.")

                        response.SetResponse(ResponseStatus.Success, _
                            2, _
                            "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic", _
                            "storedprocedurename=IpAddressUpdate")

                        ' As on the add path, the IP address is returned so the caller knows which
                        ' row was updated.
                        response.SetString(InternetProtocolAddressRef.Ip)

                        ' IsNew is already False on this branch; both flags are reset so the
                        ' object reads as saved and unchanged.
                        InternetProtocolAddressRef.IsNew = False
                        InternetProtocolAddressRef.IsDirty = False
                    End If
                Catch sqlExp As SqlException
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                        "Save", _
                        "The stored procedure IpAddressUpdate failed with the following exceptions...")
                    response.SetResponse(ResponseStatus.Failed, _
                                         3, _
                                         "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                         "Generic", _
                                         "storedprocedurename=IpAddressUpdate")

                    For Each sqlErr As SqlError In sqlExp.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                                  "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                                sqlErr.Procedure, _
                                                                sqlErr.Number, _
                                                                sqlErr.Message))
                    Next

                    ' Each branch has its own handler, so the message and procedure name in the
                    ' response show whether the add or the update failed.
                    response.AdvancedErrors = String.Format("An exception occurred while attempting to update an Internet Protocol Address: {0}", _
                                                            sqlExp.StackTrace)
                Finally
                    ' Both branches release the connection the same way, only when it reports
                    ' Open.
                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                        sqlConn.Dispose()
                    End If
                End Try
            End If
        End If

        Return response

    End Function


    ''' <summary>
    ''' Removes the row keyed by the object's IP address. The object itself is not changed, so its
    ''' IsNew and IsDirty flags keep their values after a successful delete.
    ''' </summary>
    Friend Shared Function Delete(ByRef InternetProtocolAddressRef As InternetProtocolAddress) As Result

        Dim outputValue As Integer
        Dim response As New Result
        Dim sqlConn As New SqlConnection()
        Dim Return_Value As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                  "Delete", "Attempting to delete an Internet Protocol Address from the database.")

        sqlConn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try
            sqlConn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                "Delete", String.Format("Executing stored procedure IpAddressDelete with parameters (@IpAddress: {0}).", _
                                        InternetProtocolAddressRef.Ip))

            ' Only the IP address is sent, so it is the sole key used to pick the row to delete.
            Return_Value = Helm4DB.IpAddressDelete(sqlConn, _
                                                    InternetProtocolAddressRef.Ip, _
                                                    outputValue)
            ' A zero return value is reported as success without checking outputValue, so the
            ' response does not show whether a row actually matched.
            If Return_Value = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                          "Delete", _
                          "The stored procedure IpAddressDelete executed successfully.")

                response.SetResponse(ResponseStatus.Success, _
                                    2, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "Generic", _
                                    "storedprocedurename=IpAddressDelete")
                ' The deleted IP address is echoed in the response string, matching what the add
                ' and update paths return.
                response.SetString(InternetProtocolAddressRef.Ip)
            End If
        Catch sqlExp As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                    "Delete", _
                    "The stored procedure IpAddressDelete failed with the following exceptions...")
            response.SetResponse(ResponseStatus.Failed, _
                                    3, _
                                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                    "Generic", _
                                    "storedprocedurename=IpAddressDelete")

            For Each sqlErr As SqlError In sqlExp.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, _
                          "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                        sqlErr.Procedure, _
                                                        sqlErr.Number, _
                                                        sqlErr.Message))
            Next

            response.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Internet Protocol Address: {0}", _
                                                    sqlExp.StackTrace)
        Finally
            ' As in the other methods, the connection is closed and disposed only when it is still
            ' open at this point.
            If sqlConn.State = ConnectionState.Open Then
                sqlConn.Close()
                sqlConn.Dispose()
            End If
        End Try

        ' On a non-zero return value the response is the new Result with no status set, the same
        ' as in the getters and Save.
        Return response

    End Function

#End Region

End Class
