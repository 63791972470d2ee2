' Models a sub domain that belongs to a parent domain, and handles saving it and removing it. Save
' and Delete each pass a chain of gates before calling SubDomainEngine: a licence check, the
' base-class rule and a named permission. The Result from the first gate that fails is returned
' unchanged. Delete also builds broker tasks that remove the name from every service of the parent
' and from each service's backups, runs them, and releases one unit of the MaxSubDomains limit.
' Only after that does it delete the stored record. The parent domain is loaded on first use and
' cached for both operations.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' Represents an SubDomain within Helm. 
''' </summary>
Public NotInheritable Class SubDomain
    Inherits HelmDataObject

#Region "Declarations"
    ''' <summary>
    ''' Passed as the class argument in every log entry this type writes.
    ''' </summary>
    Private Const ClassName As String = "SubDomain"
    Private _subDomainId As Integer
    Private _domainId As Integer
    Private _subDomainName As String
    ''' <summary>
    ''' Cache for the parent domain; it starts as Nothing and is filled by the Parent property.
    ''' </summary>
    Private _domain As Domain = Nothing
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="SubDomain" /> class.
    ''' </summary>
    Friend Sub New(ByVal SubDomainId As Integer, ByVal DomainId As Integer, ByVal SubDomainName As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _subDomainId = SubDomainId
        _domainId = DomainId
        _subDomainName = SubDomainName
        ' An id of -1 marks a sub domain that has not been stored yet. Constructing with -1 sets
        ' IsNew to True; constructing with 42 sets it to False.
        IsNew = (_subDomainId = -1)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the Sub Domain id.
    ''' </summary>
    ''' <value>The Sub Domain id.</value>
    Public ReadOnly Property SubDomainId() As Integer
        Get
            Return _subDomainId
        End Get
    End Property

    ''' <summary>
    ''' Gets the Domain id of the Sub Domain.
    ''' </summary>
    ''' <value>The Domain id of the Sub Domain.</value>
    Public ReadOnly Property DomainId() As Integer
        Get
            Return _domainId
        End Get
    End Property

    ''' <summary>
    ''' Gets the Sub Domain name.
    ''' </summary>
    ''' <value>The Sub Domain name.</value>
    Public ReadOnly Property Name() As String
        Get
            Return _subDomainName
        End Get
    End Property

    ''' <summary>
    ''' Gets the parent Domain. 
    ''' </summary>
    ''' <value>The parent Domain.</value>
    Private ReadOnly Property Parent() As Domain
        Get
            ' The parent is looked up lazily. While _domain is Nothing, each read asks
            ' DomainEngine.GetDomain for the parent by _domainId, handing it _domain as the
            ' target; once a value is held, later reads reuse it.
            If (_domain Is Nothing) Then
                DomainEngine.GetDomain(_domainId, _domain)
            End If
            Return _domain
        End Get
    End Property

    ''' <summary>
    ''' Gets the identifier of this object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the id as text, which is the form SubDomainCollection.Contains builds
            ' from an id. An unsaved sub domain therefore has the key "-1".
            Return _subDomainId.ToString
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Determines whether a Sub Domain of the specified name exists for the specified Online Service.
    ''' </summary>
    ''' <param name="OnlineServiceId">The online service id.</param>
    ''' <param name="Name">The Sub Domain name.</param>
    ''' <returns><b>True</b> if the Sub Domain exists; otherwise <b>False</b>.</returns>
    Public Shared Function Exists(ByVal OnlineServiceId As Integer, ByVal Name As String) As Boolean
        ' Delegates to the engine, scoping the name lookup to one online service.
        Return SubDomainEngine.Exists(OnlineServiceId, Name)
    End Function

    ''' <summary>
    ''' Determines whether an Sub Domain of the specified name exists.
    ''' </summary>
    ''' <param name="Name">The Sub Domain name.</param>
    ''' <returns><b>True</b> if the Sub Domain exists; otherwise <b>False</b>.</returns>
    Public Shared Function Exists(ByVal Name As String) As Boolean
        ' Delegates to the engine with the name alone and no online service scope.
        Return SubDomainEngine.Exists(Name)
    End Function

    ''' <summary>
    ''' Creates or updates an Sub Domain in the database.
    ''' </summary>
    ''' <returns>The result of the method call.</returns>
    Public Overrides Function Save() As Result
        Dim Result As Result = Nothing
        Dim BrokerResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Sub Domain Id {0}.", _subDomainId))
        ' CheckLicence is called on the Domain type rather than on the parent instance. If it does
        ' not succeed, its Result is returned as is and nothing else runs.
        Result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
        If Result.Status = ResponseStatus.Success Then
            ' The base-class Save acts as a second gate; its Result replaces the licence Result
            ' and is the object that later responses are written into.
            Result = MyBase.Save
            If Result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance.CheckPermission("UpdateSubDomain") Then
                    ' Engine work happens only for new or changed objects; otherwise the method
                    ' reports success without touching storage.
                    If IsDirty OrElse IsNew Then
                        Try
                            ' Result now becomes the parent's status check, so a parent that fails
                            ' its check stops the save and that Result is returned. On the success
                            ' path, this is the object whose response is set below.
                            Result = Parent.CheckStatus
                            If Result.Status = ResponseStatus.Success Then
                                ' The timestamp is stamped before the engine call so that the
                                ' stored record carries the new value.
                                LastModifiedDateUTC = DateTime.UtcNow
                                BrokerResult = SubDomainEngine.GetInstance.Save(Me)
                                If BrokerResult.Status = ResponseStatus.Success Then
                                    ' The engine returns the stored id. For a new sub domain this
                                    ' replaces the -1 set at construction, which also changes Key.
                                    _subDomainId = BrokerResult.GetInteger
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Sub Domain Id {0}.", _subDomainId))
                                    Result.SetResponse(ResponseStatus.Success, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Sub Domain Id {0}.", _subDomainId))
                                    Result.SetResponse(ResponseStatus.Failure, 51, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                    ' The engine's own Result is nested under the failure, so the
                                    ' caller sees both the failure and its cause.
                                    Result.AppendChild(BrokerResult)
                                End If
                            End If
                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Sub Domain.", ex.Message))
                            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            ' The exception's stack trace is kept in AdvancedErrors, while the
                            ' visible response stays generic.
                            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Sub Domain: {0}.", ex.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for sub Domain Id {0}. A save is not required.", _subDomainId))
                        ' An unchanged, already stored sub domain gets the same success response
                        ' as a real save.
                        Result.SetResponse(ResponseStatus.Success, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Sub Domain.", SystemSetting.CurrentLogin.AccountId))
                    Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Deletes the Sub Domain from the database.
    ''' </summary>
    ''' <returns>The result of the method call.</returns>
    Public Overrides Function Delete() As Result
        ' The public path always runs the licence check; internal callers can use the overload
        ' below to skip it.
        Return Delete(True)
    End Function

    ''' <summary>
    ''' Deletes the Sub Domain from the database.
    ''' </summary>
    ''' <param name="PerformCheck">if set to <c>true</c> perform a license and limit check.</param>
    ''' <returns>The result of the method call.</returns>
    Friend Overloads Function Delete(ByVal PerformCheck As Boolean) As Result
        Dim Result As Result = Nothing
        Dim BrokerResult As Result = Nothing
        Dim Task As Task = Nothing
        Dim PreviousTask As Task = Nothing
        Dim Tasks As TaskCollection = Nothing
        Dim Parameters As ParameterPropertyCollection = Nothing
        Dim PublicProperties As PublicPropertiesCollection = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Sub Domain Id {0}.", _subDomainId))
        ' Nothing is deleted unless the base-class Delete succeeds; its Result is reused for every
        ' later response.
        Result = MyBase.Delete()
        If Result.Status = ResponseStatus.Success Then

            ' When PerformCheck is False, Result still holds the base Delete outcome, so the next
            ' test passes straight through.
            If PerformCheck Then
                Result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            End If
            If Result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance.CheckPermission("DeleteSubDomain") Then
                    Tasks = New TaskCollection
                    Try
                        'Iterate through the parent objects services. For each, remove the Sub Domain.
                        For Each Service As DomainService In Parent.Services
                            'Add the parameters
                            Parameters = New ParameterPropertyCollection
                            ' A fresh parameter set is built for each service and shared by that
                            ' service's task and all of its backup tasks.
                            Parameters.Add("SubDomainName", _subDomainName)
                            'Define the public properties for this task
                            PublicProperties = OnlineServiceServiceEngine.GetPublicProperties(CType(Service, OnlineServiceService), CType(Parent, OnlineService).Services)
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Creating task to remove Sub Domain Id {0}.", _subDomainId))
                            ' Task ids are sequence numbers. For example, two services with one
                            ' backup each produce tasks "1" (service), "2" (its backup), "3"
                            ' (service) and "4" (its backup).
                            Task = New Task((Tasks.Count + 1).ToString, "RemoveSubDomain", Service, Parameters, PublicProperties)
                            Task.SetOnlineService(Parent)
                            ' The service task is remembered so that every backup task depends on
                            ' it rather than on the previous backup.
                            PreviousTask = Task
                            Tasks.Add(Task)

                            'Add a task for each backup of the service
                            If Service.Backups.Count <> 0 Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Creating task to remove Sub Domain Backup of Sub Domain {0} for Domain Service {1} on Domain Id {2}.", _subDomainName, Service.ServiceId, _domainId))
                                For Each ServiceBackup As ServiceBackup In Service.Backups
                                    Task = New Task((Tasks.Count + 1).ToString, "RemoveSubDomain", ServiceBackup, Parameters, PublicProperties)
                                    Task.SetOnlineService(Parent)
                                    ' A dependency is added so that each backup removal is ordered
                                    ' after removal from its live service.
                                    Task.Dependencies.Add(PreviousTask)
                                    Tasks.Add(Task)
                                Next
                            End If

                            'Set the limits for the last task
                            If Parent.PackageId <> Structures.VoidValue.VoidInteger Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Setting Limits.")
                                Task.SetLimits(Parent.ParentPackage.GetLimits)
                            End If
                        Next

                        'Execute the tasks
                        BrokerResult = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)
                        ' All tasks from all services are run in a single broker call, so one
                        ' failure anywhere fails the whole removal.
                        If (BrokerResult.Status = ResponseStatus.Success) Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Updating the limit usage for the creation of a Sub Domain.")
                            ' One unit of the MaxSubDomains limit is given back, recorded as a
                            ' deletion.
                            BrokerResult = Parent.GetLimit("MaxSubDomains", New Guid("00000000-0000-0000-0000-000000000000"), 0).SetUsage(1, LimitActionType.Deletion, True)
                            If BrokerResult.Status <> ResponseStatus.Success Then
                                Result.SetResponse(ResponseStatus.Failure, 51, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                Result.AppendChild(BrokerResult)
                            End If
                        Else
                            Result.SetResponse(ResponseStatus.Failure, 51, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                            Result.AppendChild(BrokerResult)
                        End If
                        ' BrokerResult now holds either the limit update or the failed task run.
                        ' Because of that, the stored record is deleted only when both the broker
                        ' tasks and the limit update succeeded.
                        If BrokerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Sucessfully deleted the Sub Domain via the Broker. Attempting to delete Sub Domain data.")
                            BrokerResult = SubDomainEngine.GetInstance.Delete(Me)
                            If BrokerResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Sucessfully deleted the Sub Domain Id {0}", _subDomainId))
                                Result.SetResponse(ResponseStatus.Success, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess")
                                ' IsDeleted is set only after the broker removal, the limit update
                                ' and the database delete have all succeeded.
                                IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the Sub Domain {0}", _subDomainId))
                                Result.SetResponse(ResponseStatus.Failure, 51, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError")
                                Result.AppendChild(BrokerResult)
                            End If
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Sub Domain.", ex.Message))
                        Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' As in Save, the stack trace goes into AdvancedErrors while the response
                        ' itself is the generic failure.
                        Result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Sub Domain: {0}", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Sub Domain.", SystemSetting.CurrentLogin.AccountId))
                    ' A missing DeleteSubDomain permission fails the call before any task is built
                    ' or run.
                    Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If
        Return Result
    End Function
#End Region

End Class
