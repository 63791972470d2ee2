' Reads, adds, updates and deletes account profile items through the Helm4DB stored procedure
' wrappers, and reports each outcome as a Result. GetInstance hands out one shared engine that is
' created on first use. Each database method opens its own SqlConnection from the string HelmData
' supplies. A zero return code becomes a Success response, a SqlException becomes GenericFailure
' with one log line per SqlError, and the connection is closed in Finally. Dates are stored as
' tick counts and rebuilt as UTC DateTime values. Create builds a new Profile, stamps it with the
' current UTC time and hands it to the profile's own Save.
#Region " Namespaces "

Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

#End Region

Friend NotInheritable Class ProfileEngine

#Region " Private "

#Region " Member Variables "

    ''' <summary>
    ''' Cached engine, filled on the first GetInstance call and returned by every later call.
    ''' </summary>
    Private Shared _engine As ProfileEngine

    ''' <summary>
    ''' Passed as the class argument of every log call in this class so entries can be traced back
    ''' here.
    ''' </summary>
    Private Const ClassName As String = "ProfileEngine"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private so that outside code can reach the engine only through GetInstance.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#End Region

#Region " Friend "

#Region " Shared Methods "

    ''' <summary>
    ''' Lazily creates the shared engine; callers hold no state of their own, so one instance serves
    ''' all of them.
    ''' </summary>
    Friend Shared Function GetInstance() As ProfileEngine

        If _engine Is Nothing Then
            _engine = New ProfileEngine
        End If

        Return _engine

    End Function

#End Region

#Region " Instance Methods "

    ''' <summary>
    ''' Builds and persists a new profile item. ProfileRef is assigned before saving, so the caller
    ''' gets the object back even when the save fails.
    ''' </summary>
    Friend Function Create(ByVal AccountProfileItemId As Integer, ByVal AccountId As Integer, ByVal ProfileItemValue As String, ByRef ProfileRef As Profile) As Result

        Dim result As Result = Nothing
        ' One timestamp is used for both creation and last-modified, so a freshly created item
        ' reports identical values for the two.
        Dim creationDateUtc As DateTime = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Profile.")

        Try

            ProfileRef = New Profile(AccountProfileItemId, AccountId, ProfileItemValue, creationDateUtc, creationDateUtc)
            ' IsNew is set before saving. In this engine's Save, that flag is what selects the
            ' AccountProfileAdd procedure instead of the update path.
            ProfileRef.IsNew = True

            result = ProfileRef.Save()

            If result.Status = ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                  String.Format("Successfully created Profile Item Id {0}.", _
                  ProfileRef.ProfileItemId))

            Else

                ' On failure the id passed in is logged, not a value read back from the profile.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Profile Item Id {0}.", AccountProfileItemId))

            End If

        Catch ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
              String.Format("The exception {0} occurred while attempting to create a Profile.", _
              ex.Message))

            ' Any exception replaces whatever Save returned with a fresh GenericFailure result
            ' (code 1), carrying the stack trace in AdvancedErrors.
            result = New Result
            result.SetResponse(ResponseStatus.GenericFailure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Profile: {0}.", ex.StackTrace)

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Loads a single profile item for the given account. ProfileRef is assigned only when a row
    ''' comes back; otherwise it keeps whatever the caller passed in, and the result is still
    ''' Success. Only SqlException is caught, so other errors, such as a failed cast on a column,
    ''' reach the caller after the Finally cleanup runs.
    ''' </summary>
    Friend Function GetAccountProfileEntry(ByVal ProfileItemId As Integer, ByVal AccountId As Integer, ByRef ProfileRef As Profile) As Result

        Dim result As New Result()
        Dim conn As New SqlConnection()
        Dim reader As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileEntry", "Attempting to retrieve an Account Profile entry from the database.")

        ' The connection string is fetched outside the Try, so a failure here is not turned into a
        ' Result.
        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileEntry", String.Format("Executing stored procedure AccountProfileItemGet with parameters (@ProfileItemId: {0}, @AccountId: {1}).", ProfileItemId, AccountId))

            Dim sqlResult As Integer = Helm4DB.AccountProfileItemGet(conn, ProfileItemId, AccountId, reader)

            ' A nonzero return code leaves the Result exactly as it was constructed, with no
            ' response set.
            If sqlResult = 0 Then

                ' Only the first row is read; any further rows returned by the procedure are
                ' ignored.
                Dim found As Boolean = reader.Read()
                If found Then

                    Dim itemId As Integer = CInt(reader.Item("ProfileItemId"))
                    Dim itemAccountId As Integer = CInt(reader.Item("AccountId"))
                    Dim itemValue As String = CStr(reader.Item("ItemValue"))
                    ' Dates are stored as Int64 tick counts and rebuilt with UTC kind. For
                    ' example, a stored value of 864000000000 becomes one day after
                    ' DateTime.MinValue.
                    Dim creationDate As New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc)
                    Dim lastModifiedDate As New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    ProfileRef = New Profile(itemId, itemAccountId, itemValue, creationDate, lastModifiedDate)
                    reader.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileEntry", "The stored procedure AccountProfileItemGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileItemGet")

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileEntry", "The stored procedure AccountProfileItemGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.GenericFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileItemGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileEntry", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account Profile Entry : {0}", ex.StackTrace)

        Finally

            ' The reader is disposed here whether or not a row was found; on the not-found path
            ' Close was never called.
            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            ' The connection is closed and disposed only if it actually reached the Open state.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Appends every profile item of an account to the collection the caller supplies. The
    ''' collection must already exist because Add is called on it, and it is not cleared first. An
    ''' account with no rows still yields Success with nothing added.
    ''' </summary>
    Friend Function GetAccountProfile(ByVal AccountId As Integer, ByRef ProfileRef As ProfileCollection) As Result

        Dim result As New Result()
        Dim conn As New SqlConnection()
        Dim reader As IDataReader = Nothing
        Dim profile As Profile = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfile", "Attempting to retrieve an Account Profile from the database.")

        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfile", String.Format("Executing stored procedure AccountProfileGet with parameters (@AccountId: {0}).", AccountId))

            Dim sqlResult As Integer = Helm4DB.AccountProfileGet(conn, AccountId, reader)

            If sqlResult = 0 Then

                ' Each row becomes its own Profile, using the same column mapping and tick-based
                ' UTC dates as GetAccountProfileEntry.
                Do While reader.Read()

                    Dim itemId As Integer = CInt(reader.Item("ProfileItemId"))
                    Dim itemAccountId As Integer = CInt(reader.Item("AccountId"))
                    Dim itemValue As String = CStr(reader.Item("ItemValue"))
                    Dim creationDate As New DateTime(CLng(reader.Item("CreationDate")), DateTimeKind.Utc)
                    Dim lastModifiedDate As New DateTime(CLng(reader.Item("LastModifiedDate")), DateTimeKind.Utc)

                    profile = New Profile(itemId, itemAccountId, itemValue, creationDate, lastModifiedDate)
                    ProfileRef.Add(profile)

                Loop

                ' The reader is closed only after the loop has drained every row; the Finally
                ' block disposes it on every path.
                reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfile", "The stored procedure AccountProfileGet executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileGet")

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfile", "The stored procedure AccountProfileGet failed with the following exceptions...")
            result.SetResponse(ResponseStatus.GenericFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileGet")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfile", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Account Profile (Account Id: {0}): {1}", AccountId, ex.StackTrace)

        Finally

            If Not reader Is Nothing Then
                reader.Dispose()
            End If

            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Chooses the operation from the profile's flags: IsNew leads to AccountProfileAdd, and
    ''' otherwise IsDirty leads to AccountProfileUpdate. When neither flag is set, no database call
    ''' is made and the Result is returned as constructed.
    ''' </summary>
    Friend Function Save(ByRef ProfileRef As Profile) As Result

        Dim result As New Result()
        Dim conn As New SqlConnection()
        Dim params As New StringBuilder
        Dim sqlResult As Integer
        Dim accountProfileItemId As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Account Profile data to the database.")

        If ProfileRef.IsNew Then

            conn.ConnectionString = HelmData.GetInstance.GetConnStr()

            Try

                ' The params text is used only for the debug log; the procedure receives the
                ' values directly.
                params.AppendFormat("(@ProfileItemId: {0}, @AccountId: {1}, ", ProfileRef.ProfileItemId, ProfileRef.AccountId)
                params.AppendFormat("@ItemValue: {0}, @CreationDate: {1})", ProfileRef.Value, ProfileRef.CreationDateUTC.Ticks)

                conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure AccountProfileAdd with parameters {0}.", params.ToString()))

                ' The add passes the creation date as ticks. The engine does not set any date
                ' itself; the values come from the Profile.
                sqlResult = Helm4DB.AccountProfileAdd(conn, ProfileRef.ProfileItemId, ProfileRef.AccountId, ProfileRef.Value, ProfileRef.CreationDateUTC.Ticks, accountProfileItemId)

                If sqlResult = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountProfileAdd executed successfully.")
                    result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileAdd")

                    ' The result carries the profile's own ProfileItemId as its integer value.
                    result.SetInteger(ProfileRef.ProfileItemId)
                    ' Flags are cleared only on a zero return code. A failed or exceptional save
                    ' leaves IsNew set, so a later Save takes the add path again.
                    ProfileRef.IsNew = False
                    ProfileRef.IsDirty = False

                End If

            Catch ex As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountProfileAdd failed with the following exceptions...")
                result.SetResponse(ResponseStatus.GenericFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileAdd")

                For Each err As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                Next

                result.AdvancedErrors = String.Format("An exception occurred while attempting to add an Account Profile: {0}", ex.StackTrace)

            Finally

                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    conn.Dispose()
                End If

            End Try

        Else

            ' An existing profile is written only when it has been changed; a clean profile causes
            ' no database call.
            If ProfileRef.IsDirty Then

                conn.ConnectionString = HelmData.GetInstance.GetConnStr()

                Try

                    params.AppendFormat("(@ProfileItemId: {0}, @AccountId: {1}, ", ProfileRef.ProfileItemId, ProfileRef.AccountId)
                    ' The update sends LastModifiedDateUTC as the caller set it. This method does
                    ' not refresh that timestamp before writing.
                    params.AppendFormat("@ItemValue: {0}, @LastModifiedDate: {1})", ProfileRef.Value, ProfileRef.LastModifiedDateUTC.Ticks)

                    conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure AccountProfileUpdate with parameters {0}.", params.ToString()))

                    ' This call has the same arguments as the add, except that the last-modified
                    ' ticks replace the creation ticks.
                    sqlResult = Helm4DB.AccountProfileUpdate(conn, ProfileRef.ProfileItemId, ProfileRef.AccountId, ProfileRef.Value, ProfileRef.LastModifiedDateUTC.Ticks, accountProfileItemId)

                    If sqlResult = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountProfileUpdate executed successfully.")
                        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileUpdate")

                        result.SetInteger(ProfileRef.ProfileItemId)
                        ' IsNew is already False on this path. Both flags are reset together so a
                        ' successful save always leaves the profile clean.
                        ProfileRef.IsNew = False
                        ProfileRef.IsDirty = False

                    End If

                Catch ex As SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure AccountProfileUpdate failed with the following exceptions...")
                    result.SetResponse(ResponseStatus.GenericFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileUpdate")

                    For Each err As SqlError In ex.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
                    Next

                    result.AdvancedErrors = String.Format("An exception occurred while attempting to update an Account Profile: {0}", ex.StackTrace)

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
    ''' Removes one profile item, identified by its ProfileItemId and AccountId. The Profile object
    ''' itself is left unchanged, including its IsNew and IsDirty flags.
    ''' </summary>
    Friend Function Delete(ByRef ProfileRef As Profile) As Result

        Dim result As New Result()
        Dim conn As New SqlConnection()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete an Account Profile from the database.")

        conn.ConnectionString = HelmData.GetInstance.GetConnStr()

        Try

            conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure AccountProfileDelete with parameters (@ProfileItemId: {0}, @AccountId: {1}).", ProfileRef.ProfileItemId, ProfileRef.AccountId))

            ' The fourth argument is passed as a literal 0.
            Dim sqlResult As Integer = Helm4DB.AccountProfileDelete(conn, ProfileRef.ProfileItemId, ProfileRef.AccountId, 0)

            If sqlResult = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountProfileDelete executed successfully.")
                result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileDelete")
                ' On success the result carries the profile's Key as a string, which the caller
                ' can use to identify the removed item.
                result.SetString(ProfileRef.Key)

            End If

        Catch ex As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure AccountProfileDelete failed with the following exceptions...")
            result.SetResponse(ResponseStatus.GenericFailure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=AccountProfileDelete")

            For Each err As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", err.Procedure, err.Number, err.Message))
            Next

            result.AdvancedErrors = String.Format("An exception occurred while attempting to delete an Account Profile: {0}", ex.StackTrace)

        Finally

            ' As elsewhere, cleanup happens only when the connection reached the Open state.
            If conn.State = ConnectionState.Open Then
                conn.Close()
                conn.Dispose()
            End If

        End Try

        Return result

    End Function

#End Region

#End Region

End Class
