Imports System.Text
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Base.Provider
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.Licensing
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a alt domain to a web site.
''' </summary>
Public NotInheritable Class DomainAlias
    Inherits HelmDataObject

#Region " Local Declarations "

    Private Const ClassName As String = "DomainAlias"
    Private _aliasId As Integer
    Private _domainId As Integer
    Private _aliasName As String
    Private _domain As Domain = Nothing

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Friend, so aliases are only constructed inside this assembly, for example by the engine
    ''' or as new unsaved objects.
    ''' </summary>
    Friend Sub New(ByVal DomainAliasId As Integer, ByVal DomainId As Integer, _
        ByVal DomainAliasName As String, ByVal CreationDate As Date, _
        ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        Me._aliasId = DomainAliasId
        Me._domainId = DomainId
        Me._aliasName = DomainAliasName
        ' An identifier of -1 marks an alias not yet persisted; Save replaces it with the
        ' stored identifier.
        If _aliasId = -1 Then
            IsNew = True
        Else
            IsNew = False
        End If
    End Sub

#End Region

#Region " Domain Properties "

    ''' <summary>
    ''' Identity of the Domain Alias
    ''' </summary>
    ''' <value>A globally unique identifier for the domain alias.</value>
    Public ReadOnly Property DomainAliasId() As Integer
        Get
            Return Me._aliasId
        End Get
    End Property

    ''' <summary>
    ''' Domain alias respective domain identifier.
    ''' </summary>
    ''' <value>A globally unique identifier for the domain.</value>
    Public ReadOnly Property DomainId() As Integer
        Get
            Return Me._domainId
        End Get
    End Property

    ''' <summary>
    ''' Name of the alias
    ''' </summary>
    ''' <value><see cref="String" /> value.</value>
    Public ReadOnly Property Name() As String
        Get
            Return Me._aliasName
        End Get
    End Property

    ''' <summary>
    ''' Get the parent domain of this alias.
    ''' </summary>
    Private ReadOnly Property Parent() As Domain
        Get
            ' The parent domain is loaded on first use and cached in _domain. Save and Delete
            ' then reuse the same Domain object for every later Parent access.
            If Me._domain Is Nothing Then _
                DomainEngine.GetDomain(Me._domainId, Me._domain)
            Return Me._domain
        End Get
    End Property

    ''' <summary>
    ''' Identifier 
    ''' </summary>
    ''' <value><see cref="String" /> value.</value>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The collection looks aliases up by this key, so it must stay the identifier as
            ' text. An unsaved alias has key "-1".
            Return Me._aliasId.ToString()
        End Get
    End Property

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Check to see if a domain alias exists.
    ''' </summary>
    ''' <param name="OnlineServiceId">Online Service Id to scope.</param>
    ''' <param name="Name">The name of the domain alias.</param>
    ''' <returns>A <see cref="Boolean" /> boolean expression checking that that the alias exists.</returns>
    Public Shared Function Exists(ByVal OnlineServiceId As Integer, ByVal Name As String) As Boolean
        ' Restricts the existence check to one online service; the overload below checks by
        ' name alone.
        Return DomainAliasEngine.Exists(OnlineServiceId, Name)
    End Function

    ''' <summary>
    ''' Check to see if a domain alias exists.
    ''' </summary>
    ''' <param name="Name">The name of the domain alias.</param>
    ''' <returns>A <see cref="Boolean" /> boolean expression checking that that the alias exists.</returns>
    Public Shared Function Exists(ByVal Name As String) As Boolean
        Return DomainAliasEngine.Exists(Name)
    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Save changes to a specific domain alias.
    ''' </summary>
    ''' <returns>A success or failure response.</returns>
    Public Overrides Function Save() As Helm.Response.Result
        Dim Result As Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            String.Format("Attempting to save the Domain Alias Id {0}.", Me._aliasId))
        ' Each gate runs in order: base save, licence, permission, change check, parent
        ' status. Each one runs only if the previous one returned status 0.
        Result = MyBase.Save()
        If Result.Status = ResponseStatus.Success Then
            ' Result is replaced by the licence response, and later SetResponse calls write
            ' into that same object. A failed check is returned unchanged.
            Result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            If Result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateDomainAlias") Then
                    ' When nothing changed, no save is issued but a success response is still
                    ' returned.
                    If Me.IsDirty OrElse Me.IsNew Then
                        Try
                            ' The parent domain must report a good status before anything is
                            ' written. Otherwise its response is returned as the result and
                            ' nothing is saved.
                            Result = Me.Parent.CheckStatus()
                            If Result.Status = ResponseStatus.Success Then
                                ' The timestamp is set before the engine save so the stored
                                ' record carries it.
                                Me.LastModifiedDateUTC = DateTime.UtcNow
                                Dim Response As Helm.Response.Result = DomainAliasEngine.GetInstance().Save(Me)
                                If Response.Status = ResponseStatus.Success Then
                                    ' The engine returns the stored identifier, which replaces
                                    ' -1 for a new alias and therefore also changes Key.
                                    Me._aliasId = Response.GetInteger
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                        String.Format("Successfully saved Domain Alias Id {0}.", Me._aliasId))
                                    Result.SetResponse(ResponseStatus.Success, 36, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", _
                                        String.Format("domainaliasname={0}", Me._aliasName))
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                        String.Format("Failed to save Domain Alias Id {0}.", Me._aliasId))
                                    Result.SetResponse(ResponseStatus.Failure, 36, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", _
                                        String.Format("domainaliasname={0}", Me._aliasName))
                                    ' Attach the engine's own response so its failure details
                                    ' reach the caller.
                                    Result.AppendChild(Response)
                                End If
                            End If
                        Catch ex As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("The exception {0} occurred while attempting to save the Domain Alias.", ex.Message))
                            ' Any exception during the save becomes a generic error, with the
                            ' stack trace placed in AdvancedErrors rather than thrown.
                            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                            Result.AdvancedErrors = _
                                String.Format("The following exception occurred while attempting to save the Domain Alias: {0}.", ex.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("No data has changed for Domain Alias Id {0}. A save is not required.", Me._aliasId))
                        Result.SetResponse(ResponseStatus.Success, 36, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", _
                            String.Format("domainaliasname={0}", Me._aliasName))
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("The Account Id: {0} has insufficient permissions to save a Domain Alias.", _
                        SystemSetting.CurrentLogin.AccountId))
                    Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Delete a domain alias.
    ''' </summary>
    ''' <returns>A success or failure response.</returns>
    ''' <remarks>
    ''' The response may be successful, but actually return a <i>NotFound</i> response
    ''' if the item to be deleted is not currently in the persistence layer.
    ''' </remarks>
    Public Overrides Function Delete() As Helm.Response.Result
        ' The public overload always performs the licence check.
        Return Me.Delete(True)
    End Function

    ''' <summary>
    ''' Delete a domain alias specifying whether to perform the license check.
    ''' </summary>
    ''' <param name="PerformCheck">Whether to perform the license check.</param>
    ''' <returns>A success or failure response.</returns>
    ''' <remarks>
    ''' The response may be successful, but actually return a <i>NotFound</i> response
    ''' if the item to be deleted is not currently in the persistence layer.
    ''' </remarks>
    Friend Overloads Function Delete(ByVal PerformCheck As Boolean) As Helm.Response.Result
        Dim Result As Helm.Response.Result = Nothing
        Dim BrokerResult As Helm.Response.Result = Nothing
        Dim DomainService As OnlineServiceService
        Dim Backup As ServiceBackup
        Dim Task As Task = Nothing
        Dim PreviousTask As Task = Nothing
        Dim Tasks As TaskCollection = Nothing
        Dim ParameterCollection As ParameterPropertyCollection = Nothing
        Dim Properties As PublicPropertiesCollection = Nothing
        Dim ProviderLimit As OnlineServiceLimit = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            String.Format("Attempting to delete the Domain Alias Id {0}.", Me._aliasId))
        ' Same gate order as Save: base delete, optional licence check, then permission.
        Result = MyBase.Delete()
        If Result.Status = ResponseStatus.Success Then
            ' Only callers inside this assembly can skip the licence check. When skipped,
            ' Result remains the response from the base Delete.
            If PerformCheck Then
                Result = Domain.CheckLicence(LimitCheckEnum.Exceeded)
            End If
            If Result.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance().CheckPermission("UpdateDomainAlias") Then
                    Try
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Creating tasks to delete the Domain Alias Id {0}.", _
                            Me._aliasId))
                        Tasks = New TaskCollection
                        For Each DomainService In Me.Parent.Services
                            ' A fresh parameter collection is built per service, and the main
                            ' task and all its backup tasks share that one instance.
                            ParameterCollection = New ParameterPropertyCollection
                            ParameterCollection.Add("DomainAliasName", Me._aliasName)

                            Properties = OnlineServiceEngine.GetPublicProperties(DomainService, _
                                    DirectCast(Me.Parent, OnlineService).Services)

                            ' Main
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Creating task to remove Domain Alias {0} on Domain Id {1}.", _
                                Me._aliasId, Me._domainId))
                            ' Task ids are sequential strings taken from the running count
                            ' across all services. A first service with two backups yields
                            ' tasks 1, 2 and 3, and the next service's main task is 4.
                            Task = New Task((Tasks.Count + 1).ToString(), "RemoveDomainAlias", DomainService, _
                                ParameterCollection, Properties)
                            Task.SetOnlineService(Me.Parent)
                            ' Keep the main task so every backup task for this service depends
                            ' on it; backup removals are scheduled after the primary removal
                            ' for the same service.
                            PreviousTask = Task
                            Tasks.Add(Task)

                            ' Backup(s)
                            If DomainService.Backups.Count Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                    String.Format("Creating task to remove Domain Alias Backup of Domain Alias {0} " & _
                                    "for Domain Service {1} on Domain Id {2}.", _
                                    Me._aliasName, DomainService.ServiceId, Me._domainId))
                                For Each Backup In DomainService.Backups
                                    Task = New Task((Tasks.Count + 1).ToString(), "RemoveDomainAlias", Backup, _
                                        ParameterCollection, Properties)
                                    Task.Dependencies.Add(PreviousTask)
                                    Task.SetOnlineService(Me.Parent)
                                    Tasks.Add(Task)
                                Next
                            End If
                            ' SetLimits applies to whatever Task holds at this point: the
                            ' service's main task when it has no backups, otherwise the last
                            ' backup task created for that service. Limits are skipped
                            ' entirely when the parent's PackageId equals this value.
                            If Not Me.Parent.PackageId = Structures.VoidValue.VoidInteger Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Setting Limits.")
                                Task.SetLimits(Me.Parent.ParentPackage.GetLimits())
                            End If
                        Next
                        ' All removal tasks are queued first and then executed in a single
                        ' broker call, so the dependencies between main and backup tasks are
                        ' known before anything runs.
                        BrokerResult = CoreEngine.GetInstance().ExecuteBrokerTasks(Tasks)
                        If BrokerResult.Status = ResponseStatus.Success Then
                            ' Now update the domain service usage
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                "Updating the limit usage for the creation of a Domain Alias.")
                            ' Usage is decremented by one only after every broker task
                            ' succeeded. If the parent has no MaxDomainAlias limit, nothing is
                            ' changed. SetUsage replaces BrokerResult, so a failed decrement
                            ' also stops the database delete below.
                            ProviderLimit = Me.Parent.GetLimit("MaxDomainAlias", _
                                New Guid("00000000-0000-0000-0000-000000000000"), 0)
                            If Not ProviderLimit Is Nothing Then
                                BrokerResult = ProviderLimit.SetUsage(1, LimitActionType.Decrement, True)
                            End If
                        End If
                        ' The persisted alias record is removed only when both the broker
                        ' tasks and the usage update succeeded; otherwise the record stays and
                        ' an error response is returned.
                        If BrokerResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Successfully deleted Domain Alias Id {0} via the Broker. " & _
                                "Attempting to delete ", _
                                Me._aliasId))
                            Dim Response As Helm.Response.Result = DomainAliasEngine.GetInstance().Delete(Me)
                            If Response.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Successfully deleted Domain Alias Id {0}.", Me._aliasId))
                                Result.SetResponse(ResponseStatus.Success, 37, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainSuccess", _
                                    String.Format("domainaliasname={0}", Me._aliasName))
                                ' Marked deleted only after the persistence layer confirms the
                                ' delete.
                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                    String.Format("Failed to delete Domain Alias Id {0}.", Me._aliasId))
                                Result.SetResponse(ResponseStatus.Failure, 37, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", _
                                    String.Format("domainaliasname={0}", Me._aliasName))
                                Result.AppendChild(Response)
                            End If
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Failed to delete the Domain Alias Id {0} via the Broker.", Me._aliasId))
                            Result.SetResponse(ResponseStatus.Failure, 37, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", _
                                String.Format("domainaliasname={0}", Me._aliasName))
                            Result.AppendChild(BrokerResult)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("The exception {0} occurred while attempting to delete a Domain Alias.", ex.Message))
                        ' Any exception while building or running tasks becomes a generic
                        ' error, with the stack trace placed in AdvancedErrors.
                        Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        Result.AdvancedErrors = _
                            String.Format("The following exception occurred while attempting to delete a Domain Alias: {0}", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The Account Id: {0} has insufficient permissions to delete a Domain Alias.", _
                        SystemSetting.CurrentLogin.AccountId))
                    Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If
        End If

        Return Result
    End Function

#End Region

End Class

''' <summary>
''' Responsible for representing a collection of <see cref="DomainAlias">domain alias</see> objects.
''' </summary>
Public NotInheritable Class DomainAliasCollection
    Inherits HelmObjectList(Of DomainAlias)

#Region " Local Declarations "

    Private Const ClassName As String = "DomainAliasCollection"

#End Region

#Region " Constructors "

    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Accessors "

    ''' <summary>
    ''' Access a domain alias by collection ordinal.
    ''' </summary>
    ''' <param name="Index">The collection ordinal.</param>
    ''' <value>A zero based ordinal used to retrieve a <see cref="DomainAlias">domain alias</see>.</value>
    ''' <returns>A <see cref="DomainAlias">domain alias</see> object.</returns>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As DomainAlias
        Get
            ' Zero-based position, unlike Entry, which looks up by alias identifier.
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Access a domain alias by domain alias identifier.
    ''' </summary>
    ''' <param name="DomainAliasId">The domain alias identifier.</param>
    ''' <value>The domain alias identifier</value>
    ''' <returns>An <see cref="DomainAlias">domain alias</see> object.</returns>
    ''' <remarks>
    ''' If the object collection does not currently contain the 
    ''' requested domain alias, it will then be directly be queried from
    ''' the persistence layer. The function will still return nothing
    ''' in the event that an object is not retrieved or created.
    ''' </remarks>
    Public ReadOnly Property Entry(ByVal DomainAliasId As Integer) As DomainAlias
        Get
            Dim DomainAlias As DomainAlias = Nothing
            Dim Response As Helm.Response.Result = Nothing
            Try
                ' On a miss, the alias is fetched from persistence and added to the
                ' collection, so the next request for the same identifier is served from
                ' memory.
                If Not Me.Contains(DomainAliasId, DomainAlias) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("Domain Alias Id {0} is not in the collection. Attempting to retrieve the Domain Alias from the database.", _
                        DomainAliasId))
                    Response = DomainAliasEngine.GetInstance().GetDomainAlias(DomainAliasId, DomainAlias)
                    ' Only a successful response with an actual object is cached. Otherwise
                    ' Nothing is returned.
                    If Response.Status = ResponseStatus.Success AndAlso Not DomainAlias Is Nothing Then
                        Me.Add(DomainAlias)
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are logged and not rethrown; the caller receives Nothing or
                ' whatever was found before the failure.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                    String.Format("The exception {0} occurred while attempting to retrieve the Domain Alias Id {1} from the collection.", _
                    ex.Message, DomainAliasId))
            End Try
            Return DomainAlias
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Check to see if a specific domain alias object exists within the collection.
    ''' </summary>
    ''' <param name="DomainAliasId">The <see cref="DomainAlias.DomainAliasId">domain alias identifier</see> to search for.</param>
    ''' <param name="DomainAliasRef">A reference to the referenced <see cref="DomainAlias">domain alias</see> object.</param>
    ''' <returns>A <see cref="Boolean">boolean value</see> representing whether or not
    ''' the object has been discovered.</returns>
    Public Overloads Function Contains(ByVal DomainAliasId As Integer, ByRef DomainAliasRef As DomainAlias) As Boolean
        ' The identifier is converted to text to match DomainAlias.Key, which the base list
        ' uses for lookup.
        Return MyBase.Contains(DomainAliasId.ToString, DomainAliasRef)
    End Function

    ''' <summary>
    ''' Generate a pipe delimited named list of domain aliases.
    ''' </summary>
    ''' <returns>A pipe delimited named list of domain aliases.</returns>
    Public Overrides Function ToString() As String
        Dim DomainAlias As DomainAlias
        Dim Builder As New StringBuilder()

        For Each DomainAlias In Me
            ' Every name is followed by a pipe, for example "a.com|b.com|" before trimming.
            Builder.AppendFormat("{0}|", DomainAlias.Name)
        Next
        ' Drop the trailing pipe. An empty collection returns an empty string, because Length
        ' 0 counts as False.
        If Builder.Length Then _
            Builder.Remove(Builder.Length - 1, 1)

        Return Builder.ToString()
    End Function

#End Region

End Class
