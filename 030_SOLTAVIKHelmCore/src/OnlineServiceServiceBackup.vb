' Represents a backup service attached to an online service's service and drives its lifecycle
' through broker tasks and the OnlineServiceServiceBackupEngine record store. Create queues one
' Install task on the broker and writes the record only when every task reports success. Delete
' can queue an Uninstall task, zero the matching in-use limits, and then remove the record. Save
' adds licence, permission and dirty checks on top of the base save before passing the object to
' the engine. Parent loads the owning OnlineServiceService on first use, and Delete reads
' Parent.Parent to reach the online service and its package limits.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Core.OnlineServiceServiceEngine

Public NotInheritable Class OnlineServiceServiceBackup
    Inherits ServiceBackup
    ''' <summary>
    ''' Identifies the owning online service; it is the first segment of Key and the first argument
    ''' GetService needs to resolve Parent.
    ''' </summary>
    Private _onlineServiceId As Integer
    ''' <summary>
    ''' Cache for Parent; stays Nothing until first read, and if GetService leaves it Nothing every
    ''' later read tries the lookup again.
    ''' </summary>
    Private _parent As OnlineServiceService = Nothing
    ''' <summary>
    ''' Class name passed as the source on every log call in this class.
    ''' </summary>
    Private Shared CLASS_NAME As String = "OnlineServiceServiceBackup"

#Region " Constructors "
    ''' <summary>
    ''' Builds a backup from stored values: everything except OnlineServiceId goes to ServiceBackup,
    ''' and Parent is not loaded here but on first read.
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
        MyBase.New(ServiceId, ParentServiceId, ServerId, Name, FriendlyName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)
        _onlineServiceId = OnlineServiceId
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property OnlineServiceId() As Integer
        Get
            Return _onlineServiceId
        End Get
    End Property
    ''' <summary>
    ''' Resolved from OnlineServiceId and ParentServiceId, so both must hold their final values
    ''' before the first read, since the result is cached.
    ''' </summary>
    Friend ReadOnly Property Parent() As OnlineServiceService
        Get
            If _parent Is Nothing Then
                GetService(_onlineServiceId, Me.ParentServiceId, _parent)
            End If
            Return _parent
        End Get
    End Property
    ''' <summary>
    ''' Prefixes the base key with the online service id, e.g. online service 7 gives "7|" followed
    ''' by the base key, so the same backup under two online services yields distinct keys.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return Me.OnlineServiceId & "|" & MyBase.Key
        End Get
    End Property
#End Region

#Region " Shared Methods "
    ''' <summary>
    ''' Installs the backup service through the broker, then creates the record, passing
    ''' OnlineServiceServiceBackupRef by reference to the engine Create. Returns the broker result
    ''' with the engine result appended as a child, or a fresh Generic error result if anything
    ''' throws.
    ''' </summary>
    Friend Shared Function Create(ByRef OnlineServiceServiceRef As OnlineServiceService, ByRef ServiceBackupRef As ServiceBackup, ByRef OnlineServiceServiceBackupRef As OnlineServiceServiceBackup) As Result
        Dim brokerResult As Result = Nothing
        Dim createResult As Result = Nothing
        Dim t As Task = Nothing
        Dim tc As New TaskCollection
        Dim pc As PublicPropertiesCollection = Nothing
        ' Left empty, so the Install task carries no extra parameters, only the public properties
        ' in pc.
        Dim pl As New ParameterPropertyCollection

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("Attempting assign the Backup Service {0} to the Online Service Service {1}.", ServiceBackupRef.Key, OnlineServiceServiceRef.Key))

        Try
            ' Public properties are gathered from the online service service together with the
            ' sibling services of its parent online service.
            pc = OnlineServiceEngine.GetPublicProperties(OnlineServiceServiceRef, OnlineServiceServiceRef.Parent.Services)
            ' tc is freshly created, so tc.Count is 0 and the task id is "1".
            t = New Task( _
                CType(tc.Count + 1, String), _
                "Install", _
                ServiceBackupRef, _
                pl, _
                pc)
            t.SetOnlineService(OnlineServiceServiceRef.Parent)
            ' Limits are attached only when the online service belongs to a package; without one
            ' the task runs with no limits set.
            If Not (OnlineServiceServiceRef.Parent.ParentPackage Is Nothing) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", "Setting Limits for Online Service Service Backup creation.")
                t.SetLimits(OnlineServiceServiceRef.Parent.ParentPackage.GetLimits)
            End If
            tc.Add(t)
            brokerResult = CoreEngine.GetInstance.ExecuteBrokerTasks(tc)

            ' AllStatus must be Success, so a failed Install never writes the record and the
            ' broker result alone is returned.
            If brokerResult.AllStatus = ResponseStatus.Success Then
                createResult = OnlineServiceServiceBackupEngine.Create(OnlineServiceServiceRef, ServiceBackupRef, OnlineServiceServiceBackupRef)
                brokerResult.AppendChild(createResult)
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Create", String.Format("The exception {0} occurred while attempting to assign a Backup Service to an Online Service Service.", ex.Message))
            ' A new Result replaces whatever the broker returned, so broker output gathered before
            ' the exception is not returned.
            brokerResult = New Result
            brokerResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            brokerResult.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Backup Service to Online Service Service {0}: {1}.", OnlineServiceServiceRef.Key, ex.StackTrace)
        End Try
        Return brokerResult
    End Function
#End Region

#Region " Methods "
    ''' <summary>
    ''' Runs the base save first and returns its result unchanged when that fails, then the licence
    ''' check, whose result is returned as is if it fails; only after both pass do permission and
    ''' dirty state decide the outcome.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim r As Result = Nothing
        Dim saveResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save Online Service Service Backup {0}).", Me.Key))
        r = MyBase.Save()
        If r.Status = ResponseStatus.Success Then
            ' r is replaced here, so every later SetResponse writes onto the licence check result.
            r = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            If r.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then
                    ' A clean, existing object skips the engine call but still reports the same
                    ' success code 54 as a real save.
                    If IsDirty OrElse IsNew Then
                        Try
                            ' The modified stamp is set before the engine save so the stored row
                            ' carries it.
                            Me.LastModifiedDateUTC = Date.UtcNow
                            saveResult = OnlineServiceServiceBackupEngine.Save(Me)
                            If saveResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Service Backup {0}).", Me.Key))
                                r.SetResponse(ResponseStatus.Success, 54, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Service Backup {0}.", Me.Key))
                                ' The engine result is kept as a child so its detail reaches the
                                ' caller.
                                r.SetResponse(ResponseStatus.Error, 87, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                r.AppendChild(saveResult)
                            End If
                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Online Service Service Backup {1}.", ex.Message, Me.Key))
                            r.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            r.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Online Service Service Backup: {0}.", ex.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Online Service Service Backup {0}. A save is not required.", Me.Key))
                        r.SetResponse(ResponseStatus.Success, 54, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The Account Id: {0} has insufficient permissions to save an Online Service Service Backup.", SystemSetting.CurrentLogin.AccountId))
                    r.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' This and the Parameters overload use CheckDependants with PerformCheck True; that option is
    ''' neither DoUninstall nor ForceDelete, so no Uninstall task runs and only the record is
    ''' deleted.
    ''' </summary>
    Public Overrides Function Delete() As Result
        Return Delete(DeleteOptionsEnum.CheckDependants, True, Nothing)
    End Function
    Public Overloads Function Delete(ByRef Parameters As ParameterPropertyCollection) As Result
        Return Delete(DeleteOptionsEnum.CheckDependants, True, Parameters)
    End Function
    ''' <summary>
    ''' Passes no parameters, so an Uninstall task, if the option queues one, gets Nothing for its
    ''' parameters.
    ''' </summary>
    Public Overloads Function Delete(ByVal DeleteOptions As DeleteOptionsEnum, ByVal PerformCheck As Boolean) As Result
        Return Delete(DeleteOptions, PerformCheck, Nothing)
    End Function
    ''' <summary>
    ''' Deletes an Online Service Service Backup.
    ''' </summary>
    ''' <remarks>This method uninstalls and deletes an OnlineServiceServiceBackup object.</remarks>
    Public Overloads Function Delete(ByVal DeleteOptions As DeleteOptionsEnum, ByVal PerformCheck As Boolean, ByRef Parameters As ParameterPropertyCollection) As Result
        ' Requires both the Delete permission and UpdateOnlineService; with PerformCheck False the
        ' licence check is skipped and r keeps the successful permission result.
        Dim r As Result = Nothing
        Dim innerResult As Result = Nothing
        Dim t As Task = Nothing
        Dim tc As New TaskCollection
        Dim childResult As Result = Nothing
        Dim uninstallOk As Boolean = False
        Dim inUseLimits As OnlineServiceLimitList = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete Online Service Service Backup {0}.", Me.Key))
        r = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Delete)
        If r.Status = ResponseStatus.Success AndAlso _
            PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then
            If PerformCheck Then
                r = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            End If
            If r.Status = ResponseStatus.Success Then
                Try
                    Select Case DeleteOptions
                        Case DeleteOptionsEnum.DoUninstall, DeleteOptionsEnum.ForceDelete
                            ' The task id is "1" because tc is empty; public properties come from
                            ' this backup and the services of the owning online service reached
                            ' through Parent.Parent.
                            t = New Task(CStr(tc.Count + 1), "Uninstall", Me, Parameters, OnlineServiceServiceEngine.GetPublicProperties(Me, Me.Parent.Parent.Services))
                            t.SetOnlineService(Me.Parent.Parent)
                            ' Limits are attached only when the online service has a package id
                            ' set, whereas Create tests ParentPackage for Nothing.
                            If Me.Parent.Parent.PackageId <> Structures.VoidValue.VoidInteger Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", "Setting Limits for Uninstall task.")
                                t.SetLimits(Me.Parent.Parent.ParentPackage.GetLimits)
                            End If
                            tc.Add(t)
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Uninstall Online Service Service Backup {0} for Online Service Id {1}.", Key, OnlineServiceId))
                            innerResult = CoreEngine.GetInstance.ExecuteBrokerTasks(tc)
                            If innerResult.AllStatus = ResponseStatus.Success Then
                                uninstallOk = True
                            Else
                                'OK so we failed to uninstall the Backup Service. If every error returned
                                'has error code -4, let it go and just delete the backup.
                                childResult = innerResult
                                ' Example: errors with codes -4 and -4 leave uninstallOk True,
                                ' while a single error with code 3 sets it False.
                                uninstallOk = True
                                ' The walk starts at innerResult itself and then follows innerResult.NextChild until
                                ' that returns Nothing. Results that are not errors pass whatever
                                ' their code.
                                Do
                                    If childResult.Status = ResponseStatus.Error AndAlso _
                                        childResult.ErrorCode <> -4 Then
                                        uninstallOk = False
                                        Exit Do
                                    End If
                                    childResult = innerResult.NextChild
                                Loop While Not (childResult Is Nothing)
                            End If
                            ' For each in-use limit of the online service, the first limit of this
                            ' backup that matches on name (case-sensitive, invariant culture),
                            ' provider guid and provider type code has its usage set to zero;
                            ' failures are appended to r but do not stop the delete.
                            If uninstallOk Then
                                inUseLimits = Parent.Parent.GetLimits.InUse
                                For Each limit As OnlineServiceLimit In inUseLimits
                                    For Each l As ServiceLimit In Limits
                                        If String.Compare(limit.Name, l.Name, False, System.Globalization.CultureInfo.InvariantCulture) = 0 AndAlso _
                                            limit.ProviderGuid.CompareTo(l.ProviderGuid) = 0 AndAlso _
                                            limit.ProviderType.Code = l.ProviderType.Code Then
                                            ' Reuses innerResult; on this path the record delete
                                            ' below always runs and overwrites it, so limit
                                            ' results affect the outcome only through r.
                                            innerResult = limit.SetUsage(0, LimitActionType.SetUsage, True)
                                            If innerResult.Status = ResponseStatus.Success Then
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully set Limit {0} for Online Service Service Backup {1} to zero.", limit.Key, Key))
                                            Else
                                                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to set Limit {0} for Online Service Service backup {1} to zero.", limit.Key, Key))
                                                r.AppendChild(innerResult)
                                            End If
                                            ' Only the first matching backup limit is reset for
                                            ' each in-use limit.
                                            Exit For
                                        End If
                                    Next
                                Next
                            End If
                        Case Else
                            ' innerResult stays Nothing on this path, and the record delete below
                            ' always runs because the option is not DoUninstall.
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Skipping Uninstall task for Online Service Service Backup {0}.", Me.Key))
                    End Select
                    ' The record is kept only when DoUninstall was requested and the uninstall
                    ' failed. Example: ForceDelete with an error code 3 gives uninstallOk False,
                    ' yet this condition is True and the record is removed.
                    If Not (DeleteOptions = DeleteOptionsEnum.DoUninstall AndAlso Not uninstallOk) Then
                        innerResult = OnlineServiceServiceBackupEngine.Delete(Me)
                    End If
                    ' When the record delete was skipped, innerResult still holds the broker result, and
                    ' that result decides the outcome here.
                    If innerResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted the Online Service Service Backup {0}.", Me.Key))
                        r.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("friendlyname={0}", FriendlyName))
                        r.SetString(Me.Key)
                        ' The object is marked deleted only after the record delete reports
                        ' success.
                        Me.IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete the Online Service Service Backup {0}.", Me.Key))
                        r.SetResponse(ResponseStatus.Error, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("friendlyname={0}", FriendlyName))
                        r.AppendChild(innerResult)
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete Online Service ServiceBackup {1}.", ex.Message, Me.Key))
                    r.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    r.AdvancedErrors = String.Format("The following exception occurred while attempting to delete Online Service Service Backup {0}: {1}.", Me.Key, ex.StackTrace)
                End Try
            End If
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Online Service Service Backup.", SystemSetting.CurrentLogin.AccountId))
            r.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
        Return r
    End Function
#End Region

End Class

''' <summary>
''' A collection of OnlineServiceServiceBackup objects.
''' </summary>
Public NotInheritable Class OnlineServiceServiceBackupCollection
    Inherits HelmObjectList(Of OnlineServiceServiceBackup)
    Private Const CLASS_NAME As String = "OnlineServiceServiceBackupCollection"

    ''' <summary>
    ''' Builds the key "OnlineServiceId|ServiceId|ParentServiceId", e.g. 7, 12 and 3 give "7|12|3",
    ''' and defers to the base Contains by key.
    ''' </summary>
    Public Overloads Function Contains(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ParentServiceId As Integer) As Boolean
        Return Contains(OnlineServiceId & "|" & ServiceId & "|" & ParentServiceId)
    End Function
    ''' <summary>
    ''' Same key form; OnlineServiceServiceBackupRef is passed through to the base lookup by key.
    ''' </summary>
    Public Overloads Function Contains(ByVal OnlineServiceId As Integer, ByVal ServiceId As Integer, ByVal ParentServiceId As Integer, ByRef OnlineServiceServiceBackupRef As OnlineServiceServiceBackup) As Boolean
        Return Contains(OnlineServiceId & "|" & ServiceId & "|" & ParentServiceId, OnlineServiceServiceBackupRef)
    End Function
End Class
