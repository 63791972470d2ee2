' Wraps one command bound for a remote server: it holds a target object (a server, service, backup
' or extension), a command name and parameters, and answers the values needed to send that
' command. A constructor fixes the task type, and almost every property switches on that type to
' cast the target and read it. Parameters merges target properties and domain data into the
' parameter collection without overwriting what is already there, then runs tag replacement.
' SetOnlineService must be called before Parameters or ReplaceTags for domain values and tags to
' see the online service. SetLimits keeps only the package limits that the target also names.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK
Imports System.Xml

#Region " SOLTAVIK.Helm.Core.Task "

''' <summary>
''' Each instance is fixed to one target and one task type at construction; no property setter
''' exists, so only SetOnlineService, SetLimits and the getters below change its state after that.
''' </summary>
Public NotInheritable Class Task

#Region " Private Members "

    ''' <summary>
    ''' Passed to every Log.Debug call so log lines show which class wrote them.
    ''' </summary>
    Private Const ClassName As String = "Task"

    ''' <summary>
    ''' Caller-supplied identifier, returned as given by TaskId; the class never checks or generates
    ''' it.
    ''' </summary>
    Private _taskId As String

    ''' <summary>
    ''' Name of the command to run on the remote side, exposed unchanged through CommandName.
    ''' </summary>
    Private _commandName As String

    ''' <summary>
    ''' The object the command acts on, typed as the common base so one field can hold any target
    ''' kind; every getter casts it back using _taskType, so the two must always agree.
    ''' </summary>
    Private _target As SOLTAVIK.Base.HelmObjectBase = Nothing

    ''' <summary>
    ''' Set only through SetOnlineService; domain parameters in SetAdditionalParameters and tag
    ''' replacement in ReplaceTags read it, and it stays Nothing until that call is made.
    ''' </summary>
    Private _onlineService As OnlineService = Nothing

    ''' <summary>
    ''' Parameters given to the constructor; may be Nothing until the Parameters getter creates an
    ''' empty collection, and values added here earlier take priority because later merges skip
    ''' existing names.
    ''' </summary>
    Private _taskParameters As SOLTAVIK.Base.ParameterPropertyCollection = Nothing

    ''' <summary>
    ''' Chooses which Select Case branch every getter follows; set once by the chosen constructor.
    ''' </summary>
    Private _taskType As SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum

    ''' <summary>
    ''' Created lazily by the Dependencies getter, so it is Nothing until first read.
    ''' </summary>
    Private _dependencies As TaskCollection = Nothing

    ''' <summary>
    ''' Stays Nothing until SetLimits is given a non-Nothing collection, so Limits can return
    ''' Nothing.
    ''' </summary>
    Private _limits As SOLTAVIK.Helm.Core.PackageLimitCollection = Nothing

    ''' <summary>
    ''' Only the service-style constructors set this; Server and ServerExtension tasks leave it
    ''' Nothing.
    ''' </summary>
    Private _taskPublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection = Nothing

    ''' <summary>
    ''' Only the Server constructor can set this from a caller; the getter IsSynchronisation may
    ''' also force it to True.
    ''' </summary>
    Private _isTaskSynchronisation As Boolean

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Builds a task aimed at a server itself. This is the only constructor that takes a
    ''' synchronisation flag; every other constructor sets it to False.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal ServerObj As Server, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal IsSynchroniseTask As Boolean)
        ' Logs creation before any field is set, so the entry appears even if a later assignment
        ' fails.
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command
        Me._target = ServerObj
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
        Me._isTaskSynchronisation = IsSynchroniseTask
    End Sub

    ''' <summary>
    ''' Builds a task aimed at a server extension. No public properties are taken, so
    ''' PublicProperties returns Nothing for this type.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal ServerExtensionObj As ServerExtension, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command
        Me._target = ServerExtensionObj
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
        Me._isTaskSynchronisation = False
    End Sub

    ''' <summary>
    ''' Builds a task aimed at a service and keeps the public properties collection given by the
    ''' caller.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal ServiceObj As Service, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command
        Me._target = ServiceObj
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
        Me._taskPublicProperties = PublicProperties
        Me._isTaskSynchronisation = False
    End Sub

    ''' <summary>
    ''' Builds a task aimed at a service backup; apart from the target and task type it matches the
    ''' Service constructor.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal ServiceBackupObj As ServiceBackup, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command
        Me._target = ServiceBackupObj
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
        Me._taskPublicProperties = PublicProperties
        Me._isTaskSynchronisation = False
    End Sub

    ''' <summary>
    ''' Builds a task for an online service's service. Domain-type services are turned into a new
    ''' DomainService so that SetAdditionalParameters can later cast the target to DomainService.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal OnlineServiceServiceObj As OnlineServiceService, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command

        ' Reading OnlineServiceType.Code means the passed object must not be Nothing and must have
        ' its type set; the check decides which object becomes the target.
        If (OnlineServiceServiceObj.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN) Then
            ' The DomainService is a new instance filled from the passed object's values at this
            ' moment, so later changes to the passed object are not seen through _target.
            Me._target = New DomainService(OnlineServiceServiceObj.OnlineServiceId, _
                                            OnlineServiceServiceObj.ServiceId, _
                                            OnlineServiceServiceObj.IpAddressValue, _
                                            OnlineServiceServiceObj.ServerId, _
                                            OnlineServiceServiceObj.Name, _
                                            OnlineServiceServiceObj.FriendlyName, _
                                            OnlineServiceServiceObj.ProviderGuid, _
                                            OnlineServiceServiceObj.ProviderTypeCode, _
                                            OnlineServiceServiceObj.Version, _
                                            OnlineServiceServiceObj.IsInstalled, _
                                            OnlineServiceServiceObj.ProviderFriendlyName, _
                                            OnlineServiceServiceObj.IsIpRequired, _
                                            OnlineServiceServiceObj.CreationDateUTC, _
                                            OnlineServiceServiceObj.LastModifiedDateUTC)
        Else
            ' Non-domain services are kept as the same object the caller passed.
            Me._target = OnlineServiceServiceObj
        End If

        ' The task type stays OnlineServiceService in both branches; only the target object
        ' differs.
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
        Me._taskPublicProperties = PublicProperties
        Me._isTaskSynchronisation = False
    End Sub

    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal ServiceExtensionObj As ServiceExtension, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command
        Me._target = ServiceExtensionObj
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
        Me._taskPublicProperties = PublicProperties
        Me._isTaskSynchronisation = False
    End Sub

    ''' <summary>
    ''' Builds a task for an online service's service extension, swapping domain-type extensions for
    ''' a new DomainServiceExtension in the same way as the OnlineServiceService constructor.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal OnlineServiceServiceExtensionObj As OnlineServiceServiceExtension, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command

        ' Decides by the extension's own online service type, not by its parent's.
        If (OnlineServiceServiceExtensionObj.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN) Then
            ' Unlike the DomainService call above, this passes the parent's ServiceId and the
            ' online service type code, and passes no IP address value.
            Me._target = New DomainServiceExtension(OnlineServiceServiceExtensionObj.OnlineServiceId, _
                                                     OnlineServiceServiceExtensionObj.ServiceId, _
                                                     OnlineServiceServiceExtensionObj.Parent.ServiceId, _
                                                     OnlineServiceServiceExtensionObj.ServerId, _
                                                     OnlineServiceServiceExtensionObj.Name, _
                                                     OnlineServiceServiceExtensionObj.FriendlyName, _
                                                     OnlineServiceServiceExtensionObj.ProviderGuid, _
                                                     OnlineServiceServiceExtensionObj.ProviderTypeCode, _
                                                     OnlineServiceServiceExtensionObj.OnlineServiceType.Code, _
                                                     OnlineServiceServiceExtensionObj.Version, _
                                                     OnlineServiceServiceExtensionObj.IsInstalled, _
                                                     OnlineServiceServiceExtensionObj.ProviderFriendlyName, _
                                                     OnlineServiceServiceExtensionObj.IsIpRequired, _
                                                     OnlineServiceServiceExtensionObj.CreationDateUTC, _
                                                     OnlineServiceServiceExtensionObj.LastModifiedDateUTC)
        Else
            ' Non-domain extensions are stored as passed.
            Me._target = OnlineServiceServiceExtensionObj
        End If

        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
        Me._taskPublicProperties = PublicProperties
        Me._isTaskSynchronisation = False
    End Sub

    ''' <summary>
    ''' Builds a task for an online service's service backup; no domain wrapping is done for this
    ''' type.
    ''' </summary>
    Friend Sub New(ByVal TaskId As String, ByVal Command As String, ByVal OnlineServiceServiceBackupObj As OnlineServiceServiceBackup, ByVal TaskParameters As SOLTAVIK.Base.ParameterPropertyCollection, ByVal PublicProperties As SOLTAVIK.Base.Provider.PublicPropertiesCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._taskId = TaskId
        Me._commandName = Command
        Me._target = OnlineServiceServiceBackupObj
        Me._taskParameters = TaskParameters
        Me._taskType = SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
        Me._taskPublicProperties = PublicProperties
        Me._isTaskSynchronisation = False
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Returns the identifier given at construction, unchanged.
    ''' </summary>
    Public ReadOnly Property TaskId() As String
        Get
            Return Me._taskId
        End Get
    End Property

    ''' <summary>
    ''' Builds a lookup key by putting a type prefix before the target's own Key; for example, a
    ''' Service whose Key is K gives "s:K", and a ServerExtension with the same Key gives
    ''' "svr-ext:K", so keys from different target kinds do not collide.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            ' Stays empty for any task type that has no Case below.
            Dim Value As String = String.Empty

            ' DirectCast in each branch throws if _target is not of the type that _taskType names.
            Select Case Me._taskType

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = String.Concat("s:", DirectCast(Me._target, SOLTAVIK.Helm.Core.Service).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = String.Concat("sb:", DirectCast(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
                    Value = String.Concat("svr:", DirectCast(Me._target, SOLTAVIK.Helm.Core.Server).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = String.Concat("svr-ext:", DirectCast(Me._target, SOLTAVIK.Helm.Core.ServerExtension).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = String.Concat("s-ext:", DirectCast(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = String.Concat("oss:", DirectCast(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = String.Concat("oss-ext:", DirectCast(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).Key)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = String.Concat("oss-sb:", DirectCast(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).Key)

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the command name given at construction.
    ''' </summary>
    Public ReadOnly Property CommandName() As String
        Get
            Return Me._commandName
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the task is a synchronisation task, reading the global auto-synchronise
    ''' setting on each call.
    ''' </summary>
    Public ReadOnly Property IsSynchronisation() As Boolean
        Get
            ' If automatic synchronisation is disabled then the Task is always
            ' a synchronisation type Task.
            If CoreEngine.GetInstance.IsAutoSynchronise = False Then
                ' This getter writes the field, so once auto-synchronisation has been seen as off
                ' the task keeps reporting True even if the setting is turned back on.
                Me._isTaskSynchronisation = True
            End If

            Return Me._isTaskSynchronisation
        End Get
    End Property

    ''' <summary>
    ''' Creates an empty TaskCollection on first read so callers can add to it without a null check;
    ''' the same instance is returned every time after that.
    ''' </summary>
    Public ReadOnly Property Dependencies() As TaskCollection
        Get
            If Me._dependencies Is Nothing Then
                Me._dependencies = New TaskCollection()
            End If

            Return Me._dependencies
        End Get
    End Property

    ''' <summary>
    ''' Builds the full parameter set on each read: it merges the target's properties into
    ''' _taskParameters, adds domain data through SetAdditionalParameters, then replaces tags in
    ''' place and returns the same collection. Because every add is skipped when the name already
    ''' exists, values given to the constructor win over target properties, which win over
    ''' additional parameters.
    ''' </summary>
    Public ReadOnly Property Parameters() As SOLTAVIK.Base.ParameterPropertyCollection
        Get
            ' Makes sure the collection exists before the merge and SetAdditionalParameters, both
            ' of which add to it without their own null check.
            If Me._taskParameters Is Nothing Then
                Me._taskParameters = New SOLTAVIK.Base.ParameterPropertyCollection()
            End If

            ' Server and ServerExtension tasks have no Case here, so only tag replacement runs for
            ' them.
            Select Case Me._taskType

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService

                    ' For domain services this cast works on the DomainService built by the
                    ' constructor, not on the object originally passed in.
                    Dim ObjTarget As SOLTAVIK.Helm.Core.OnlineServiceService = CType(Me._target, OnlineServiceService)

                    ' Add the properties that were supplied during the order process
                    If ObjTarget.Properties Is Nothing = False Then
                        For Each ServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Properties
                            If Me._taskParameters.Contains(ServiceProperty.Name) = False Then
                                ' Line breaks in a property value become semicolons, so a value
                                ' "a" + Environment.NewLine + "b" is stored as "a;b".
                                Me._taskParameters.Add(ServiceProperty.Name, ServiceProperty.Value.Replace(Environment.NewLine, ";"))
                            End If
                        Next
                    End If

                    ' Add additional properties if any are available
                    Me.SetAdditionalParameters(ObjTarget.OnlineServiceType.Code)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service

                    ' A plain Service is merged the same way as an online service's service.
                    Dim ObjTarget As SOLTAVIK.Helm.Core.Service = CType(Me._target, Service)

                    ' Add the properties that were supplied during the order process
                    If ObjTarget.Properties Is Nothing = False Then
                        For Each ServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Properties
                            If Me._taskParameters.Contains(ServiceProperty.Name) = False Then
                                Me._taskParameters.Add(ServiceProperty.Name, ServiceProperty.Value.Replace(Environment.NewLine, ";"))
                            End If
                        Next
                    End If

                    ' Add additional properties if any are available
                    Me.SetAdditionalParameters(ObjTarget.OnlineServiceType.Code)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup

                    ' Backups merge their own properties only; no parent values are added.
                    Dim ObjTarget As SOLTAVIK.Helm.Core.ServiceBackup = CType(Me._target, ServiceBackup)

                    ' Add the properties that were supplied during the order process
                    If ObjTarget.Properties Is Nothing = False Then
                        For Each ServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Properties
                            If Me._taskParameters.Contains(ServiceProperty.Name) = False Then
                                Me._taskParameters.Add(ServiceProperty.Name, ServiceProperty.Value.Replace(Environment.NewLine, ";"))
                            End If
                        Next
                    End If

                    ' Adds domain IP parameters when this backup's online service type is DOMAIN.
                    Me.SetAdditionalParameters(ObjTarget.OnlineServiceType.Code)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension

                    ' Service extensions also carry values from their parent service.
                    Dim ObjTarget As SOLTAVIK.Helm.Core.ServiceExtension = CType(Me._target, ServiceExtension)

                    ' Properties(True) is read twice in this branch, once here and once for the
                    ' loop; when it is Nothing, neither the parent GUID and version nor any
                    ' properties are added.
                    If ObjTarget.Properties(True) Is Nothing = False Then

                        ' If it is a ServiceExtension then we also need to add the parent GUID
                        ' and Version
                        If Not Me._taskParameters.Contains("ParentGuid") Then
                            ' The parent's provider GUID is sent in upper case, matching the form
                            ' used by the Guid property.
                            Me._taskParameters.Add("ParentGuid", ObjTarget.Parent.ProviderGuid.ToString.ToUpper)
                        End If

                        If Not Me._taskParameters.Contains("ParentVersion") Then
                            ' The parent's version is copied as it is, without any case change.
                            Me._taskParameters.Add("ParentVersion", ObjTarget.Parent.Version)
                        End If

                        ' Add the properties belonging to the ServiceExtension
                        ' that were supplied during the order process
                        For Each ServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Properties(True)
                            If Not Me._taskParameters.Contains(ServiceProperty.Name) Then
                                Me._taskParameters.Add(ServiceProperty.Name, ServiceProperty.Value.Replace(Environment.NewLine, ";"))
                            End If

                            ' Add Parent ServiceExtension properties
                            ' that were supplied during the order process
                            For Each ServiceProperty2 As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Parent.Properties
                                If Not Me._taskParameters.Contains(ServiceProperty2.Name) Then
                                    Me._taskParameters.Add(ServiceProperty2.Name, ServiceProperty2.Value.Replace(Environment.NewLine, ";"))
                                End If
                            Next
                        Next
                    End If

                    ' Add additional ServiceExtension parameters
                    Me.SetAdditionalParameters(ObjTarget.OnlineServiceType.Code)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension

                    ' For domain-type extensions this is the DomainServiceExtension built by the
                    ' constructor.
                    Dim ObjTarget As SOLTAVIK.Helm.Core.OnlineServiceServiceExtension = CType(Me._target, OnlineServiceServiceExtension)

                    ' Mirrors the ServiceExtension branch: parent GUID and version, then the
                    ' extension's properties, then the parent's.
                    If ObjTarget.Properties(True) Is Nothing = False Then

                        ' If it is a ServiceExtension then we also need to add the parent GUID
                        ' and Version
                        If Not Me._taskParameters.Contains("ParentGuid") Then
                            Me._taskParameters.Add("ParentGuid", ObjTarget.Parent.ProviderGuid.ToString.ToUpper)
                        End If

                        If Not Me._taskParameters.Contains("ParentVersion") Then
                            Me._taskParameters.Add("ParentVersion", ObjTarget.Parent.Version)
                        End If

                        ' Add the properties belonging to the ServiceExtension
                        ' that were supplied during the order process
                        For Each ServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Properties(True)
                            If Not Me._taskParameters.Contains(ServiceProperty.Name) Then
                                Me._taskParameters.Add(ServiceProperty.Name, ServiceProperty.Value.Replace(Environment.NewLine, ";"))
                            End If

                            ' Add Parent ServiceExtension properties
                            ' that were supplied during the order process
                            For Each ServiceProperty2 As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Parent.Properties
                                If Not Me._taskParameters.Contains(ServiceProperty2.Name) Then
                                    Me._taskParameters.Add(ServiceProperty2.Name, ServiceProperty2.Value.Replace(Environment.NewLine, ";"))
                                End If
                            Next
                        Next
                    End If

                    ' Add additional ServiceExtension parameters
                    Me.SetAdditionalParameters(ObjTarget.OnlineServiceType.Code)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup

                    ' Online service backups merge only their own properties, like ServiceBackup.
                    Dim ObjTarget As SOLTAVIK.Helm.Core.OnlineServiceServiceBackup = CType(Me._target, OnlineServiceServiceBackup)

                    ' Add the properties that were supplied during the order process
                    If ObjTarget.Properties Is Nothing = False Then
                        For Each ServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty In ObjTarget.Properties
                            If Me._taskParameters.Contains(ServiceProperty.Name) = False Then
                                Me._taskParameters.Add(ServiceProperty.Name, ServiceProperty.Value.Replace(Environment.NewLine, ";"))
                            End If
                        Next
                    End If

                    ' The DOMAIN branch of SetAdditionalParameters has a matching Case for this
                    ' task type that adds IP parameters.
                    Me.SetAdditionalParameters(ObjTarget.OnlineServiceType.Code)

            End Select

            ' Search through the command parameters and replace any Tag
            ' elements with their respective property values so that the package
            ' specific parameters can be replaced
            Return Me.ReplaceTags()
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection given to the service-style constructors; Nothing for Server and
    ''' ServerExtension tasks.
    ''' </summary>
    Friend ReadOnly Property PublicProperties() As SOLTAVIK.Base.Provider.PublicPropertiesCollection
        Get
            Return Me._taskPublicProperties
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until SetLimits has been called with a non-Nothing collection.
    ''' </summary>
    Friend ReadOnly Property Limits() As SOLTAVIK.Helm.Core.PackageLimitCollection
        Get
            Return Me._limits
        End Get
    End Property

    ''' <summary>
    ''' Task type fixed by the constructor; callers use it to know which target-specific properties
    ''' are meaningful.
    ''' </summary>
    Friend ReadOnly Property Type() As SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum
        Get
            Return Me._taskType
        End Get
    End Property

    ''' <summary>
    ''' Always the configured internal IP address, whatever the target is.
    ''' </summary>
    Friend ReadOnly Property SourceIpAddress() As String
        Get
            Return SystemSetting.Configuration.InternalIpAddress
        End Get
    End Property

    ''' <summary>
    ''' Finds the address to contact: the target server's CommunicationIp, or for every other type
    ''' the CommunicationIp of the target's ParentServer.
    ''' </summary>
    Friend ReadOnly Property DestinationIpAddress() As String
        Get
            ' Stays empty for any type without a Case, and an empty value is returned as it is.
            Dim Value As String = String.Empty

            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Server).CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Provider
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Provider).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Service).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).ParentServer.CommunicationIp

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).ParentServer.CommunicationIp

            End Select

            ' If we are dealing with a tasks local to Helm then we adjust the connection IP address to
            ' be the internal IP address set in the configuration.
            If String.Compare(Value, System.Net.IPAddress.Loopback.ToString) = 0 Then
                Value = SOLTAVIK.Helm.Core.SystemSetting.Configuration.InternalIpAddress
            End If

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Port of the same server DestinationIpAddress uses, returned as a string; empty when the type
    ''' has no Case.
    ''' </summary>
    Friend ReadOnly Property PortNumber() As String
        Get
            Dim Value As String = String.Empty

            ' Each branch follows the same server choice as DestinationIpAddress, so address and
            ' port always come from one server.
            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Server).Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Provider
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Provider).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Service).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).ParentServer.Port

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).ParentServer.Port

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Asks CoreEngine for the password of the server the task goes to, using the same server
    ''' choice as DestinationIpAddress; empty for a type with no Case.
    ''' </summary>
    Friend ReadOnly Property Password() As String
        Get
            Dim Value As String = String.Empty

            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.Server))

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Provider
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.Provider).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.Service).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).ParentServer)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = SOLTAVIK.Helm.Core.CoreEngine.GetServerPassword(CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).ParentServer)

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Reads the server's LastSynchronisedDate attribute from the configuration file, found by the
    ''' server's CommunicationIp, and returns it as a Long.
    ''' </summary>
    Friend ReadOnly Property ServerSynchronisedDate() As Long
        Get
            Dim ServerNode As XmlNode = Nothing

            ' For extensions the server is reached through Parent.ParentServer, not through the
            ' extension's own ParentServer as the other getters do.
            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
                    ServerNode = CoreEngine.GetInstance().GetServerFromConfigFile(CType(Me._target, SOLTAVIK.Helm.Core.Server).CommunicationIp)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    ServerNode = CoreEngine.GetInstance().GetServerFromConfigFile(CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ParentServer.CommunicationIp)

                ' Both task types share one cast to Service here, so an OnlineServiceService
                ' target is read as a Service.
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service _
                    , SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    ServerNode = CoreEngine.GetInstance().GetServerFromConfigFile(CType(Me._target, SOLTAVIK.Helm.Core.Service).ParentServer.CommunicationIp)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup _
                    , SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    ServerNode = CoreEngine.GetInstance().GetServerFromConfigFile(CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ParentServer.CommunicationIp)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension _
                    , SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    ServerNode = CoreEngine.GetInstance().GetServerFromConfigFile(CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).Parent.ParentServer.CommunicationIp)

            End Select

            ' AndAlso stops before the attribute is read when no server node was found.
            If (ServerNode Is Nothing = False) AndAlso (ServerNode.Attributes("LastSynchronisedDate").Value <> String.Empty) Then
                ' Long.Parse throws if the attribute holds anything other than a whole number.
                Return Long.Parse(ServerNode.Attributes("LastSynchronisedDate").Value)
            Else
                ' -1 stands for both cases: no matching server node and an empty attribute.
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the identifying GUID of the target in upper-case text: the extension GUID for server
    ''' extensions and the provider GUID for the other types.
    ''' </summary>
    Friend ReadOnly Property Guid() As String
        Get
            ' Server tasks have no Case, so they get an empty string.
            Dim Value As String = String.Empty

            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ExtensionGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Provider
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Provider).ProviderGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Service).ProviderGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ProviderGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).ProviderGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).ProviderGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).ProviderGuid.ToString.ToUpper

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).ProviderGuid.ToString.ToUpper

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Helm only needs to verify a Version parameter where it is dealing with
    ''' Service Extensions. Therefore this is only used in those circumstances.
    ''' However the Version value ca vary with out _target object and as such
    ''' the precedence goes like this:
    ''' 1. Service
    ''' 2. ServiceBackup
    ''' 3. ServiceExtension
    ''' 4. OnlineServiceService
    ''' 5. OnlineServiceServiceExtension
    ''' 6. OnlineServiceServiceBackup
    ''' </summary>
    Friend ReadOnly Property Version() As String
        Get
            ' The starting sentinel is what Server tasks, and any other type without a Case,
            ' return; callers must compare with this exact text rather than test for an empty
            ' string.
            Dim Value As String = "!$%NULL%$!"
            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Provider
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Provider).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Service).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).Version

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).Version

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' The ServiceId is only available where you are dealing with
    ''' services and service extensions. A service extensions ServiceId
    ''' is assumed to be the ServiceId of its parent. The precedence
    ''' is as follows:
    ''' 1. Service
    ''' 2. ServiceBackup
    ''' 3. ServiceExtension
    ''' 4. OnlineServiceService
    ''' 5. OnlineServiceServiceExtension
    ''' 6. OnlineServiceServiceBackup
    ''' </summary>
    Friend ReadOnly Property ServiceId() As Integer
        Get
            ' Starts at VoidInteger, which Server and ServerExtension tasks return because they
            ' have no Case.
            Dim Value As Integer = Structures.VoidValue.VoidInteger
            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Service).ServiceId

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ServiceId

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    ' An extension reports its parent service's ServiceId here; its own id is read
                    ' through ServiceExtensionId.
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).Parent.ServiceId

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).ServiceId

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).Parent.ServiceId

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).ServiceId

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the extension's own ServiceId for the two extension task types, and VoidInteger for
    ''' all other types.
    ''' </summary>
    Friend ReadOnly Property ServiceExtensionId() As Integer
        Get
            Dim Value As Integer = Structures.VoidValue.VoidInteger
            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).ServiceId

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).ServiceId

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the server the task runs against: the target itself for Server tasks and the
    ''' ParentServer for the rest; Nothing for a type without a Case.
    ''' </summary>
    Friend ReadOnly Property TargetServer() As Server
        Get
            Dim Value As Server = Nothing

            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Server
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Server)

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ParentServer

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.Service).ParentServer

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup).ParentServer

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension).ParentServer

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService).ParentServer

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension).ParentServer

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup).ParentServer

            End Select

            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Only ServerExtension tasks read a GUID from the target; every other type falls to the Case
    ''' Else constant.
    ''' </summary>
    Friend ReadOnly Property ServerExtensionGuid() As System.Guid
        Get
            ' Replaced in both branches below, so this starting value is never returned.
            Dim Value As New System.Guid()

            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServerExtension
                    Value = CType(Me._target, SOLTAVIK.Helm.Core.ServerExtension).ExtensionGuid

                Case Else
                    Value = New System.Guid("00000000-0000-0000-0000-000000000000")

            End Select

            Return Value
        End Get
    End Property

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Adds the parameters a domain-type target needs: domain name, sub-domain and alias lists when
    ''' an online service was set, then IP, NAT and name server values based on the task type. Other
    ''' online service type codes add nothing, and as everywhere in this class an existing parameter
    ''' is never replaced.
    ''' </summary>
    Private Sub SetAdditionalParameters(ByVal OnlineServiceTypeCode As Integer)
        ' Declared here because several Case branches below share it.
        Dim ObjIpAddress As InternetProtocolAddress = Nothing
        Dim ObjDomain As Domain
        Dim ObjDomainService As DomainService
        Dim ObjService As Service
        Dim ObjServiceExtension As ServiceExtension
        Dim ObjServiceBackup As ServiceBackup
        Dim ObjOnlineServiceServiceBackup As OnlineServiceServiceBackup

        ' Only DOMAIN has a Case, so targets of any other online service type get no extra
        ' parameters.
        Select Case OnlineServiceTypeCode

            Case OnlineServiceType.Types.DOMAIN
                ' Check if we have Domain information
                If Me._onlineService Is Nothing = False _
                        AndAlso Me._onlineService.OnlineServiceType.Code = OnlineServiceType.Types.DOMAIN Then

                    ' A new Domain is built from the stored online service on each call, so the
                    ' lists reflect that object's current state.
                    ObjDomain = New Domain(Me._onlineService)

                    If Not Me._taskParameters.Contains("DomainName") Then
                        Me._taskParameters.Add("DomainName", ObjDomain.Name)
                    End If

                    If Not Me._taskParameters.Contains("SubDomainList") Then
                        ' The sub-domain collection is sent in its ToString form, as one text
                        ' value.
                        Me._taskParameters.Add("SubDomainList", ObjDomain.SubDomains.ToString)
                    End If

                    If Not Me._taskParameters.Contains("DomainAliasList") Then
                        Me._taskParameters.Add("DomainAliasList", ObjDomain.Aliases.ToString)
                    End If
                End If

                ' The ServerExtension task type has no Case here, so a server extension gets only
                ' the domain values above.
                Select Case Me._taskType
                    Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                        ' This cast relies on the constructor having replaced a DOMAIN-typed
                        ' OnlineServiceService with a DomainService, which is the only way this
                        ' branch is reached.
                        ObjDomainService = CType(Me._target, SOLTAVIK.Helm.Core.DomainService)

                        ' If the Domain Service requires IP Addresses then adds the relevant parameters
                        If ObjDomainService.IsIpRequired = True Then

                            ' Get the IP address based on the property value tracked
                            If ObjDomainService.IpAddress Is Nothing = True Then
                                ' Looks the entry up on the parent server's IP address list by the
                                ' text of the "IpAddress" property; the result is used without a
                                ' Nothing check.
                                ObjIpAddress = ObjDomainService.ParentServer.IpAddresses.Entry(ObjDomainService.GetProperty("IpAddress").Value)
                            Else
                                ObjIpAddress = ObjDomainService.IpAddress
                            End If

                            If Not Me._taskParameters.Contains("IpAddress") Then
                                ' Sends the plain IP address of the chosen entry.
                                Me._taskParameters.Add("IpAddress", ObjIpAddress.Ip)
                            End If

                            If Not Me._taskParameters.Contains("IpNatAddress") Then
                                ' When NatAddress equals the sentinel string, the plain Ip is also
                                ' sent as IpNatAddress, so both parameters are always present when
                                ' an IP is required.
                                If String.Compare(ObjIpAddress.NatAddress, "!$%NULL%$!") = 0 Then
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.Ip)
                                Else
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.NatAddress)
                                End If
                            End If
                        End If

                        ' Add the Primary Name Server information if available
                        If Not Me._taskParameters.Contains("PrimaryNameServer") Then
                            ' A primary name server is added only for Reseller provider types,
                            ' using the name server mask of the domain service's parent account.
                            If (ObjDomainService.Type.Code = ProviderTypeEnum.Reseller) Then
                                Me._taskParameters.Add("PrimaryNameServer", ObjDomainService.PrimaryNameServer(ObjDomainService.Parent.ParentAccount.GetNameServerMask).Name)
                            End If
                        End If

                    Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                        ' Plain services always look the IP entry up by the "IpAddress" property;
                        ' they have no stored IP object to use first.
                        ObjService = CType(Me._target, SOLTAVIK.Helm.Core.Service)

                        ' If the Domain Service requires IP Addresses then adds the relevant parameters
                        If ObjService.IsIpRequired = True Then

                            ' Get the IP address based on the property value tracked
                            ObjIpAddress = ObjService.ParentServer.IpAddresses.Entry(ObjService.GetProperty("IpAddress").Value)

                            If Not Me._taskParameters.Contains("IpAddress") Then
                                Me._taskParameters.Add("IpAddress", ObjIpAddress.Ip)
                            End If

                            If Not Me._taskParameters.Contains("IpNatAddress") Then
                                If String.Compare(ObjIpAddress.NatAddress, "!$%NULL%$!") = 0 Then
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.Ip)
                                Else
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.NatAddress)
                                End If
                            End If
                        End If

                        ' Add the Primary Name Server information if available
                        If Not Me._taskParameters.Contains("PrimaryNameServer") Then
                            If (ObjService.Type.Code = ProviderTypeEnum.Reseller) Then
                                ' Unlike the domain service branch, the mask here comes from the
                                ' current account in SystemSetting, not from the service's parent
                                ' account.
                                Me._taskParameters.Add("PrimaryNameServer", ObjService.PrimaryNameServer(SystemSetting.CurrentAccount.GetNameServerMask).Name)
                            End If
                        End If

                    Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                        ' Extensions get IP parameters but no primary name server entry.
                        ObjServiceExtension = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension)

                        ' If the Domain ServiceExtension requires IP Addresses then adds the relevant parameters
                        If ObjServiceExtension.IsIpRequired = True Then

                            ' Get the IP address based on the property value tracked
                            ObjIpAddress = ObjServiceExtension.ParentServer.IpAddresses.Entry(ObjServiceExtension.GetProperty("IpAddress").Value)

                            If Not Me._taskParameters.Contains("IpAddress") Then
                                Me._taskParameters.Add("IpAddress", ObjIpAddress.Ip)
                            End If

                            If Not Me._taskParameters.Contains("IpNatAddress") Then
                                If String.Compare(ObjIpAddress.NatAddress, "!$%NULL%$!") = 0 Then
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.Ip)
                                Else
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.NatAddress)
                                End If
                            End If
                        End If

                    Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                        ' Service backups get IP parameters only, looked up the same way as plain
                        ' services.
                        ObjServiceBackup = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup)

                        ' If the Domain ServiceBackup requires IP Addresses then adds the relevant parameters
                        If ObjServiceBackup.IsIpRequired = True Then

                            ' Get the IP address based on the property value tracked
                            ObjIpAddress = ObjServiceBackup.ParentServer.IpAddresses.Entry(ObjServiceBackup.GetProperty("IpAddress").Value)

                            If Not Me._taskParameters.Contains("IpAddress") Then
                                Me._taskParameters.Add("IpAddress", ObjIpAddress.Ip)
                            End If

                            If Not Me._taskParameters.Contains("IpNatAddress") Then
                                If String.Compare(ObjIpAddress.NatAddress, "!$%NULL%$!") = 0 Then
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.Ip)
                                Else
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.NatAddress)
                                End If
                            End If
                        End If

                    Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                        ' Online service backups follow the same IP steps as ServiceBackup.
                        ObjOnlineServiceServiceBackup = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup)

                        ' If the Domain ServiceBackup requires IP Addresses then adds the relevant parameters
                        If ObjOnlineServiceServiceBackup.IsIpRequired = True Then

                            ' Get the IP address based on the property value tracked
                            ObjIpAddress = ObjOnlineServiceServiceBackup.ParentServer.IpAddresses.Entry(ObjOnlineServiceServiceBackup.GetProperty("IpAddress").Value)

                            If Not Me._taskParameters.Contains("IpAddress") Then
                                Me._taskParameters.Add("IpAddress", ObjIpAddress.Ip)
                            End If

                            If Not Me._taskParameters.Contains("IpNatAddress") Then
                                If String.Compare(ObjIpAddress.NatAddress, "!$%NULL%$!") = 0 Then
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.Ip)
                                Else
                                    Me._taskParameters.Add("IpNatAddress", ObjIpAddress.NatAddress)
                                End If
                            End If
                        End If

                End Select
        End Select
    End Sub

#End Region

#Region " Internal Methods "

    ''' <summary>
    ''' Stores the online service that domain parameters and tag replacement use; call it before
    ''' Parameters or ReplaceTags, since those read the field when they run and nothing refreshes
    ''' them later.
    ''' </summary>
    Public Sub SetOnlineService(ByVal OnlineServiceObj As OnlineService)
        Me._onlineService = OnlineServiceObj
    End Sub

    ''' <summary>
    ''' Replaces tags in every non-empty parameter value in place and returns the same collection;
    ''' returns Nothing when no parameters were ever given and Parameters has not yet created the
    ''' collection.
    ''' </summary>
    Public Function ReplaceTags() As SOLTAVIK.Base.ParameterPropertyCollection

        ' Stays Nothing when nobody is logged in, and Nothing is then passed on as both account
        ' arguments.
        Dim ObjAccount As Account = Nothing

        If SystemSetting.CurrentLogin Is Nothing = False Then
            ObjAccount = SystemSetting.CurrentLogin.ParentAccount
        End If

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "ReplaceTags", "Attempting to perform Tag text replacement.")

        If Me._taskParameters Is Nothing = False Then
            ' Values are changed during the loop, but items are not added or removed, so the
            ' collection itself is not altered while being enumerated.
            For Each ObjParameter As SOLTAVIK.Base.ParameterProperty In Me._taskParameters

                ' Nothing and empty values are skipped so the tag engine is only called with text
                ' to work on.
                If (Not ObjParameter.Value Is Nothing) AndAlso (ObjParameter.Value.Length <> 0) Then
                    ' The logged-in account is passed for two separate arguments and no fourth
                    ' object is given; the engine's result replaces the stored value.
                    ObjParameter.Value = SOLTAVIK.Helm.Core.TagTextEngine.GetInstance.ReplaceTags(Me._onlineService, ObjAccount, ObjAccount, Nothing, ObjParameter.Value)
                End If

            Next
        End If

        Return Me._taskParameters
    End Function

    ''' <summary>
    ''' Adds to _limits those package limits that belong to the target's provider and whose name the
    ''' target also lists. For example, a "DiskSpace" package limit with the same provider GUID,
    ''' provider type and online service type is added when the target has a limit named
    ''' "diskspace", because the name check ignores case.
    ''' </summary>
    Friend Sub SetLimits(ByVal Limits As SOLTAVIK.Helm.Core.PackageLimitCollection)

        ' A Nothing argument leaves _limits as it was, which may still be Nothing.
        If Limits Is Nothing = False Then
            ' The collection is created once and then added to, so repeated calls append and can
            ' add the same limit twice.
            If Me._limits Is Nothing Then
                Me._limits = New SOLTAVIK.Helm.Core.PackageLimitCollection()
            End If

            ' Server and ServerExtension tasks have no Case, so for them _limits ends up created
            ' but empty.
            Select Case Me._taskType
                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.Service
                    Dim ObjService As SOLTAVIK.Helm.Core.Service = CType(Me._target, SOLTAVIK.Helm.Core.Service)

                    For Each ObjPackageLimit As SOLTAVIK.Helm.Core.PackageLimit In Limits
                        ' All three checks must match; AndAlso stops at the first one that does
                        ' not.
                        If ObjPackageLimit.ProviderGuid.CompareTo(ObjService.ProviderGuid) = 0 _
                            AndAlso ObjPackageLimit.ProviderType.Code = ObjService.Type.Code _
                            AndAlso ObjPackageLimit.OnlineServiceType.Code = ObjService.OnlineServiceType.Code Then

                            For Each ObjServiceLimit As SOLTAVIK.Helm.Core.ServiceLimit In ObjService.Limits
                                If String.Compare(ObjServiceLimit.Name, ObjPackageLimit.Name, True) = 0 Then
                                    Me._limits.Add(ObjPackageLimit)
                                    ' Stops scanning the target's limits after the first name
                                    ' match, so one package limit is added at most once per call.
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceBackup
                    ' Same filter as the Service branch, applied to a service backup.
                    Dim ObjService As SOLTAVIK.Helm.Core.ServiceBackup = CType(Me._target, SOLTAVIK.Helm.Core.ServiceBackup)

                    For Each ObjPackageLimit As SOLTAVIK.Helm.Core.PackageLimit In Limits
                        If ObjPackageLimit.ProviderGuid.CompareTo(ObjService.ProviderGuid) = 0 _
                            AndAlso ObjPackageLimit.ProviderType.Code = ObjService.Type.Code _
                            AndAlso ObjPackageLimit.OnlineServiceType.Code = ObjService.OnlineServiceType.Code Then

                            For Each ObjServiceLimit As SOLTAVIK.Helm.Core.ServiceLimit In ObjService.Limits
                                If String.Compare(ObjServiceLimit.Name, ObjPackageLimit.Name, True) = 0 Then
                                    Me._limits.Add(ObjPackageLimit)
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceBackup
                    ' Same filter again for an online service's backup.
                    Dim ObjService As SOLTAVIK.Helm.Core.OnlineServiceServiceBackup = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceBackup)

                    For Each ObjPackageLimit As SOLTAVIK.Helm.Core.PackageLimit In Limits
                        If ObjPackageLimit.ProviderGuid.CompareTo(ObjService.ProviderGuid) = 0 _
                            AndAlso ObjPackageLimit.ProviderType.Code = ObjService.Type.Code _
                            AndAlso ObjPackageLimit.OnlineServiceType.Code = ObjService.OnlineServiceType.Code Then

                            For Each ObjServiceLimit As SOLTAVIK.Helm.Core.ServiceLimit In ObjService.Limits
                                If String.Compare(ObjServiceLimit.Name, ObjPackageLimit.Name, True) = 0 Then
                                    Me._limits.Add(ObjPackageLimit)
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceService
                    ' For domain-type services this is the DomainService the constructor built.
                    Dim ObjService As SOLTAVIK.Helm.Core.OnlineServiceService = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceService)

                    For Each ObjPackageLimit As SOLTAVIK.Helm.Core.PackageLimit In Limits
                        If ObjPackageLimit.ProviderGuid.CompareTo(ObjService.ProviderGuid) = 0 _
                            AndAlso ObjPackageLimit.ProviderType.Code = ObjService.Type.Code _
                            AndAlso ObjPackageLimit.OnlineServiceType.Code = ObjService.OnlineServiceType.Code Then

                            ' The target's limits are read through its ServiceBase type rather
                            ' than through OnlineServiceService.
                            For Each ObjServiceLimit As SOLTAVIK.Helm.Core.ServiceLimit In CType(ObjService, SOLTAVIK.Helm.Core.ServiceBase).Limits
                                If String.Compare(ObjServiceLimit.Name, ObjPackageLimit.Name, True) = 0 Then
                                    Me._limits.Add(ObjPackageLimit)
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.ServiceExtension
                    ' Extensions are matched on their own provider GUID and types, not on their
                    ' parent's.
                    Dim ObjService As SOLTAVIK.Helm.Core.ServiceExtension = CType(Me._target, SOLTAVIK.Helm.Core.ServiceExtension)

                    For Each ObjPackageLimit As SOLTAVIK.Helm.Core.PackageLimit In Limits
                        If ObjPackageLimit.ProviderGuid.CompareTo(ObjService.ProviderGuid) = 0 _
                            AndAlso ObjPackageLimit.ProviderType.Code = ObjService.Type.Code _
                            AndAlso ObjPackageLimit.OnlineServiceType.Code = ObjService.OnlineServiceType.Code Then

                            For Each ObjServiceLimit As SOLTAVIK.Helm.Core.ServiceLimit In ObjService.Limits
                                If String.Compare(ObjServiceLimit.Name, ObjPackageLimit.Name, True) = 0 Then
                                    Me._limits.Add(ObjPackageLimit)
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                Case SOLTAVIK.Helm.Core.Enumerators.TaskTypeEnum.OnlineServiceServiceExtension
                    Dim ObjService As SOLTAVIK.Helm.Core.OnlineServiceServiceExtension = CType(Me._target, SOLTAVIK.Helm.Core.OnlineServiceServiceExtension)

                    For Each ObjPackageLimit As SOLTAVIK.Helm.Core.PackageLimit In Limits
                        If ObjPackageLimit.ProviderGuid.CompareTo(ObjService.ProviderGuid) = 0 _
                            AndAlso ObjPackageLimit.ProviderType.Code = ObjService.Type.Code _
                            AndAlso ObjPackageLimit.OnlineServiceType.Code = ObjService.OnlineServiceType.Code Then

                            ' As in the OnlineServiceService branch, the limit names are read
                            ' through ServiceBase.
                            For Each ObjServiceLimit As SOLTAVIK.Helm.Core.ServiceLimit In CType(ObjService, SOLTAVIK.Helm.Core.ServiceBase).Limits
                                If String.Compare(ObjServiceLimit.Name, ObjPackageLimit.Name, True) = 0 Then
                                    Me._limits.Add(ObjPackageLimit)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
            End Select
        End If
    End Sub

#End Region

End Class

#End Region
