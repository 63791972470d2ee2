Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Language

#Region "Resource"

''' <summary>
''' A named group of services under a provider. A setter changes a value only when it differs
''' and the login holds "UpdateResource". A refused change is silently ignored and no result is
''' returned. Service membership changes are staged in two id lists and written only by Save.
''' </summary>
Public Class Resource
    Inherits HelmDataObject

#Region " Class Constants "

    Private Const ClassName As String = "Resource"

#End Region

#Region " Private Variables "

    '/// The unique identifier for the System
    Private _resourceId As Integer

    '/// The name of the Resource
    Private _resourceName As String

    '/// The unique identifier of the Provider
    Private _providerGuid As Guid = Nothing

    '/// The unique identifier of the ProviderType
    Private _providerTypeCode As Integer

    '/// The ProviderType object
    Private _providerType As ProviderType = Nothing

    '/// The unique identifier of the OnlineServiceType
    Private _onlineServiceTypeCode As Integer

    '/// The type of Resource distribution /// Select=1, Round Robbin=2, Spill Over=3
    Private _distributionType As DistributionTypeEnum

    '/// The flag indicating whether the Resource is distributed to the Primary Server
    Private _isDistributedToPrimaryResource As Boolean

    '/// The flag indicating whether the Resource is being used
    Private _isInUse As Boolean

    '/// Holds a collection of Services
    Private _services As ServiceCollection = Nothing

    ''' <summary>
    ''' Ids staged by AssignService. Save inserts only ids not already in Services, so an id
    ''' listed twice is inserted once. The list is cleared only after a fully successful Save.
    ''' </summary>
    Private _assignedServices As New List(Of Integer)
    ''' <summary>
    ''' Ids staged by RemoveService. Save deletes these before inserting assignments, so an id
    ''' that is removed and then assigned again ends up assigned.
    ''' </summary>
    Private _removedServices As New List(Of Integer)

    '/// The OnlineServiceType object
    Private _onlineServiceType As OnlineServiceType = Nothing

#End Region

#Region " Constructors "

    Friend Sub New(ByVal ResourceId As Integer, _
        ByVal ResourceName As String, _
        ByVal ProviderGuid As Guid, _
        ByVal ProviderTypeCode As Integer, _
        ByVal OnlineServiceTypeCode As Integer, _
        ByVal Distribution As DistributionTypeEnum, _
        ByVal DistributedToPrimaryResouce As Boolean, _
        ByVal IsInUse As Boolean, _
        ByVal CreationDate As DateTime, _
        ByVal LastModifiedDate As DateTime)

        'Call the base-class constructor to set date properties
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        '/// Set the Object's properties using the values retrieved from the database
        Me._resourceId = ResourceId
        Me._resourceName = ResourceName
        Me._providerGuid = ProviderGuid
        Me._providerTypeCode = ProviderTypeCode
        Me._onlineServiceTypeCode = OnlineServiceTypeCode
        Me._distributionType = Distribution
        Me._isDistributedToPrimaryResource = DistributedToPrimaryResouce
        Me._isInUse = IsInUse

        ' -1 marks an unsaved resource. Save replaces it with the id returned by
        ' ResourceEngine.Save before any service rows are written.
        Me.IsNew = (Me._resourceId = -1)

    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Represents the unique Resource Id in the file system
    ''' </summary>
    ''' <value></value>
    ''' <returns>A System.Int32 containing the Resource Id</returns>
    ''' <remarks>This property cannot be modified</remarks>
    ''' <history>
    ''' 	10/02/2005	Created
    ''' </history>
    Public ReadOnly Property ResourceId() As Integer
        Get
            Return Me._resourceId
        End Get
    End Property

    ''' <summary>
    ''' Specify or retrieve the Resource Name in the application.
    ''' </summary>
    ''' <value>The name to define the Resource</value>
    ''' <returns>A System.String containing the Resource Name</returns>
    ''' <remarks>This is a required property</remarks>
    ''' <history>
    ''' 	10/02/2005	Created
    ''' 	28/05/2005	Added verification before updating the Resource Name
    ''' 	28/11/2005	Add a check to determine whether the value is different from the current Server Template Name
    ''' 	16/01/2006  Added check to see if user is allowed to perform this action.
    ''' </history>
    Public Property Name() As String
        Get
            Return Me._resourceName
        End Get
        Set(ByVal Value As String)

            ' The comparison is case-sensitive, so a change only in letter case still counts
            ' as an edit. The duplicate-name check in Save is not case-sensitive.
            If String.Compare(Value, Me._resourceName, False) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

                Me._resourceName = Value

                Me.IsDirty = True

            End If

        End Set
    End Property

    ''' <summary>
    ''' Specify or retrieve the Provider Guid for the application.
    ''' </summary>
    ''' <value>The GUID to define the Provider</value>
    ''' <returns>A System.Int32 containing the Provider Guid</returns>
    ''' <remarks>This is a required property</remarks>
    ''' <history>
    ''' 16/01/2006     Created.
    ''' </history>
    Public Property ProviderGuid() As Guid
        Get
            Return Me._providerGuid
        End Get
        Set(ByVal Value As Guid)

            If Not Me._providerGuid.CompareTo(Value) = 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

                Me._providerGuid = Value

                Me.IsDirty = True

            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns a ProviderType object containing details about the type of Provider Helm is integreated with
    ''' </summary>
    ''' <value></value>
    ''' <returns>Returns a ProviderType object</returns>
    ''' <remarks>This property cannot be modified</remarks>
    ''' <history>
    ''' 	11/02/2005	Created
    ''' </history>
    Public ReadOnly Property Type() As ProviderType
        Get
            ' Loaded on first read from the stored type codes and then cached. While the
            ' lookup leaves it Nothing, every read tries again.
            If Me._providerType Is Nothing Then

                '/// Populate the object
                ProviderTypeEngine.GetProviderType(Me._onlineServiceTypeCode, Me._providerTypeCode, Me._providerType)

            End If

            '/// Return a ProviderType object
            Return Me._providerType

        End Get
    End Property

    Public ReadOnly Property OnlineServiceType() As OnlineServiceType
        Get
            ' Same lazy load as Type, keyed only on the online service type code.
            If Me._onlineServiceType Is Nothing Then

                OnlineServiceTypeEngine.GetOnlineServiceType(Me._onlineServiceTypeCode, Me._onlineServiceType)

            End If

            Return Me._onlineServiceType
        End Get
    End Property

    ''' <summary>
    ''' Specify or retrieve a dgistribution Type /// Select=1, Round Robbin=2, Spill Over=3.
    ''' </summary>
    ''' <value>The DistributionType.(Enum).</value>
    ''' <returns>A DistributionTypeEnum value identifying how the Resource is distributed</returns>
    ''' <remarks>This is not a required property</remarks>
    ''' <history>
    ''' 16/01/2006     Created.
    ''' </history>
    Public Property Distribution() As DistributionTypeEnum
        Get
            Return Me._distributionType
        End Get
        Set(ByVal Value As DistributionTypeEnum)

            If Not Me._distributionType = Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

                Me._distributionType = Value

                Me.IsDirty = True

            End If

        End Set
    End Property

    ''' <summary>
    ''' Specify or retrieve whether the Resource is distributed to the Primary Server
    ''' </summary>
    ''' <value>A System.Boolean identifying whether the Resource is distributed to the Primary Server</value>
    ''' <returns>A System.Boolean identifying whether the Resource is distributed to the Primary Server</returns>
    ''' <remarks>This is not a required property</remarks>
    ''' <history>
    ''' 	04/03/2005	Created
    ''' 	02/05/2005	Added required GetPropertyValue<Type> method
    ''' 	16/01/2006  Updated to remove group record for type.
    ''' </history>
    Public Property IsDistributedToPrimaryResource() As Boolean
        Get
            Return Me._isDistributedToPrimaryResource
        End Get
        Set(ByVal Value As Boolean)

            If Not Me._isDistributedToPrimaryResource = Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

                Me._isDistributedToPrimaryResource = Value

                Me.IsDirty = True

            End If

        End Set
    End Property

    Public ReadOnly Property Services() As ServiceCollection
        Get
            ' The first read loads the persisted services for this id. Later reads return the
            ' cached collection after Clean. Staged assignments and removals never appear here
            ' until Save applies them.
            If Me._services Is Nothing Then
                Me._services = New ServiceCollection()

                ResourceEngine.GetServices(Me._resourceId, Me._services)
            Else
                Me._services.Clean()
            End If

            Return Me._services
        End Get
    End Property

    Public ReadOnly Property IsInUse() As Boolean
        Get
            Return Me._isInUse
        End Get
    End Property

    ''' <summary>
    ''' The id as text. ResourceCollection.Contains(Integer) depends on this when it looks up by
    ''' key.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return Me._resourceId.ToString()
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Stages a service for assignment without writing anything. The demo check comes before
    ''' the permission check. A service already persisted here is refused unless its removal is
    ''' pending.
    ''' </summary>
    Public Function AssignService(ByRef ServiceRef As Service) As SOLTAVIK.Helm.Response.Result
        Dim Result As New SOLTAVIK.Helm.Response.Result()

        Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "AssignService", String.Format("Attempting to assign a Service to Resource Id {0}.", Me._resourceId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "AssignService", "The current Login is for Demonstration only. A Service cannot be assigned.")

            Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

            Try
                ' A pending removal does not block a new assignment. Because Save deletes
                ' before it inserts, the service is removed and then added back.
                If Me.Services.Contains(ServiceRef.ServiceId) AndAlso Not _removedServices.Contains(ServiceRef.ServiceId) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "AssignService", String.Format("Unable to assign Service Id {0} to Resource Id {1} as this Service has already been assigned.", ServiceRef.ServiceId, Me._resourceId))

                    Result.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
                Else
                    Me.IsDirty = True
                    ServiceRef.IsDirty = True

                    _assignedServices.Add(ServiceRef.ServiceId)

                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "AssignService", String.Format("Successfully assigned Service Id {0} to Resource Id {1}.", ServiceRef.ServiceId, Me._resourceId))

                    Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")
                    ' On success the result carries the service id.
                    Result.SetInteger(ServiceRef.ServiceId)
                End If
            Catch Exp As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "AssignService", String.Format("The exception {0} occurred while attempting to assign a Service to a Resource.", Exp.Message))

                Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Service to a Resource: {0}.", Exp.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "AssignService", String.Format("The Account Id: {0} has insufficient permissions to assign a Service to a Resource.", SystemSetting.CurrentLogin.AccountId))

            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Stages a persisted service for removal without writing anything. A service that is only
    ''' staged by AssignService is refused here, and it stays in the assigned list.
    ''' </summary>
    Public Function RemoveService(ByRef ServiceRef As Service) As SOLTAVIK.Helm.Response.Result
        Dim Result As New SOLTAVIK.Helm.Response.Result()

        Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "RemoveService", String.Format("Attempting to remove a Service from Resource Id {0}.", Me._resourceId))

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "RemoveService", "The current Login is for Demonstration only. A Service cannot be unassigned.")

            Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

            Try
                If Me.Services.Contains(ServiceRef.ServiceId) Then
                    If Not _removedServices.Contains(ServiceRef.ServiceId) Then _removedServices.Add(ServiceRef.ServiceId)
                    Me.IsDirty = True

                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "RemoveService", String.Format("Successfully unassigned Service Id {0} from Resource Id {1}.", ServiceRef.ServiceId, Me._resourceId))

                    Result.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")
                    Result.SetInteger(ServiceRef.ServiceId)
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "RemoveService", String.Format("Unable to unassign Service Id {0} from Resource Id {1} as this Service has already been assigned.", ServiceRef.ServiceId, Me._resourceId))

                    Result.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
                End If
            Catch Exp As Exception
                Log.[Error]("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "RemoveService", String.Format("The exception {0} occurred while attempting to unassign a Service from a Resource.", Exp.Message))

                Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to unassign a Service from a Resource: {0}.", Exp.StackTrace)
            End Try

        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "RemoveService", String.Format("The Account Id: {0} has insufficient permissions to unassign a Service from a Resource.", SystemSetting.CurrentLogin.AccountId))

            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Saves the properties for the Resource to the database
    ''' </summary>
    ''' <returns>Returns a Result object indcating the outcome of the action</returns>
    ''' <remarks>Requires The user to have the Update or Create Permissions</remarks>
    ''' <history>
    ''' 	10/02/2005	Created
    ''' 	11/08/2005	Accounted for a Resource with no associated ProviderType
    ''' 	16/01/2006  Updated to remove group record for type.
    ''' </history>
    Friend Overloads Function Save(ByVal IsNoServicesPermitted As Boolean) As SOLTAVIK.Helm.Response.Result
        Dim oRes As New SOLTAVIK.Helm.Response.Result()
        Dim oErrRes As SOLTAVIK.Helm.Response.Result = Nothing
        Dim blnSave As Boolean = True
        Dim objResourceFound As Resource = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Attempting to save the Resource Id {0}.", Me._resourceId))

        ' The base-class save runs first, and a failure there is returned unchanged.
        oRes = MyBase.Save()

        ' Subclasses stop here, with only the base-class result.
        If oRes.Status = ResponseStatus.Success AndAlso MyClass.GetType Is GetType(Resource) Then

            If PermissionEngine.GetInstance.CheckPermission("UpdateResource") Then

                '/// Only proceed to update the resource if the data has changed.
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' GetByName is not case-sensitive and searches only resources already
                        ' held in SystemSetting.Resources. For example, "Web" and "web"
                        ' collide.
                        objResourceFound = SystemSetting.Resources.GetByName(Me._resourceName)

                        '/// A Resource of the same name must not exist under a different Resource Id.
                        If (objResourceFound IsNot Nothing AndAlso objResourceFound.ResourceId <> Me._resourceId) Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Unable to update Resource Id {0} as a Resource of the name {1} already exists.", Me._resourceId, Me._resourceName))

                            oRes.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
                        Else
                            ' Effective service count = persisted - staged removals + staged
                            ' assignments. For example, 2 persisted with 2 removed and none
                            ' assigned gives 0, which is refused. New resources skip this
                            ' rule, and so does any caller passing True.
                            If Not IsNoServicesPermitted AndAlso (Not Me.IsNew AndAlso Me.Services.Count - Me._removedServices.Count + Me._assignedServices.Count = 0) Then

                                Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Unable to save Resource Id {0} as the Resource has no Services assigned.", Me._resourceId))

                                oRes.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")

                                blnSave = False

                            End If

                            If blnSave Then
                                ' The timestamp is set before the engine save so that the
                                ' written row carries it.
                                Me.LastModifiedDateUTC = DateTime.UtcNow

                                '/// Update the Data Access object
                                oErrRes = ResourceEngine.Save(Me)

                                If oErrRes.Status = ResponseStatus.Success Then
                                    ' For a new resource this replaces -1. The service rows
                                    ' below need the real id.
                                    Me._resourceId = oErrRes.GetInteger()

                                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Successfully saved Resource Id {0}.", Me._resourceId))
                                Else
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Failed to save Resource Id {0}.", Me._resourceId))

                                    blnSave = False
                                End If

                                If blnSave Then
                                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Attempting to Unassign Services from Resource Id {0}.", Me._resourceId))

                                    ' Removals run before assignments. Each write is separate,
                                    ' and earlier writes are not undone if a later one fails.
                                    For Each serviceId As Integer In Me._removedServices
                                        oErrRes = ResourceEngine.DeleteResourceService(Me._resourceId, serviceId)

                                        If oErrRes.Status = ResponseStatus.Success Then
                                            ' Keeps the cached Services in step with each row
                                            ' actually deleted.
                                            Me.Services.Remove(Me.Services.Entry(serviceId))
                                        Else
                                            Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Unable to delete Service Id: {0} from Resource Id {1}.", serviceId, Me._resourceId))

                                            blnSave = False

                                            Exit For
                                        End If
                                    Next

                                    If blnSave Then

                                        Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Attempting to Assign Services from Resource Id {0}.", Me._resourceId))

                                        For Each serviceId As Integer In Me._assignedServices
                                            ' Skips ids already present, including ones inserted
                                            ' earlier in this loop.
                                            If Not Me.Services.Contains(serviceId) Then
                                                oErrRes = ResourceEngine.InsertResourceService(Me._resourceId, serviceId)

                                                If oErrRes.Status = ResponseStatus.Success Then
                                                    ' The service object is taken from
                                                    ' SystemSetting.Services by id.
                                                    Me.Services.Add(SystemSetting.Services.Entry(serviceId))
                                                Else
                                                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("Unable to add Service Id: {0} to Resource Id {1}.", serviceId, Me._resourceId))

                                                    blnSave = False

                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If

                                    If blnSave Then
                                        oRes.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")

                                        ' Cleared only when every row succeeded. After a
                                        ' failure the staged lists remain, and a later Save
                                        ' tries them again.
                                        Me._assignedServices.Clear()
                                        Me._removedServices.Clear()
                                    Else
                                        oRes.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
                                        ' oErrRes holds the engine result that caused the
                                        ' failure.
                                        oRes.AppendChild(oErrRes)
                                    End If
                                End If
                            End If
                        End If
                    Catch Exp As System.Exception
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Resource.", Exp.Message))

                        oRes.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        oRes.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Resource: {0}.", Exp.StackTrace)

                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("No data has changed for Resource Id {0}. A save is not required.", Me._resourceId))

                    oRes.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")
                End If

            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Resource.", SystemSetting.CurrentLogin.AccountId))

                oRes.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return oRes

    End Function

    Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
        ' Public saves always require an existing resource to keep at least one service.
        Return Me.Save(False)
    End Function

    ''' <summary>
    ''' Deletes the Resource definition from the database
    ''' </summary>
    ''' <returns>Returns a Result object indcating the outcome of the action</returns>
    ''' <remarks>Requires The user to have the Delete Permission</remarks>
    ''' <history>
    ''' 	10/02/2005	Created
    ''' </history>
    Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
        Dim oRes As SOLTAVIK.Helm.Response.Result = Nothing
        Dim oDeleteRes As SOLTAVIK.Helm.Response.Result = Nothing
        Dim blnDelete As Boolean = True

        Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", String.Format("Attempting to delete the Resouce Id {0}.", Me._resourceId))

        ' The base-class delete runs first, and a failure there is returned unchanged.
        oRes = MyBase.Delete()

        'Check to see the object inheriting from the Resource object
        If oRes.Status = ResponseStatus.Success AndAlso MyClass.GetType Is GetType(Resource) Then

            If PermissionEngine.GetInstance.CheckPermission("DeleteResource") Then
                Try
                    ' Deletion is refused while any plan template uses this resource. A failed
                    ' count query takes the same refusal path.
                    oDeleteRes = PlanTemplateEngine.GetPlanTemplatesCount(Me._resourceId)

                    ' Service links are deleted one at a time before the resource row. The
                    ' first failure stops the loop, leaving earlier links deleted and the
                    ' resource row in place.
                    If oDeleteRes.Status = ResponseStatus.Success AndAlso oDeleteRes.GetInteger = 0 Then
                        '/// Attempt to delete the ResourceService from the DB
                        For Each svc As Service In Me.Services
                            oDeleteRes = ResourceEngine.DeleteResourceService(Me._resourceId, svc.ServiceId)

                            'Check if the delete was successful 
                            If oDeleteRes.Status = ResponseStatus.Failure Then
                                '/// Log that an ResourceService failed to deleted from the DB
                                Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", _
                                   String.Format("Failed to delete Resource Service (Resource Id {0}, Service Id: {1}.", Me._resourceId, svc.ServiceId))

                                oRes.AppendChild(oDeleteRes)

                                blnDelete = False

                                Exit For
                            End If
                        Next

                        ' The resource row is deleted only after every service link has been
                        ' removed.
                        If blnDelete Then
                            '/// Attempt to delete the Resource from the DB
                            oDeleteRes = ResourceEngine.Delete(Me)

                            If oDeleteRes.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", _
                                    String.Format("Successfully deleted Resource Id {0}.", Me._resourceId))

                                oRes.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceSuccess")
                                oRes.SetInteger(Me._resourceId)

                                ' Set only after the resource row itself has been deleted.
                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", _
                                  String.Format("Failed to delete Resource Id {0}.", Me._resourceId))

                                oRes.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
                                oRes.AppendChild(oDeleteRes)
                            End If
                        Else
                            oRes.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError")
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", _
                                String.Format("Unable to delete Resource as it is assigned to {0} Plan Templates.", oDeleteRes.GetInteger))

                        oRes.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ResourceError", _
                           String.Format("plantemplatecount={0}", oDeleteRes.GetInteger))
                    End If
                Catch Exp As Exception
                    '/// Log that the exception occurred
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", _
                                String.Format("The exception {0} occurred while attempting to delete the Resource.", Exp.Message))

                    oRes.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    oRes.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Resource: {0}.", Exp.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", Resource.ClassName, "Delete", _
                          String.Format("The Account Id: {0} has insufficient permissions to delete a Resource.", SystemSetting.CurrentLogin.AccountId))

                oRes.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If

        Return oRes

    End Function

#End Region
End Class

#End Region
