' Maps PackageResource objects, the link between a package and a resource, to and from the
' database through the Helm4DB stored-procedure wrappers. Loading fills new objects from reader
' rows, and writing picks an insert or an update from the object's IsNew and IsDirty flags. Create
' builds an object from a Package and a Resource and hands it to the object's own Save. Every
' method opens its own SqlConnection from HelmData's connection string and closes it in a Finally
' block. SqlException failures become a Result rather than a thrown error: SetResponse code 2
' marks success, 3 a SqlException, and 1 any exception caught in Create. Dates travel as UTC tick
' counts.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics

Friend NotInheritable Class PackageResourceEngine
    ' The name of this class, for logging purposes.
    Private Const ClassName As String = "PackageResourceEngine"

    ''' <summary>
    ''' Copies the Resource's name, provider, type codes and distribution settings next to the
    ''' package id, then saves the object. The returned Result comes from that save unless an
    ''' exception occurs, in which case a fresh failure Result with code 1 replaces it. Once the
    ''' constructor succeeds, PackageResourceRef is assigned, so the caller receives the object even
    ''' when the save fails.
    ''' </summary>
    Friend Shared Function Create(ByRef PackageRef As Package, ByRef ResourceRef As Resource, _
            ByVal AllowStaticIps As Boolean, ByVal IsPrimary As Boolean, _
            ByRef PackageResourceRef As PackageResource) As Result
        Dim CreationDate As DateTime
        Dim ResponseObj As Result = Nothing
        ' One timestamp feeds both the creation and the last-modified date, so a new record starts
        ' with equal values.
        CreationDate = DateTime.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
            "Attempting to create a Package Resource.")

        Try
            PackageResourceRef = New PackageResource(PackageRef.PackageId, _
                ResourceRef.ResourceId, AllowStaticIps, IsPrimary, _
                ResourceRef.Name, ResourceRef.ProviderGuid, _
                ResourceRef.Type.Code, ResourceRef.OnlineServiceType.Code, _
                ResourceRef.Distribution, _
                ResourceRef.IsDistributedToPrimaryResource, _
                ResourceRef.IsInUse, CreationDate, CreationDate)
            ' IsNew is the flag the engine's Save checks first to choose the PackageResourceAdd
            ' insert path rather than an update or no action.
            PackageResourceRef.IsNew = True
            ResponseObj = PackageResourceRef.Save

            If (ResponseObj.Status() = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Successfully created Package Resource (Package Id: {0}, " & _
                    "Resource Id: {1}).", PackageResourceRef.PackageId, _
                    PackageResourceRef.ResourceId))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("Failed to create Package Resource (Package Id: {0}, " & _
                    "Resource Id: {1}).", PackageResourceRef.PackageId, _
                    PackageResourceRef.ResourceId))
            End If
        Catch ex As Exception
            ' Any exception lands here, including a NullReferenceException from a Nothing
            ' PackageRef or ResourceRef, or one thrown while saving. The log gets only the
            ' message, while the stack trace goes into AdvancedErrors.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", _
                    String.Format("The exception {0} occurred while attempting to create " & _
                    "a Package Resource.", ex.Message))
            ResponseObj = New Result
            ResponseObj.SetResponse(ResponseStatus.Failure, 1, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ResponseObj.AdvancedErrors = String.Format("The following exception " & _
                "occurred while attempting to create a Package Resource: {0}.", _
                ex.StackTrace)
        End Try

        Return ResponseObj
    End Function

    ''' <summary>
    ''' Loads the row for one package/resource pair. If the procedure returns 0 but yields no row,
    ''' PackageResourceRef is left as passed in and the Result still reports success, so callers
    ''' must check the reference to detect a missing row. A nonzero return value leaves the Result
    ''' as newly constructed, with no status set.
    ''' </summary>
    Friend Shared Function GetResource(ByVal PackageId As Integer, _
            ByVal ResourceId As Integer, ByRef PackageResourceRef As PackageResource) As Result
        Dim ResponseObj As New Result
        Dim SqlConnectionObj As New SqlConnection
        Dim DataReaderObj As IDataReader = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
            "Attempting to retrieve Package Resource from the database.")

        ' This runs outside the Try, so a failure while getting the connection string propagates
        ' to the caller.
        SqlConnectionObj.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

        Dim ReturnValue As Integer
        Try
            SqlConnectionObj.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                String.Format("Executing stored procedure PackageResourceGet with " & _
                "parameters (@PackageId: {0}, @ResourceId: {1}).", _
                PackageId, ResourceId))
            ' The wrapper returns an open reader through DataReaderObj. Its integer return value,
            ' not the reader, decides whether any row is read.
            ReturnValue = Helm4DB.PackageResourceGet(SqlConnectionObj, PackageId, ResourceId, _
                DataReaderObj)

            If ReturnValue = 0 Then
                ' Only the first row is read, and any further rows are ignored.
                If DataReaderObj.Read() Then
                    ' Dates are stored as tick counts and rebuilt as UTC: 864,000,000,000 ticks
                    ' gives a DateTime exactly one day after DateTime.MinValue. DistributionType
                    ' is narrowed with CByte before the enum cast, so a column value outside 0 to
                    ' 255 raises OverflowException. A DBNull in any column raises
                    ' InvalidCastException. Neither exception is caught here.
                    PackageResourceRef = New PackageResource( _
                        CInt(DataReaderObj.Item("PackageId")), CInt(DataReaderObj.Item("ResourceId")), _
                        CBool(DataReaderObj.Item("AllowStaticIPs")), CBool(DataReaderObj.Item("IsPrimary")), _
                        CStr(DataReaderObj.Item("ResourceName")), CType(DataReaderObj.Item("ProviderGuid"), Guid), _
                        CInt(DataReaderObj.Item("ProviderTypeCode")), _
                        CInt(DataReaderObj.Item("OnlineServiceTypeCode")), _
                        CType(CByte(DataReaderObj.Item("DistributionType")), DistributionTypeEnum), _
                        CBool(DataReaderObj.Item("IsDistributedToPrimaryResource")), _
                        CBool(DataReaderObj.Item("IsInUse")), _
                        New DateTime(CLng(DataReaderObj.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(DataReaderObj.Item("LastModifiedDate")), DateTimeKind.Utc))
                    DataReaderObj.Close()
                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                    "The stored procedure PackageResourceGet executed successfully.")

                ResponseObj.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceGet")
            End If
        Catch ex As SqlException
            ' Only SqlException is caught. Other exceptions propagate to the caller after the
            ' Finally block has run. Each SqlError is logged separately, so a batch with several
            ' errors keeps every procedure name and number.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                "The stored procedure PackageResourceGet failed with the following " & _
                "exceptions...")
            ResponseObj.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PackageResourceGet")
            For Each SqlErrorObj As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    SqlErrorObj.Procedure, SqlErrorObj.Number, SqlErrorObj.Message))
            Next
            ResponseObj.AdvancedErrors = String.Format("An exception occurred while " & _
                "attempting to retrieve a Package Resource (Package Id: {0}), " & _
                "Resource Id: {1}) : {2}", PackageId, ResourceId, ex.StackTrace)
        Finally
            ' DataReaderObj is still Nothing if Open or the procedure call threw before assigning
            ' it. When it is set, it is disposed before the connection is closed.
            If DataReaderObj IsNot Nothing Then
                DataReaderObj.Dispose()
            End If

            ' The State check skips closing when Open itself failed.
            If SqlConnectionObj.State = ConnectionState.Open Then
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If
        End Try

        Return ResponseObj
    End Function

    ''' <summary>
    ''' Appends one PackageResource per returned row to the caller's collection. That collection
    ''' must already exist, because Add is called on it, and nothing here clears it first. Zero rows
    ''' still report success and leave the collection unchanged. A nonzero return value adds nothing
    ''' and leaves the Result without a status.
    ''' </summary>
    Friend Shared Function GetResources(ByVal PackageId As Integer, _
            ByRef PackageResourcesRef As PackageResourceCollection) As Result
        Dim ResponseObj As New Result
        Dim SqlConnectionObj As New SqlConnection
        Dim DataReaderObj As IDataReader = Nothing
        Dim PackageResourceObj As PackageResource = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
            "Attempting to retrieve Package Resources from the database.")

        SqlConnectionObj.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

        Dim ReturnValue As Integer
        Try
            SqlConnectionObj.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                String.Format("Executing stored procedure PackageResourcesGet with " & _
                "parameters (@PackageId: {0}).", _
                PackageId))
            ReturnValue = Helm4DB.PackageResourcesGet(SqlConnectionObj, PackageId, DataReaderObj)

            If ReturnValue = 0 Then
                Do While DataReaderObj.Read()
                    ' The column mapping matches GetResource, including the UTC tick conversion
                    ' and the CByte narrowing. A new instance is built for each row, so collection
                    ' entries are distinct objects.
                    PackageResourceObj = New PackageResource( _
                        CInt(DataReaderObj.Item("PackageId")), CInt(DataReaderObj.Item("ResourceId")), _
                        CBool(DataReaderObj.Item("AllowStaticIPs")), CBool(DataReaderObj.Item("IsPrimary")), _
                        CStr(DataReaderObj.Item("ResourceName")), CType(DataReaderObj.Item("ProviderGuid"), Guid), _
                        CInt(DataReaderObj.Item("ProviderTypeCode")), _
                        CInt(DataReaderObj.Item("OnlineServiceTypeCode")), _
                        CType(CByte(DataReaderObj.Item("DistributionType")), DistributionTypeEnum), _
                        CBool(DataReaderObj.Item("IsDistributedToPrimaryResource")), _
                        CBool(DataReaderObj.Item("IsInUse")), _
                        New DateTime(CLng(DataReaderObj.Item("CreationDate")), DateTimeKind.Utc), _
                        New DateTime(CLng(DataReaderObj.Item("LastModifiedDate")), DateTimeKind.Utc))
                    PackageResourcesRef.Add(PackageResourceObj)
                Loop
                ' The reader is closed once, after the loop has consumed every row. Finally still
                ' disposes it.
                DataReaderObj.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                    "The stored procedure PackageResourcesGet executed successfully.")

                ResponseObj.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourcesGet")
            End If
        Catch ex As SqlException
            ' Only SqlException becomes a failure Result. If a cast fails mid-loop, the rows
            ' already added stay in the caller's collection.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                "The stored procedure PackageResourcesGet failed with the following " & _
                "exceptions...")
            ResponseObj.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", _
                "storedprocedurename=PackageResourcesGet")
            For Each SqlErrorObj As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    SqlErrorObj.Procedure, SqlErrorObj.Number, SqlErrorObj.Message))
            Next
            ResponseObj.AdvancedErrors = String.Format("An exception occurred while " & _
                "attempting to retrieve Package Resources (Package Id: {0}): {1}", _
                PackageId, ex.StackTrace)
        Finally
            If DataReaderObj IsNot Nothing Then
                DataReaderObj.Dispose()
            End If

            If SqlConnectionObj.State = ConnectionState.Open Then
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If
        End Try
        Return ResponseObj
    End Function

    ''' <summary>
    ''' IsNew is tested before IsDirty, so an object that is both new and dirty is inserted, not
    ''' updated. If neither flag is set, no connection is opened and the Result is returned without
    ''' any status. Only the two ids, AllowStaticIPs, IsPrimary and one date are sent. The name,
    ''' provider, type and distribution fields are not written by either procedure.
    ''' </summary>
    Friend Shared Function Save(ByRef PackageResourceRef As PackageResource) As Result
        Dim ResponseObj As New Result
        Dim SqlConnectionObj As New SqlConnection
        ' The builder only formats the parameter list for the debug log. The values themselves are
        ' passed to the procedure separately.
        Dim MessageBuilder As New Text.StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            "Attempting to save Package Resource data to the database.")

        Dim ReturnValue As Integer
        Dim RowsAffected As Integer
        If PackageResourceRef.IsNew Then
            SqlConnectionObj.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

            Try
                MessageBuilder.AppendFormat("(@PackageId: {0}, @ResourceId: {1}, ", _
                    PackageResourceRef.PackageId, PackageResourceRef.ResourceId)
                MessageBuilder.AppendFormat("@AllowStaticIPs: {0}, @IsPrimary: {1}, ", _
                    PackageResourceRef.AllowStaticIPs, _
                    PackageResourceRef.IsPrimary)
                ' The log shows the date as ticks, the same Long that is sent to the procedure.
                MessageBuilder.AppendFormat("@CreationDate: {0})", _
                    PackageResourceRef.CreationDateUTC.Ticks)
                SqlConnectionObj.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure PackageResourceAdd with " & _
                    "parameters {0}.", MessageBuilder.ToString()))

                ReturnValue = Helm4DB.PackageResourceAdd(SqlConnectionObj, _
                                                     PackageResourceRef.PackageId, _
                                                     PackageResourceRef.ResourceId, _
                                                     PackageResourceRef.AllowStaticIPs, _
                                                     PackageResourceRef.IsPrimary, _
                                                     PackageResourceRef.CreationDateUTC.Ticks, _
                                                     RowsAffected)
                ' The flags are cleared only on a zero return value. A failed or nonzero-returning
                ' insert leaves IsNew set, so a later Save tries the insert again.
                If ReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure PackageResourceAdd executed successfully.")
                    ResponseObj.SetResponse(ResponseStatus.Success, 2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceAdd")
                    ' The object's Key is carried back in the Result so callers can identify which
                    ' record was written.
                    ResponseObj.SetString(PackageResourceRef.Key)
                    PackageResourceRef.IsNew = False
                    PackageResourceRef.IsDirty = False
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure PackageResourceAdd failed with the following " & _
                    "exceptions...")
                ResponseObj.SetResponse(ResponseStatus.Failure, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceAdd")
                For Each SqlErrorObj As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlErrorObj.Procedure, SqlErrorObj.Number, SqlErrorObj.Message))
                Next
                ResponseObj.AdvancedErrors = String.Format("An exception occurred " & _
                    "while attempting to add a Package Resource: {0}", ex.StackTrace)
            Finally
                If SqlConnectionObj.State = ConnectionState.Open Then
                    SqlConnectionObj.Close()
                    SqlConnectionObj.Dispose()
                End If
            End Try
        ElseIf PackageResourceRef.IsDirty Then
            ' The update path uses LastModifiedDateUTC as stored on the object. Nothing here
            ' refreshes it, so the caller must set it before saving if a new value is wanted.
            SqlConnectionObj.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

            Try
                MessageBuilder.AppendFormat("(@PackageId: {0}, @ResourceId: {1}, ", _
                    PackageResourceRef.PackageId, PackageResourceRef.ResourceId)
                MessageBuilder.AppendFormat("@AllowStaticIPs: {0}, @IsPrimary: {1}, ", _
                    PackageResourceRef.AllowStaticIPs, _
                    PackageResourceRef.IsPrimary)
                MessageBuilder.AppendFormat("@LastModifiedDate: {0})", _
                    PackageResourceRef.LastModifiedDateUTC.Ticks)
                SqlConnectionObj.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("Executing stored procedure PackageResourceUpdate with " & _
                    "parameters {0}.", MessageBuilder.ToString()))

                ReturnValue = Helm4DB.PackageResourceUpdate(SqlConnectionObj, _
                                                     PackageResourceRef.PackageId, _
                                                     PackageResourceRef.ResourceId, _
                                                     PackageResourceRef.AllowStaticIPs, _
                                                     PackageResourceRef.IsPrimary, _
                                                     PackageResourceRef.LastModifiedDateUTC.Ticks, _
                                                     RowsAffected)
                ' Clearing IsDirty on success makes an immediate second Save a no-op until the
                ' object is modified again.
                If ReturnValue = 0 Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        "The stored procedure PackageResourceUpdate executed successfully.")
                    ResponseObj.SetResponse(ResponseStatus.Success, 2, _
                        "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceUpdate")
                    ResponseObj.SetString(PackageResourceRef.Key)
                    PackageResourceRef.IsNew = False
                    PackageResourceRef.IsDirty = False
                End If
            Catch ex As SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    "The stored procedure PackageResourceUpdate failed with the following " & _
                    "exceptions...")
                ResponseObj.SetResponse(ResponseStatus.Failure, 3, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceUpdate")
                For Each SqlErrorObj As SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                        SqlErrorObj.Procedure, SqlErrorObj.Number, SqlErrorObj.Message))
                Next
                ResponseObj.AdvancedErrors = String.Format("An exception occurred " & _
                    "while attempting to update a Package Resource: {0}", ex.StackTrace)
            Finally
                If SqlConnectionObj.State = ConnectionState.Open Then
                    SqlConnectionObj.Close()
                    SqlConnectionObj.Dispose()
                End If
            End Try
        End If
        Return ResponseObj
    End Function

    ''' <summary>
    ''' Deletes by package id and resource id only. Success depends solely on the procedure's return
    ''' value, so a pair with no matching row still reports success when 0 comes back. The object's
    ''' IsNew and IsDirty flags are not changed here.
    ''' </summary>
    Friend Shared Function Delete(ByRef PackageResourceRef As PackageResource) As Result
        Dim ResponseObj As New Result
        Dim SqlConnectionObj As New SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            "Attempting to delete a Package Resource from the database.")

        SqlConnectionObj.ConnectionString = SOLTAVIK.Helm.Core.Data.HelmData.GetInstance.GetConnStr()

        Dim ReturnValue As Integer
        Dim RowsAffected As Integer
        Try
            SqlConnectionObj.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Executing stored procedure PackageResourceDelete with " & _
                "parameters (@PackageId: {0}, @ResourceId: {1}).", _
                PackageResourceRef.PackageId, _
                PackageResourceRef.ResourceId))
            ReturnValue = Helm4DB.PackageResourceDelete(SqlConnectionObj, _
                                                 PackageResourceRef.PackageId, _
                                                 PackageResourceRef.ResourceId, _
                                                 RowsAffected)
            If ReturnValue = 0 Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    "The stored procedure PackageResourceDelete executed successfully.")

                ResponseObj.SetResponse(ResponseStatus.Success, 2, _
                    "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceDelete")
                ' As with Save, the Result carries the deleted object's Key on success.
                ResponseObj.SetString(PackageResourceRef.Key)
            End If
        Catch ex As SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                "The stored procedure PackageResourceDelete failed with the following " & _
                "exceptions...")
            ResponseObj.SetResponse(ResponseStatus.Failure, 3, _
                "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=PackageResourceDelete")
            For Each SqlErrorObj As SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                    SqlErrorObj.Procedure, SqlErrorObj.Number, SqlErrorObj.Message))
            Next
            ' The message adds both ids to the stack trace so the failing pair can be identified
            ' from AdvancedErrors alone.
            ResponseObj.AdvancedErrors = String.Format("An exception occurred while " & _
                    "attempting to delete a Package Resource (Package Id: {0}, Resource " & _
                    "Id: {1}): {2}", _
                PackageResourceRef.PackageId, PackageResourceRef.ResourceId, _
                ex.StackTrace)
        Finally
            If SqlConnectionObj.State = ConnectionState.Open Then
                SqlConnectionObj.Close()
                SqlConnectionObj.Dispose()
            End If
        End Try

        Return ResponseObj
    End Function
End Class
