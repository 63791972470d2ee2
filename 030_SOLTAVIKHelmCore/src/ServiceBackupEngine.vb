' Creates, lists, fetches, deletes and counts service-set links, each pairing a parent service
' with a backup service, by calling the matching Helm4DB stored-procedure wrapper. Every method
' builds its own SqlConnection from the HelmData connection string, opens it, makes one Helm4DB
' call and closes the connection in its Finally block, so nothing is shared between calls except
' the CLASS_NAME log tag. A Helm4DB return value of 0 is treated as success. Objects are handed
' back through ByRef parameters, with status in a Result, except GetServiceSetCount, which returns
' a plain Integer. Only SqlException is caught: its errors are logged one by one and turned into
' an Error response, while other exceptions run the Finally block and then propagate to the
' caller.
Imports System.Data.SqlClient
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Data

''' <summary>
''' Handles the retrieval of <see cref="ServiceBackup"/>.
''' </summary>
''' <remarks>
''' <seealso cref="ServiceEngine.GetBackupServices" />
''' <seealso cref="ServiceEngine.GetBackupService" />
''' <seealso cref="ServiceBackup" />
''' </remarks>
Friend NotInheritable Class ServiceBackupEngine

#Region " Declarations "

  'Defines the Class Name string to be used for logging purposes.
  Private Const CLASS_NAME As String = "ServiceBackupEngine"

#End Region

#Region " Constructors (Disabled) "

  ''' <summary>
  ''' The static constructor used to initialize class level variables the first time the object is created.
  ''' </summary>
  Shared Sub New()
    ' Shared constructor, so this log line is written once, before the class is first used, not on
    ' every call.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
  End Sub

#End Region

  ''' <summary>
  ''' Links the backup service ServiceRef to the parent ServiceId. On success it builds
  ''' BackupServiceRef from ServiceRef's fields, with ServiceId as the parent, without reading the
  ''' row back from the database. ServiceRef must not be Nothing, because its ServiceId is read
  ''' before the database call.
  ''' </summary>
  Friend Shared Function Create(ByVal ServiceId As Integer, ByRef ServiceRef As Service, ByRef BackupServiceRef As ServiceBackup) As Result

    Dim result As Result = New Result
    Dim connection As New SqlConnection
    ' One UtcNow value is captured so that the ticks sent to the database and the creation and
    ' modified dates of the returned object are identical. GetBackups and GetBackup rebuild these
    ' dates from the stored tick count with DateTimeKind.Utc, so the value round-trips exactly.
    Dim DateValue As DateTime = DateTime.UtcNow
    Dim FunctionReturnValue As Integer
    Dim tempServiceBackupId As Integer

    '  Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create Service Set data on the database.")
    '  Set the connection string.
    connection.ConnectionString = HelmData.GetInstance.GetConnStr
    Try
      '  Attempt to open a connection and execute the stored procedure.
      connection.Open()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Executing stored procedure ServiceSetAdd with parameters (@ServiceId: {0}, @BackupServiceId: {1}).", _
                                                                      ServiceId, ServiceRef.ServiceId))
      ' Arguments are ordered as parent id, then backup id, then the timestamp as a Long tick
      ' count. Any nonzero return skips the success branch, which leaves the Result as constructed
      ' with no response set and leaves BackupServiceRef unchanged.
      FunctionReturnValue = Helm4DB.ServiceSetAdd(connection, ServiceId, ServiceRef.ServiceId, DateValue.Ticks, tempServiceBackupId)
      If FunctionReturnValue = 0 Then
        '  Log this debug information.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "The stored procedure ServiceSetAdd executed successfully.")
        '  Sets the individual status code.
        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceSetAdd")
        '   Update the output object.
        BackupServiceRef = New ServiceBackup(ServiceRef.ServiceId, ServiceId, _
                ServiceRef.ServerId, ServiceRef.Name, ServiceRef.FriendlyName, ServiceRef.ProviderGuid, ServiceRef.Type.Code, _
                ServiceRef.Type.Code, ServiceRef.Version, ServiceRef.IsInstalled, _
                ServiceRef.ProviderFriendlyName, ServiceRef.IsIpRequired, DateValue, DateValue)
        ' The new object's Key is put in the result value so the caller can identify the link it
        ' just created.
        result.SetString(BackupServiceRef.Key)
      End If
    Catch sError As SqlException
      '  Log the error information.
      Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "The stored procedure ServiceSetAdd failed with the following exceptions...")
      ' Same resource identifier and message key as the success response, but with Error status.
      ' Details of each SqlError go only to the log, while AdvancedErrors below receives only the
      ' stack trace.
      result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceSetAdd")
      For Each sqlErr As SqlError In sError.Errors
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
      Next
      result.AdvancedErrors = String.Format("An exception occurred while attempting to create a Service Set: {0}", sError.StackTrace)
    Finally
      '   Ensure that the connection is closed and disposed.
      If connection.State = ConnectionState.Open Then
        ' Close and Dispose run only when the connection reached the Open state, so a failure
        ' inside Open itself skips both calls.
        connection.Close()
        connection.Dispose()
      End If
    End Try
    Return result

  End Function

  ''' <summary>
  ''' Appends one ServiceBackup per returned row to ServiceBackupsRef. The caller must pass a
  ''' collection that already exists. It is never cleared here, so existing items stay, and calling
  ''' twice with the same collection adds the same backups twice.
  ''' </summary>
  Friend Shared Function GetBackups(ByVal ServiceId As Integer, ByRef ServiceBackupsRef As ServiceBackupCollection) As Result

    Dim result As Result = New Result
    Dim connection As New SqlConnection
    Dim FunctionReturnValue As Integer
    ' Starts as Nothing so the Finally block disposes a reader only if the Helm4DB call actually
    ' produced one.
    Dim currentReader As IDataReader = Nothing
    Dim backup As ServiceBackup = Nothing

    '  Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackups", "Attempting to retrieve Backup Services from the database.")
    '  Set the connection string.
    connection.ConnectionString = HelmData.GetInstance.GetConnStr
    Try
      '  Attempt to open a connection and execute the stored procedure.
      connection.Open()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackups", String.Format("Executing stored procedure BackupServicesGet with parameters (@ServiceId: {0}).", ServiceId))
      ' The reader used below comes from this call through its last argument. It is read only when
      ' the call returns 0.
      FunctionReturnValue = Helm4DB.ServiceSetsGet(connection, ServiceId, currentReader)
      If FunctionReturnValue = 0 Then
        ' No rows leaves the collection unchanged and still produces a Success response, so an
        ' empty list is not an error.
        While currentReader.Read
          '  Add a new ServiceBackup object to the ServiceBackup Collection.
          Dim tempServiceId As Integer = CType(currentReader.Item("ServiceId"), Integer)
          Dim tempParentServiceId As Integer = CType(currentReader.Item("ParentServiceId"), Integer)
          Dim tempServerId As Integer = CType(currentReader.Item("ServerId"), Integer)
          Dim tempName As String = CType(currentReader.Item("Name"), String)
          Dim tempFriendlyName As String = CType(currentReader.Item("FriendlyName"), String)
          Dim tempProviderGuid As Guid = CType(currentReader.Item("ProviderGuid"), Guid)
          Dim tempProviderTypeCode As Integer = CType(currentReader.Item("ProviderTypeCode"), Integer)
          ' The column OnlineServiceTypeCode supplies the service type code, while
          ' ProviderTypeCode supplies the provider type code, in that constructor order.
          Dim tempServiceTypeCode As Integer = CType(currentReader.Item("OnlineServiceTypeCode"), Integer)
          Dim tempVersion As String = CType(currentReader.Item("ProviderVersion"), String)
          Dim tempIsInstalled As Boolean = CType(currentReader.Item("IsInstalled"), Boolean)
          Dim tempProviderFriendlyName As String = CType(currentReader.Item("ProviderFriendlyName"), String)
          Dim tempIsIpRequired As Boolean = CType(currentReader.Item("IsIpRequired"), Boolean)
          ' Dates are stored as Long tick counts, the same value Create writes from
          ' DateValue.Ticks, and are rebuilt here as UTC DateTimes.
          Dim tempCreationDate As DateTime = New DateTime(CType(currentReader.Item("CreationDate"), Long), DateTimeKind.Utc)
          Dim tempLastModifiedDate As DateTime = New DateTime(CType(currentReader.Item("LastModifiedDate"), Long), DateTimeKind.Utc)
          backup = New ServiceBackup(tempServiceId, tempParentServiceId, _
                  tempServerId, tempName, tempFriendlyName, tempProviderGuid, tempProviderTypeCode, _
                  tempServiceTypeCode, tempVersion, tempIsInstalled, _
                  tempProviderFriendlyName, tempIsIpRequired, tempCreationDate, tempLastModifiedDate)
          ServiceBackupsRef.Add(backup)
        End While
        ' The reader is closed once every row has been consumed. The Finally block still disposes
        ' it, which also covers the path where an exception stops the loop partway.
        currentReader.Close()
        '  Log this debug information.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackups", "The stored procedure BackupServicesGet executed successfully.")
        '  Sets the individual status code.
        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=BackupServicesGet")
      End If
    Catch sError As SqlException
      '  Log the error information.
      Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackups", "The stored procedure BackupServicesGet failed with the following exceptions...")
      result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=BackupServicesGet")
      For Each sqlErr As SqlError In sError.Errors
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackups", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
      Next
      result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Backup Services (Service Id: {0}): {1}", ServiceId, sError.StackTrace)
    Finally
      '  Ensure that the connection and reader are closed and disposed.
      If currentReader IsNot Nothing Then currentReader.Dispose()
      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try
    Return result

  End Function

  ''' <summary>
  ''' Fetches the single backup ServiceId under ParentServiceId. If no row matches, ServiceBackupRef
  ''' keeps whatever the caller passed in, but the response is still Success, so the caller has to
  ''' check the reference itself to detect "not found".
  ''' </summary>
  Friend Shared Function GetBackup(ByVal ServiceId As Integer, ByVal ParentServiceId As Integer, ByRef ServiceBackupRef As ServiceBackup) As Result

    Dim result As Result = New Result
    Dim connection As New SqlConnection
    Dim FunctionReturnValue As Integer
    Dim currentReader As IDataReader = Nothing

    '  Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackup", "Attempting to retrieve Backup Service from the database.")
    '  Set the connection string.
    connection.ConnectionString = HelmData.GetInstance.GetConnStr
    Try
      '  Attempt to open a connection and execute the stored procedure.
      connection.Open()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackup", String.Format("Executing stored procedure BackupServiceGet with parameters (@ServiceId: {0}, @ParentServiceId: {1}).", ServiceId, ParentServiceId))
      ' The wrapper takes the parent id before the service id, the reverse of this method's own
      ' parameter order, so keep the two straight when changing either signature.
      FunctionReturnValue = Helm4DB.ServiceSetGet(connection, ParentServiceId, ServiceId, currentReader)
      If FunctionReturnValue = 0 Then
        ' Only the first row is read. Any further rows returned by the procedure are ignored.
        If currentReader.Read Then
          Dim tempServiceId As Integer = CType(currentReader.Item("ServiceId"), Integer)
          Dim tempParentServiceId As Integer = CType(currentReader.Item("ParentServiceId"), Integer)
          Dim tempServerId As Integer = CType(currentReader.Item("ServerId"), Integer)
          Dim tempName As String = CType(currentReader.Item("Name"), String)
          Dim tempFriendlyName As String = CType(currentReader.Item("FriendlyName"), String)
          Dim tempProviderGuid As Guid = CType(currentReader.Item("ProviderGuid"), Guid)
          Dim tempProviderTypeCode As Integer = CType(currentReader.Item("ProviderTypeCode"), Integer)
          Dim tempServiceTypeCode As Integer = CType(currentReader.Item("OnlineServiceTypeCode"), Integer)
          Dim tempVersion As String = CType(currentReader.Item("ProviderVersion"), String)
          Dim tempIsInstalled As Boolean = CType(currentReader.Item("IsInstalled"), Boolean)
          Dim tempProviderFriendlyName As String = CType(currentReader.Item("ProviderFriendlyName"), String)
          Dim tempIsIpRequired As Boolean = CType(currentReader.Item("IsIpRequired"), Boolean)
          Dim tempCreationDate As DateTime = New DateTime(CType(currentReader.Item("CreationDate"), Long), DateTimeKind.Utc)
          Dim tempLastModifiedDate As DateTime = New DateTime(CType(currentReader.Item("LastModifiedDate"), Long), DateTimeKind.Utc)
          '  Update the output object.
          ServiceBackupRef = New ServiceBackup(tempServiceId, tempParentServiceId, _
                  tempServerId, tempName, tempFriendlyName, tempProviderGuid, tempProviderTypeCode, _
                  tempServiceTypeCode, tempVersion, tempIsInstalled, _
                  tempProviderFriendlyName, tempIsIpRequired, tempCreationDate, tempLastModifiedDate)
          ' The explicit Close happens only when a row was found. Otherwise the reader is released
          ' by the Dispose call in the Finally block.
          currentReader.Close()
        End If
        '  Log this debug information.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackup", "The stored procedure BackupServiceGet executed successfully.")
        '  Sets the individual status code.
        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=BackupServiceGet")
      End If
    Catch sError As SqlException
      '  Log the error information.
      Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackup", "The stored procedure BackupServiceGet failed with the following exceptions...")
      result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=BackupServiceGet")
      For Each sqlErr As SqlError In sError.Errors
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBackup", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
      Next
      result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Backup Service (Service Id: {0}, Parent Service Id: {1}): {2}", ServiceId, ParentServiceId, sError.StackTrace)
    Finally
      '  Ensure that the connection and reader are closed and disposed.
      If currentReader IsNot Nothing Then currentReader.Dispose()
      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try
    Return result

  End Function

  ''' <summary>
  ''' Removes the link between ServiceId and BackupServiceId. On success the two ids are echoed back
  ''' in the result string, rather than anything the database returned.
  ''' </summary>
  Friend Shared Function Delete(ByVal ServiceId As Integer, ByVal BackupServiceId As Integer) As Result

    Dim result As Result = New Result
    Dim connection As New SqlConnection
    Dim FunctionReturnValue As Integer
    Dim tempServiceBackupId As Integer

    '  Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Service Set from the database.")
    '  Set the connection string.
    connection.ConnectionString = HelmData.GetInstance.GetConnStr
    Try
      '  Attempt to open a connection and execute the stored procedure.
      connection.Open()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure ServiceSetDelete with parameters (@ServiceId: {0}, @BackupServiceId: {1}).", ServiceId, BackupServiceId))
      FunctionReturnValue = Helm4DB.ServiceSetDelete(connection, ServiceId, BackupServiceId, tempServiceBackupId)
      If FunctionReturnValue = 0 Then
        '   Log this debug information.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure ServiceSetDelete executed successfully.")
        '   Sets the individual status code.
        result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceSetDelete")
        ' The ids are joined with a pipe. For example, ServiceId 12 and BackupServiceId 40 give
        ' "12|40".
        result.SetString(String.Concat(ServiceId, "|", BackupServiceId))
      End If
    Catch sError As SqlException
      '  Log the error information.
      Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure ServiceSetDelete failed with the following exceptions...")
      result.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceSetDelete")
      For Each sqlErr As SqlError In sError.Errors
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
      Next
      result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Service Set: {0}", sError.StackTrace)
    Finally
      '   Ensure that the connection is closed and disposed.
      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try
    Return result

  End Function

  ''' <summary>
  ''' Returns a bare count rather than a Result. ServiceSetCount starts at 0 and is returned as-is
  ''' after the call, so 0 is also the value callers get when the SqlException handler runs before
  ''' any count was assigned.
  ''' </summary>
  Friend Shared Function GetServiceSetCount(ByVal BackupServiceId As Integer) As Integer

    Dim ServiceSetCount As Integer
    Dim FunctionReturnValue As Integer
    Dim connection As New SqlConnection

    '  Log this debug information.
    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceSetCount", "Attempting to retrieve the Service Set Count from the database.")
    '  Set the connection string.
    connection.ConnectionString = HelmData.GetInstance.GetConnStr
    Try
      '  Open the connection.
      connection.Open()
      Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceSetCount", String.Format("Executing stored procedure GetServiceSetCount with parameters (@BackupServiceId: {0}).", BackupServiceId))
      ' The count comes back through the third argument. A nonzero return only skips the debug log
      ' line and does not change what is returned.
      FunctionReturnValue = Helm4DB.GetServiceSetCount(connection, BackupServiceId, ServiceSetCount, 0)
      '  Log this debug information.
      If FunctionReturnValue = 0 Then
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceSetCount", "The stored procedure GetServiceSetCount executed successfully.")
      End If
    Catch sError As SqlException
      '  Log the error information.
      Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceSetCount", "The stored procedure GetServiceSetCount failed with the following exceptions...")
      ' Unlike the other methods, there is no Result here to record the failure in, so the logged
      ' SqlError entries are the only trace of it.
      For Each sqlErr As SqlError In sError.Errors
        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServiceSetCount", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
      Next
    Finally
      '   Ensure that the connection is closed and disposed.
      If connection.State = ConnectionState.Open Then
        connection.Close()
        connection.Dispose()
      End If
    End Try
    ' This value is returned whether the call succeeded, returned nonzero, or raised a
    ' SqlException.
    Return ServiceSetCount

  End Function

End Class
