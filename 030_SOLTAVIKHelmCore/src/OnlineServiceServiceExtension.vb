' Wraps a service extension that belongs to an online service, adding per-online-service settings,
' limits, backup, provider method execution, saving and deletion. Related objects are loaded
' lazily. Parent fetches the owning service through OnlineServiceServiceEngine on first use.
' Parent.Parent is the online service whose name, limits, account and package drive most
' decisions. Backup, Execute and Delete each build a one-task TaskCollection, hand it to
' CoreEngine's broker and act on the Result it returns; Execute and Delete also keep package limit
' usage in step with what the provider did. Before reaching the broker, the operations check demo
' login, permissions or licence, and they report outcomes as Result objects.
Imports System.Text
Imports System.Xml
Imports System.IO 

Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base

''' -----------------------------------------------------------------------------
''' <summary>
''' Represents a Online Service Service Extension.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class OnlineServiceServiceExtension
    Inherits ServiceExtension

    ''' <summary>
    ''' Passed as the class argument of every Log call in this class.
    ''' </summary>
    Const CLASS_NAME As String = "OnlineServiceServiceExtension"

#Region " Private Vars "
    ''' <summary>
    ''' Set once by the constructor; it prefixes Key and is the first part of every setting lookup.
    ''' </summary>
    Private _onlineServiceId As Integer
    Private _onlineService As OnlineService = Nothing
    Private _settings As OnlineServiceServiceSettingList = Nothing
    ''' <summary>
    ''' Filled lazily by the Parent property and stays Nothing until that property is first read.
    ''' </summary>
    Private _onlineServiceService As OnlineServiceService = Nothing 'Online service that the Service Extension belongs to
    ''' <summary>
    ''' A single list instance that the Limits property empties and refills on each read.
    ''' </summary>
    Private _limits As OnlineServiceLimitList = Nothing 'Online service Limits that the Service Extension belongs to
#End Region


#Region " Public Events "

    ''' <summary>
    ''' Raised at the end of Backup with the same Result that Backup returns.
    ''' </summary>
    Public Event BackupCompleted(ByVal BackupResult As SOLTAVIK.Helm.Response.Result)
    Public Event RestoreCompleted(ByVal RestoreResult As SOLTAVIK.Helm.Response.Result)
    ''' <summary>
    ''' Carries readable progress text during Backup: before the broker call, after it, and before
    ''' and after the file save.
    ''' </summary>
    Public Event BackupStatusChanged(ByVal Status As String)

#End Region

#Region " Constructors and Destructors "

    ''' <summary>
    ''' Only OnlineServiceId is kept here; every other argument goes straight to the
    ''' ServiceExtension base constructor, so the base holds ServiceId, Name, provider details and
    ''' dates. Being Friend, instances can only be created from within this assembly.
    ''' </summary>
    Friend Sub New(ByVal OnlineServiceId As Integer, _
            ByVal ServiceId As Integer, _
            ByVal ParentServiceId As Integer, _
            ByVal ServerId As Integer, _
            ByVal Name As String, _
            ByVal FriendlyName As String, _
            ByVal ProviderGuid As Guid, _
            ByVal ProviderTypeCode As Integer, _
            ByVal OnlineServiceTypeCode As Integer, _
            ByVal ProviderVersion As String, _
            ByVal IsInstalled As Boolean, _
            ByVal ProviderFriendlyName As String, _
            ByVal IsIpRequired As Boolean, _
            ByVal CreationDate As Date, _
            ByVal LastModifiedDate As Date)

        MyBase.New(ServiceId, ParentServiceId, ServerId, Name, FriendlyName, ProviderGuid, _
            ProviderTypeCode, OnlineServiceTypeCode, ProviderVersion, IsInstalled, ProviderFriendlyName, _
            IsIpRequired, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        _onlineServiceId = OnlineServiceId
    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property OnlineServiceId() As Integer
        Get
            Return Me._onlineServiceId
        End Get
    End Property

    ''' <summary>
    ''' Lazy-loads the owning service through OnlineServiceServiceEngine.GetService, which fills the
    ''' field through its ByRef argument using this extension's online service id and the base
    ''' Parent's ServiceId. If the lookup leaves the field Nothing, the next read tries again.
    ''' </summary>
    Friend ReadOnly Property Parent() As OnlineServiceService
        Get
            If Me._onlineServiceService Is Nothing Then
                OnlineServiceServiceEngine.GetService(Me._onlineServiceId, MyBase.Parent.ServiceId, Me._onlineServiceService)
            End If
            Return Me._onlineServiceService
        End Get
    End Property

    Public ReadOnly Property Settings() As OnlineServiceServiceSettingList
        Get
            ' The first read loads settings for this online service and service, with VoidInteger
            ' passed as the third key. Later reads call Clean on the cached list instead of
            ' reloading it.
            If Me._settings Is Nothing Then
                Me._settings = New OnlineServiceServiceSettingList
                OnlineServiceServiceSettingEngine.GetSettings(Me._onlineServiceId, Me.ServiceId, Structures.VoidValue.VoidInteger, Me._settings)
            Else
                Me._settings.Clean()
            End If
            Return Me._settings
        End Get
    End Property

    Public ReadOnly Property Limits() As OnlineServiceLimitList
        Get
            ' The list is created once and cleared on later reads, so the same instance is
            ' returned each time with freshly filtered content; a caller holding the list sees it
            ' rebuilt on the next read.
            If Me._limits Is Nothing Then
                Me._limits = New OnlineServiceLimitList
            Else
                Me._limits.Clear()
            End If
            Dim l As OnlineServiceLimit

            For Each l In Parent.Parent.Limits()
                ' A limit from the online service is kept only when provider GUID, provider type
                ' code and online service type code all equal this extension's; e.g. a limit with
                ' a matching GUID and provider type but a different online service type code is
                ' skipped.
                If l.ProviderGuid.CompareTo(Me.ProviderGuid) = 0 AndAlso l.ProviderType.Code = Me.Type.Code AndAlso l.OnlineServiceType.Code = Me.OnlineServiceType.Code Then
                    Me._limits.Add(l)
                End If
            Next
            Return Me._limits
        End Get
    End Property

    ''' <summary>
    ''' Prepends the online service id to the base key, so two extensions with equal base keys but
    ''' different online service ids get different keys; e.g. id 12 gives "12|" followed by
    ''' MyBase.Key.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return Me._onlineServiceId & "|" & MyBase.Key
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Shortcut that backs up with no extra task parameters.
    ''' </summary>
    Public Overridable Function Backup(ByVal TimeStamp As String) As SOLTAVIK.Helm.Response.Result
        Return Backup(TimeStamp, Nothing)
    End Function

    ''' <summary>
    ''' Demo logins fail at once, and callers without the UpdateOnlineService permission get a
    ''' security failure. Otherwise a single Backup task is run through the broker and its XML
    ''' response is written to disk. BackupCompleted is raised with the final result before
    ''' returning.
    ''' </summary>
    Public Overridable Function Backup(ByVal TimeStamp As String, ByRef Parameters As ParameterPropertyCollection) As SOLTAVIK.Helm.Response.Result
        Dim r As New SOLTAVIK.Helm.Response.Result
        Dim BrokerResBase As SOLTAVIK.Helm.Response.Result = Nothing
        Dim Task As SOLTAVIK.Helm.Core.Task = Nothing
        Dim Tasks As TaskCollection = Nothing
        Dim responseXml As XmlDocument = Nothing

        Dim sb As StringBuilder = New StringBuilder
        Dim dirToCreate As DirectoryInfo = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Attempting to backup data for Domain Service Extension {0}.", Key))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", "The current Login is for Demonstration only. A Domain Service Extension cannot be backed up.")
            r.SetResponse(Response.ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then
            RaiseEvent BackupStatusChanged(String.Format("Backing up '{0}'", Me.Parent.Parent.Name))

            Tasks = New TaskCollection
            ' The collection is new and empty, so the task id is always "1"; the task carries this
            ' extension, the caller's parameters and the public properties gathered from the
            ' online service's services.
            Task = New Task((Tasks.Count + 1).ToString, "Backup", Me, Parameters, OnlineServiceServiceEngine.GetPublicProperties(Me, Me.Parent.Parent.Services))
            Task.SetOnlineService(Me.Parent.Parent)
            Tasks.Add(Task)

            ' The broker Result must be Success and carry XML; anything else is handed back to the
            ' caller in the Else branch.
            BrokerResBase = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

            If BrokerResBase.Status = Response.ResponseStatus.Success AndAlso Not (BrokerResBase.GetXml Is Nothing) Then
                RaiseEvent BackupStatusChanged(String.Format("Successfully retrieved backup information for '{0}'", Me.Parent.Parent.Name))

                responseXml = BrokerResBase.GetXml

                'fetch backup path from registry
                sb.Append(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", _
                                "BackUpPath"))
                ' The path is the BackUpPath registry value, then the online service name, then
                ' the provider GUID in upper case; e.g. BackUpPath "D:\Bk" and name "siteA" give
                ' "D:\Bk\siteA\<GUID>". No separator is added after the registry value itself, so
                ' the backslash comes from this format string.
                sb.AppendFormat("\{0}\{1}", Me.Parent.Parent.Name, Me.ProviderGuid.ToString.ToUpper)

                ' Directory creation runs outside the Try below, so only an IOException from the
                ' save step becomes a DomainError result; errors here propagate to the caller
                ' without BackupCompleted being raised.
                dirToCreate = New DirectoryInfo(sb.ToString)
                If Not dirToCreate.Exists Then
                    dirToCreate.Create()
                End If

                ' Each TimeStamp gets its own subfolder, so backups with distinct stamps sit side
                ' by side, while reusing a stamp writes into the existing folder.
                dirToCreate.CreateSubdirectory(TimeStamp)

                ' The final file is the GUID folder, then the TimeStamp folder, then data.xml,
                ' e.g. "D:\Bk\siteA\<GUID>\T1\data.xml" for stamp "T1".
                sb.AppendFormat("\{0}\data.xml", TimeStamp)

                Try
                    RaiseEvent BackupStatusChanged(String.Format("Saving backup information for '{0}'", Me.Parent.Parent.Name))

                    ' XmlDocument.Save replaces any data.xml already in that folder.
                    responseXml.Save(sb.ToString)

                    RaiseEvent BackupStatusChanged(String.Format("Successfully saved backup information for '{0}'", Me.Parent.Parent.Name))

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Successfully backed up data for Domain Service Extension {0}.", Key))
                    ' Both the success and the failure message pass the service friendly name and
                    ' the online service name as pipe-separated key=value substitutions.
                    r.SetResponse(Response.ResponseStatus.Success, 38, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", String.Format("servicefriendlyname={0}|domainname={1}", FriendlyName, Me.Parent.Parent.Name))
                Catch ioEx As IOException
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Failed to back up data for Domain Service Extension {0}.", Key))
                    r.SetResponse(Response.ResponseStatus.Failure, 38, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("servicefriendlyname={0}|domainname={1}", FriendlyName, Me.Parent.Parent.Name))
                End Try
            Else
                RaiseEvent BackupStatusChanged(String.Format("Unable to get backup information for '{0}'", Me.Parent.Parent.Name))

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("Failed to back up data for Domain Service Extension {0} due to an error in the Broker.", Key))

                ' The broker's own Result replaces r, so its status and error details reach both
                ' the caller and the BackupCompleted handlers.
                r = BrokerResBase
            End If

        Else
            ' Accounts lacking the permission get error 1 with the SecurityError category, and no
            ' task is sent to the broker.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Backup", String.Format("The Account Id: {0} has insufficient permissions to backup a Domain Service Extension.", SystemSetting.CurrentLogin.AccountId))
            r.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        RaiseEvent BackupCompleted(r)

        Return r
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Executes a Provider method.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Overridable Function Execute(ByVal MethodName As String, ByRef MethodParametersRef As ParameterPropertyCollection) As SOLTAVIK.Helm.Response.Result
        ' The method starts from the licence check result, and r is replaced at each later
        ' decision point. The returned Result is whichever stage last set it: licence failure,
        ' demo block, limit failure, broker outcome or exception.
        Dim r As SOLTAVIK.Helm.Response.Result = Nothing
        Dim rUpdateLimits As SOLTAVIK.Helm.Response.Result = Nothing
        ' Stays False for admin-owned online services, so their methods run without any limit
        ' check.
        Dim LimitExceeded As Boolean = False
        Dim LimitChecking As Boolean = False

        Dim oTask As Task = Nothing
        Dim tColl As New TaskCollection
        Dim sl As ServiceLimit = Nothing
        Dim slColl As ServiceLimitCollection = Nothing
        Dim pplColl As NameValueBaseCollection = Nothing
        Dim setting As OnlineServiceServiceSetting = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Attempting to execute method {0} against Service Extension Id {1}.", MethodName, Me.ServiceId))

        ' A failed licence check is returned as it is, and the method is never run.
        r = Domain.CheckLicence(LimitCheckEnum.Exceeded)

        If r.Status = Response.ResponseStatus.Success Then
            ' Demo logins may run a method only when Method(MethodName) resolves and is marked
            ' read-only; an unknown method name counts as not read-only and is blocked.
            If CoreEngine.GetInstance.IsCurrentLoginDemo AndAlso Not (Method(MethodName) IsNot Nothing AndAlso Method(MethodName).IsReadOnly) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "The current Login is Demo. Unable to execute Service Extension Method.")
                r = New SOLTAVIK.Helm.Response.Result
                r.SetResponse(Response.ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Else
                Try
                    ' Get limits applicable to this service extension method.
                    slColl = DirectCast(Me, ServiceBase).Limits.MethodLimits(MethodName)

                    ' Perform Limit Checking.
                    If Parent.Parent.ParentAccount.Parent Is Nothing Then
                        ' Only check the limits if the current account is not admin. 
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The owner Account of an Online Service {0} is an administrator. No limit checking is required.", Parent.Parent.Name))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Performing limit checking for Service Extension execution.")

                        ' Only limits whose action is ServiceExtensionMethod are checked against
                        ' the package. The first exceeded limit ends the loop, and its friendly
                        ' name goes into the failure message.
                        For Each sl In slColl.Action(SOLTAVIK.Base.Enumerators.LimitActionType.ServiceExtensionMethod)
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Checking Service Extension Method Limit {0}.", sl.Name))
                            LimitExceeded = Parent.Parent.ParentPackage.CheckLimit(sl.Name, sl.ProviderGuid, sl.ProviderType.Code, sl.OnlineServiceType.Code, sl.Action)
                            If LimitExceeded Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The Service Extension Method Limit of {0} has been reached. The method cannot be executed.", sl.Name))

                                r = New Response.Result
                                r.SetResponse(Response.ResponseStatus.Failure, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("methodname={0}|serviceextensionfriendlyname={1}|domainname={2}|limitfriendlyname={3}", _
                                    MethodName, Me.FriendlyName, Me.Parent.Parent.Name, sl.FriendlyName))
                                Exit For
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The Service Extension Method Limit check of Limit {0} has passed.", sl.Name))
                            End If
                        Next
                    End If

                    ' Everything is fine, now try and execute the method.
                    If Not LimitExceeded Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("All limits have passed. Attempting to execute method {0}.", MethodName))
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Creating task for method {0} Service Extension Id {1}.", MethodName, Me.ServiceId))

                        ' The method name becomes the task's action, and the caller's ByRef
                        ' parameter collection is handed to the task.
                        oTask = New Task((tColl.Count + 1).ToString, MethodName, Me, MethodParametersRef, OnlineServiceEngine.GetPublicProperties(Me, Me.Parent.Parent.Services))
                        oTask.SetOnlineService(Parent.Parent)

                        tColl.Add(oTask)

                        ' Package limits are attached only when the online service has a package;
                        ' VoidInteger marks the case with no package.
                        If Not Parent.Parent.PackageId = Structures.VoidValue.VoidInteger Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Setting Limits.")
                            oTask.SetLimits(Parent.Parent.ParentPackage.GetLimits)
                        End If

                        r = CoreEngine.GetInstance.ExecuteBrokerTasks(tColl)

                        ' Successfully executed Provider method, so update the affected limits.
                        If r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("Successfully executed method {0} for Service Extension Id {1}.", MethodName, Me.ServiceId))
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", "Successfully executed Broker Tasks. Updating affected Limits.")

                            ' Usage for the method's limits is updated from the "limits"
                            ' collection the provider returned. If that update fails, the overall
                            ' status flips to Failure and the update result is appended as a
                            ' child, even though the provider call itself succeeded.
                            rUpdateLimits = OnlineServiceEngine.UpdateLimits(Parent.Parent, slColl, _
                                CType(r.GetResult("limits"), SOLTAVIK.Base.Provider.ProviderLimitBaseCollection))

                            If rUpdateLimits.Status = SOLTAVIK.Helm.Response.ResponseStatus.Failure Then
                                r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Failure
                                r.AppendChild(rUpdateLimits)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception in limit checking, task building or the broker call lands here
                    ' and replaces r with a generic failure whose AdvancedErrors holds the stack
                    ' trace.
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Execute", String.Format("The exception {0} occurred while attempting to set a execute a Service Extension Method.", ex.Message))

                    r = New SOLTAVIK.Helm.Response.Result
                    r.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to execute a Service Extension Method: {0}", ex.StackTrace)
                End Try
            End If
        End If

        Return r
    End Function

    ''' <summary>
    ''' Indicates if the specified limit has been reached for the service extension.
    ''' </summary>
    ''' <param name="LimitName">A valid limit name.</param>
    ''' <returns>True if the limit has been reached. False if the limit has not been reached, or the limit is not applicable to the 
    ''' service extension.</returns>
    ''' <remarks></remarks>
    Friend Function IsLimitReached(ByVal LimitName As String) As Boolean
        Dim limit As ServiceLimit
        ' Limits apply only when the owning account has a parent; otherwise the method returns
        ' False. The first service limit whose name equals LimitName exactly (case-sensitive) is
        ' checked against the package as a ServiceExtensionMethod action, and later entries with
        ' the same name are ignored.
        If Not Parent.Parent.ParentAccount.Parent Is Nothing Then
            For Each limit In DirectCast(Me, ServiceBase).Limits
                If Not limit Is Nothing AndAlso String.Equals(limit.Name, LimitName) Then
                    Return Parent.Parent.ParentPackage.CheckLimit(limit.Name, limit.ProviderGuid, limit.ProviderType.Code, limit.OnlineServiceType.Code, SOLTAVIK.Base.Enumerators.LimitActionType.ServiceExtensionMethod)
                End If
            Next
        End If
        Return False
    End Function

    Public Function GetSetting(ByVal Name As String) As OnlineServiceServiceSetting
        Dim tmpSetting As OnlineServiceServiceSetting = Nothing
        ' Looks the setting up by online service id, parent service id, this service id and name.
        ' If none matches, a new setting with an empty value and both dates set to now is
        ' returned. Its first argument is the current Settings count, and this method does not add
        ' it to Settings.
        tmpSetting = Me.Settings(_onlineServiceId, Parent.ServiceId, ServiceId, Name)
        If tmpSetting Is Nothing Then
            tmpSetting = New OnlineServiceServiceSetting(Me.Settings.Count, _onlineServiceId, Parent.ServiceId, ServiceId, Name, String.Empty, Date.Now, Date.Now)
        End If
        Return tmpSetting
    End Function

    Public Function Save() As SOLTAVIK.Helm.Response.Result
        Dim r As SOLTAVIK.Helm.Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Online Service Service Extension {0}.", Key))

        r = Domain.CheckLicence(LimitCheckEnum.Exceeded)

        If r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
            r = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Update)
            If r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                ' An extension that is neither dirty nor new is not written, and the method then
                ' returns the successful permission result.
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' The UTC modification time is stamped before the hand-off to the engine,
                        ' so it stays changed on this object even if the save fails.
                        Me.LastModifiedDateUTC = System.DateTime.UtcNow
                        r = OnlineServiceServiceExtensionEngine.Save(Me)

                        If r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Service Extension {0}.", Key))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Service Extension {0}.", Key))
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Online Service Service Extension.", ex.Message))

                        ' Exceptions reuse r rather than replacing it, setting the generic error
                        ' and the stack trace on it.
                        r.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        r.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Online Service Service Extension: {0}.", ex.StackTrace)
                    End Try
                End If
            End If
        End If
        Return r
    End Function

    Public Overridable Function Delete() As SOLTAVIK.Helm.Response.Result
        ' Default deletion uninstalls first and runs the licence check.
        Return Me.Delete(DeleteOptionsEnum.DoUninstall, True, Nothing)
    End Function

    Public Overridable Function Delete(ByVal DeleteOptions As DeleteOptionsEnum, ByVal PerformCheck As Boolean) As SOLTAVIK.Helm.Response.Result
        Return Me.Delete(DeleteOptions, PerformCheck, Nothing)
    End Function

    Public Overridable Function Delete(ByRef Parameters As ParameterPropertyCollection) As SOLTAVIK.Helm.Response.Result
        ' Same as Delete() but forwards the task parameters to the Uninstall task.
        Return Me.Delete(DeleteOptionsEnum.DoUninstall, True, Parameters)
    End Function

    Public Overridable Function Delete(ByVal DeleteOptions As DeleteOptionsEnum, ByVal PerformCheck As Boolean, ByRef Parameters As ParameterPropertyCollection) As SOLTAVIK.Helm.Response.Result
        Dim inUseLimits As OnlineServiceLimitList = Nothing
        Dim r As SOLTAVIK.Helm.Response.Result = Nothing
        Dim rSetLimit As SOLTAVIK.Helm.Response.Result = Nothing
        Dim rBrokerRes As SOLTAVIK.Helm.Response.Result = Nothing
        Dim rChild As SOLTAVIK.Helm.Response.Result = Nothing
        Dim oTask As Task = Nothing
        Dim tColl As New TaskCollection
        Dim UninstallSuccessful As Boolean = False

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the Online Service Service Extension: {0}.", Me.Key))
        ' Permission is always checked; the licence check runs only when PerformCheck is True, and
        ' passing False skips it.
        r = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Delete)
        If r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
            If PerformCheck Then
                r = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            End If

            If r.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                Try
                    ' Only DoUninstall and ForceDelete send an Uninstall task to the provider; any
                    ' other option goes straight to releasing limits and deleting the record.
                    If DeleteOptions = Enumerators.DeleteOptionsEnum.DoUninstall OrElse _
                        DeleteOptions = Enumerators.DeleteOptionsEnum.ForceDelete Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Creating Uninstall task for Online Service Service Extension {0}.", Key))
                        oTask = New Task((tColl.Count + 1).ToString, "Uninstall", Me, Parameters, OnlineServiceServiceEngine.GetPublicProperties(Me, Me.Parent.Parent.Services))

                        oTask.SetOnlineService(Me.Parent.Parent)
                        tColl.Add(oTask)

                        If Not Parent.Parent.PackageId = Structures.VoidValue.VoidInteger Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Setting Limits for Uninstall task.")
                            oTask.SetLimits(Parent.Parent.ParentPackage.GetLimits)
                        End If

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Uninstall Online Service Service Extension {0}.", Me.Key))
                        rBrokerRes = CoreEngine.GetInstance.ExecuteBrokerTasks(tColl)

                        ' When not every result succeeded, the Result chain from rBrokerRes
                        ' through NextChild is walked. A Failure with ErrorCode -4 is tolerated,
                        ' and any other Failure marks the uninstall as failed; e.g. Success then
                        ' Failure(-4) counts as successful, while Failure(-4) then Failure(7) does
                        ' not.
                        If rBrokerRes.AllStatus = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                            UninstallSuccessful = True
                        Else
                            rChild = rBrokerRes
                            UninstallSuccessful = True

                            Do
                                If rChild.Status = SOLTAVIK.Helm.Response.ResponseStatus.Failure AndAlso rChild.ErrorCode <> -4 Then
                                    UninstallSuccessful = False
                                    Exit Do
                                End If

                                rChild = rChild.NextChild
                            Loop While rChild IsNot Nothing
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Skipped Uninstall task against Online Service Service Extension {0}.", Me.Key))
                    End If

                    ' ForceDelete and options without an uninstall go ahead even when the provider
                    ' uninstall failed; only DoUninstall requires UninstallSuccessful.
                    If DeleteOptions <> Enumerators.DeleteOptionsEnum.DoUninstall OrElse UninstallSuccessful Then
                        'Setting affected Usage limits to zero            
                        inUseLimits = Me.Parent.Parent.GetLimits.InUse
                        ' For each in-use limit of the online service, the first of this
                        ' extension's limits that matches on name (case-sensitive, invariant
                        ' culture), provider GUID and provider type code has its usage set to zero
                        ' under the Uninstall action. Online service type is not compared here.
                        For Each ol As OnlineServiceLimit In inUseLimits
                            For Each sl As ServiceLimit In DirectCast(Me, ServiceBase).Limits

                                If String.Compare(ol.Name, sl.Name, False, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso _
                                ol.ProviderGuid.CompareTo(sl.ProviderGuid) = 0 AndAlso ol.ProviderType.Code = sl.ProviderType.Code Then
                                    rSetLimit = ol.SetUsage(0, SOLTAVIK.Base.Enumerators.LimitActionType.Uninstall, True)

                                    If rSetLimit.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully set Limit {0} for Online Service Service {1} to zero.", ol.Name, Me.Key))
                                    Else
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to set Limit {0} for Online Service Service {1} to zero.", ol.Name, Me.Key))
                                        ' Failed resets are attached to r as children, so they are
                                        ' covered by the r.AllStatus check below.
                                        r.AppendChild(rSetLimit)
                                    End If
                                    Exit For
                                End If
                            Next
                        Next

                        ' The record is removed only when r and its attached results all report
                        ' success.
                        If r.AllStatus = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                            'Account has been disassociated with the service above, now delete the record
                            rSetLimit = OnlineServiceServiceExtensionEngine.Delete(Me)

                            If rSetLimit.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted Online Service Service Extension {0}.", Me.Key))
                                ' On success the result carries this extension's Key and the
                                ' object is flagged IsDeleted; this code does not remove it from
                                ' any parent collection.
                                r.SetResponse(Response.ResponseStatus.Success, 50, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                                r.SetString(Me.Key)
                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete Online Service Service Extension {0}.", Me.Key))
                                r.SetResponse(Response.ResponseStatus.Failure, 79, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                            End If
                        End If
                    Else
                        'Uninstall failed
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to uninstall Online Service Service Extension {0} from Online Service Id {1}.", Key, Me.OnlineServiceId))
                        ' Returning the broker result passes the provider's failure details to the
                        ' caller.
                        r = rBrokerRes
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete an Online Service Service Extension.", ex.Message))

                    ' Exceptions reuse r, so any child results already attached to it are kept.
                    r.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to delete an Online Service Service Extension: {0}.", ex.StackTrace)
                End Try
            End If
        End If

        Return r
    End Function

#End Region

End Class
