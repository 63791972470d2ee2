' Manages the service extensions attached to a service. It provisions one from a provider
' extension, reconciles its limits, loads, saves and deletes its database rows, and builds its
' interface folder path. Create runs the full provisioning sequence: it calls the provider,
' module-method, service-method and parameter engines, then UpdateServiceExtensionLimits, then the
' config-file update. Each step runs only while a local success flag stays True. The database
' methods each open their own SqlConnection from HelmData, call one Helm4DB stored procedure
' wrapper and close the connection in Finally. Instance methods are reached through the shared
' instance returned by GetInstance.
#Region " Imports "

Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Base.ModuleEngine
Imports SOLTAVIK.Helm.Core.Data
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.Text
Imports System.Data.SqlClient

#End Region

''' <summary>
''' Provides a collection of methods that can be used to 
''' manage Service Extensions.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class ServiceExtensionEngine

#Region " Variables Declaration "

    ''' <summary>
    ''' Holds the single shared engine. It stays Nothing until the first GetInstance call creates
    ''' it, and every caller of GetInstance then receives this same object.
    ''' </summary>
    Private Shared _engine As ServiceExtensionEngine

    ''' <summary>
    ''' Passed as the class argument in every Log call so that log lines from this engine can be
    ''' told apart from those of other classes.
    ''' </summary>
    Private Const ClassName As String = "ServiceExtensionEngine"

#End Region

#Region " Constructors/Finalizers "

    ''' <summary>
    ''' We mark this object constructor private to 
    ''' avoid external classes instantiating it.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns the shared engine, creating it on first use. Because New is Private, this is the
    ''' only way code outside the class obtains an instance on which to call the instance methods
    ''' below.
    ''' </summary>
    Public Shared Function GetInstance() As ServiceExtensionEngine

        If _engine Is Nothing Then
            _engine = New ServiceExtensionEngine
        End If

        Return _engine

    End Function

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Provisions a service extension under ParentServiceRef from ProviderExtensionRef and hands
    ''' the new object back through ServiceExtensionRef, replacing whatever the caller passed in.
    ''' The steps run in a fixed order: install the provider extension files, save the extension,
    ''' create methods and parameters, reconcile limits, then add the config entry. The order
    ''' matters because later steps use what earlier ones produced, such as the saved extension
    ''' passed as owner to methods and limits.
    ''' </summary>
    Friend Function Create(ByRef ParentServiceRef As Service, ByRef ProviderExtensionRef As ProviderExtension, ByRef ServiceExtensionRef As ServiceExtension) As Result

        Dim _result As Result = New Result

        ' Receives the outcome of the most recent sub-call and is overwritten by each step; only
        ' its Status is inspected.
        Dim _innerResult As Result = Nothing

        ' Gates every step. Once any step fails it turns False, all remaining If blocks are
        ' skipped and the method falls through to the failure response.
        Dim _provisioningStatus As Boolean = True

        ' Captured once so that the creation and last-modified dates of the new extension are the
        ' same instant.
        Dim _currentDateTime As Date = Date.UtcNow

        ' These references are passed ByRef into the engine calls inside the loops and are
        ' overwritten on each pass. Together they carry the looked-up module method, the created
        ' service method and the matched module parameter from one call into the next.
        Dim _moduleMethodRef As ModuleMethod = Nothing
        Dim _serviceMethodRef As ServiceMethod = Nothing
        Dim _methodParameterRef As ProviderMethodParameter = Nothing
        Dim _serviceParameterRef As ServiceMethodParameter = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Attempting to create a Service Extension.")

        Try

            ' Install to the modules directory, if need be 
            _innerResult = ProviderExtensionEngine.UpdateProviderExtension(ProviderExtensionRef, ParentServiceRef.ParentServer, True)

            ' Only an explicit Failure status stops provisioning here; any other status lets the
            ' database step run.
            If _innerResult.Status = ResponseStatus.Failure Then
                _provisioningStatus = False
            End If

            ' Create in the database

            If _provisioningStatus = True Then

                ' -1 is passed as the extension id. The service and server ids come from the
                ' parent service, while the name, GUID, type codes and version are copied from the
                ' provider extension. The provider FriendlyName fills both friendly-name
                ' arguments, IsInstalled is True and IsIpRequired is False.
                ServiceExtensionRef = New ServiceExtension(-1, ParentServiceRef.ServiceId, ParentServiceRef.ServerId, ProviderExtensionRef.Name, ProviderExtensionRef.FriendlyName, ProviderExtensionRef.ExtensionGuid, ProviderExtensionRef.Type.Code, _
                                                           ProviderExtensionRef.OnlineServiceType.Code, ProviderExtensionRef.Version, True, ProviderExtensionRef.FriendlyName, False, _currentDateTime, _currentDateTime)

                ' Saved before any method or limit is created, since the following steps pass this
                ' object to them as their owner.
                _innerResult = ServiceExtensionRef.Save()

                If _innerResult.Status = ResponseStatus.Failure Then
                    _provisioningStatus = False
                End If

            End If

            ' Create Service Methods 

            If _provisioningStatus = True Then

                ' For each provider method, the matching module method is found by extension GUID
                ' and method name and a service method is created from it. Then one service
                ' parameter is created for each provider parameter that the module method also
                ' declares.
                For Each _providerMethodRef As ProviderMethod In ProviderExtensionRef.Methods(True)

                    _innerResult = ModuleMethodEngine.GetInstance().GetMethod(ProviderExtensionRef.ExtensionGuid, _providerMethodRef.Name, _moduleMethodRef)

                    ' Here any status other than Success aborts. This is stricter than the
                    ' Failure-only checks used by the other steps.
                    If _innerResult.Status <> ResponseStatus.Success Then
                        _provisioningStatus = False
                        Exit For
                    End If

                    ' The new extension is passed cast to ServiceBase. The subdomain-list and
                    ' domain-alias-list flags are copied from the provider method, and the created
                    ' service method comes back through _serviceMethodRef for the parameter loop.
                    _innerResult = ServiceMethodEngine.GetInstance().Create(CType(ServiceExtensionRef, ServiceBase), _moduleMethodRef, _providerMethodRef.IsSubDomainListRequired, _providerMethodRef.IsDomainAliasListRequired, _serviceMethodRef)

                    If _innerResult.Status <> ResponseStatus.Success Then
                        _provisioningStatus = False
                        Exit For
                    End If

                    ' Create Service Parameters for the above method

                    For Each _providerParameterRef As ProviderMethodParameter In _providerMethodRef.Parameters

                        ' Parameters are matched by name. A provider parameter with no same-named
                        ' module parameter is skipped without being treated as an error.
                        If _moduleMethodRef.Parameters.Find(_providerParameterRef.Name, _methodParameterRef) = True Then

                            _innerResult = ServiceMethodParameterEngine.GetInstance().Create(_serviceMethodRef, _methodParameterRef, _serviceParameterRef)

                            If _innerResult.Status = ResponseStatus.Failure Then
                                _provisioningStatus = False
                                ' Exit For leaves only the parameter loop, so the check after the
                                ' loop is needed to leave the method loop as well.
                                Exit For
                            End If

                        End If

                    Next

                    If _provisioningStatus = False Then
                        Exit For
                    End If

                Next

            End If

            ' Create Service Limits 

            If _provisioningStatus = True Then

                ' Runs the same limit reconciliation that is used for existing extensions, against
                ' the extension saved above.
                _innerResult = UpdateServiceExtensionLimits(ProviderExtensionRef, ServiceExtensionRef)

                If _innerResult.Status = ResponseStatus.Failure Then
                    _provisioningStatus = False
                End If

            End If

            ' Update the configuration file

            If _provisioningStatus = True Then

                ' Written last, so the config file only gains an entry once every database step
                ' has succeeded.
                _innerResult = CoreEngine.AddServiceExtensionToConfigFile(ParentServiceRef, ServiceExtensionRef.ProviderGuid, ServiceExtensionRef.Version, True, False, -1)

                If _innerResult.Status = ResponseStatus.Failure Then
                    _provisioningStatus = False
                End If

            End If

            ' Return DTO & Log

            If _provisioningStatus = True Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("Successfully created Service Extension Id {0}.", ServiceExtensionRef.ServiceId))

                ' Success and failure share the same code 5 and the same identifier; only the
                ' status and the message key differ.
                _result.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Create", "Failed to create Service Extension.")

                _result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError")

            End If

        Catch _ex As Exception

            ' An exception from any step lands here and becomes a generic failure with the stack
            ' trace in AdvancedErrors. The exception is not rethrown.
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Create", String.Format("The exception {0} occurred while attempting to create a Service Extension.", _ex.Message))

            _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            _result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Service Extension: {0}.", _ex.StackTrace)

        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Aligns the extension's limits with the provider extension's limit list in two passes. First
    ''' it adds limits the extension lacks and refreshes existing ones, recording the key of every
    ''' limit that should remain. Then it deletes extension limits whose keys were not recorded.
    ''' Refreshing and deleting happen only when CompareDottedNumber of provider version against
    ''' extension version returns zero or more; missing limits are added regardless of version.
    ''' </summary>
    Friend Function UpdateServiceExtensionLimits(ByRef ProviderExtensionRef As ProviderExtension, ByRef ServiceExtensionRef As ServiceExtension) As Result

        Dim _result As Result = New Result
        Dim _innerResult As Result = Nothing
        Dim _provisioningStatus As Boolean = True
        Dim _providerLimitRef As ProviderLimit
        Dim _serviceLimitRef As ServiceLimit
        Dim _providerLimitCount As Integer
        Dim _serviceLimitCount As Integer
        Dim _index As Integer
        Dim _removeServiceLimit As Boolean
        ' Keys of the limits matched to a provider limit, whether just created or already present;
        ' the cleanup pass deletes any limit whose key is not in this list.
        Dim _serviceLimitsList As New List(Of String)
        Dim _currentDateTime As Date = Date.UtcNow

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServiceExtensionLimits", String.Format("Attempting to update the Limits for Service Extension Id {0}.", ServiceExtensionRef.ServiceId))

        Try

            ' When the provider declares no limits, the first pass is skipped and the keep list
            ' stays empty. The cleanup pass, if the version check allows it, then deletes every
            ' existing limit.
            _providerLimitCount = ProviderExtensionRef.Limits(True).Count

            If _providerLimitCount <> 0 Then

                For Each _providerLimitRef In ProviderExtensionRef.Limits(True)

                    ' The lookup uses both name and method, so one limit name bound to two methods
                    ' counts as two separate limits.
                    _serviceLimitRef = ServiceExtensionRef.GetLimit(_providerLimitRef.Name, _providerLimitRef.Method)

                    If _serviceLimitRef Is Nothing Then
                        ' A new limit takes its name, friendly name, type, method and action from
                        ' the provider limit, and its provider GUID and type codes from the
                        ' extension. It is given the extension as Parent and flagged IsNew before
                        ' it is saved.
                        _serviceLimitRef = New ServiceLimit(_providerLimitRef.Name, _providerLimitRef.GetFriendlyName(False), _providerLimitRef.Type, ServiceExtensionRef.ProviderGuid, _
                                   ServiceExtensionRef.Type.Code, ServiceExtensionRef.OnlineServiceType.Code, _providerLimitRef.Method, _providerLimitRef.Action, _currentDateTime, _currentDateTime)
                        _serviceLimitRef.Parent = ServiceExtensionRef
                        _serviceLimitRef.IsNew = True
                        _innerResult = _serviceLimitRef.Save()
                        If _innerResult.Status = ResponseStatus.Success Then
                            ' Only a successfully saved limit is added to the in-memory Limits
                            ' collection and to the keep list. A failed save marks the run failed,
                            ' but the loop carries on with the remaining provider limits.
                            ServiceExtensionRef.Limits.Add(_serviceLimitRef)
                            _serviceLimitsList.Add(_serviceLimitRef.Key)
                        Else
                            _provisioningStatus = False
                        End If
                    Else
                        ' An existing limit is recorded as kept before any refresh, so a failed
                        ' refresh never causes its deletion in the second pass.
                        _serviceLimitsList.Add(_serviceLimitRef.Key)
                        If Utility.CompareDottedNumber(ProviderExtensionRef.Version, ServiceExtensionRef.Version) >= 0 Then
                            ' The action is always overwritten from the provider limit, but the
                            ' friendly name is set only when the two differ. The limit is then
                            ' saved even if neither value changed.
                            _serviceLimitRef.SetAction(_providerLimitRef.Action)
                            If String.Compare(_serviceLimitRef.GetFriendlyName(False), _providerLimitRef.GetFriendlyName(False)) <> 0 Then
                                _serviceLimitRef.SetFriendlyName(_providerLimitRef.GetFriendlyName(False))
                            End If
                            _innerResult = _serviceLimitRef.Save()
                            If _innerResult.Status = ResponseStatus.Failure Then
                                _provisioningStatus = False
                            End If
                        End If
                    End If

                Next

            End If

            ' Cleanup runs only when the first pass fully succeeded and the same version condition
            ' holds, so a partly failed add never triggers deletions.
            If _provisioningStatus = True AndAlso Utility.CompareDottedNumber(ProviderExtensionRef.Version, ServiceExtensionRef.Version) >= 0 Then
                _removeServiceLimit = True
                _serviceLimitCount = ServiceExtensionRef.Limits.Count
                _index = 0
                ' Walks Limits by index with a count that shrinks on each delete. Example: with
                ' limits A, B, C and keep list A, C, reading A advances the index to 1. B is then
                ' deleted, the count drops from 3 to 2 and the index stays at 1, which relies on
                ' Delete taking B out of Limits so that C moves into position 1. Reading C then
                ' advances the index to 2 and the loop ends.
                Do While (_index < _serviceLimitCount)
                    _serviceLimitRef = ServiceExtensionRef.Limits(_index)
                    If _serviceLimitsList.Contains(_serviceLimitRef.Key) = False Then
                        _innerResult = _serviceLimitRef.Delete()
                        If _innerResult.Status = ResponseStatus.Success Then
                            _serviceLimitCount -= 1
                        Else
                            _provisioningStatus = False
                            ' The first failed delete stops the cleanup; limits after it are not
                            ' examined.
                            Exit Do
                        End If
                    Else
                        _index += 1
                    End If
                Loop
            End If

            If _provisioningStatus = True Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServiceExtensionLimits", String.Format("Successfully updated Limits for Service Extension Id {0}.", ServiceExtensionRef.ServiceId))

                _result.SetResponse(ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServiceExtensionLimits", String.Format("Failed to update Limits for Service Extension Id {0}.", ServiceExtensionRef.ServiceId))

                _result.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError")
                ' The most recent inner result is attached as a child so the caller can inspect
                ' the underlying response.
                _result.AppendChild(_innerResult)

            End If

        Catch _ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateServiceExtensionLimits", String.Format("The exception {0} occurred while attempting to update Service Extension Limits.", _ex.Message))

            _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

            _result.AdvancedErrors = String.Format("The following exception occurred while attempting to update Service Extension Limits: {0}.", _ex.StackTrace)

        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Attempts to load a Service Extension.
    ''' </summary>
    ''' <param name="ExtensionId">The identifier of the Service Extension</param>
    ''' <param name="ServiceExtensionRef">The Reference variable for the Service Extension.</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function GetExtension(ByVal ExtensionId As Integer, ByRef ServiceExtensionRef As ServiceExtension) As Result

        ' Loads one extension by id through the ServiceExtensionGet wrapper, which supplies the
        ' reader through its ByRef argument and whose return of 0 is treated as success. If no row
        ' comes back, the method still reports success and leaves ServiceExtensionRef as the
        ' caller passed it. A non-zero return leaves the Result without a response set.
        Dim _result As Result = New Result
        Dim _sqlConnection As New SqlConnection
        Dim _reader As IDataReader = Nothing
        Dim _provisioningResult As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", "Attempting to retrieve Service Extension from the database.")

        ' The connection string is assigned outside Try. Inside Try only SqlException is caught,
        ' so any other exception, such as an invalid cast from a NULL column, reaches the caller
        ' after Finally has run.
        _sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            _sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", String.Format("Executing stored procedure ServiceExtensionGet with parameters (@ServiceExtensionId: {0}).", ExtensionId))

            _provisioningResult = Helm4DB.ServiceExtensionGet(_sqlConnection, ExtensionId, _reader)

            If _provisioningResult = 0 Then

                If _reader.Read Then

                    ' CreationDate and LastModifiedDate are stored as Int64 tick counts and
                    ' rebuilt as UTC dates. This matches Save, which writes CreationDateUTC.Ticks.
                    ServiceExtensionRef = New ServiceExtension(CInt(_reader("ServiceExtensionId")), CInt(_reader("ServiceId")), CInt(_reader("ServerId")), CStr(_reader("Name")), CStr(_reader("FriendlyName")), _
                                                               CType(_reader("ProviderGuid"), Guid), CInt(_reader("ProviderTypeCode")), CInt(_reader("OnlineServiceTypeCode")), CStr(_reader("ProviderVersion")), _
                                                               CBool(_reader("IsInstalled")), CStr(_reader("ProviderFriendlyName")), CBool(_reader("IsIpRequired")), New Date(CLng(_reader("CreationDate")), DateTimeKind.Utc), New Date(CLng(_reader("LastModifiedDate")), DateTimeKind.Utc))

                    ' Only the first row is read. The reader is closed here and also disposed in
                    ' Finally, whether or not a row was found.
                    _reader.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", "The stored procedure ServiceExtensionGet executed successfully.")

                _result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionGet")

            End If

        Catch _sqlException As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", "The stored procedure ServiceExtensionGet failed with the following exceptions...")

            _result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionGet")

            For Each _sqlError As SqlError In _sqlException.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtension", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))

            Next

            _result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve a Service Extension: {0}", _sqlException.StackTrace)

        Finally

            ' Releases the reader if the wrapper returned one. The connection is closed and
            ' disposed only while its State is still Open.
            If Not _reader Is Nothing Then _reader.Dispose()

            If _sqlConnection.State = ConnectionState.Open Then
                _sqlConnection.Close()
                _sqlConnection.Dispose()
            End If

        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Attempts to retrieve all the Service Extensions for the specified Service Id.
    ''' </summary>
    ''' <param name="ServiceId">The identifier of the Service (whose Service Extensions are to be retrieved)</param>
    ''' <param name="ServiceExtensionsRef">The reference variable of the Service Extension collection.</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetExtensions(ByVal ServiceId As Integer, ByRef ServiceExtensionsRef As ServiceExtensionCollection) As Result

        ' Adds one extension per returned row to the caller's collection, which must already
        ' exist. Items already in it are kept, so filling the same collection twice lists each
        ' extension twice.
        Dim _result As Result = New Result
        Dim _sqlConnection As New SqlConnection
        Dim _reader As IDataReader = Nothing
        Dim _provisioningResult As Integer
        Dim _serviceExtensionRef As ServiceExtension = Nothing

        _sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", "Attempting to retrieve Service Extensions from the database.")

        Try

            _sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", String.Format("Executing stored procedure ServiceExtensionsGet with parameters (@ServiceId: {0}).", ServiceId))

            _provisioningResult = Helm4DB.ServiceExtensionsGet(_sqlConnection, ServiceId, _reader)

            ' The reader is only read when the wrapper returns 0; otherwise the collection is left
            ' unchanged and no response is set.
            If _provisioningResult = 0 Then

                Do While _reader.Read

                    _serviceExtensionRef = New ServiceExtension(CInt(_reader("ServiceExtensionId")), CInt(_reader("ServiceId")), CInt(_reader("ServerId")), CStr(_reader("Name")), CStr(_reader("FriendlyName")), _
                                                               CType(_reader("ProviderGuid"), Guid), CInt(_reader("ProviderTypeCode")), CInt(_reader("OnlineServiceTypeCode")), CStr(_reader("ProviderVersion")), _
                                                               CBool(_reader("IsInstalled")), CStr(_reader("ProviderFriendlyName")), CBool(_reader("IsIpRequired")), New Date(CLng(_reader("CreationDate")), DateTimeKind.Utc), New Date(CLng(_reader("LastModifiedDate")), DateTimeKind.Utc))

                    ServiceExtensionsRef.Add(_serviceExtensionRef)

                Loop

                _reader.Close()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", "The stored procedure ServiceExtensionsGet executed successfully.")

                _result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionsGet")

            End If

        Catch _sqlException As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", "The stored procedure ServiceExtensionsGet failed with the following exceptions...")

            _result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionsGet")

            For Each _sqlError As SqlError In _sqlException.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetExtensions", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))

            Next

            ' The service id is included in the error text so that the failing query can be
            ' identified from AdvancedErrors.
            _result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve Service Extension (Service Id: {0}): {1}", ServiceId, _sqlException.StackTrace)

        Finally

            If Not _reader Is Nothing Then _reader.Dispose()

            If _sqlConnection.State = ConnectionState.Open Then
                _sqlConnection.Close()
                _sqlConnection.Dispose()
            End If

        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Builds the folder path of an extension's interface files from the SitePath registry value.
    ''' The path is the site path, a backslash if missing, ServerExtensions, the upper-case provider
    ''' GUID and the version. Example: a site path of D:\Sites and version 1.0 give
    ''' D:\Sites\ServerExtensions\&lt;GUID&gt;\1.0. Errors are logged rather than thrown, and
    ''' whatever was built so far is returned.
    ''' </summary>
    Friend Shared Function GetServiceExtensionInterfaceLocation(ByRef ServiceExtensionRef As ServiceExtension) As String

        Dim _locationBuilder As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionInterfaceLocation", "Attempting to retrieve Service Extension interface location.")

        Try

            ' Get the value of the node pointing to the services directory
            _locationBuilder.Append(SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "SitePath"))

            ' Compares the last character as a one-character string, so a path already ending in a
            ' backslash gets no second one. An empty registry value makes the index -1, which
            ' throws; the catch then returns an empty string.
            If String.Compare(CStr(_locationBuilder(_locationBuilder.Length - 1)), "\") <> 0 Then
                _locationBuilder.Append("\")
            End If

            _locationBuilder.Append("ServerExtensions\")
            _locationBuilder.Append(ServiceExtensionRef.ProviderGuid.ToString.ToUpper)
            _locationBuilder.Append("\")
            _locationBuilder.Append(ServiceExtensionRef.Version)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionInterfaceLocation", String.Format("Service Extension interface location is determined as {0}.", _locationBuilder.ToString))

        Catch _ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionInterfaceLocation", String.Format("The exception {0} occurred while attempting to determine the Service Extension interface location.", _ex.Message))

        End Try

        Return _locationBuilder.ToString

    End Function

    ''' <summary>
    ''' Asks the broker in real time for the extension's properties by queueing a single
    ''' GetProviderExtensionProperties task that targets the extension, with no parameters. Returns
    ''' Nothing when the broker call fails or throws. This includes a payload that is not a
    ''' ProviderPropertyCollection, since DirectCast then throws and the exception is caught.
    ''' </summary>
    Friend Function GetServiceExtensionProperties(ByRef ServiceExtensionRef As ServiceExtension) As ProviderPropertyCollection

        Dim _result As Result = Nothing
        Dim _taskCollection As New TaskCollection
        Dim _propertyCollection As ProviderPropertyCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionProperties", String.Format("Attempting to retrieve Properties in real-time for Service Extension {0}.", ServiceExtensionRef.Key))

        Try

            ' GetProviderExtensionProperties is shared between Provider Extensions
            ' and Service Extensions since they could have identical entitlements

            _taskCollection.Add("GetProviderExtensionProperties", ServiceExtensionRef, Nothing, Nothing)

            ' ExecuteBrokerTasks runs the queued tasks and returns their outcome in a Result whose
            ' payload is read through GetResult.
            _result = CoreEngine.GetInstance.ExecuteBrokerTasks(_taskCollection)

            If _result.Status = ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionProperties", String.Format("Successfuly retrieved Properties in real-time for Service Extension {0}.", ServiceExtensionRef.Key))

                _propertyCollection = DirectCast(_result.GetResult, ProviderPropertyCollection)

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionProperties", String.Format("Failed to retrieve Properties in real-time for Service Extension {0}.", ServiceExtensionRef.Key))

            End If

        Catch _ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServiceExtensionProperties", String.Format("The exception {0} occurred while attempting to retrieve the properties for the Service Extension.", _ex.Message))

        End Try

        Return _propertyCollection

    End Function

    ''' <summary>
    ''' Fetches the provider extension's limit definitions for this extension's GUID and version
    ''' from the broker as XML. It creates each service limit the extension does not yet have;
    ''' existing limits are found and left unchanged, and nothing is deleted. The first failed
    ''' lookup or save stops both loops and produces a failure response carrying the last inner
    ''' result.
    ''' </summary>
    Friend Function UpdateExtensionLimits(ByRef ServiceExtensionRef As ServiceExtension) As Result

        Dim _result As New Result
        Dim _innerResult As Result = Nothing
        Dim _xmlDoc As Xml.XmlDocument = Nothing
        Dim _nodeList As Xml.XmlNodeList = Nothing
        Dim _limitNode As Xml.XmlNode
        Dim _methodNode As Xml.XmlNode
        Dim _serviceLimitRef As ServiceLimit = Nothing
        Dim _taskCollection As New TaskCollection
        Dim _parameters As New ParameterPropertyCollection
        Dim _methodList As Xml.XmlNodeList = Nothing
        Dim _limitName As String
        Dim _limitFriendlyName As String
        Dim _limitType As DataTypeEnum
        Dim _isPassThrough As Boolean
        Dim _limitMethod As String
        Dim _limitAction As LimitActionType
        Dim _currentDateTime As Date = Date.UtcNow
        Dim _provisioningStatus As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateExtensionLimits", String.Format("Attempting to update the Limits for Service Extension {0}.", ServiceExtensionRef.Key))

        Try

            ' Prepare the parameters to pass.

            _parameters.Add("ProviderGuid", ServiceExtensionRef.ProviderGuid.ToString.ToUpper)
            ' The GUID is sent upper-cased, the same form used when building the interface folder
            ' path.
            _parameters.Add("ProviderVersion", ServiceExtensionRef.Version)

            _taskCollection.Add("GetProviderExtensionLimits", ServiceExtensionRef, _parameters, Nothing)

            ' Execute the WebService task via the core, which will relay the Task
            ' into the Broker.

            _result = CoreEngine.GetInstance.ExecuteBrokerTasks(_taskCollection)

            If _result.Status = ResponseStatus.Success Then

                ' The broker returns the XML as bytes. Each limit element must carry Name,
                ' FriendlyName, Type and IsPassThrough attributes; a missing one throws a
                ' NullReferenceException that ends in the generic catch below.
                _xmlDoc = Result.ConvertByteArrayToXml(_result.GetBytes)

                _nodeList = _xmlDoc.SelectNodes("//limits/limit")

                For Each _limitNode In _nodeList

                    _limitName = _limitNode.Attributes("Name").Value

                    _limitFriendlyName = _limitNode.Attributes("FriendlyName").Value

                    _limitType = DataType.ConvertToDataType(_limitNode.Attributes("Type").Value)

                    ' Boolean.Parse accepts True or False in any letter case and throws on
                    ' anything else, such as 1 or yes.
                    _isPassThrough = Boolean.Parse(_limitNode.Attributes("IsPassThrough").Value)

                    ' If this IS a pass-through Limit, we must first use NULL as the method name

                    If _isPassThrough = True Then

                        _limitMethod = String.Empty

                        ' Pass-through limits are stored under one fixed marker string in place of
                        ' a method name. The lookup and the creation use the same marker, so a
                        ' later run finds the limit instead of creating it again. Such a limit is
                        ' created with LimitActionType.None and ignores any method elements.
                        _innerResult = ServiceLimitEngine.GetLimit(_limitName, CType(ServiceExtensionRef, ServiceBase), "!$%NULL%$!", _serviceLimitRef)

                        If _innerResult.Status = ResponseStatus.Success Then

                            If _serviceLimitRef Is Nothing Then

                                _serviceLimitRef = New ServiceLimit(_limitName, _limitFriendlyName, _limitType, ServiceExtensionRef.ProviderGuid, _
                                           ServiceExtensionRef.Type.Code, ServiceExtensionRef.OnlineServiceType.Code, "!$%NULL%$!", LimitActionType.None, _currentDateTime, _currentDateTime)
                                _serviceLimitRef.Parent = ServiceExtensionRef
                                _serviceLimitRef.IsNew = True
                                _innerResult = _serviceLimitRef.Save()
                                If _innerResult.Status = ResponseStatus.Failure Then
                                    _provisioningStatus = False
                                End If

                            End If

                        Else
                            _provisioningStatus = False
                        End If

                    Else
                        ' Is NOT a Pass-Through Limit

                        _methodList = _limitNode.SelectNodes("./methods/method")

                        ' A non-pass-through limit becomes one service limit per method element,
                        ' each carrying that method's action. A limit with no method elements
                        ' creates nothing.
                        For Each _methodNode In _methodList
                            _limitMethod = _methodNode.Attributes("Name").Value
                            ' Enum.Parse matches the Action text against LimitActionType names
                            ' case-sensitively and throws on an unknown value, which the generic
                            ' catch turns into a failure.
                            _limitAction = CType([Enum].Parse(GetType(LimitActionType), _methodNode.Attributes("Action").Value), LimitActionType)

                            ' Only a limit that comes back as Nothing after a successful lookup is
                            ' created. A limit found with a different action or friendly name is
                            ' left as it is.
                            _innerResult = ServiceLimitEngine.GetLimit(_limitName, CType(ServiceExtensionRef, ServiceBase), _limitMethod, _serviceLimitRef)

                            If _innerResult.Status = ResponseStatus.Success Then
                                If _serviceLimitRef Is Nothing Then
                                    _serviceLimitRef = New ServiceLimit(_limitName, _limitFriendlyName, _limitType, ServiceExtensionRef.ProviderGuid, ServiceExtensionRef.Type.Code, ServiceExtensionRef.OnlineServiceType.Code, _limitMethod, _limitAction, _currentDateTime, _currentDateTime)
                                    _serviceLimitRef.Parent = ServiceExtensionRef
                                    _serviceLimitRef.IsNew = True
                                    _innerResult = _serviceLimitRef.Save()
                                    If _innerResult.Status = ResponseStatus.Failure Then
                                        _provisioningStatus = False
                                        ' Exit For leaves only the method loop; the status check
                                        ' after the If block then leaves the limit loop.
                                        Exit For
                                    End If
                                End If
                            Else
                                _provisioningStatus = False
                                Exit For
                            End If
                        Next
                    End If

                    If _provisioningStatus = False Then
                        Exit For
                    End If
                Next
            Else
                ' A failed broker call skips parsing entirely and fails the whole update.
                _provisioningStatus = False
            End If

            If _provisioningStatus = True Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateExtensionLimits", String.Format("Successfuly updated the Limits for the Service Extension {0}.", ServiceExtensionRef.Key))
                _result.SetResponse(ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateExtensionLimits", String.Format("Failed to update the Limits for the Service Extension {0}.", ServiceExtensionRef.Key))
                _result.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError")
                _result.AppendChild(_innerResult)
            End If

        Catch _ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "UpdateExtensionLimits", String.Format("The exception {0} occurred while attempting to update the Service Extension Limits.", _ex.Message))
            _result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            _result.AdvancedErrors = String.Format("The following exception occurred while attempting to update the Service Extension Limits: {0}.", _ex.StackTrace)

        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Attempts to retrieve the latest Service Extension based on the name of its method.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetLatestServiceExtensionUsingMethod(ByVal ProviderExtensionGuid As Guid, ByVal Name As String, ByRef ServiceExtensionRef As ServiceExtension) As Result

        ' Looks up an extension by provider extension GUID and method name through
        ' LatestServiceExtensionGet and reads only the first row returned, so which row counts as
        ' latest is decided by the stored procedure. As in GetExtension, no row means success with
        ' ServiceExtensionRef unchanged.
        Dim _result As Result = New Result
        Dim _sqlConnection As New SqlConnection
        Dim _reader As IDataReader = Nothing
        Dim _provisioningResult As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServiceExtensionUsingMethod", "Attempting to retrieve the latest Service Extension using the specified method.")

        _sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            _sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServiceExtensionUsingMethod", String.Format("Executing stored procedure LatestServiceExtensionGet with parameters (@ExtensionGuid: {0}, @MethodName: {1}).", ProviderExtensionGuid, Name))

            _provisioningResult = Helm4DB.LatestServiceExtensionGet(_sqlConnection, ProviderExtensionGuid, Name, _reader)

            If _provisioningResult = 0 Then

                If _reader.Read Then

                    ServiceExtensionRef = New ServiceExtension(CInt(_reader("ServiceExtensionId")), CInt(_reader("ServiceId")), CInt(_reader("ServerId")), CStr(_reader("Name")), CStr(_reader("FriendlyName")), _
                                                               CType(_reader("ProviderGuid"), Guid), CInt(_reader("ProviderTypeCode")), CInt(_reader("OnlineServiceTypeCode")), CStr(_reader("ProviderVersion")), _
                                                               CBool(_reader("IsInstalled")), CStr(_reader("ProviderFriendlyName")), CBool(_reader("IsIpRequired")), New Date(CLng(_reader("CreationDate")), DateTimeKind.Utc), New Date(CLng(_reader("LastModifiedDate")), DateTimeKind.Utc))

                    _reader.Close()

                End If

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServiceExtensionUsingMethod", "The stored procedure LatestServiceExtensionGet executed successfully.")

                _result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServiceExtensionGet")

            End If

        Catch _sqlException As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServiceExtensionUsingMethod", "The stored procedure LatestServiceExtensionGet failed with the following exceptions...")

            _result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=LatestServiceExtensionGet")

            For Each _sqlError As SqlError In _sqlException.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetLatestServiceExtensionUsingMethod", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))

            Next

            _result.AdvancedErrors = String.Format("An exception occurred while attempting to retrieve the latest Service Extension using the specified method: {0}", _sqlException.StackTrace)

        Finally

            If Not _reader Is Nothing Then _reader.Dispose()

            If _sqlConnection.State = ConnectionState.Open Then
                _sqlConnection.Close()
                _sqlConnection.Dispose()
            End If

        End Try

        Return _result

    End Function

    ''' <summary>
    ''' Attempts to Insert or Update a Service Extension.
    ''' </summary>
    ''' <param name="ServiceExtensionRef">The Reference variable for the ServiceExtension.</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function Save(ByRef ServiceExtensionRef As ServiceExtension) As Result

        ' Inserts the extension through ServiceExtensionAdd only when IsNew is True. For an
        ' extension that is not new, nothing is written and the Result is returned without a
        ' response set. Parent must be set, because its ServiceId is the first argument passed.
        Dim _result As New Result
        Dim _sqlConnection As New SqlConnection
        Dim _provisioningResult As Integer
        Dim _servicesExtensionId As Integer
        Dim _inputPropertyBuilder As New StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "Attempting to save Service Extension data to the database.")

        If ServiceExtensionRef.IsNew = True Then

            _sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

            Try

                ' This text is built only for the log line and mirrors the arguments passed to the
                ' wrapper below.
                _inputPropertyBuilder.AppendFormat("(@ServiceId: {0}, @ServiceExtensionId: {1}, ", ServiceExtensionRef.Parent.ServiceId, ServiceExtensionRef.ServiceId)
                _inputPropertyBuilder.AppendFormat("@CreationDate: {0})", ServiceExtensionRef.CreationDateUTC.Ticks)

                _sqlConnection.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Executing stored procedure ServiceExtensionAdd with parameters {0}.", _inputPropertyBuilder.ToString))

                _provisioningResult = Helm4DB.ServiceExtensionAdd(_sqlConnection, ServiceExtensionRef.Parent.ServiceId, ServiceExtensionRef.ServiceId, ServiceExtensionRef.CreationDateUTC.Ticks, _servicesExtensionId)

                If _provisioningResult = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServiceExtensionAdd executed successfully.")

                    _result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionAdd")

                    ' The extension key is returned as the result string. Clearing IsNew
                    ' afterwards makes a repeated Save call write nothing.
                    _result.SetString(ServiceExtensionRef.Key)

                    ServiceExtensionRef.IsNew = False
                    ServiceExtensionRef.IsDirty = False

                End If

            Catch _sqlException As SqlException

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", "The stored procedure ServiceExtensionAdd failed with the following exceptions...")

                _result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionAdd")

                For Each _sqlError As SqlError In _sqlException.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))

                Next

                _result.AdvancedErrors = String.Format("An exception occurred while attempting to add Service Extension: {0}", _sqlException.StackTrace)

            Finally

                If _sqlConnection.State = ConnectionState.Open Then
                    _sqlConnection.Close()
                    _sqlConnection.Dispose()
                End If

            End Try

        End If

        Return _result

    End Function

    ''' <summary>
    ''' Attempts to delete a Service Extension and all its sub-properties (such as Service Limits).
    ''' </summary>
    ''' <param name="ServiceExtensionRef">The Reference variable for the ServiceExtension.</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Friend Function Delete(ByRef ServiceExtensionRef As ServiceExtension) As Result

        ' Deletes the extension by parent service id and extension id through
        ' ServiceExtensionDelete, so Parent must be set. A non-zero return leaves the Result
        ' without a response set, and only SqlException is caught.
        Dim _result As New Result
        Dim _sqlConnection As New SqlConnection
        Dim _provisioningResult As Integer
        Dim _affectedRows As Integer
        Dim _provisioningStatus As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Attempting to delete Service Extension from the database.")

        _sqlConnection.ConnectionString = HelmData.GetInstance.GetConnStr

        Try

            _sqlConnection.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Executing stored procedure ServiceExtensionDelete with parameters (@ServiceId: {0}, @ServiceExtensionId: {1}).", _
                                                                               ServiceExtensionRef.Parent.ServiceId, ServiceExtensionRef.ServiceId))

            _provisioningResult = Helm4DB.ServiceExtensionDelete(_sqlConnection, ServiceExtensionRef.Parent.ServiceId, ServiceExtensionRef.ServiceId, _affectedRows)

            If _provisioningResult = 0 Then

                _provisioningStatus = True

                _result.Status = ResponseStatus.Success

            End If

            If _provisioningResult = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServiceExtensionDelete executed successfully.")

                _result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionDelete")

                ' Need something here just incase no objects are returned from the sub-routine.
                _result.SetString(ServiceExtensionRef.Key)

            End If

        Catch _sqlException As SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "The stored procedure ServiceExtensionDelete failed with the following exceptions...")

            _result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic", "storedprocedurename=ServiceExtensionDelete")

            For Each _sqlError As SqlError In _sqlException.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _sqlError.Procedure, _sqlError.Number, _sqlError.Message))

            Next

            _result.AdvancedErrors = String.Format("An exception occurred while attempting to delete a Service Extension: {0}", _sqlException.StackTrace)

        Finally

            If _sqlConnection.State = ConnectionState.Open Then
                _sqlConnection.Close()
                _sqlConnection.Dispose()
            End If

        End Try

        Return _result

    End Function

#End Region

End Class
