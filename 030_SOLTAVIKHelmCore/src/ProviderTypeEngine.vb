' Loads Provider Type records through the Helm4DB stored-procedure wrappers, opening a new
' SqlConnection from the HelmData connection string on each call. One lookup takes a provider
' instance Guid and returns the ProviderType or Nothing, rethrowing any SqlException. The other
' takes the owning Online Service Type code and the Provider Type code; it fills a ByRef
' ProviderType and turns a SqlException into a failure Result. Both lookups map the same reader
' columns, read the two date columns as UTC tick counts, log each SqlError separately, and release
' the reader and connection in Finally. The constructor is Private, so callers use only the shared
' functions.
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Data.SqlClient
Imports System.Data
Imports SOLTAVIK.Base

''' <summary>
''' Interacts with the data store to retrieve a Provider Type.
''' </summary>
Friend NotInheritable Class ProviderTypeEngine

#Region "Private Constants"
    ''' <summary>
    ''' Used as the class label in every Log call in this class.
    ''' </summary>
    Private Const CLASS_NAME As String = "ProviderTypeEngine"
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the ProviderTypeEngine class.
    ''' </summary>
    Private Sub New()
        ' This constructor is Private and nothing here calls it, so this message is only logged if
        ' code inside the class creates an instance.
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  CLASS_NAME, _
                  "Constructor", _
                  "Creating a new object instance.")
    End Sub
#End Region
#Region "Friend Methods"
    ''' <summary>
    ''' Retrieves a ProviderType from the data store.
    ''' </summary>
    ''' <param name="ProviderGuid">The Guid of the Provider instance to which the ProviderType belongs.</param>
    ''' <returns>Returns the ProviderType if successfully retrieved.</returns>
    Friend Shared Function GetProviderType(ByVal ProviderGuid As Guid) As ProviderType
        ' Stays Nothing if the procedure returns non-zero or returns no row; a
        ' SqlException is logged and rethrown to the caller.
        Dim retProviderType As ProviderType = Nothing
        ' Each call owns its own connection, so no connection state is shared between lookups.
        Dim conn As New SqlConnection
        ' Starts as Nothing so that the Finally block can tell whether the procedure handed back a
        ' reader before it failed.
        Dim rdr As IDataReader = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  CLASS_NAME, _
                  "GetProviderType", _
                  "Attempting to retrieve a Provider Type from the database.")
        conn.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            conn.Open()
            ' The Guid is logged in upper case, which keeps it in the same form as the other Guid
            ' strings written to the log.
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, _
                      "GetProviderType", _
                      String.Format("Executing stored procedure ProviderTypeGetByGuid with parameters (@ProviderGuid: {0}).", _
                                    ProviderGuid.ToString.ToUpper))
            ' The wrapper returns an integer status and hands the reader back through rdr; zero is
            ' the only status that leads to a read.
            Dim ProviderTypeGetByGuidRet As Integer = Helm4DB.ProviderTypeGetByGuid(conn, _
                                                                                    ProviderGuid, _
                                                                                    rdr)
            If ProviderTypeGetByGuidRet = 0 Then
                ' Only the first row is read, and any further rows are ignored.
                If rdr.Read Then
                    ' CInt, CBool and CStr throw InvalidCastException on a DBNull column; the
                    ' handler below catches only SqlException, so such an error propagates to the
                    ' caller after the Finally cleanup runs.
                    Dim OnlineServiceTypeCode As Integer = CInt(rdr("OnlineServiceTypeCode"))
                    Dim ProviderTypeCode As Integer = CInt(rdr("ProviderTypeCode"))
                    Dim IsMultiPermitted As Boolean = CBool(rdr("PermitMultiples"))
                    Dim Name As String = CStr(rdr("Name"))
                    ' The column holds a tick count of 100-nanosecond intervals; for example
                    ' 864000000000 ticks gives midnight UTC on 0001-01-02.
                    Dim CreationDateUTC As Date = New Date(CLng(rdr("CreationDate")), DateTimeKind.Utc)
                    Dim LastModifiedDateUTC As Date = New Date(CLng(rdr("LastModifiedDate")), DateTimeKind.Utc)
                    retProviderType = New ProviderType(OnlineServiceTypeCode, ProviderTypeCode, _
                                                       IsMultiPermitted, Name, CreationDateUTC, LastModifiedDateUTC)
                    ' The reader is closed here once the row has been used; every other path
                    ' relies on the Dispose call in Finally.
                    rdr.Close()
                End If
                ' This message is logged for any zero status, including the case where no row came
                ' back.
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "GetProviderType", _
                          "The stored procedure ProviderTypeGetByGuid executed successfully.")
            End If
        Catch expProvider As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, _
                      "GetProviderType", _
                      "The stored procedure ProviderTypeGetByGuid failed with the following exceptions...")
            ' One SqlException can carry several SqlError entries, and each one is logged with its
            ' procedure, number and message.
            For Each sqlE As SqlError In expProvider.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "GetProviderType", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                        sqlE.Procedure, _
                                        sqlE.Number, _
                                        sqlE.Message))
            Next
            ' A bare Throw rethrows the same exception with its original stack trace once Finally
            ' has run.
            Throw
        Finally
            If Not rdr Is Nothing Then rdr.Dispose()
            ' Close and Dispose run only when the connection reached the Open state.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
        Return retProviderType
    End Function

    ''' <summary>
    ''' Retrieves a Provider Type from the data store.
    ''' </summary>
    ''' <param name="OnlineServiceTypeCode">The code of the Online Service Type that owns the Provider Type.</param>
    ''' <param name="ProviderTypeCode">The code of the Provider Type to retrieve.</param>
    ''' <returns>Returns a Helm Result object.</returns>
    Friend Shared Function GetProviderType(ByVal OnlineServiceTypeCode As Integer, _
                                           ByVal ProviderTypeCode As Integer, _
                                           ByRef ProviderTypeRef As ProviderType) As Result
        ' SetResponse is called only for a zero status or a caught SqlException; for a non-zero
        ' status this Result is returned exactly as it was constructed.
        Dim retRes As New Result
        Dim conn As New SqlConnection
        Dim rdr As IDataReader = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  CLASS_NAME, _
                  "GetProviderType", _
                  "Attempting to retrieve a Provider Type from the database.")
        conn.ConnectionString = HelmData.GetInstance.GetConnStr
        Try
            conn.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, _
                      "GetProviderType", _
                      String.Format("Executing stored procedure ProviderTypeGet with parameters (@ProviderTypeCode: {0}).", _
                                    ProviderTypeCode))
            ' This procedure takes both codes, so the same Provider Type code can be looked up
            ' under different Online Service Types.
            Dim ProviderTypeGetRet As Integer = Helm4DB.ProviderTypeGet(conn, _
                                                                        OnlineServiceTypeCode, _
                                                                        ProviderTypeCode, _
                                                                        rdr)
            If ProviderTypeGetRet = 0 Then
                If rdr.Read Then
                    ' ProviderTypeRef is assigned only when a row is read; otherwise the caller's
                    ' variable keeps whatever it held before.
                    ProviderTypeRef = New ProviderType(CInt(rdr("OnlineServiceTypeCode")), _
                                                       CInt(rdr("ProviderTypeCode")), _
                                                       CBool(rdr("PermitMultiples")), _
                                                       CStr(rdr("Name")), _
                                                       New Date(CLng(rdr("CreationDate")), DateTimeKind.Utc), _
                                                       New Date(CLng(rdr("LastModifiedDate")), DateTimeKind.Utc))
                    rdr.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "GetProviderType", _
                          "The stored procedure ProviderTypeGet executed successfully.")
                ' Success is set even when no row was read, so an unchanged ProviderTypeRef is the
                ' only sign that no row was found.
                retRes.SetResponse(ResponseStatus.Success, _
                                   ResponseMessage.ProcedureSuccessful, _
                                   "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                   "Generic", _
                                   "storedprocedurename=ProviderTypeGet")
            End If
        Catch expProvider As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, _
                      "GetProviderType", _
                      "The stored procedure ProviderTypeGet failed with the following exceptions...")
            ' The failure response is set before the errors are logged; the log loop does not
            ' change it.
            retRes.SetResponse(ResponseStatus.Failure, _
                               ResponseMessage.ProcedureFailure, _
                               "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                               "Generic", _
                               "storedprocedurename=ProviderTypeGet")
            For Each sqlE As SqlError In expProvider.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "GetProviderType", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                        sqlE.Procedure, _
                                        sqlE.Number, _
                                        sqlE.Message))
            Next
            ' AdvancedErrors carries both codes and the exception's stack trace rather than its
            ' message.
            retRes.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Provider Type (OnlineServiceTypeCode: {0},ProviderTypeCode: {1}): {2}", _
                                                  OnlineServiceTypeCode, _
                                                  ProviderTypeCode, _
                                                  expProvider.StackTrace)
        Finally
            ' Runs on every path, including when the procedure call failed before assigning rdr.
            If Not rdr Is Nothing Then rdr.Dispose()
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
        Return retRes
    End Function
#End Region

End Class
