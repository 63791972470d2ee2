' Maps County records between the database and County objects through Helm4DB stored-procedure
' calls. Create builds a County stamped with the current UTC time, flags it as new and calls the
' County's own Save. This class's Save picks CountyAdd or CountyUpdate from the IsNew and IsDirty
' flags. GetCounty and GetCounties turn rows into County objects, rebuilding UTC DateTime values
' from stored Long tick counts. Each database method opens its own connection from HelmData's
' connection string and closes it in a Finally block, so no connection is shared between calls or
' between methods.
Imports SOLTAVIK.Helm.Response
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Holds only Shared members. NotInheritable blocks subclassing, and the private constructor keeps
''' callers from creating instances.
''' </summary>
Friend NotInheritable Class CountyEngine

#Region "Declarations"

    ''' <summary>
    ''' Passed as the class argument to every Log call in this class, so the log lines can be traced
    ''' back here.
    ''' </summary>
    Private Const CLASS_NAME As String = "CountyEngine"

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Private so the class is reached only through its Shared methods; this debug line runs only
    ''' if code inside the class builds an instance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region "CRUD Methods"

#Region "Create County"

    ''' <summary>
    ''' Creates a County from the given codes and name and persists it. CountyRef is assigned before
    ''' saving, so on a failed save the caller still gets the unsaved object back. If the County
    ''' constructor throws, CountyRef keeps whatever value the caller passed in.
    ''' </summary>
    Friend Shared Function Create(ByVal CountyCode As String, ByVal CountryCode As String, ByVal Name As String, ByRef CountyRef As County) As Helm.Response.Result

        Dim oResult As Result = Nothing

        ' Read once so CreationDate and LastModifiedDate start identical; two separate UtcNow
        ' reads could differ by a few ticks.
        Dim currentDateTimeUTC As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a County.")

        Try

            CountyRef = New County(CountyCode, CountryCode, Name, currentDateTimeUTC, currentDateTimeUTC)
            ' Marks the object as unsaved so a save takes the insert path, since CountyEngine.Save
            ' branches on this flag before it looks at IsDirty.
            CountyRef.IsNew = True

            oResult = CountyRef.Save()

            If oResult.Status = Helm.Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created County (County Code {0}, Country Code {1}).", CountyRef.CountyCode, CountyRef.CountryCode))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create County (County Code {0}, Country Code {1}).", CountyCode, CountryCode))
            End If

        Catch ex As Exception
            ' Catches every exception type, including ones thrown by the County constructor or by
            ' Save, and turns each into a Failure Result with the General error code. The message
            ' goes to the log and the stack trace into AdvancedErrors.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a County.", ex.Message))
            oResult = New Result
            oResult.SetResponse(Helm.Response.ResponseStatus.Failure, ResponseErrorCode.General, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70")
            oResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a County: {0}.", ex.StackTrace)
        End Try

        Return oResult

    End Function

#End Region

#Region "Get County"

    ''' <summary>
    ''' Looks up one County by county and country code. When a row is found, CountyRef is replaced
    ''' with a new object. When no row matches, CountyRef is left as passed and the Result still
    ''' reports Success, so a missing county shows only in CountyRef, not in the status.
    ''' </summary>
    Friend Shared Function GetCounty(ByVal CountyCode As String, ByVal CountryCode As String, ByRef CountyRef As County) As Helm.Response.Result

        Dim oResult As New Helm.Response.Result
        Dim oSqlConnection As New SqlConnection
        Dim oDataReader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounty", "Attempting to retrieve a County from the database.")

        ' Runs before the Try, so an exception from GetConnStr reaches the caller instead of
        ' becoming a Failure Result.
        oSqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            oSqlConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounty", String.Format("Executing stored procedure CountyGet with parameters (@CountyCode: {0}, @CountryCode: {1}).", CountyCode, CountryCode))

            ' Only return code 0 is handled. Any other code reads no County and leaves oResult as
            ' a freshly constructed Result on which no response has been set.
            Select Case Helm4DB.CountyGet(oSqlConnection, CountyCode, CountryCode, oDataReader)

                Case 0 ' Success

                    ' Reads at most the first row; any further rows the procedure returns are
                    ' skipped.
                    If oDataReader.Read Then
                        ' The date columns hold Long tick counts (100-nanosecond units) and are
                        ' rebuilt with DateTimeKind.Utc, so a value saved from
                        ' CreationDateUTC.Ticks comes back as the exact same UTC instant. A DBNull
                        ' in any of these columns makes its CType throw InvalidCastException,
                        ' which the SqlException handler below does not catch.
                        CountyRef = New County(CType(oDataReader("CountyCode"), String), _
                                               CType(oDataReader("CountryCode"), String), _
                                               CType(oDataReader("Name"), String), _
                                               New DateTime(CType(oDataReader("CreationDate"), Long), DateTimeKind.Utc), _
                                               New DateTime(CType(oDataReader("LastModifiedDate"), Long), DateTimeKind.Utc) _
                                            )
                    End If

                    ' Closed here on the success path; the Finally block still disposes the reader
                    ' on every path where it was assigned.
                    oDataReader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounty", "The stored procedure CountyGet executed successfully.")
                    oResult.SetResponse(Response.ResponseStatus.Success, ResponseErrorCode.None, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyGet")

            End Select

        Catch ex As SqlException

            ' Only SqlException is caught here. Each entry in ex.Errors is logged on its own line
            ' because one exception can carry several server errors.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounty", "The stored procedure CountyGet failed with the following exceptions...")
            oResult.SetResponse(Response.ResponseStatus.Failure, ResponseErrorCode.ProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyGet")

            Dim oSqlError As SqlError
            For Each oSqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounty", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oSqlError.Procedure, oSqlError.Number, oSqlError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve County (County Code {0}, Country Code: {1}): {2}", CountyCode, CountryCode, ex.StackTrace)

        Finally

            ' oDataReader stays Nothing if CountyGet throws before assigning it, hence the check
            ' before Dispose.
            If Not (oDataReader Is Nothing) Then
                oDataReader.Dispose()
            End If

            ' Close and Dispose run only when the connection is Open; if Open itself failed, the
            ' state is Closed and neither is called.
            If oSqlConnection.State = ConnectionState.Open Then
                oSqlConnection.Close()
                oSqlConnection.Dispose()
            End If

        End Try

        Return oResult

    End Function

#End Region

#Region "Get Counties"

    ''' <summary>
    ''' Adds every County row for the given country to CountiesRef. The collection must already
    ''' exist, since Add is called on it. It is not cleared first, so calling twice with the same
    ''' collection adds each county twice. Zero rows still give Success with the collection
    ''' unchanged.
    ''' </summary>
    Friend Shared Function GetCounties(ByVal CountryCode As String, ByRef CountiesRef As CountyCollection) As Helm.Response.Result

        Dim oResult As New Helm.Response.Result
        Dim oSqlConnection As New SqlConnection
        Dim oDataReader As IDataReader = Nothing
        Dim oCounty As County = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounties", "Attempting to retrieve Counties from the database.")

        oSqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            oSqlConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounties", String.Format("Executing stored procedure CountiesGet with parameters (@CountryCode: {0}).", CountryCode))

            ' Same handling as GetCounty: only return code 0 reads rows, and any other code leaves
            ' the Result without a response.
            Select Case Helm4DB.CountiesGet(oSqlConnection, CountryCode, oDataReader)

                Case 0 ' Success

                    While oDataReader.Read

                        ' A new County is built on each pass, so every entry added to the
                        ' collection is a separate object.
                        oCounty = New County(CType(oDataReader("CountyCode"), String), _
                                              CType(oDataReader("CountryCode"), String), _
                                              CType(oDataReader("Name"), String), _
                                              New DateTime(CType(oDataReader("CreationDate"), Long), DateTimeKind.Utc), _
                                              New DateTime(CType(oDataReader("LastModifiedDate"), Long), DateTimeKind.Utc) _
                                          )

                        CountiesRef.Add(oCounty)

                    End While

                    oDataReader.Close()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounties", "The stored procedure CountiesGet executed successfully.")
                    oResult.SetResponse(Response.ResponseStatus.Success, ResponseErrorCode.None, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountiesGet")

            End Select

        Catch ex As SqlException

            ' Rows added before a SqlException stay in CountiesRef even though the Result reports
            ' Failure.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounties", "The stored procedure CountiesGet failed with the following exceptions...")
            oResult.SetResponse(Response.ResponseStatus.Failure, ResponseErrorCode.ProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountiesGet")

            Dim oSqlError As SqlError
            For Each oSqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetCounties", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oSqlError.Procedure, oSqlError.Number, oSqlError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Counties for Country Code {0}): {1}", CountryCode, ex.StackTrace)

        Finally

            ' Disposes the reader even when the loop stopped early because of an exception.
            If Not (oDataReader Is Nothing) Then
                oDataReader.Dispose()
            End If

            If oSqlConnection.State = ConnectionState.Open Then
                oSqlConnection.Close()
                oSqlConnection.Dispose()
            End If

        End Try

        Return oResult

    End Function

#End Region

#Region "Check if County is Assigned to an Account"

    ''' <summary>
    ''' Returns True only when CheckCountyIsAssigned returns 0 and sets bIsAssigned. A
    ''' SqlException is logged and rethrown, so a failed check never reads as an unassigned
    ''' county.
    ''' </summary>
    Friend Shared Function IsAssigned(ByRef CountyRef As County) As Boolean

        Dim oSqlConnection As New SqlConnection
        Dim oDataReader As IDataReader = Nothing
        Dim bIsAssigned As Boolean = False
        Dim iAccountCount As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsAssigned", "Attempting to determine if a County is assigned to any Accounts on the database.")

        oSqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            oSqlConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsAssigned", String.Format("Executing stored procedure CheckCountyIsAssigned with parameters (@CountyCode: {0}, @CountryCode: {1}).", CountyRef.CountyCode, CountyRef.CountryCode))

            ' Uses only the two codes from CountyRef and never modifies the object, despite the
            ' ByRef parameter. Helm4DB fills bIsAssigned through its argument list.
            Select Case Helm4DB.CheckCountyIsAssigned(oSqlConnection, CountyRef.CountyCode, CountyRef.CountryCode, bIsAssigned, iAccountCount)

                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsAssigned", "The stored procedure CheckCountyIsAssigned executed successfully.")

            End Select

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsAssigned", "The stored procedure CheckCountyIsAssigned failed with the following exceptions...")

            Dim oSqlError As SqlError
            For Each oSqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "IsAssigned", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oSqlError.Procedure, oSqlError.Number, oSqlError.Message))
            Next
            ' A bare Throw keeps the original stack trace. The Finally block still closes the
            ' connection before the exception leaves the method.
            Throw

        Finally

            If Not (oDataReader Is Nothing) Then
                oDataReader.Dispose()
            End If

            If oSqlConnection.State = ConnectionState.Open Then
                oSqlConnection.Close()
                oSqlConnection.Dispose()
            End If

        End Try

        ' Reached only when no SqlException occurred, so False here means the procedure ran and
        ' did not report the county as assigned.
        Return bIsAssigned

    End Function

#End Region

#Region "Save County"

    ''' <summary>
    ''' Chooses the database action from the flags: IsNew calls CountyAdd, otherwise IsDirty calls
    ''' CountyUpdate. A County that is neither is not sent to the database and gets back a Result
    ''' with no response set. On return code 0 both flags are cleared, so an immediate second call
    ''' does nothing; on failure they stay as they were, so a retry repeats the same action.
    ''' </summary>
    Friend Shared Function Save(ByRef CountyRef As County) As Helm.Response.Result

        Dim oResult As New Helm.Response.Result
        Dim oSqlConnection As New SqlConnection
        ' Builds only the parameter text for the debug log; the procedure receives the values as
        ' separate arguments.
        Dim oStringBuilder As New Text.StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save County data to the database.")

        If CountyRef.IsNew Then

            oSqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try

                oStringBuilder.AppendFormat("(@CountyCode: {0}, @CountryCode: {1}, ", _
                                            CountyRef.CountyCode, _
                                            CountyRef.CountryCode)

                ' The creation time is sent as its tick count, the same Long that GetCounty and
                ' GetCounties turn back into a UTC DateTime.
                oStringBuilder.AppendFormat("@Name: {0}, @CreationDate: {1})", _
                                            CountyRef.Name, _
                                            CountyRef.CreationDateUTC.Ticks)

                oSqlConnection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure CountyAdd with parameters {0}.", oStringBuilder.ToString))

                Dim iReturnCode As Integer

                Select Case Helm4DB.CountyAdd(oSqlConnection, _
                                                CountyRef.CountyCode, _
                                                CountyRef.CountryCode, _
                                                CountyRef.Name, _
                                                CountyRef.CreationDateUTC.Ticks, _
                                                iReturnCode)

                    Case 0 ' Success
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure CountyAdd executed successfully.")
                        oResult.SetResponse(Response.ResponseStatus.Success, ResponseErrorCode.None, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyAdd")
                        ' On success the Result carries the County's Key as its string value, so
                        ' the caller can identify the stored record.
                        oResult.SetString(CountyRef.Key)
                        ' Clearing IsNew sends the next save of this object down the update path
                        ' instead of inserting it again.
                        CountyRef.IsNew = False
                        CountyRef.IsDirty = False

                End Select

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure CountyAdd failed with the following exceptions...")
                oResult.SetResponse(Response.ResponseStatus.Failure, ResponseErrorCode.ProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyAdd")

                Dim oSqlError As SqlError
                For Each oSqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oSqlError.Procedure, oSqlError.Number, oSqlError.Message))
                Next
                oResult.AdvancedErrors = String.Format("An exception occurred while attempting to add a County: {0}", ex.StackTrace)

            Finally

                ' Cleans up whenever the state is anything other than Closed, a broader test than
                ' the Open-only check in the read methods.
                If Not (oSqlConnection.State = ConnectionState.Closed) Then
                    oSqlConnection.Close()
                    oSqlConnection.Dispose()
                End If

            End Try

        Else

            If CountyRef.IsDirty Then

                oSqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

                Try

                    oStringBuilder.AppendFormat("(@CountyCode: {0}, @CountryCode: {1}, ", _
                                                CountyRef.CountyCode, _
                                                CountyRef.CountryCode)

                    ' Sends whatever LastModifiedDateUTC the object holds; Save does not stamp a
                    ' new time itself, so the new value has to be set before calling for the
                    ' update to record it.
                    oStringBuilder.AppendFormat("@Name: {0}, @LastModifiedDate: {1})", _
                                                CountyRef.Name, _
                                                CountyRef.LastModifiedDateUTC.Ticks)

                    oSqlConnection.Open()
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure CountyUpdate with parameters {0}.", oStringBuilder.ToString))

                    Dim iReturnCode As Integer

                    Select Case Helm4DB.CountyUpdate(oSqlConnection, _
                                                    CountyRef.CountyCode, _
                                                    CountyRef.CountryCode, _
                                                    CountyRef.Name, _
                                                    CountyRef.LastModifiedDateUTC.Ticks, _
                                                    iReturnCode)

                        Case 0 ' Success
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure CountyUpdate executed successfully.")
                            oResult.SetResponse(Response.ResponseStatus.Success, ResponseErrorCode.None, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyUpdate")
                            oResult.SetString(CountyRef.Key)
                            ' IsNew is already False on this path; clearing IsDirty is what stops
                            ' a repeat update until the object changes again.
                            CountyRef.IsNew = False
                            CountyRef.IsDirty = False

                    End Select

                Catch ex As SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure CountyUpdate failed with the following exceptions...")
                    oResult.SetResponse(Response.ResponseStatus.Failure, ResponseErrorCode.ProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyUpdate")

                    Dim oSqlError As SqlError
                    For Each oSqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oSqlError.Procedure, oSqlError.Number, oSqlError.Message))
                    Next
                    ' After a failed update IsDirty remains True, so the next Save tries
                    ' CountyUpdate again with the same values.
                    oResult.AdvancedErrors = String.Format("An exception occurred while attempting to update a County: {0}", ex.StackTrace)

                Finally

                    If Not (oSqlConnection.State = ConnectionState.Closed) Then
                        oSqlConnection.Close()
                        oSqlConnection.Dispose()
                    End If

                End Try

            End If

        End If

        Return oResult

    End Function

#End Region

#Region "Delete County"

    ''' <summary>
    ''' Deletes by county and country code alone and does not call IsAssigned first. On success it
    ''' returns the Key but leaves the County's IsNew and IsDirty flags as they were, so the
    ''' in-memory object still looks like a saved record.
    ''' </summary>
    Friend Shared Function Delete(ByRef CountyRef As County) As Helm.Response.Result

        Dim oResult As New Helm.Response.Result
        Dim oSqlConnection As New SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a County from the database.")
        oSqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            oSqlConnection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure CountyDelete with parameters (@CountyCode: {0}, @CountryCode: {1}).", CountyRef.CountyCode, CountyRef.CountryCode))

            Dim iReturnCode As Integer

            ' As in the other methods, only return code 0 sets a response; iReturnCode is filled
            ' through the argument list but not examined here.
            Select Case Helm4DB.CountyDelete(oSqlConnection, CountyRef.CountyCode, CountyRef.CountryCode, iReturnCode)

                Case 0
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure CountyDelete executed successfully.")
                    oResult.SetResponse(Response.ResponseStatus.Success, ResponseErrorCode.None, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyDelete")
                    oResult.SetString(CountyRef.Key)

            End Select

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure CountyDelete failed with the following exceptions...")
            oResult.SetResponse(Response.ResponseStatus.Failure, ResponseErrorCode.ProcedureFailure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", , "storedprocedurename=CountyDelete")

            Dim oSqlError As SqlError
            For Each oSqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", oSqlError.Procedure, oSqlError.Number, oSqlError.Message))
            Next
            oResult.AdvancedErrors = String.Format("An exception occurred while attempting to delete a County: {0}", ex.StackTrace)

        Finally

            ' The same state test as Save, so a connection left in any non-Closed state is closed
            ' and disposed.
            If Not (oSqlConnection.State = ConnectionState.Closed) Then
                oSqlConnection.Close()
                oSqlConnection.Dispose()
            End If

        End Try

        Return oResult

    End Function

#End Region

#End Region

End Class
