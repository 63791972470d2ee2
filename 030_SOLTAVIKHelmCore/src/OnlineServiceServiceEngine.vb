Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Text

''' <summary>
''' All members are Shared, and each database method opens and closes its own connection from the
''' HelmData connection string. The response codes set here are 2 for success and 3 for a
''' stored-procedure exception. Create also uses 1 for any other exception.
''' </summary>
Friend NotInheritable Class OnlineServiceServiceEngine

#Region " Private Class Data "

    ''' <summary>
    ''' This name is used as the class label in every log entry written by this class.
    ''' </summary>
    Private Const CLASS_NAME As String = "OnlineServiceServiceEngine"

#End Region

#Region " Class Methods "

    '*******************************************************************************
    '** Shared constructor
    '*******************************************************************************
    Shared Sub New()
        ' A shared constructor runs once, before the class is first used, so this entry is logged
        ' once and not on every call.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub

    '*******************************************************************************
    '** Synopsis: Function which return the number of Services connected to a 
    '**			OnlineServer
    '** Returns : Integer - number of servers
    '*******************************************************************************
    Friend Shared Function GetServicesCount(ByVal IpAddress As String) As Integer
        ' A failed call and an IP address with no services both return 0, so callers cannot tell
        ' the two cases apart.
        Dim Count As Integer = 0
        Dim dummy As Integer
        Dim sqlConn As New SqlClient.SqlConnection
        Dim retCode As Integer
        Dim sqlEC As SqlClient.SqlException
        Dim sqlErr As SqlClient.SqlError

        '** Log the fact that we are searching for services
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServicesCount", String.Format("Attempting to retrieve the number of Online Service Services using the IP Address {0}.", IpAddress))

        '** Set the connection string for the SQL database
        sqlConn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            '** Open the SQL connection
            sqlConn.Open()

            '** Log the fact that we are calling a stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServicesCount", String.Format("Executing stored procedure OnlineServicesSearchByIpAddress with parameters (@IpAddress: {0}).", IpAddress))

            ' Count is not assigned anywhere else in this method, and the value put in dummy is
            ' never used.
            retCode = Helm4DB.OnlineServicesSearchByIpAddress(sqlConn, IpAddress, Count, dummy)
            If retCode = 0 Then
                '** Log that the stored procedure executed successfully
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServicesCount", "The stored procedure OnlineServicesSearchByIpAddress executed successfully.")
            End If

        Catch sqlEC
            '** Log the fact the stored procedure failed 
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServicesCount", "The stored procedure OnlineServicesSearchByIpAddress failed with the following exceptions...")

            '** We have to unravel the error collection manually, one by one 
            '** as this is the only way we have to dump the values...
            For Each sqlErr In sqlEC.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServicesCount", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", sqlErr.Procedure, sqlErr.Number, sqlErr.Message))
            Next

        Finally
            '** Check whether the connection is open
            If (sqlConn.State = ConnectionState.Open) Then
                '** Close the SQL connection
                sqlConn.Close()
                sqlConn.Dispose()
            End If

        End Try

        Return Count
    End Function

    '********************
    '** PUBLIC PROPERTIES
    '********************
    Friend Shared Function GetPublicProperties(ByRef OnlineServiceServiceRef As OnlineServiceService, ByRef OnlineServiceServicesRef As OnlineServiceServiceList) As PublicPropertiesCollection
        ' Builds the public property list that goes with a task for this service. Every service in
        ' the list that has at least one public property adds NetBiosName and IPAddress rows,
        ' keyed by its type code, so these names repeat once per service. Any exception is logged
        ' and the rows collected so far are returned. An empty list gives an empty collection.
        Dim PublicPropertiesRef As New PublicPropertiesCollection
        Dim IsHighlightedBln As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Attempting to retrieve Public Properties for Online Service Service {0}.", OnlineServiceServiceRef.Key))

        Try
            For Each OnlineServiceServiceElem As OnlineServiceService In OnlineServiceServicesRef
                Dim ServiceProperties As ServicePropertyCollection = OnlineServiceServiceElem.Properties.GetPublic()

                ' Count is converted to Boolean, so any non-zero count is true. A service without
                ' public properties adds no rows of its own, but the extension loop below still
                ' runs for it.
                If ServiceProperties.Count Then
                    '** Determine which values we should highlight
                    IsHighlightedBln = (OnlineServiceServiceRef.ServerId = OnlineServiceServiceElem.ServerId)
                    PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, "NetBiosName", OnlineServiceServiceElem.ParentServer.Name, IsHighlightedBln))
                    PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, "IPAddress", OnlineServiceServiceElem.ParentServer.CommunicationIp, IsHighlightedBln))

                    '** Run code
                    For Each ServicePropertyElem As ServiceProperty In ServiceProperties
                        '** Don't add the IP address as we do that differently in OnlineServices...
                        If OnlineServiceServiceRef.ServiceId <> OnlineServiceServiceElem.ServiceId Then
                            ' For the service being described, only its own public properties are
                            ' left out. Its NetBiosName and IPAddress rows above are still added.
                            PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, ServicePropertyElem.Name, ServicePropertyElem.Value, IsHighlightedBln))
                        End If
                    Next
                End If

                '** Look through Online Service Service's Extensions for Properties
                For Each OnlineServiceServiceExtensionElem As ServiceExtension In OnlineServiceServiceElem.Extensions
                    Dim ExtensionProperties As ServicePropertyCollection = OnlineServiceServiceExtensionElem.Properties.GetPublic()

                    If ExtensionProperties.Count Then
                        '** Determine which values we should highlight
                        IsHighlightedBln = (OnlineServiceServiceRef.ServerId = OnlineServiceServiceExtensionElem.ServerId)
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, "NetBiosName", OnlineServiceServiceExtensionElem.ParentServer.Name, IsHighlightedBln))
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, "IPAddress", OnlineServiceServiceExtensionElem.ParentServer.CommunicationIp, IsHighlightedBln))

                        '** Run code
                        For Each ServicePropertyElem As ServiceProperty In ExtensionProperties
                            PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, ServicePropertyElem.Name, ServicePropertyElem.Value, IsHighlightedBln))
                        Next
                    End If
                Next

            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Successfully retrieved Public Properties for OnlineService Service {0}.", OnlineServiceServiceRef.Key))

        Catch ExceptionObj As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("The exception {0} occurred while attempting to retrieve the Public Properties for A OnlineService Service.", ExceptionObj.Message))

        End Try

        Return PublicPropertiesRef
    End Function

    Friend Shared Function GetPublicProperties(ByRef OnlineServiceServiceBackupRef As OnlineServiceServiceBackup, ByRef OnlineServiceServicesRef As OnlineServiceServiceList) As PublicPropertiesCollection
        ' This overload highlights rows whose ServerId matches the backup's ServerId. The
        ' highlight is computed again for each extension. The ServiceId filter applies to
        ' extension properties rather than to service properties.
        Dim PublicPropertiesRef As New PublicPropertiesCollection
        Dim IsHighlightedBln As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Attempting to retrieve Public Properties for Online Service Service Backup {0}.", OnlineServiceServiceBackupRef.Key))

        Try
            For Each OnlineServiceServiceElem As OnlineServiceService In OnlineServiceServicesRef
                Dim ServiceProperties As ServicePropertyCollection = OnlineServiceServiceElem.Properties.GetPublic()

                If ServiceProperties.Count Then
                    '** Determine which values we should highlight
                    IsHighlightedBln = (OnlineServiceServiceElem.ServerId = OnlineServiceServiceBackupRef.ServerId)
                    PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, "NetBiosName", OnlineServiceServiceElem.ParentServer.Name, IsHighlightedBln))
                    PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, "IPAddress", OnlineServiceServiceElem.ParentServer.CommunicationIp, IsHighlightedBln))

                    '** Run code
                    For Each ServicePropertyElem As ServiceProperty In ServiceProperties
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, ServicePropertyElem.Name, ServicePropertyElem.Value, IsHighlightedBln))
                    Next
                End If

                '** Look through Online Service Service's Extensions for Properties
                For Each OnlineServiceServiceExtensionElem As ServiceExtension In OnlineServiceServiceElem.Extensions
                    Dim ExtensionProperties As ServicePropertyCollection = OnlineServiceServiceExtensionElem.Properties.GetPublic()

                    If ExtensionProperties.Count Then
                        '** Determine which values we should highlight
                        IsHighlightedBln = (OnlineServiceServiceExtensionElem.ServerId = OnlineServiceServiceBackupRef.ServerId)
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, "NetBiosName", OnlineServiceServiceExtensionElem.ParentServer.Name, IsHighlightedBln))
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, "IPAddress", OnlineServiceServiceExtensionElem.ParentServer.CommunicationIp, IsHighlightedBln))

                        For Each ServicePropertyElem As ServiceProperty In ExtensionProperties
                            '** Don't add the IP address as we do that differently in OnlineServices...
                            If OnlineServiceServiceBackupRef.ServiceId <> OnlineServiceServiceExtensionElem.ServiceId Then
                                ' Properties of the extension whose ServiceId equals the backup's
                                ' are left out. Its NetBiosName and IPAddress rows above are still
                                ' added.
                                PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, ServicePropertyElem.Name, ServicePropertyElem.Value, IsHighlightedBln))
                            End If
                        Next
                    End If
                Next
            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Successfully retrieved Public Properties for Service Service Backup {0}.", OnlineServiceServiceBackupRef.Key))

        Catch ExceptionObj As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("The exception {0} occurred while attempting to retrieve the Public Properties for a Service Service Backup.", ExceptionObj.Message))

        End Try

        Return PublicPropertiesRef
    End Function

    Friend Shared Function GetPublicProperties(ByRef OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension, ByRef OnlineServiceServicesRef As OnlineServiceServiceList) As PublicPropertiesCollection
        ' This overload mirrors the backup overload, but matches ServerId and ServiceId against
        ' the given extension.
        Dim PublicPropertiesRef As New PublicPropertiesCollection
        Dim IsHighlightedBln As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Attempting to retrieve Public Properties for Service Extension {0}.", OnlineServiceServiceExtensionRef.Key))

        Try
            For Each OnlineServiceServiceElem As OnlineServiceService In OnlineServiceServicesRef
                Dim ServiceProperties As ServicePropertyCollection = OnlineServiceServiceElem.Properties.GetPublic()

                If ServiceProperties.Count Then
                    '** Determine which values we should highlight
                    IsHighlightedBln = (OnlineServiceServiceElem.ServerId = OnlineServiceServiceExtensionRef.ServerId)
                    PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, "NetBiosName", OnlineServiceServiceElem.ParentServer.Name, IsHighlightedBln))
                    PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, "IPAddress", OnlineServiceServiceElem.ParentServer.CommunicationIp, IsHighlightedBln))

                    '** Run code
                    For Each ServicePropertyElem As ServiceProperty In ServiceProperties
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceElem.Type.Code, ServicePropertyElem.Name, ServicePropertyElem.Value, IsHighlightedBln))
                    Next
                End If

                '** Look through Online Service Service's Extensions for Properties
                For Each OnlineServiceServiceExtensionElem As ServiceExtension In OnlineServiceServiceElem.Extensions
                    Dim ExtensionProperties As ServicePropertyCollection = OnlineServiceServiceExtensionElem.Properties.GetPublic()

                    If ExtensionProperties.Count Then
                        '** Determine which values we should highlight
                        IsHighlightedBln = (OnlineServiceServiceExtensionElem.ServerId = OnlineServiceServiceExtensionRef.ServerId)
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, "NetBiosName", OnlineServiceServiceExtensionElem.ParentServer.Name, IsHighlightedBln))
                        PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, "IPAddress", OnlineServiceServiceExtensionElem.ParentServer.CommunicationIp, IsHighlightedBln))

                        For Each ServicePropertyElem As ServiceProperty In ExtensionProperties
                            '** Don't add the IP address as we do that differently in OnlineServices...
                            If OnlineServiceServiceExtensionRef.ServiceId <> OnlineServiceServiceExtensionElem.ServiceId Then
                                ' The extension being described keeps its NetBiosName and
                                ' IPAddress rows. Only its own public properties are left out.
                                PublicPropertiesRef.Add(New PublicProperty(OnlineServiceServiceExtensionElem.Type.Code, ServicePropertyElem.Name, ServicePropertyElem.Value, IsHighlightedBln))
                            End If
                        Next
                    End If
                Next
            Next
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("Successfully retrieved Public Properties for Service Extension {0}.", OnlineServiceServiceExtensionRef.Key))

        Catch ExceptionObj As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetPublicProperties", String.Format("The exception {0} occurred while attempting to retrieve the Public Properties for A Service Extension.", ExceptionObj.Message))

        End Try

        Return PublicPropertiesRef
    End Function

    '*******************************************************************************
    '** Synopsis: The Create function generates an OnlineServiceService from the 
    '**     passed in Online Service object and Service object. For each Service Extension, 
    '**     it will also generate an OnlineServiceServiceExtension. For each Backup Service, 
    '**     it will also generate an OnlineServiceServiceBackup.
    '**
    '** Returns : Result - This object contains a response object which represents 
    '**                    the success of failure of this procedure.
    '*******************************************************************************
    Friend Shared Function Create(ByRef ServiceRef As Service, _
                                  ByRef OnlineServiceRef As OnlineService, _
                                  ByRef OnlineServiceServiceRef As OnlineServiceService) As Result

        '** Declare the result object
        Dim OnlineServiceServiceResultRef As Result = Nothing
        Dim ExtensionResultRef As Result = Nothing
        ' One timestamp is used for both CreationDate and LastModifiedDate, so a new record starts
        ' with the two equal.
        Dim CreationDateUtc As Date = System.DateTime.UtcNow
        Dim BackupResultRef As Result = Nothing
        Dim IpServicePropertyRef As ServiceProperty = Nothing
        ' This placeholder is stored when the service has no IpAddress property, the address is
        ' not found in SystemSetting.IpAddresses, or the address is not marked dedicated. Only a
        ' dedicated address replaces it.
        Dim IpAddressStr As String = "!$%NULL%$!"
        Dim IpAddressObj As InternetProtocolAddress = Nothing
        Dim OnlineServiceServiceExtensionRef As OnlineServiceServiceExtension = Nothing
        Dim OnlineServiceServiceBackupRef As OnlineServiceServiceBackup = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Attempting to create an Online Service Service.")
        '** Get the serivces IP address
        IpServicePropertyRef = ServiceRef.GetProperty("IpAddress")

        If Not IpServicePropertyRef Is Nothing Then
            '** Get the IP address data
            IpAddressObj = SystemSetting.IpAddresses.Entry(IpServicePropertyRef.Value)

            '** Make sure the IP address was retrieved and is for dedicated use
            If Not IpAddressObj Is Nothing AndAlso _
               IpAddressObj.IsDedicated Then
                '** Set the ip address for this new object
                IpAddressStr = IpAddressObj.Ip
            End If
        End If

        ' The IP lookup above runs outside this Try, so an exception there propagates to the
        ' caller instead of becoming a failure Result.
        Try
            '** Create a new Service object
            OnlineServiceServiceRef = New OnlineServiceService(OnlineServiceRef.OnlineServiceId, _
                                                               ServiceRef.ServiceId, _
                                                               IpAddressStr, _
                                                               ServiceRef.ServerId, _
                                                               ServiceRef.Name, _
                                                               ServiceRef.FriendlyName, _
                                                               ServiceRef.ProviderGuid, _
                                                               ServiceRef.Type.Code, _
                                                               ServiceRef.OnlineServiceType.Code, _
                                                               ServiceRef.Version, _
                                                               ServiceRef.IsInstalled, _
                                                               ServiceRef.ProviderFriendlyName, _
                                                               ServiceRef.IsIpRequired, _
                                                               CreationDateUtc, _
                                                               CreationDateUtc)

            '** This object is new so we should set isnew to true
            OnlineServiceServiceRef.IsNew = True

            '** Optimistically save the service to the database
            OnlineServiceServiceResultRef = OnlineServiceServiceRef.Save()

            ' Save runs the add path here because IsNew was set just before. The new service is
            ' added to OnlineServiceRef.Services only when that save succeeds. On failure, Save's
            ' Result is returned unchanged and no extensions or backups are created.
            If OnlineServiceServiceResultRef.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully created Online Service Service (Online Service Id: {0}, Service Id: {1}).", OnlineServiceServiceRef.OnlineServiceId, OnlineServiceServiceRef.ServiceId))

                '** Add this service to the OnlineService's Services Collection
                OnlineServiceRef.Services.Add(OnlineServiceServiceRef)

                '** Loop through each extension and "create" it...
                For Each ServiceExtensionRef As ServiceExtension In ServiceRef.Extensions
                    '** Attempt to create the association between the Online Service 
                    ExtensionResultRef = OnlineServiceServiceExtensionEngine.Create(ServiceExtensionRef, OnlineServiceRef, OnlineServiceServiceExtensionRef)

                    '** Check the status of the create operation
                    If ExtensionResultRef.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Successfully associated the Online Service Id {0} with the Service Extension Id {1}.", OnlineServiceRef.OnlineServiceId, ServiceExtensionRef.ServiceId))

                        '** Add this service to the OnlineService's Services Collection
                        OnlineServiceServiceRef.Extensions.Add(OnlineServiceServiceExtensionRef)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to associate the Online Service Id {0} with the Service Extension Id {1}.", OnlineServiceRef.OnlineServiceId, ServiceExtensionRef.ServiceId))

                        '** Append the result object
                        OnlineServiceServiceResultRef.AppendChild(ExtensionResultRef)

                        '** It's important that, if an extension can not be made
                        '** to assocate with a online service then we should totally
                        '** jetison the association with the server. In the event
                        '** that we should sucessfully delete the online service then
                        '** we must break out of this loop...
                        ExtensionResultRef = OnlineServiceRef.Delete()

                        '** Append the result object
                        OnlineServiceServiceResultRef.AppendChild(ExtensionResultRef)

                        ' OnlineServiceRef.Delete() has already been called at this point, so no
                        ' further extensions are attempted. The failure results appended to the
                        ' Result keep the backup step below from running, because backups are only
                        ' created when AllStatus is Success.
                        Exit For
                    End If
                Next

                '** If nothing failed in the extension creation loop
                '** resume...
                If OnlineServiceServiceResultRef.AllStatus = ResponseStatus.Success Then
                    '** See if we have any backups to create
                    If ServiceRef.Backups.Count Then
                        ' A failed backup is appended to the Result and stops the loop. Backups
                        ' created before it stay in OnlineServiceServiceRef.Backups and are not
                        ' undone.
                        For Each ServiceBackupRef As ServiceBackup In ServiceRef.Backups
                            '** Attempt to create the association between the online serivce and service
                            BackupResultRef = OnlineServiceServiceBackup.Create(OnlineServiceServiceRef, ServiceBackupRef, OnlineServiceServiceBackupRef)

                            '** Check the status of the create operation
                            If BackupResultRef.Status = ResponseStatus.Success Then
                                '** Add this service to the Online Service's Services Collection
                                OnlineServiceServiceRef.Backups.Add(OnlineServiceServiceBackupRef)
                            Else
                                '** Append this object to the Result
                                OnlineServiceServiceResultRef.AppendChild(BackupResultRef)
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Failed to create Online Service Service (Online Service Id: {0}, Service Id: {1}).", OnlineServiceRef.OnlineServiceId, ServiceRef.ServiceId))
            End If

        Catch ExceptionObj As Exception
            '** Log that we've failed...
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to create an Online Service Service.", ExceptionObj.Message))

            '** Create the response object
            OnlineServiceServiceResultRef = New Result
            ' The exception path replaces the whole Result. Child results appended before the
            ' exception are lost. Objects already added to OnlineServiceRef.Services or to the
            ' extension and backup collections stay there.
            OnlineServiceServiceResultRef.SetResponse(ResponseStatus.Failure, _
                                                      1, _
                                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                      "Generic")

            ' AdvancedErrors receives the stack trace. The exception message appears only in the
            ' log entry above.
            OnlineServiceServiceResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to create an Online Service Service: {0}.", _
                                                                         ExceptionObj.StackTrace)

        End Try

        Return OnlineServiceServiceResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: The GetService function retrieves an OnlineServiceService from 
    '**           the database given an OnlineServiceId and ServiceId.
    '**
    '** Inputs: 
    '**     ByVal OnlineServiceId As Integer - The OnlineServiceId we are interested in
    '**     ByVal ServiceId As Integer       - The ServiceId we are interested in
    '**
    '**
    '** Returns : Result - This object contains a response object which represents 
    '**                    the success of failure of this procedure.
    '*******************************************************************************
    Friend Shared Function GetService(ByVal OnlineServiceId As Integer, _
                                      ByVal ServiceId As Integer, _
                                      ByRef OnlineServiceServiceRef As OnlineServiceService) As Result

        ' Reads one record by the OnlineServiceId and ServiceId pair into OnlineServiceServiceRef.
        ' The Result reports whether the procedure ran, not whether a record was found.
        Dim ResultRef As New Result
        Dim SqlConnRef As New SqlClient.SqlConnection()
        Dim SqlDRRef As IDataReader = Nothing
        Dim RetCode As Integer
        Dim SqlEC As SqlClient.SqlException
        Dim SqlError As SqlClient.SqlError
        Dim CreationDateUtc As Date
        Dim LastModifiedDateUtc As Date
        Dim ProviderGuidGuid As Guid

        '** Log the fact that we are loading an Online Service Service from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", "Attempting to retrieve an Online Service Service from the database.")

        '** Set the connection object's connection string
        SqlConnRef.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        Try
            '** Open the SQL connection
            SqlConnRef.Open()

            '** Log the fact that we are calling a stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", String.Format("Executing stored procedure OnlineServiceServiceGet with parameters (@OnlineServiceId: {0}, @ServiceId: {1}).", OnlineServiceId, ServiceId))

            RetCode = Helm4DB.OnlineServiceServiceGet(SqlConnRef, OnlineServiceId, ServiceId, SqlDRRef)

            ' A non-zero RetCode without an exception leaves ResultRef as a new Result with no
            ' response set.
            If RetCode = 0 Then
                ' Only the first row is read. When there is no row, the method still reports
                ' Success and OnlineServiceServiceRef keeps whatever the caller passed in.
                If SqlDRRef.Read Then
                    ' Dates are stored as Int64 tick counts and rebuilt as UTC values. A tick is
                    ' 100 ns, so one day is 864,000,000,000 ticks. A DBNull in any column makes
                    ' these conversions throw InvalidCastException. That exception is not a
                    ' SqlException, so it leaves the method after the Finally block.
                    OnlineServiceServiceRef = _
                        New OnlineServiceService( _
                            CInt(SqlDRRef("OnlineServiceId")), _
                            CInt(SqlDRRef("ServiceId")), _
                            CStr(SqlDRRef("IpAddress")), _
                            CInt(SqlDRRef("ServerId")), _
                            CStr(SqlDRRef("Name")), _
                            CStr(SqlDRRef("FriendlyName")), _
                            CType(SqlDRRef("ProviderGuid"), Guid), _
                            CInt(SqlDRRef("ProviderTypeCode")), _
                            CInt(SqlDRRef("OnlineServiceTypeCode")), _
                            CStr(SqlDRRef("ProviderVersion")), _
                            CBool(SqlDRRef("IsInstalled")), _
                            CStr(SqlDRRef("ProviderFriendlyName")), _
                            CBool(SqlDRRef("IsIpRequired")), _
                            New Date(CLng(SqlDRRef("CreationDate")), DateTimeKind.Utc), _
                            New Date(CLng(SqlDRRef("LastModifiedDate")), DateTimeKind.Utc))
                End If

                '** Close the data reader
                SqlDRRef.Close()

                '** Log that the stored procedure executed successfully
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", "The stored procedure OnlineServiceServiceGet executed successfully.")

                '** Set the response with success
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=OnlineServiceServiceGet")
            End If
        Catch SqlEC
            '** Log the fact the stored procedure failed 
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", "The stored procedure OnlineServiceServiceGet failed with the following exceptions...")

            '** Set the response header
            ResultRef.SetResponse(ResponseStatus.Failure, _
                                  3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServiceServiceGet")

            '** We have to unravel the error collection manually, one by one 
            '** as this is the only way we have to dump the values...
            For Each SqlError In SqlEC.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetService", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ResultRef.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve an Online Service Service: {0}", _
                              SqlEC.StackTrace)

        Finally
            '** Check whether we need to close the DataReader
            If (SqlDRRef) IsNot Nothing Then SqlDRRef.Dispose()

            '** Close and dispose the sql connection
            If (SqlConnRef.State = ConnectionState.Open) Then
                SqlConnRef.Close()
                SqlConnRef.Dispose()
            End If

        End Try

        '** Return the result object
        Return ResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: Function which will return all the Services in database on an 
    '**         Online Service
    '** Returns : Result object representing success or failure of the procedure.
    '*******************************************************************************
    Friend Shared Function GetServices(ByVal OnlineServiceId As Integer, _
                                       ByRef OnlineServiceServicesRef As OnlineServiceServiceList) As Result
        ' Loads every service row for one online service into OnlineServiceServicesRef. Only
        ' SqlException is turned into a failure Result. A DBNull in a converted column raises
        ' InvalidCastException, which propagates to the caller.
        Dim ResultRef As New Result
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SqlDataReader As IDataReader = Nothing
        Dim RetCode As Integer
        Dim SqlEC As SqlClient.SqlException
        Dim SqlError As SqlClient.SqlError
        Dim OnlineServiceServiceRef As OnlineServiceService = Nothing
        Dim CreationDateUtc As Date
        Dim LastModifiedDateUtc As Date
        Dim ProviderGuidGuid As Guid

        '** Log the fact that we are loading Online Service Services from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "Attempting to retrieve Online Service Services from the database.")

        '** Set the connection object's connection string
        SqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        Try
            '** Open the SQL connection
            SqlConnection.Open()

            '** Log the fact that we are calling a stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", String.Format("Executing stored procedure OnlineServiceServicesGet with parameters (@OnlineServiceId: {0}).", OnlineServiceId))

            RetCode = Helm4DB.OnlineServiceServicesGet(SqlConnection, _
                                                       OnlineServiceId, _
                                                       SqlDataReader)

            If RetCode = 0 Then
                ' Rows are appended to the caller's list, which is not cleared first. If a
                ' conversion throws partway through, the rows added before that point remain in
                ' the list.
                While SqlDataReader.Read()
                    OnlineServiceServiceRef = _
                        New OnlineServiceService( _
                            CInt(SqlDataReader("OnlineServiceId")), _
                            CInt(SqlDataReader("ServiceId")), _
                            CStr(SqlDataReader("IpAddress")), _
                            CInt(SqlDataReader("ServerId")), _
                            CStr(SqlDataReader("Name")), _
                            CStr(SqlDataReader("FriendlyName")), _
                            CType(SqlDataReader("ProviderGuid"), Guid), _
                            CInt(SqlDataReader("ProviderTypeCode")), _
                            CInt(SqlDataReader("OnlineServiceTypeCode")), _
                            CStr(SqlDataReader("ProviderVersion")), _
                            CBool(SqlDataReader("IsInstalled")), _
                            CStr(SqlDataReader("ProviderFriendlyName")), _
                            CBool(SqlDataReader("IsIpRequired")), _
                            CDate(New Date(CLng(SqlDataReader("CreationDate")), DateTimeKind.Utc)), _
                            CDate(New Date(CLng(SqlDataReader("LastModifiedDate")), DateTimeKind.Utc)))

                    '** Add the online service service
                    OnlineServiceServicesRef.Add(OnlineServiceServiceRef)
                End While

                '** Close the data reader
                SqlDataReader.Close()

                '** Log that the stored procedure executed successfully
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "The stored procedure OnlineServiceServicesGet executed successfully.")

                '** Set the response with success
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=OnlineServiceServicesGet")
            End If
        Catch SqlEC
            '** Log the fact the stored procedure failed 
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", "The stored procedure OnlineServiceServicesGet failed with the following exceptions...")

            '** Set the response header
            ResultRef.SetResponse(ResponseStatus.Failure, _
                                  3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServiceServicesGet")

            '** We have to unravel the error collection manually, one by one 
            '** as this is the only way we have to dump the values...
            For Each SqlError In SqlEC.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetServices", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ResultRef.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve Online Service Services: {0}", _
                              SqlEC.StackTrace)

        Finally
            '** Check whether we need to close the DataReader
            If (SqlDataReader) IsNot Nothing Then SqlDataReader.Dispose()

            '** Close and dispose the sql connection
            If (SqlConnection.State = ConnectionState.Open) Then
                SqlConnection.Close()
                SqlConnection.Dispose()
            End If

        End Try

        Return ResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: The GetDiskspace function retrieves Diskspace usage information for an 
    '**           Online Service Service from the database given the OnlineServerId and 
    '**           StartDate and EndDate we are interested in.
    '**
    '** Inputs: 
    '**     ByVal StartDate As Date      - Start Date of the period we are interested in.
    '**     ByVal EndDate As Date        - End Date of the period we are interested in.
    '**     ByVal OnlineServiceId As Integer - The OnlineServiceId we are interested in.
    '**     ByVal ServiceId As Integer   - The ServiceId we are interested in.
    '**     ByRef DiskspaceDocumentRef   - Reference to the XML Document the data will be 
    '**                                    written to.
    '**
    '** Returns : Result - This object contains a response object which represents 
    '**                    the success of failure of this procedure.
    '*******************************************************************************
    Friend Shared Function GetDiskspace(ByVal StartDate As Date, ByVal EndDate As Date, _
                                        ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, _
                                        ByRef DiskspaceDocumentRef As Xml.XmlDocument) As Result
        ' The disk space report for one service over a date range is written into
        ' DiskspaceDocumentRef under a "diskspace" root.
        Dim ResultRef As New Result
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SqlDataReader As IDataReader = Nothing
        Dim RetCode As Integer
        Dim ListElement As Xml.XmlElement = Nothing
        Dim dsUSageElement As Xml.XmlElement = Nothing
        Dim XmlAttributeRef As Xml.XmlAttribute = Nothing
        Dim SqlEC As SqlClient.SqlException
        Dim SqlError As SqlClient.SqlError

        '** Log the fact that we are getting the Diskspace from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "Attempting to retrieve Online Service Service Diskspace usage from the database.")

        '** Set the connection object's connection string
        SqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        Try
            '*******************************************************
            '** Create the XML Response Object representing the List
            '*******************************************************
            ListElement = DiskspaceDocumentRef.CreateElement("diskspace")

            '** Open the SQL connection
            SqlConnection.Open()

            '** Log the fact that we are calling a stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Executing stored procedure OnlineServiceServiceDiskspaceGet with parameters (@StartDate: {0}, @EndDate: {1}, @OnlineServiceId: {2}, @ServiceId: {3}).", StartDate, EndDate, OnlineServiceId, ServiceId))

            ' Dates go to the procedure as tick counts, in the same unit the usage rows return.
            RetCode = Helm4DB.OnlineServiceServiceDiskspaceGet(SqlConnection, _
                                                               StartDate.Ticks, _
                                                               EndDate.Ticks, _
                                                               OnlineServiceId, _
                                                               ServiceId, _
                                                               SqlDataReader)

            ' The list element is attached to the document only when the call returns 0, and only
            ' after every row is read. DiskspaceDocumentRef must not have a root element yet. An
            ' XmlDocument takes a single root, so a second AppendChild on the same document
            ' throws.
            If (RetCode = 0) Then

                ' Each row becomes one child element. For example, a row with ServiceId 5 and
                ' 1048576 bytes used gives <diskspace_usage date="<ticks>" serviceid="5"
                ' used_bytes="1048576"/>. No rows give an empty <diskspace/> root.
                While SqlDataReader.Read()
                    '** Create the Diskspace object.
                    dsUSageElement = DiskspaceDocumentRef.CreateElement("diskspace_usage")

                    '** Add the Date attribute.
                    XmlAttributeRef = DiskspaceDocumentRef.CreateAttribute("date")
                    ' The date attribute holds the raw tick count, not a formatted date, so
                    ' readers must convert it back with New Date(ticks).
                    XmlAttributeRef.Value = CLng(SqlDataReader("RetrievalDate")).ToString
                    dsUSageElement.Attributes.Append(XmlAttributeRef)

                    '** Add the ServiceId attribute
                    XmlAttributeRef = DiskspaceDocumentRef.CreateAttribute("serviceid")
                    XmlAttributeRef.Value = CInt(SqlDataReader("ServiceId")).ToString
                    dsUSageElement.Attributes.Append(XmlAttributeRef)

                    '** Add the used bytes attribute
                    XmlAttributeRef = DiskspaceDocumentRef.CreateAttribute("used_bytes")
                    XmlAttributeRef.Value = CLng(SqlDataReader("BytesUsed")).ToString
                    dsUSageElement.Attributes.Append(XmlAttributeRef)

                    '** Add the usage element to the list
                    ListElement.AppendChild(dsUSageElement)
                End While

                '** Add the response object to the document
                DiskspaceDocumentRef.AppendChild(ListElement)

                '** Close the data reader
                SqlDataReader.Close()

                '** Log that the stored procedure executed successfully
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "The stored procedure OnlineServiceServiceDiskspaceGet executed successfully.")

                '** Set the response with success
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=OnlineServiceServiceDiskspaceGet")
            End If
        Catch SqlEC
            '** Log the fact the stored procedure failed 
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", "The stored procedure OnlineServiceServiceDiskspaceGet failed with the following exceptions...")

            '** Set the response header
            ResultRef.SetResponse(ResponseStatus.Failure, _
                                  3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServiceServiceDiskspaceGet")

            '** We have to unravel the error collection manually, one by one 
            '** as this is the only way we have to dump the values...
            For Each SqlError In SqlEC.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetDiskspace", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ResultRef.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve the Diskspace usage for an Online Service Service: {0}", _
                              SqlEC.StackTrace)

        Finally
            '** Check whether we need to close the DataReader
            If (SqlDataReader) IsNot Nothing Then SqlDataReader.Dispose()

            '** Close and dispose the sql connection
            If (SqlConnection.State = ConnectionState.Open) Then
                SqlConnection.Close()
                SqlConnection.Dispose()
            End If

        End Try

        '** Return the result object
        Return ResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: The GetBandWidth function retrieves BandWidth usage information for service 
    '**           Online Service Service from the database given the OnlineServerId and 
    '**           StartDate and EndDate we are interested in.
    '**
    '** Inputs: 
    '**     ByVal StartDate As Date      - Start Date of the period we are interested in.
    '**     ByVal EndDate As Date        - End Date of the period we are interested in.
    '**     ByVal OnlineServiceId As Integer - The OnlineServiceId we are interested in.
    '**     ByVal ServiceId As Integer   - The ServiceId we are interested in.
    '**     ByRef BandWidthDocumentRef   - Reference to the XML Document the data will be 
    '**                                    written to.
    '**
    '** Returns : Result - This object contains a response object which represents 
    '**                    the success of failure of this procedure.
    '*******************************************************************************
    Friend Shared Function GetBandWidth(ByVal StartDate As Date, ByVal EndDate As Date, _
                                      ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, _
                                      ByRef BandWidthDocumentRef As Xml.XmlDocument) As Result
        ' The bandwidth report for one service over a date range is written into
        ' BandWidthDocumentRef under a "bandwidths" root.
        Dim ResultRef As New Result
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SqlDataReader As IDataReader = Nothing
        Dim RetCode As Integer
        Dim ListElement As Xml.XmlElement = Nothing
        Dim bwElement As Xml.XmlElement = Nothing
        Dim XmlAttributeRef As Xml.XmlAttribute = Nothing
        Dim SqlEC As SqlClient.SqlException
        Dim SqlError As SqlClient.SqlError

        '** Log the fact that we are getting the BandWidth from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "Attempting to retrieve Online Service Service Bandwidth from the database.")

        '** Set the connection object's connection string
        SqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

        Try
            '*******************************************************
            '** Create the XML Response Object representing the List
            '*******************************************************
            ListElement = BandWidthDocumentRef.CreateElement("bandwidths")

            '** Open the SQL connection
            SqlConnection.Open()

            '** Log the fact that we are calling a stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Executing stored procedure OnlineServiceServiceBandwidthGet with parameters (@StartDate: {0}, @EndDate: {1}, @OnlineServiceId: {2}, @ServiceId: {3}).", StartDate, EndDate, OnlineServiceId, ServiceId))

            ' The start and end dates are passed as tick counts.
            RetCode = Helm4DB.OnlineServiceServiceBandwidthGet(SqlConnection, _
                                                        StartDate.Ticks, _
                                                        EndDate.Ticks, _
                                                        OnlineServiceId, _
                                                        ServiceId, _
                                                        SqlDataReader)

            ' As with disk space, the "bandwidths" element becomes the document root only on a 0
            ' return. The document passed in must not already have a root element, or AppendChild
            ' throws.
            If (RetCode = 0) Then

                ' Each row gives <bandwidth date="<ticks>" serviceid="..." bytes_in="..."
                ' bytes_out="..."/>. No rows give an empty <bandwidths/> root.
                While SqlDataReader.Read()
                    '** Create the BandWidth object.
                    bwElement = BandWidthDocumentRef.CreateElement("bandwidth")

                    '** Add the Date attribute.
                    XmlAttributeRef = BandWidthDocumentRef.CreateAttribute("date")
                    ' The date attribute holds raw ticks, like the disk space report.
                    XmlAttributeRef.Value = CLng(SqlDataReader("RetrievalDate")).ToString
                    bwElement.Attributes.Append(XmlAttributeRef)

                    '** Add the ServiceId attribute
                    XmlAttributeRef = BandWidthDocumentRef.CreateAttribute("serviceid")
                    XmlAttributeRef.Value = CInt(SqlDataReader("ServiceId")).ToString
                    bwElement.Attributes.Append(XmlAttributeRef)

                    '** Add the bytes in attribute
                    XmlAttributeRef = BandWidthDocumentRef.CreateAttribute("bytes_in")
                    XmlAttributeRef.Value = CLng(SqlDataReader("BytesIn")).ToString
                    bwElement.Attributes.Append(XmlAttributeRef)

                    '** Add the Bytes out Attribute
                    XmlAttributeRef = BandWidthDocumentRef.CreateAttribute("bytes_out")
                    XmlAttributeRef.Value = CLng(SqlDataReader("BytesOut")).ToString
                    bwElement.Attributes.Append(XmlAttributeRef)

                    '** Add the bandwidth element to the list
                    ListElement.AppendChild(bwElement)
                End While

                '** Add the response object to the document
                BandWidthDocumentRef.AppendChild(ListElement)

                '** Close the data reader
                SqlDataReader.Close()

                '** Log that the stored procedure executed successfully
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "The stored procedure OnlineServiceServiceBandwidthGet executed successfully.")

                '** Set the response with success
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=OnlineServiceServiceBandwidthGet")
            End If
        Catch SqlEC
            '** Log the fact the stored procedure failed 
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", "The stored procedure OnlineServiceServiceBandwidthGet failed with the following exceptions...")

            '** Set the response header
            ResultRef.SetResponse(ResponseStatus.Failure, _
                                  3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServiceServiceBandwidthGet")

            '** We have to unravel the error collection manually, one by one 
            '** as this is the only way we have to dump the values...
            For Each SqlError In SqlEC.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "GetBandWidth", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SqlError.Procedure, SqlError.Number, SqlError.Message))
            Next

            ResultRef.AdvancedErrors = _
                String.Format("An exception occurred while attempting to retrieve the Service Bandwidth for an Online Service: {0}", _
                              SqlEC.StackTrace)

        Finally
            '** Check whether we need to close the DataReader
            If (SqlDataReader) IsNot Nothing Then SqlDataReader.Dispose()

            '** Close and dispose the sql connection
            If (SqlConnection.State = ConnectionState.Open) Then
                SqlConnection.Close()
                SqlConnection.Dispose()
            End If

        End Try

        '** Return the result object
        Return ResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: The Save function executes a series of stored procedures to save  
    '**           a Online Service Service object (typically to the Helm4 SQL 
    '**           database).
    '**
    '** Returns : Result - This object contains a response object which represents 
    '**                    the success of failure of this procedure.
    '*******************************************************************************
    Friend Shared Function Save(ByRef OnlineServiceServiceRef As OnlineServiceService) As Result
        '** Create the response object
        Dim ResultRef As New Result
        ' New objects go through OnlineServiceServiceAdd. Existing objects go through
        ' OnlineServiceServiceUpdate, and only when IsDirty is set. The Update path uses
        ' LastModifiedDateUTC, while the Add path uses CreationDateUTC.
        Dim RetCode As Integer
        Dim SqlConnection As New SqlClient.SqlConnection
        Dim SQLEC As SqlClient.SqlException
        Dim SQLError As SqlClient.SqlError
        Dim LogEntryStringBuilder As New StringBuilder

        '** Log the fact that we are saving the Online Service Service to the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "Attempting to save Online Service Service data to the database.")

        '**************************************
        '** Perform add if Online Service Service is marked as new.
        '**************************************

        If OnlineServiceServiceRef.IsNew Then
            '** Set the connection object's connection string
            SqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

            ' Only SqlException is caught here. Any other exception propagates after the Finally
            ' block closes the connection.
            Try
                '** Generate the log entry
                LogEntryStringBuilder.AppendFormat("(@OnlineServiceId: {0}, @ServiceId: {1}, ", OnlineServiceServiceRef.OnlineServiceId, OnlineServiceServiceRef.ServiceId)
                LogEntryStringBuilder.AppendFormat("@IpAddress: {0}, @CreationDate: {1})", OnlineServiceServiceRef.IpAddressValue, OnlineServiceServiceRef.CreationDateUTC.Ticks)

                '** Open the SQL connection
                SqlConnection.Open()

                '** Log the fact that we are calling a stored procedure
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServiceServiceAdd with parameters {0}.", LogEntryStringBuilder.ToString))

                RetCode = Helm4DB.OnlineServiceServiceAdd(SqlConnection, OnlineServiceServiceRef.OnlineServiceId, OnlineServiceServiceRef.ServiceId, OnlineServiceServiceRef.IpAddressValue, OnlineServiceServiceRef.CreationDateUTC.Ticks, 0)

                ' On success the object's Key is stored in the Result as a string, for the caller
                ' to read back.
                If RetCode = 0 Then
                    '** Log that the stored procedure executed successfully
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceServiceAdd executed successfully.")

                    '** Set the response with success
                    ResultRef.SetResponse(ResponseStatus.Success, _
                                          2, _
                                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                          "Generic", _
                                          "storedprocedurename=OnlineServiceServiceAdd")

                    '** Add the object's key to the result object
                    ResultRef.SetString(OnlineServiceServiceRef.Key)

                    '** The record now exists, so later saves take the update path
                    OnlineServiceServiceRef.IsNew = False
                End If

            Catch SQLEC
                '** Log the fact the stored procedure failed 
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceServiceAdd failed with the following exceptions...")

                '** Set the response header
                ResultRef.SetResponse(ResponseStatus.Failure, _
                                      3, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=OnlineServiceServiceAdd")

                '** We have to unravel the error collection manually, one by one 
                '** as this is the only way we have to dump the values...
                For Each SQLError In SQLEC.Errors
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLError.Procedure, SQLError.Number, SQLError.Message))
                Next

                ResultRef.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to add an Online Service Service: {0}", _
                                  SQLEC.StackTrace)

            Finally
                '** Close and dispose the sql connection
                If (SqlConnection.State = ConnectionState.Open) Then
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                End If
            End Try
        Else '** Do upate if Service Service is not marked as new and if it is dirty.  
            ' A record that is neither new nor dirty causes no database call. The returned Result
            ' then has no response set.
            If OnlineServiceServiceRef.IsDirty Then
                '** Set the connection object's connection string
                SqlConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr()

                Try
                    '** Generate the log entry
                    LogEntryStringBuilder.AppendFormat("(@OnlineServiceId: {0}, @ServiceId: {1}, ", OnlineServiceServiceRef.OnlineServiceId, OnlineServiceServiceRef.ServiceId)
                    ' LastModifiedDateUTC is sent exactly as the object holds it. This method does
                    ' not refresh it, so the caller must set it before saving.
                    LogEntryStringBuilder.AppendFormat("@IpAddress: {0}, @LastModifiedDate: {1})", OnlineServiceServiceRef.IpAddressValue, OnlineServiceServiceRef.LastModifiedDateUTC.Ticks)

                    '** Open the SQL connection
                    SqlConnection.Open()

                    '** Log the fact that we are calling a stored procedure
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Executing stored procedure OnlineServiceServiceUpdate with parameters {0}.", LogEntryStringBuilder.ToString))

                    RetCode = Helm4DB.OnlineServiceServiceUpdate(SqlConnection, _
                                                           OnlineServiceServiceRef.OnlineServiceId, _
                                                           OnlineServiceServiceRef.ServiceId, _
                                                           OnlineServiceServiceRef.IpAddressValue, _
                                                           OnlineServiceServiceRef.LastModifiedDateUTC.Ticks, _
                                                           0)

                    If RetCode = 0 Then
                        '** Log that the stored procedure executed successfully
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceServiceUpdate executed successfully.")

                        '** Set the response with success
                        ResultRef.SetResponse(ResponseStatus.Success, _
                                              2, _
                                              "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                              "Generic", _
                                              "storedprocedurename=OnlineServiceServiceUpdate")

                        '** Add the object's key to the result object
                        ResultRef.SetString(OnlineServiceServiceRef.Key)

                        '** Set is New and is Dirty flag to false
                        OnlineServiceServiceRef.IsNew = False
                        ' IsNew and IsDirty are cleared only after a successful update. A failed
                        ' update leaves the object marked dirty, so a later Save retries the
                        ' update.
                        OnlineServiceServiceRef.IsDirty = False
                    End If

                Catch SQLEC
                    '** Log the fact the stored procedure failed 
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", "The stored procedure OnlineServiceServiceUpdate failed with the following exceptions...")

                    '** Set the response header
                    ResultRef.SetResponse(ResponseStatus.Failure, _
                                          3, _
                                          "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                          "Generic", _
                                          "storedprocedurename=OnlineServiceServiceUpdate")

                    '** We have to unravel the error collection manually, one by one 
                    '** as this is the only way we have to dump the values...
                    For Each SQLError In SQLEC.Errors
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLError.Procedure, SQLError.Number, SQLError.Message))
                    Next

                    ResultRef.AdvancedErrors = _
                        String.Format("An exception occurred while attempting to update an Online Service Service: {0}", _
                                      SQLEC.StackTrace)

                Finally
                    '** Close and dispose the sql connection
                    If (SqlConnection.State = ConnectionState.Open) Then
                        SqlConnection.Close()
                        SqlConnection.Dispose()
                    End If

                End Try
            End If
        End If

        '** Return the result
        Return ResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: The Delete function executes the stored procedure 
    '**           OnlineServiceServiceDelete
    '**
    '** Returns : Result - This object contains a response object which represents 
    '**                    the success of failure of this procedure.
    '*******************************************************************************
    Friend Shared Function Delete(ByRef OnlineServiceServiceRef As OnlineServiceService) As Result

        ' Removes a single online service service row. It reports Success only when the procedure
        ' returns 0. A non-zero return without an exception leaves the Result with no response
        ' set.
        Dim ResultRef As New Result
        Dim SQLConnection As New SqlClient.SqlConnection()
        Dim RetCode As Integer
        Dim SQLEC As SqlClient.SqlException
        Dim SQLError As SqlClient.SqlError

        '** Log the fact that we are deleting the Online Service Service from the database
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Attempting to delete a Online Service's Service from the database.")

        '** Set the connection object's connection string
        SQLConnection.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            '** Open the SQL connection
            SQLConnection.Open()

            '** Log the fact that we are calling a stored procedure
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Executing stored procedure OnlineServiceServiceDelete with parameters (@OnlineServiceId: {0}, @ServiceId: {1}).", OnlineServiceServiceRef.OnlineServiceId, OnlineServiceServiceRef.ServiceId))

            ' The row is identified by the OnlineServiceId and ServiceId pair. The in-memory
            ' object and any collection holding it are left unchanged.
            RetCode = Helm4DB.OnlineServiceServiceDelete(SQLConnection, _
                                                         OnlineServiceServiceRef.OnlineServiceId, _
                                                         OnlineServiceServiceRef.ServiceId, _
                                                         0)

            If RetCode = 0 Then
                '** Log that the stored procedure executed successfully
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServiceServiceDelete executed successfully.")

                '** Set the response with success
                ResultRef.SetResponse(ResponseStatus.Success, _
                                      2, _
                                      "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                      "Generic", _
                                      "storedprocedurename=OnlineServiceServiceDelete")
            End If

        Catch SQLEC
            '** Log the fact the stored procedure failed 
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "The stored procedure OnlineServiceServiceDelete failed with the following exceptions...")

            '** Set the response header
            ResultRef.SetResponse(ResponseStatus.Failure, _
                                  3, _
                                  "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                  "Generic", _
                                  "storedprocedurename=OnlineServiceServiceDelete")

            '** We have to unravel the error collection manually, one by one 
            '** as this is the only way we have to dump the values...
            For Each SQLError In SQLEC.Errors
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", SQLError.Procedure, SQLError.Number, SQLError.Message))
            Next

            ResultRef.AdvancedErrors = _
                String.Format("An exception occurred while attempting to delete an Online Service Service: {0}", _
                              SQLEC.StackTrace)

        Finally
            '** Close and dispose the sql connection
            If (SQLConnection.State = ConnectionState.Open) Then
                SQLConnection.Close()
                SQLConnection.Dispose()
            End If

        End Try

        Return ResultRef
    End Function

    '*******************************************************************************
    '** Synopsis: The ExecuteOnlineServiceServiceBackups function is an attempt to 
    '**           backup all Service Backups of a given Online Service Service. Upon 
    '**           the creation of the Online Service it is likely that sub-service 
    '**           services have been created to manage the lower level tasks
    '**           associated with it such as the management of accounts; 
    '**           e.g.; Exchange. This function matches up all Online Services 
    '**           Backup and constructs a collection of tasks for the broker to
    '**           execute
    '*******************************************************************************
    Friend Shared Function ExecuteOnlineServiceServiceBackups(ByRef OnlineServiceServiceRef As OnlineServiceService, _
                                                    ByVal TimeStamp As String) As Result
        ' Runs one broker "Backup" task per entry in OnlineServiceServiceRef.Backups and saves
        ' each returned XML document to disk. The Result returned is the result of the first failed
        ' backup, or of the last backup when none failed.
        ' OnlineServiceServiceRef.Parent must be set, because its Services feed the public
        ' properties and it is attached to each task.
        Dim BrokerResultRef As Result = Nothing
        Dim BrokerTaskResultRef As Result = Nothing
        Dim BrokerTaskRef As Task = Nothing
        Dim BrokerTasksRef As New TaskCollection
        Dim ParameterPropertiesRef As ParameterPropertyCollection = Nothing
        Dim ResultsDocumentRef As Xml.XmlDocument = Nothing
        Dim PathStringBuilder As New StringBuilder
        Dim DirectoryInfoRef As IO.DirectoryInfo = Nothing

        ' Log entries for this method are written under the name ExecuteDomainServiceBackups.
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", _
                    String.Format("Attempting to initiate a backup on the Backup Services of Domain Service {0}.", _
                                    OnlineServiceServiceRef.Key))

        '****************************************
        '** Run this code only is Service Backups exist
        '****************************************
        If OnlineServiceServiceRef.Backups.Count Then
            '************************************
            '** Walk through the backups and create and execute tasks to retrieve the
            '** will probably be an index file but possibly more.
            '************************************
            For Each ServiceBackupRef As ServiceBackup In OnlineServiceServiceRef.Backups
                '************************************
                '** Construct the parameter properites
                '************************************
                '** Initialize the parameter properites collection
                ParameterPropertiesRef = New ParameterPropertyCollection

                '************************************
                '** Add online service specific proerties to the collection
                '************************************
                ParameterPropertiesRef.Add(New ParameterProperty("DomainName", OnlineServiceServiceRef.Name))

                '************************************
                '** Construct the tasks for the Service
                '************************************
                BrokerTaskRef = New Task( _
                                    (BrokerTasksRef.Count + 1).ToString, _
                                    "Backup", _
                                    ServiceBackupRef, _
                                    ParameterPropertiesRef, _
                                    GetPublicProperties(OnlineServiceServiceRef, OnlineServiceServiceRef.Parent.Services))

                '** Set the online service
                BrokerTaskRef.SetOnlineService(OnlineServiceServiceRef.Parent)

                '** Add the task to our collection
                BrokerTasksRef.Add(BrokerTaskRef)

                '************************************
                '** Execute the Broker Tasks
                '************************************
                BrokerTaskResultRef = CoreEngine.GetInstance.ExecuteBrokerTasks(BrokerTasksRef)

                ' Each pass sends the broker a collection holding only the current task, because
                ' the task is removed with RemoveAt(0) at the end of the pass. The task id built
                ' from Count + 1 is therefore always "1". A result counts as usable only when it
                ' is Success and also carries an XML document.
                If (BrokerTaskResultRef.Status = ResponseStatus.Success) AndAlso _
                   (BrokerTaskResultRef.GetXml IsNot Nothing) Then
                    '** Set the results document
                    ResultsDocumentRef = BrokerTaskResultRef.GetXml

                    '*********************************************
                    '** Create the backup directory if it does not exist
                    '*********************************************
                    '** Start by creating the backup path
                    PathStringBuilder.Append(Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "BackUpPath"))
                    ' The path is BackUpPath\<parent name>\<provider GUID in upper case>, and
                    ' TimeStamp\data.xml is added after it. For example, BackUpPath "D:\Backups"
                    ' and parent "example.com" give
                    ' "D:\Backups\example.com\<GUID>\<TimeStamp>\data.xml". TimeStamp must be a
                    ' valid folder name.
                    PathStringBuilder.AppendFormat("\{0}\{1}", OnlineServiceServiceRef.Parent.Name, ServiceBackupRef.ProviderGuid.ToString.ToUpper)

                    '** Create a directory info object
                    DirectoryInfoRef = New IO.DirectoryInfo(PathStringBuilder.ToString)

                    '** If the directory is there then everything is just peachy
                    If DirectoryInfoRef.Exists = False Then DirectoryInfoRef.Create()

                    '** Create the output folder
                    DirectoryInfoRef.CreateSubdirectory(TimeStamp)

                    '** Append the file
                    PathStringBuilder.AppendFormat("\{0}\data.xml", TimeStamp)

                    ' Only IOException is caught around the save; it is logged and fails the result.
                    ' Any other exception propagates, as do errors from creating the directories
                    ' above, which sit outside this Try. DirectoryInfo.Create also creates missing
                    ' parent folders. XmlDocument.Save overwrites an existing data.xml for the
                    ' same TimeStamp.
                    Try
                        '** Save the Document
                        ResultsDocumentRef.Save(PathStringBuilder.ToString)

                        '** Log success of saving backed up data
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", _
                                    String.Format("Successfully backed up data for Domain Service {0} on Service Backup {1}.", _
                                                    OnlineServiceServiceRef.Key, ServiceBackupRef.Key))
                    Catch ExceptionObj As IO.IOException
                        '** Log failure of saving backed up data
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", _
                                    String.Format("Failed to back up data for Domain Service {0} on Service Backup {1}.", _
                                                    OnlineServiceServiceRef.Key, ServiceBackupRef.Key))
                        BrokerTaskResultRef.Status = ResponseStatus.Failure
                    End Try

                Else
                    '** Log the fact that backing up data has failed...
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "ExecuteDomainServiceBackups", _
                                      String.Format("Failed to back up data for for Domain Service {0} on Service Backup {1} due to an error in the Broker.", _
                                                    OnlineServiceServiceRef.Key, ServiceBackupRef.Key))
                End If

                '****************************************
                '** Brush our collections
                '****************************************
                '** Remove the Broker Task
                BrokerTasksRef.RemoveAt(0)

                '** Clear the StringBuilder
                PathStringBuilder.Remove(0, PathStringBuilder.Length)

                '** Keep the first failed Result, else the last one
                If BrokerResultRef Is Nothing OrElse BrokerResultRef.Status = ResponseStatus.Success Then
                    BrokerResultRef = BrokerTaskResultRef
                End If
            Next
        Else
            ' With no backups nothing is executed and a new Success Result is returned.
            BrokerResultRef = New Result
            BrokerResultRef.Status = ResponseStatus.Success
        End If

        '****************************************
        '** Send the result back
        '****************************************
        Return BrokerResultRef
    End Function

#End Region
End Class
