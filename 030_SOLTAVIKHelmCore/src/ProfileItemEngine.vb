' Loads, creates, updates and deletes profile items through the Helm4DB stored-procedure wrappers,
' using one shared engine instance. Each database method opens its own SqlConnection from
' HelmData's connection string and closes it in a Finally block. Outcomes are reported through a
' Result rather than thrown: Success with code 2 when the wrapper returns 0, and Failure with code
' 3 when a SqlException is caught. Create builds an unsaved ProfileItem and calls its Save. Dates
' are written as DateTime.Ticks and read back into DateTime values with DateTimeKind.Utc, so both
' directions must stay in tick form.
Imports System.Data
Imports System.Data.SqlClient
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Sealed, with a private constructor, so callers obtain the engine only through GetInstance.
''' </summary>
Friend NotInheritable Class ProfileItemEngine

    ''' <summary>
    ''' Created lazily by the first GetInstance call and returned on every later call.
    ''' </summary>
    Private Shared _engine As ProfileItemEngine

    Private Const ClassName As String = "ProfileItemEngine"

    Private Sub New()

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

    End Sub

    Friend Shared Function GetInstance() As ProfileItemEngine

        ' The first call constructs the engine, and later calls reuse the stored instance.
        If (_engine Is Nothing) Then _engine = New ProfileItemEngine

        Return _engine

    End Function

    ''' <summary>
    ''' ProfileItemRef is assigned before Save runs, so the caller receives the new object even when
    ''' saving fails. Any exception, not only SqlException, is turned into a Failure Result with
    ''' code 1.
    ''' </summary>
    Friend Function Create(ByVal ProfileItemName As String, ByVal ProfileItemDescription As String, ByVal ProfileDataType As Base.Enumerators.DataTypeEnum, ByVal IsOptional As Boolean, ByVal AccountId As Integer, ByVal SortOrder As Integer, ByVal Category As String, ByRef ProfileItemRef As ProfileItem) As Result

        Dim Result As Result = Nothing
        ' One captured instant is used for both the creation date and the last-modified date, so a
        ' fresh item starts with equal timestamps.
        Dim CurrentDateTime As DateTime = DateTime.UtcNow

        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Profile Item.")

        Try

            ' The identity -1 marks an item that has no database row yet.
            ProfileItemRef = New ProfileItem(-1, ProfileItemName, ProfileItemDescription, ProfileDataType, IsOptional, AccountId, SortOrder, Category, CurrentDateTime, CurrentDateTime)

            ' The Result of the object's own Save becomes this method's Result, unless an
            ' exception replaces it.
            Result = ProfileItemRef.Save

            If (Result.Status = ResponseStatus.Success) Then

                Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Profile Item (Identity: {0}, Name: {1}).", ProfileItemRef.ProfileItemId, ProfileItemRef.Name))

            Else

                Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Profile Item {0}.", ProfileItemName))

            End If

        Catch Ex As Exception

            Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Profile Item.", Ex.Message))

            ' A new Result is built here because the exception may be raised before Save returned
            ' a value.
            Result = New Result

            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            ' AdvancedErrors holds the stack trace, while the exception message goes only to the
            ' log.
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Profile Item: {0}.", Ex.StackTrace)

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Appends to a collection the caller supplies and never clears it, so items already present
    ''' stay in it. Only SqlException is caught, so any other exception, such as a failed column
    ''' conversion, propagates after the Finally cleanup.
    ''' </summary>
    Friend Function GetAccountProfileItems(ByVal AccountId As Integer, ByRef ProfileItemsRef As ProfileItemCollection) As Result

        Dim Result As New Result
        Dim Connection As New SqlConnection
        Dim DataReader As IDataReader = Nothing
        Dim ProfileItem As ProfileItem = Nothing

        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItems", "Attempting to retrieve Profile Items from the database.")

        Connection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            Connection.Open()

            Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItems", String.Format("Executing stored procedure ProfileItemsGet with parameters (@AccountId: {0}).", AccountId))

            ' The wrapper fills DataReader through its ByRef argument, and a return value of 0
            ' means the procedure succeeded.
            Dim Ret = Helm4DB.ProfileItemsGet(Connection, AccountId, DataReader)

            If (Ret = 0) Then

                While (DataReader.Read)

                    ' Each column arrives as Object and is converted implicitly to the declared
                    ' type; a DBNull value in any of these columns would raise an
                    ' InvalidCastException, which this method does not catch.
                    Dim ProfileItemId As Integer = DataReader("ProfileItemId")
                    Dim ProfileItemName As String = DataReader("ProfileItemName")
                    Dim ProfileItemDescription As String = DataReader("ProfileItemDescription")
                    ' DataType is read as a Byte and passed where Create supplies a DataTypeEnum,
                    ' so the column must hold the enum's numeric value.
                    Dim ProfileDataType As Byte = DataReader("DataType")
                    Dim ProfileIsOptional As Boolean = DataReader("Optional")
                    Dim ProfileAccountId As Integer = DataReader("AccountId")
                    Dim ProfileSortOrder As Integer = DataReader("SortOrder")
                    Dim ProfileCategory As String = DataReader("Category")
                    ' The date columns hold tick counts, as written by Save. For example, a stored
                    ' value of 0 becomes midnight on 1 January of year 1, marked as UTC.
                    Dim CreationDateUTC As DateTime = New DateTime(DataReader("CreationDate"), DateTimeKind.Utc)
                    Dim LastModifiedDateUTC As DateTime = New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc)

                    ProfileItem = New ProfileItem(ProfileItemId, ProfileItemName, ProfileItemDescription, ProfileDataType, ProfileIsOptional, ProfileAccountId, ProfileSortOrder, ProfileCategory, CreationDateUTC, LastModifiedDateUTC)

                    ProfileItemsRef.Add(ProfileItem)

                End While

                ' The reader is closed once every row has been consumed; the Finally block still
                ' disposes it.
                DataReader.Close()

                Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItems", "The stored procedure ProfileItemsGet executed successfully.")

                ' Success is set only after every row has been loaded, so a partial read that
                ' throws never reports Success.
                Call Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemsGet"))

            End If

        Catch Ex As SqlException

            Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItems", "The stored procedure ProfileItemsGet failed with the following exceptions...")

            Call Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemsGet"))

            For Each SqlErr As SqlError In Ex.Errors

                Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItems", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))

            Next

            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Profile Items (Account Id: {0}): {1}", AccountId, Ex.StackTrace)

        Finally

            ' The reader is disposed even when the wrapper or a Read call throws.
            If (Not (DataReader Is Nothing)) Then

                Call DataReader.Dispose()

            End If

            ' Close and Dispose run only for a connection that reached the Open state.
            If (Connection.State = ConnectionState.Open) Then

                Call Connection.Close()

                Call Connection.Dispose()

            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' When the procedure returns no row, ProfileItemRef is left as it was but the Result is still
    ''' Success, so callers must check ProfileItemRef for Nothing to tell "not found" from "found".
    ''' </summary>
    Friend Function GetAccountProfileItem(ByVal ProfileItemId As Integer, ByRef ProfileItemRef As ProfileItem) As Result

        Dim Result As New Result
        Dim Connection As New SqlConnection
        Dim DataReader As IDataReader = Nothing

        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItem", "Attempting to retrieve a Profile Item from the database.")

        Connection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            Connection.Open()

            Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItem", String.Format("Executing stored procedure ProfileItemGet with parameters (@ProfileItemId: {0}).", ProfileItemId))

            Dim Ret = Helm4DB.ProfileItemGet(Connection, ProfileItemId, DataReader)

            If (Ret = 0) Then

                ' Only the first row is read; any further rows are ignored.
                If (DataReader.Read) Then

                    ' Uses the same column-to-constructor mapping as GetAccountProfileItems,
                    ' including tick-based UTC dates.
                    ProfileItemRef = New ProfileItem(DataReader("ProfileItemId"), DataReader("ProfileItemName"), DataReader("ProfileItemDescription"), DataReader("DataType"), DataReader("Optional"), DataReader("AccountId"), DataReader("SortOrder"), DataReader("Category"), New DateTime(DataReader("CreationDate"), DateTimeKind.Utc), New DateTime(DataReader("LastModifiedDate"), DateTimeKind.Utc))

                    DataReader.Close()

                End If

                Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItem", "The stored procedure ProfileItemGet executed successfully.")

                Call Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemGet"))

            End If

        Catch Ex As SqlException

            Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItem", "The stored procedure ProfileItemGet failed with the following exceptions...")

            Call Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemGet"))

            For Each SqlErr As SqlError In Ex.Errors

                Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetAccountProfileItem", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))

            Next

            Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Profile Item (Profile Item Id: {0}): {1}", ProfileItemId, Ex.StackTrace)

        Finally

            If (Not (DataReader Is Nothing)) Then

                Call DataReader.Dispose()

            End If

            If (Connection.State = ConnectionState.Open) Then

                Call Connection.Close()

                Call Connection.Dispose()

            End If

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' New items are inserted, existing items marked dirty are updated, and clean existing items
    ''' cause no database call at all, so a fresh Result is returned without SetResponse having been
    ''' called. The item's timestamps are not refreshed here, so the values already on the object
    ''' are what get stored.
    ''' </summary>
    Friend Function Save(ByRef ProfileItemRef As ProfileItem) As Result

        Dim Result As New Result
        Dim Connection As New SqlConnection
        ' Builds only the parameter text for the debug log; the actual values go to the wrapper as
        ' separate arguments.
        Dim StoredProcParams As New System.Text.StringBuilder

        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Profile Item data to the database.")

        If (ProfileItemRef.IsNew) Then

            Dim NewProfileItemId As Integer
            Dim NewProfileItemRowVersion As Integer

            Connection.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                StoredProcParams.AppendFormat("(@ProfileItemName: {0}, @ProfileItemDescription: {1}, ", ProfileItemRef.Name, ProfileItemRef.Description)
                StoredProcParams.AppendFormat("@DataType: {0}, @IsOptional: {1}, ", ProfileItemRef.Type, ProfileItemRef.IsOptional)
                StoredProcParams.AppendFormat("@AccountId: {0}, @SortOrder: {1}, ", ProfileItemRef.AccountId, ProfileItemRef.SortOrder)
                ' The insert sends the creation date as ticks, matching how the readers rebuild
                ' it.
                StoredProcParams.AppendFormat("@Category: {0}, @CreationDate: {1}) ", ProfileItemRef.Category, ProfileItemRef.CreationDateUTC.Ticks)

                Call Connection.Open()

                Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ProfileItemAdd with parameters {0}.", StoredProcParams.ToString))

                ' NewProfileItemId and NewProfileItemRowVersion are filled by the wrapper through
                ' its output arguments.
                Dim Ret As Integer = Helm4DB.ProfileItemAdd(Connection, ProfileItemRef.Name, ProfileItemRef.Description, ProfileItemRef.Type, ProfileItemRef.IsOptional, ProfileItemRef.AccountId, ProfileItemRef.SortOrder, ProfileItemRef.Category, ProfileItemRef.CreationDateUTC.Ticks, NewProfileItemId, NewProfileItemRowVersion)

                If (Ret = 0) Then

                    Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProfileItemAdd executed successfully.")

                    Call Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemAdd"))

                    ' The new identity is returned through the Result; this method does not write
                    ' it back to ProfileItemRef.
                    Call Result.SetInteger(NewProfileItemId)

                    ' The flags are cleared only after a zero return, so a failed insert leaves
                    ' the item new and can be saved again.
                    ProfileItemRef.IsNew = False
                    ProfileItemRef.IsDirty = False

                End If

            Catch Ex As SqlException

                Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProfileItemAdd failed with the following exceptions...")

                Call Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemAdd"))

                For Each SqlErr As SqlError In Ex.Errors

                    Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))

                Next

                Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Profile Item: {0}", Ex.StackTrace)

            Finally

                If (Connection.State = ConnectionState.Open) Then

                    Call Connection.Close()

                    Call Connection.Dispose()

                End If

            End Try

        Else

            ' An existing item whose IsDirty flag is False is skipped, so no update is sent.
            If (ProfileItemRef.IsDirty) Then

                Dim NewProfileRowVersion As Integer

                Connection.ConnectionString = HelmData.GetInstance.GetConnStr

                Try

                    StoredProcParams.AppendFormat("(@ProfileItemId: {0}, @ProfileItemName: {1}, ", ProfileItemRef.ProfileItemId, ProfileItemRef.Name)
                    StoredProcParams.AppendFormat("@ProfileItemDescription: {0}, @DataType: {1}, ", ProfileItemRef.Description, ProfileItemRef.Type)
                    StoredProcParams.AppendFormat("@IsOptional: {0}, @AccountId: {1}, ", ProfileItemRef.IsOptional, ProfileItemRef.AccountId)
                    StoredProcParams.AppendFormat("@SortOrder: {0}, @Category: {1}, ", ProfileItemRef.SortOrder, ProfileItemRef.Category)
                    ' The update sends only the last-modified date; the creation date is not
                    ' passed to ProfileItemUpdate.
                    StoredProcParams.AppendFormat("@LastModifiedDate: {0})", ProfileItemRef.LastModifiedDateUTC.Ticks)

                    Call Connection.Open()

                    Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ProfileItemUpdate with parameters {0}.", StoredProcParams.ToString))

                    Dim Ret As Integer = Helm4DB.ProfileItemUpdate(Connection, ProfileItemRef.ProfileItemId, ProfileItemRef.Name, ProfileItemRef.Description, ProfileItemRef.Type, ProfileItemRef.IsOptional, ProfileItemRef.AccountId, ProfileItemRef.SortOrder, ProfileItemRef.Category, ProfileItemRef.LastModifiedDateUTC.Ticks, NewProfileRowVersion)

                    If (Ret = 0) Then

                        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProfileItemUpdate executed successfully.")

                        Call Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemUpdate"))

                        ' For an update, the Result carries the existing identity, so on success
                        ' both branches give the caller an id through SetInteger.
                        Call Result.SetInteger(ProfileItemRef.ProfileItemId)

                        ProfileItemRef.IsNew = False
                        ' Clearing IsDirty only on a zero return keeps unsaved changes pending
                        ' after a failure.
                        ProfileItemRef.IsDirty = False

                    End If

                Catch Ex As SqlException

                    Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ProfileItemUpdate failed with the following exceptions...")

                    Call Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemUpdate"))

                    For Each SqlErr As SqlError In Ex.Errors

                        Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))

                    Next

                    Result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Profile Item: {0}", Ex.StackTrace)

                Finally

                    If (Connection.State = ConnectionState.Open) Then

                        Call Connection.Close()

                        Call Connection.Dispose()

                    End If

                End Try

            End If

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Deletes by ProfileItemId alone; the object's IsNew and IsDirty flags are not changed.
    ''' </summary>
    Friend Function Delete(ByRef ProfileItemRef As ProfileItem) As Result

        Dim Result As New Result
        Dim Connection As New SqlConnection

        Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Profile Item from the database.")

        Connection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            Connection.Open()

            Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ProfileItemDelete with parameters (@ProfileItemId: {0}).", ProfileItemRef.ProfileItemId))

            Dim ProfileItemRowVersion As Integer

            Dim Ret As Integer = Helm4DB.ProfileItemDelete(Connection, ProfileItemRef.ProfileItemId, ProfileItemRowVersion)

            If (Ret = 0) Then

                Call Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ProfileItemDelete executed successfully.")

                Call Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemDelete"))

                ' The deleted item's identity is returned through the Result on success.
                Call Result.SetInteger(ProfileItemRef.ProfileItemId)

            End If

        Catch Ex As SqlException

            Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ProfileItemDelete failed with the following exceptions...")

            Call Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", String.Format("storedprocedurename={0}", "ProfileItemDelete"))

            For Each SqlErr As SqlError In Ex.Errors

                Call Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlErr.Procedure, SqlErr.Number, SqlErr.Message))

            Next

            Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Profile Item: {0}", Ex.StackTrace)

        Finally

            If (Connection.State = ConnectionState.Open) Then

                Call Connection.Close()

                Call Connection.Dispose()

            End If

        End Try

        Return Result

    End Function

End Class
