' Moves Resource records and their links to Services between the Resource objects and the
' database, through the stored-procedure wrappers on Helm4DB. Every method is shared and follows
' the same pattern: it opens its own SqlConnection from HelmData's connection string, calls one
' procedure, and reports the outcome in a Result whose status is Success only when the procedure
' returns zero. SQL errors are logged one by one and turned into a Failure Result carrying the
' stack trace in AdvancedErrors. Create builds a new Resource and hands it to Resource.Save. Save
' branches on the object's IsNew and IsDirty flags to choose between an insert and an update.
Imports Microsoft.Practices.EnterpriseLibrary.Caching
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data
Imports System.Collections
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports SOLTAVIK
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators

Friend NotInheritable Class ResourceEngine
#Region "Class Constants, Variables, and Properties"
    ''' <summary>
    ''' Passed as the class argument on every log call, so log entries from this engine can be
    ''' filtered together.
    ''' </summary>
    Private Const ClassName As String = "ResourceEngine"
#End Region

#Region "Constructors and Destructors"
    ''' <summary>
    ''' Private, so the class cannot be instantiated; callers use only its shared functions.
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        Return
    End Sub
#End Region

#Region "Friend Functions"
    ''' <summary>
    ''' Builds a Resource with a placeholder identity of -1 and equal creation and modification
    ''' timestamps, then persists it through Resource.Save. ResourceRef is assigned before the save
    ''' runs, so the caller receives the object even when saving fails.
    ''' </summary>
    Friend Shared Function Create(ByVal ResourceName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal Distribution As DistributionTypeEnum, ByVal DistributeToPrimaryResource As Boolean, ByVal IsInUse As Boolean, ByRef ResourceRef As Resource) As Result
        Dim _Result As Result = Nothing
        ' One UTC timestamp is taken once and used for both creation and last-modified dates, so a
        ' brand-new Resource always has the two values equal.
        Dim _CreationDateUTC As DateTime = DateTime.UtcNow
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Resource.")
        Try
            ResourceRef = New Resource(-1, ResourceName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, Distribution, DistributeToPrimaryResource, IsInUse, _CreationDateUTC, _CreationDateUTC)
            ' Resource.Save's Result is returned to the caller unchanged when no exception occurs;
            ' this method adds only log entries to it.
            _Result = ResourceRef.Save()
            If (_Result.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Resource (Identity: {0}, Name: {1}).", ResourceRef.ResourceId, ResourceRef.Name))
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Failed to create Resource {0}", ResourceName))
            End If

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Resource.", ex.Message))
            ' A fresh Result replaces whatever Save may have returned, because an exception can
            ' occur before _Result was ever assigned.
            _Result = New Result
            _Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            _Result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Resource: {0}.", ex.StackTrace)
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Appends one Service per row returned by ResourceServicesGet for the given ResourceId.
    ''' ServicesRef must already point to a collection; existing items are kept and new ones are
    ''' added after them. If the procedure returns a non-zero value, no rows are read and the Result
    ''' is returned as constructed, without a response set.
    ''' </summary>
    Friend Shared Function GetServices(ByVal ResourceId As Integer, ByRef ServicesRef As ServiceCollection) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        Dim _Reader As IDataReader = Nothing
        Dim _ReturnValue As Integer
        Dim _Service As Service = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServices", "Attempting to retrieve Resource Services from the database.")
        ' The connection string is read before the Try, so an exception from HelmData is not
        ' caught here and reaches the caller.
        _Connection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            _Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServices", String.Format("Executing stored procedure ResourceServicesGet with parameters (@ResourceId: {0}).", ResourceId))
            _ReturnValue = Helm4DB.ResourceServicesGet(_Connection, ResourceId, _Reader)
            If (_ReturnValue = 0) Then
                While (_Reader.Read)
                    ' Creation and modification dates are stored as tick counts and rebuilt as UTC
                    ' DateTimes; for example, a stored value of 10,000,000 reads back as one
                    ' second past DateTime.MinValue. ProviderGuid is cast explicitly, and the
                    ' other columns rely on Visual Basic's implicit conversion from Object to the
                    ' constructor's parameter types.
                    _Service = New Service(_Reader.Item("ServiceId"), _Reader.Item("ServerId"), _Reader.Item("Name"), _Reader.Item("FriendlyName"), CType(_Reader.Item("ProviderGuid"), Guid), _Reader.Item("ProviderTypeCode"), _Reader.Item("OnlineServiceTypeCode"), _Reader.Item("ProviderVersion"), _Reader.Item("IsInstalled"), _Reader.Item("ProviderFriendlyName"), _Reader.Item("IsIpRequired"), New DateTime(_Reader.Item("CreationDate"), DateTimeKind.Utc), New DateTime(_Reader.Item("LastModifiedDate"), DateTimeKind.Utc))
                    ServicesRef.Add(_Service)
                End While
                ' Closing the reader before the Finally runs frees the connection's result set;
                ' the Finally still disposes it for the paths that leave the loop early.
                _Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServices", "The stored procedure ResourceServicesGet executed successfully.")

                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceServicesGet")
            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServices", "The stored procedure ResourceServicesGet failed with the following exceptions...")
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceServicesGet")
            ' A single SqlException can carry several server errors, so each is logged separately
            ' with its procedure name and number.
            For Each _Err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
            Next
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Services for Resource Id: {0}): {1}", ResourceId, ex.StackTrace)
        Finally
            If (Not _Reader Is Nothing) Then
                _Reader.Dispose()
            End If
            ' Close and Dispose run only when the connection reached the Open state.
            If (_Connection.State = ConnectionState.Open) Then
                _Connection.Close()
                _Connection.Dispose()
            End If
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Links a Service to a Resource by calling ResourceServiceAdd with the current UTC time in
    ''' ticks as the creation date. On success the Result carries the pair as text in the form
    ''' "ResourceId|ServiceId"; for example, ResourceId 5 and ServiceId 12 produce "5|12".
    ''' </summary>
    Friend Shared Function InsertResourceService(ByVal ResourceId As Integer, ByVal ServiceId As Integer) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        Dim _CreationDateUTC As DateTime = DateTime.UtcNow
        Dim _ReturnValue As Integer
        Dim _Identity As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InsertResourceService", "Attempting to add a Resource Service to the database.")
        _Connection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            _Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InsertResourceService", String.Format("Executing stored procedure ResourceServiceAdd with parameters (@ResourceId: {0}, @ServiceId: {1}, @CreationDate: {2}).", ResourceId, ServiceId, _CreationDateUTC.Ticks))
            ' The database receives the timestamp as a tick count, the same form the read methods
            ' convert back with New DateTime(ticks, DateTimeKind.Utc).
            _ReturnValue = Helm4DB.ResourceServiceAdd(_Connection, ResourceId, ServiceId, _CreationDateUTC.Ticks, _Identity)
            ' A non-zero return value leaves the Result without a response set.
            If (_ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "InsertResourceService", "The stored procedure ResourceServiceAdd executed successfully.")
                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceServiceAdd")
                _Result.SetString(String.Concat(ResourceId, "|", ServiceId))
            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "InsertResourceService", "The stored procedure ResourceServiceAdd failed with the following exceptions...")
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceServiceAdd")
            For Each _Err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "InsertResourceService", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
            Next
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Resource Service: {0}", ex.StackTrace)
        Finally
            If (_Connection.State = ConnectionState.Open) Then
                _Connection.Close()
                _Connection.Dispose()
            End If
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Removes the link between a Resource and a Service through ResourceServiceDelete. It reports
    ''' success with the same "ResourceId|ServiceId" string that InsertResourceService uses, so
    ''' callers can handle both outcomes the same way.
    ''' </summary>
    Friend Shared Function DeleteResourceService(ByVal ResourceId As Integer, ByVal ServiceId As Integer) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        Dim _ReturnValue As Integer
        Dim _Identity As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteResourceService", "Attempting to delete a Resource Service from the database.")
        _Connection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            _Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteResourceService", String.Format("Executing stored procedure ResourceServiceDelete with parameters (@ResourceId: {0}, @ServiceId: {1}).", ResourceId, ServiceId))
            ' Success here depends only on a zero return value.
            _ReturnValue = Helm4DB.ResourceServiceDelete(_Connection, ResourceId, ServiceId, _Identity)
            If (_ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteResourceService", "The stored procedure ResourceServiceDelete executed successfully.")
                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceServiceDelete")
                _Result.SetString(String.Concat(ResourceId, "|", ServiceId))

            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteResourceService", "The stored procedure ResourceServiceDelete failed with the following exceptions...")
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceServiceDelete")
            For Each _Err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "DeleteResourceService", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
            Next
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Resource Service: {0}", ex.StackTrace)

        Finally
            If (_Connection.State = ConnectionState.Open) Then
                _Connection.Close()
                _Connection.Dispose()
            End If
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Appends to ResourcesRef every Resource that ResourcesGet returns for the given ServiceId,
    ''' the reverse lookup of GetServices. As there, ResourcesRef must already be a collection, and
    ''' a non-zero return value leaves the Result without a response set.
    ''' </summary>
    Friend Shared Function GetResources(ByVal ServiceId As Integer, ByRef ResourcesRef As ResourceCollection) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        Dim _Reader As IDataReader = Nothing
        Dim _ReturnValue As Integer
        Dim _Resource As Resource = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", "Attempting to retrieve Resources from the database.")
        _Connection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            _Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", String.Format("Executing stored procedure ResourcesGet with parameters (@ServiceId: {0}).", ServiceId))
            _ReturnValue = Helm4DB.ResourcesGet(_Connection, ServiceId, _Reader)
            If (_ReturnValue = 0) Then
                While (_Reader.Read)
                    ' Columns map to the Resource constructor in the same order that Create uses,
                    ' with dates rebuilt from ticks as UTC. DistributionType is converted
                    ' implicitly to DistributionTypeEnum.
                    _Resource = New Resource(_Reader.Item("ResourceId"), _Reader.Item("ResourceName"), CType(_Reader.Item("ProviderGuid"), Guid), _Reader.Item("ProviderTypeCode"), _Reader.Item("OnlineServiceTypeCode"), _Reader.Item("DistributionType"), _Reader.Item("IsDistributedToPrimaryResource"), _Reader.Item("IsInUse"), New DateTime(_Reader.Item("CreationDate"), DateTimeKind.Utc), New DateTime(_Reader.Item("LastModifiedDate"), DateTimeKind.Utc))
                    ResourcesRef.Add(_Resource)
                End While
                _Reader.Close()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", "The stored procedure ResourcesGet executed successfully.")

                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourcesGet")
            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", "The stored procedure ResourcesGet failed with the following exceptions...")
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourcesGet")
            For Each _Err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResources", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
            Next
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Resources for Service Id: {0}: {1}", ServiceId, ex.StackTrace)

        Finally
            If (Not _Reader Is Nothing) Then
                _Reader.Dispose()
            End If
            If (_Connection.State = ConnectionState.Open) Then
                _Connection.Close()
                _Connection.Dispose()
            End If
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Loads a single Resource by identity. Only the first row is read. When the procedure returns
    ''' zero but no row exists, ResourceRef is left as the caller passed it and the Result still
    ''' reports Success, so callers must check ResourceRef themselves to tell found from not found.
    ''' </summary>
    Friend Shared Function GetResource(ByVal ResourceId As Integer, ByRef ResourceRef As Resource) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        Dim _Reader As IDataReader = Nothing
        Dim _ReturnValue As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", "Attempting to retrieve a Resource from the database.")
        _Connection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try
            _Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", String.Format("Executing stored procedure ResourceGet with parameters (@ResourceId: {0}).", ResourceId))
            _ReturnValue = Helm4DB.ResourceGet(_Connection, ResourceId, _Reader)
            If (_ReturnValue = 0) Then
                If (_Reader.Read) Then
                    ResourceRef = New Resource(_Reader.Item("ResourceId"), _Reader.Item("ResourceName"), CType(_Reader.Item("ProviderGuid"), Guid), _Reader.Item("ProviderTypeCode"), _Reader.Item("OnlineServiceTypeCode"), _Reader.Item("DistributionType"), _Reader.Item("IsDistributedToPrimaryResource"), _Reader.Item("IsInUse"), New DateTime(_Reader.Item("CreationDate"), DateTimeKind.Utc), New DateTime(_Reader.Item("LastModifiedDate"), DateTimeKind.Utc))
                    ' The reader is closed only when a row was read; otherwise it is released in
                    ' the Finally block.
                    _Reader.Close()
                End If
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", "The stored procedure ResourceGet executed successfully.")
                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceGet")
            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", "The stored procedure ResourceGet failed with the following exceptions...")
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceGet")
            For Each _Err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetResource", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
            Next
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve an Resource: {0}", ex.StackTrace)
        Finally
            If (Not _Reader Is Nothing) Then
                _Reader.Dispose()
            End If
            If (_Connection.State = ConnectionState.Open) Then
                _Connection.Close()
                _Connection.Dispose()
            End If
        End Try
        Return _Result
    End Function

    ''' <summary>
    ''' Persists a Resource according to its state flags. A new object goes through ResourceAdd, a
    ''' dirty existing object goes through ResourceUpdate, and an object that is neither is skipped
    ''' with no database call, returning the Result as constructed. Both flags are cleared only
    ''' after a zero return value, so a failed save leaves the object marked for another attempt.
    ''' </summary>
    Friend Shared Function Save(ByRef ResourceRef As Resource) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        ' Despite its name, this builder holds only a readable parameter list for the debug log;
        ' the actual values are passed to Helm4DB as separate arguments.
        Dim _SqlCommand As New StringBuilder
        Dim _ReturnValue As Integer
        Dim _RowsAffected As Integer
        Dim _Identity As Integer
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Resource data to the database.")
        ' IsNew is tested first, so a new object is always inserted even if it is also marked
        ' dirty.
        If (ResourceRef.IsNew) Then
            _Connection.ConnectionString = HelmData.GetInstance.GetConnStr

            Try
                _SqlCommand.AppendFormat("(@ResourceName: {0}, @ProviderGuid: {1}, ", ResourceRef.Name, ResourceRef.ProviderGuid.ToString)
                _SqlCommand.AppendFormat("@DistributionType: {0}, @IsDistributedToPrimaryResource: {1}, ", ResourceRef.Distribution, ResourceRef.IsDistributedToPrimaryResource)
                _SqlCommand.AppendFormat("@CreationDate: {0})", ResourceRef.CreationDateUTC.Ticks)
                _Connection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ResourceAdd with parameters {0}.", _SqlCommand.ToString))
                ' The values passed are the name, provider GUID, distribution, primary-resource
                ' flag and creation ticks; ProviderTypeCode, OnlineServiceTypeCode and IsInUse are
                ' not part of this call.
                _ReturnValue = Helm4DB.ResourceAdd(_Connection, ResourceRef.Name, ResourceRef.ProviderGuid, ResourceRef.Distribution, ResourceRef.IsDistributedToPrimaryResource, ResourceRef.CreationDateUTC.Ticks, _Identity, _RowsAffected)
                If (_ReturnValue = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ResourceAdd executed successfully.")
                    _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceAdd")
                    ' The identity assigned by the database is reported only through the Result;
                    ' this method does not write it back into ResourceRef, so the object keeps the
                    ' -1 identity that Create gives it.
                    _Result.SetInteger(_Identity)
                    ResourceRef.IsNew = False
                    ResourceRef.IsDirty = False
                End If

            Catch ex As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ResourceAdd failed with the following exceptions...")
                _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceAdd")
                For Each _Err As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
                Next
                _Result.AdvancedErrors = String.Format("An exception occurred while attempting to add a Resource: {0}", ex.StackTrace)

            Finally
                If (_Connection.State = ConnectionState.Open) Then
                    _Connection.Close()
                    _Connection.Dispose()
                End If
            End Try
        ElseIf (ResourceRef.IsDirty) Then
            _Connection.ConnectionString = HelmData.GetInstance.GetConnStr

            Try
                _SqlCommand.AppendFormat("(@ResourceId: {0}, @ResourceName: {1}, ", ResourceRef.ResourceId, ResourceRef.Name)
                _SqlCommand.AppendFormat("@ProviderGuid: {0}, @DistributionType: {1}, ", ResourceRef.ProviderGuid.ToString, ResourceRef.Distribution)
                _SqlCommand.AppendFormat("@IsDistributedToPrimaryResource: {0}, @LastModifiedDate: {1})", ResourceRef.IsDistributedToPrimaryResource, ResourceRef.LastModifiedDateUTC.Ticks)
                _Connection.Open()
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ResourceUpdate with parameters {0}.", _SqlCommand.ToString))
                _ReturnValue = Helm4DB.ResourceUpdate(_Connection, ResourceRef.ResourceId, ResourceRef.Name, ResourceRef.ProviderGuid, ResourceRef.Distribution, ResourceRef.IsDistributedToPrimaryResource, ResourceRef.LastModifiedDateUTC.Ticks, _RowsAffected)
                If (_ReturnValue = 0) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ResourceUpdate executed successfully.")
                    _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceUpdate")
                    ' For updates, the Result carries the existing identity, so callers read the
                    ' identity from SetInteger the same way for both an insert and an update.
                    _Result.SetInteger(ResourceRef.ResourceId)
                    ResourceRef.IsNew = False
                    ResourceRef.IsDirty = False
                End If

            Catch ex As SqlClient.SqlException
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ResourceUpdate failed with the following exceptions...")
                _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceUpdate")
                For Each _Err As SqlClient.SqlError In ex.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
                Next
                _Result.AdvancedErrors = String.Format("An exception occurred while attempting to update a Resource: {0}", ex.StackTrace)

            Finally
                If (_Connection.State = ConnectionState.Open) Then
                    _Connection.Close()
                    _Connection.Dispose()
                End If
            End Try
        End If
        Return _Result
    End Function

    ''' <summary>
    ''' Deletes the Resource row by its identity and, on success, returns that identity in the
    ''' Result. The ResourceRef object itself is not modified and its flags are left as they were.
    ''' </summary>
    Friend Shared Function Delete(ByRef ResourceRef As Resource) As Result
        Dim _Result As New Result
        Dim _Connection As New SqlConnection
        Dim _ReturnValue As Integer
        Dim _RowsAffected As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete a Resource from the database.")
        _Connection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            _Connection.Open()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ResourceDelete with parameters (@ResourceId: {0}).", ResourceRef.ResourceId))
            ' The rows-affected count is collected but not examined, so a zero return value counts
            ' as success even when no row matched the identity.
            _ReturnValue = Helm4DB.ResourceDelete(_Connection, ResourceRef.ResourceId, _RowsAffected)
            If (_ReturnValue = 0) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ResourceDelete executed successfully.")
                _Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceDelete")
                _Result.SetInteger(ResourceRef.ResourceId)
            End If

        Catch ex As SqlClient.SqlException
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ResourceDelete failed with the following exceptions...")
            _Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ResourceDelete")
            For Each _Err As SqlClient.SqlError In ex.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _Err.Procedure, _Err.Number, _Err.Message))
            Next
            _Result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Resource: {0}", ex.StackTrace)

        Finally
            If (_Connection.State = ConnectionState.Open) Then
                _Connection.Close()
                _Connection.Dispose()
            End If
        End Try
        Return _Result
    End Function
#End Region

End Class
