' Persists domain aliases through one shared engine object that wraps stored procedure calls made
' through Helm4DB. Each database method opens its own SqlConnection with the connection string
' from HelmData and runs one procedure. A return code of 0 becomes a success Result, and a Finally
' block closes the connection. Rows come back as DomainAlias objects whose creation and
' modification times are stored as tick counts and rebuilt as UTC dates. Create builds an unsaved
' alias and calls the alias's own Save, while Save here picks an add or an update from the
' object's IsNew and IsDirty flags.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports System.Text

''' <summary>
''' The constructor is private, so instances come only from GetInstance; the two Exists overloads
''' are Shared and need no instance.
''' </summary>
Friend NotInheritable Class DomainAliasEngine

#Region " Private Member Variable(s) "

    ''' <summary>
    ''' Holds the object handed out by GetInstance; it is Nothing until the first call.
    ''' </summary>
    Private Shared _engine As DomainAliasEngine
    ''' <summary>
    ''' Written into every log entry this class makes, alongside the assembly name and the method
    ''' name.
    ''' </summary>
    Private Const CLASS_NAME As String = "DomainAliasEngine"

#End Region

#Region " Constructor(s) "

    ''' <summary>
    ''' Private so that callers go through GetInstance; each construction is logged.
    ''' </summary>
    Private Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

    End Sub

#End Region

#Region " Public Static Method(s) "


    ''' <summary>
    ''' Creates the engine on the first call and returns that same object on every later call.
    ''' </summary>
    Friend Shared Function GetInstance() As DomainAliasEngine

        If _engine Is Nothing Then
            _engine = New DomainAliasEngine
        End If

        Return _engine

    End Function

#End Region

#Region " Friend Method(s)"

    ''' <summary>
    ''' Builds a new, unsaved alias and stores it through DomainAlias.Save, returning that call's
    ''' Result. DomainAliasRef is assigned before the save, so the caller holds the object even when
    ''' the save fails or throws.
    ''' </summary>
    Friend Function Create(ByVal DomainId As Integer, ByVal DomainAliasName As String, ByRef DomainAliasRef As DomainAlias) As Result

        Dim result As Result = Nothing
        ' Read once so that the creation and last-modified times of a new alias are identical.
        Dim creationDate As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create a Domain Alias.")

        Try

            ' -1 is passed as the identity because none exists before the add.
            DomainAliasRef = New DomainAlias(-1, DomainId, DomainAliasName, creationDate, creationDate)

            result = DomainAliasRef.Save


            ' Only the log message depends on the status; the Result from Save is returned
            ' unchanged either way.
            If result.Status = ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Domain Alias (Identity: {0}, Name: {1}).", DomainAliasRef.DomainAliasId, DomainAliasRef.Name))

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Domain Alias {0}.", DomainAliasName))

            End If

        Catch ex As Exception

            ' Any exception is caught here, not only SQL errors, and the caller gets a new failed
            ' Result with code 1 instead of the exception.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create a Domain Alias.", ex.Message))

            result = New Result

            result.SetResponse(ResponseStatus.Failed, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' Only the stack trace goes into AdvancedErrors; the exception message appears only in
            ' the log entry above.
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Domain Alias: {0}.", ex.StackTrace)

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Loads one alias by its identity. If the procedure returns 0 but no row, DomainAliasRef is
    ''' left as it was passed in and the Result still reports success, so the caller must check the
    ''' reference and not only the status.
    ''' </summary>
    Friend Function GetDomainAlias(ByVal DomainAliasId As Integer, ByRef DomainAliasRef As DomainAlias) As Result

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAlias", "Attempting to retrieve a Domain Alias from the database.")

        ' This line is outside Try, so any exception it raises reaches the caller directly instead
        ' of becoming a Result.
        conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try

            ' Because Open is inside Try, a SqlException from opening is reported as a failed
            ' Result rather than thrown.
            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAlias", String.Format("Executing stored procedure DomainAliasGet with parameters (@AliasId: {0}).", DomainAliasId))

            ' The reader comes back through the ByRef dr argument. Only return code 0 is handled;
            ' any other code leaves result as freshly created, with no response set.
            Select Case Helm4DB.DomainAliasGet(conn, DomainAliasId, dr)

                Case 0

                    If dr.Read Then

                        ' The date columns hold tick counts in 100-nanosecond units, so a stored
                        ' 10,000,000 becomes one second after DateTime's minimum, marked UTC. Only
                        ' the first row is read.
                        DomainAliasRef = New DomainAlias(CInt(dr.Item("AliasId")), CInt(dr.Item("DomainId")), CStr(dr.Item("Name")), New Date(CLng(dr.Item("CreationDate")), DateTimeKind.Utc), New Date(CLng(dr.Item("LastModifiedDate")), DateTimeKind.Utc))

                        dr.Close()

                    End If

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAlias", "The stored procedure DomainAliasGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasGet")

            End Select

        Catch ex As SqlClient.SqlException

            ' Only SqlException is caught; other exceptions go to the caller after the Finally
            ' block runs.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAlias", "The stored procedure DomainAliasGet failed with the following exceptions...")

            ' Code 3 marks a database failure and carries the same procedure-name detail as the
            ' success response.
            result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasGet")

            ' One SqlException can carry several server errors, and each is logged on its own
            ' line.
            For Each error_ As SqlClient.SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAlias", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Domain Alias: {0}", ex.StackTrace)

        Finally

            ' dr is still Nothing if the call failed before a reader was returned, hence the
            ' check.
            If Not dr Is Nothing Then

                dr.Dispose()

            End If

            ' The connection is closed and disposed only if it reached the Open state.
            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Adds every row returned for a domain to DomainAliasesRef. The collection must already exist,
    ''' since Add is called on it directly, and items already in it are kept.
    ''' </summary>
    Friend Function GetDomainAliases(ByVal DomainId As Integer, ByRef DomainAliasesRef As DomainAliasCollection) As Result

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing
        ' Reassigned for each row, so each Add receives a separate object.
        Dim domainAlias As DomainAlias = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAliases", "Attempting to retrieve Domain Aliases from the database.")

        conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
        Try

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAliases", String.Format("Executing stored procedure DomainAliasesGet with parameters (@DomainId: {0}).", DomainId))

            ' Only return code 0 reads rows. With zero rows the collection is unchanged and the
            ' Result still reports success.
            Select Case Helm4DB.DomainAliasesGet(conn, DomainId, dr)

                Case 0

                    ' Each row uses the same column mapping and tick conversion as GetDomainAlias.
                    Do While (dr.Read)

                        'CreationDate and LastModifiedDate are stored as numbers in the database.

                        domainAlias = New DomainAlias(CInt(dr.Item("AliasId")), CInt(dr.Item("DomainId")), CStr(dr.Item("Name")), New Date(CLng(dr.Item("CreationDate")), DateTimeKind.Utc), New Date(CLng(dr.Item("LastModifiedDate")), DateTimeKind.Utc))

                        DomainAliasesRef.Add(domainAlias)

                    Loop

                    dr.Close()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAliases", "The stored procedure DomainAliasesGet executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasesGet")

            End Select

        Catch ex As SqlClient.SqlException

            ' A failure partway through the loop leaves the rows added so far in the collection.
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAliases", "The stored procedure DomainAliasesGet failed with the following exceptions...")

            result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasesGet")

            For Each errorCheck As SqlClient.SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDomainAliases", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", errorCheck.Procedure, errorCheck.Number, errorCheck.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Domain Aliases: {0}", ex.StackTrace)

        Finally

            If Not dr Is Nothing Then

                dr.Dispose()

            End If

            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Only the Boolean is returned. A SqlException is logged and then passed on to the
    ''' caller.
    ''' </summary>
    Friend Shared Overloads Function Exists(ByVal OnlineServiceId As Integer, ByVal Name As String) As Boolean

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing
        ' Starts as False so the method answers False unless the call sets it.
        Dim aliasExists As Boolean = False
        Dim AliasId As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "Attempting to determine if a Domain Alias exists on the database.")

        conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            conn.Open()


            ' Looks up the name within the given online service; the overload below searches by
            ' name alone.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Executing stored procedure CheckDomainAliasExists with parameters (@OnlineServiceId: {0}, @Name: {1}).", OnlineServiceId, Name))

            ' aliasExists is filled by the call. It stays False if the call returns anything
            ' other than 0.
            Select Case Helm4DB.CheckDomainAliasExists(conn, OnlineServiceId, Name, aliasExists, AliasId)

                Case 0

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckDomainAliasExists executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckDomainAliasExists")

            End Select

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckDomainAliasExists failed with the following exceptions...")

            result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckDomainAliasExists")

            For Each error_ As SqlClient.SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to check for a Domain Alias: {0}", ex.StackTrace)
            ' Throw with no argument rethrows the same exception with its original stack trace,
            ' after the Finally block has closed the connection.
            Throw

        Finally

            If Not dr Is Nothing Then

                dr.Dispose()

            End If

            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return aliasExists

    End Function

    ''' <summary>
    ''' Follows the same steps as the overload above, but calls the Helm4DB overload that takes only
    ''' the name, so no online service narrows the search. A SqlException is logged and rethrown
    ''' here as well.
    ''' </summary>
    Friend Shared Overloads Function Exists(ByVal Name As String) As Boolean

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        Dim dr As IDataReader = Nothing
        Dim aliasExists As Boolean = False
        Dim AliasId As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "Attempting to determine if a Domain Alias exists on the database.")

        conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            conn.Open()


            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Executing stored procedure CheckDomainAliasExists2 with parameters (@Name: {0}).", Name))

            Select Case Helm4DB.CheckDomainAliasExists(conn, Name, aliasExists, AliasId)

                Case 0

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckDomainAliasExists2 executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckDomainAliasExists2")

            End Select

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", "The stored procedure CheckDomainAliasExists2 failed with the following exceptions...")

            result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=CheckDomainAliasExists2")

            For Each error_ As SqlClient.SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Exists", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to check for a Domain Alias: {0}", ex.StackTrace)
            Throw

        Finally

            If Not dr Is Nothing Then

                dr.Dispose()

            End If

            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return aliasExists

    End Function

    ''' <summary>
    ''' Uses an add when IsNew is set and an update when only IsDirty is set. When neither is set,
    ''' nothing is written and a Result with no response is returned. On success the Result's
    ''' integer holds the alias identity and both flags are cleared; on failure they stay set, so a
    ''' later Save tries again.
    ''' </summary>
    Friend Function Save(ByRef DomainAliasRef As DomainAlias) As Result

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        ' Collects the parameter values only for the log entry.
        Dim details As StringBuilder = New StringBuilder
        Dim aliasId As Integer
        Dim retVal As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save the Domain Alias data to the database.")

        If DomainAliasRef.IsNew Then

            conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

            Try

                details.AppendFormat("(@DomainId: {0}, @Name: {1}, ", DomainAliasRef.DomainId, DomainAliasRef.Name)
                ' The date is sent as Ticks to match the numeric columns that GetDomainAlias
                ' converts back.
                details.AppendFormat("@CreationDate: {0})", DomainAliasRef.CreationDateUTC.Ticks)

                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainAliasAdd with parameters {0}.", details.ToString()))

                ' Only the creation date is sent on add, and aliasId receives the new identity
                ' from the procedure.
                Select Case Helm4DB.DomainAliasAdd(conn, DomainAliasRef.DomainId, DomainAliasRef.Name, DomainAliasRef.CreationDateUTC.Ticks, aliasId, retVal)

                    Case 0

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainAliasAdd executed successfully.")

                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasAdd")
                        ' The new identity reaches the caller through the Result; DomainAliasRef
                        ' is not given it in this method.
                        result.SetInteger(aliasId)

                        DomainAliasRef.IsNew = False
                        DomainAliasRef.IsDirty = False

                End Select

            Catch ex As SqlClient.SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainAliasAdd failed with the following exceptions...")

                result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasAdd")

                For Each error_ As SqlClient.SqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Domain Alias: {0}", ex.StackTrace)

            Finally

                ' The add and update branches each close their own connection, since only one of
                ' them runs.
                If conn.State = ConnectionState.Open Then

                    conn.Close()
                    conn.Dispose()

                End If

            End Try

        Else

            If DomainAliasRef.IsDirty Then

                ' The connection string is set inside each branch, so the case with nothing to
                ' save never touches the database.
                conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

                Try

                    details.AppendFormat("(@AliasId: {0}, @DomainId: {1}, ", DomainAliasRef.DomainAliasId, DomainAliasRef.DomainId)
                    details.AppendFormat("@Name : {0}, @LastModifiedDate: {1})", DomainAliasRef.Name, DomainAliasRef.LastModifiedDateUTC.Ticks)

                    conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure DomainAliasUpdate with parameters {0}).", details.ToString()))

                    ' LastModifiedDateUTC is sent as the object holds it; this method does not
                    ' refresh it before the update.
                    Select Case Helm4DB.DomainAliasUpdate(conn, DomainAliasRef.DomainAliasId, DomainAliasRef.DomainId, DomainAliasRef.Name, DomainAliasRef.LastModifiedDateUTC.Ticks, retVal)

                        Case 0

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainAliasUpdate executed successfully.")

                            result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasUpdate")
                            ' Returning the existing identity lets callers read the id the same
                            ' way after an add or an update.
                            result.SetInteger(DomainAliasRef.DomainAliasId)

                            ' IsNew is already False on this path; setting it again gives both
                            ' branches the same end state.
                            DomainAliasRef.IsNew = False
                            DomainAliasRef.IsDirty = False

                    End Select

                Catch ex As SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure DomainAliasUpdate failed with the following exceptions...")

                    result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasUpdate")

                    For Each error_ As SqlClient.SqlError In ex.Errors

                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Domain Alias: {0}", ex.StackTrace)

                Finally

                    If conn.State = ConnectionState.Open Then

                        conn.Close()
                        conn.Dispose()

                    End If

                End Try

            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Deletes one alias by its identity. The object passed in is not changed, so its IsNew and
    ''' IsDirty flags keep their values after the delete.
    ''' </summary>
    Friend Function Delete(ByRef DomainAliasRef As DomainAlias) As Result

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        Dim retVal As Integer = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Domain Alias from the database.")

        conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure DomainAliasDelete with parameters (@AliasId: {0}).", DomainAliasRef.DomainAliasId))

            Select Case Helm4DB.DomainAliasDelete(conn, DomainAliasRef.DomainAliasId, retVal)

                Case 0

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainAliasDelete executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasDelete")
                    ' Returns the deleted identity through the Result, as Save does for the
                    ' identity it writes.
                    result.SetInteger(DomainAliasRef.DomainAliasId)

            End Select

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainAliasDelete failed with the following exceptions...")

            result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasDelete")

            For Each error_ As SqlClient.SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Domain Alias: {0}", ex.StackTrace)

        Finally

            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Deletes every alias of one domain in a single procedure call, without loading or touching
    ''' any DomainAlias objects. This Result carries no integer.
    ''' </summary>
    Friend Function Delete(ByVal DomainId As Integer) As Result

        Dim result As Result = New Result
        Dim conn As New SqlClient.SqlConnection
        Dim retVal As Integer = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Domain's Aliases.")

        conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure DomainAliasDeleteAll with parameters (@DomainId: {0}).", DomainId))

            ' Only return code 0 gives success; any other code leaves result with no response set.
            Select Case Helm4DB.DomainAliasDeleteAll(conn, DomainId, retVal)

                Case 0

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainAliasDeleteAll executed successfully.")

                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasDeleteAll")

            End Select

        Catch ex As SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure DomainAliasDeleteAll failed with the following exceptions...")

            result.SetResponse(ResponseStatus.Failed, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=DomainAliasDeleteAll")

            For Each error_ As SqlClient.SqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", error_.Procedure, error_.Number, error_.Message))

            Next

            ' This message also includes the domain identity, so the affected domain can be read
            ' from the Result alone.
            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete Domain Aliases for Domain Id {0}: {1}", DomainId, ex.StackTrace)

        Finally

            If conn.State = ConnectionState.Open Then

                conn.Close()
                conn.Dispose()

            End If

        End Try

        Return result

    End Function

#End Region

End Class
