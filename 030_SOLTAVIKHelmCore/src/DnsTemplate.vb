Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators

' ''' <summary>
' ''' This object represents a Dns Template Object inside the Core Library. 
' ''' </summary>
' ''' <remarks></remarks>
public NotInheritable Class DnsTemplate
    Inherits Template
    ' Private Datastore Variables
    Private Const ClassName As String = "DnsTemplate"
    Private _planTemplateId As Integer
    ''' <summary>
    ''' Besides a plan resource id, this field also holds the constant the DnsRecordData setter
    ''' writes. That value decides whether DnsRecordData returns real data or the marker.
    ''' </summary>
    Private _resourceId As Integer
    ' Private Memory Variables
    Private _resource As PlanTemplateResource = Nothing
    Private _planTemplate As PlanTemplate = Nothing

    ' ''' <summary>
    ' ''' This is the constructor new object. 
    ' ''' </summary>
    ' ''' <remarks></remarks>
    Friend Sub New(ByVal DnsTemplateId As Integer, ByVal PlanTemplateId As Integer, ByVal ResourceId As Integer, ByVal DnsRecordName As String, ByVal DnsRecordData As String, ByVal DnsRecordPreference As Integer, ByVal TemplateType As DnsTemplateTypeEnum, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(DnsTemplateId, DnsRecordName, DnsRecordData, DnsRecordPreference, TemplateType, CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        ' Only ids are kept here. The parent plan template and the resource object are fetched
        ' on first use through their properties.
        _planTemplateId = PlanTemplateId
        _resourceId = ResourceId
    End Sub

#Region "Properties"
    ''' <summary>
    ''' This property represents the id of the parent plan template.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PlanTemplateId() As Integer
        Get
            Return _planTemplateId
        End Get
    End Property

    ''' <summary>
    ''' This property represents the mapped Resource id from the PlanTemplateResource.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ResourceId() As Integer
        Get
            Return _resourceId
        End Get
    End Property

    ''' <summary>
    ''' This property represents the parent plan template for this template.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property ParentPlanTemplate() As PlanTemplate
        Get
            'Look up up our parent PT if not already there
            If (_planTemplate Is Nothing) Then PlanTemplateEngine.GetPlanTemplate(_planTemplateId, _planTemplate)
            ' If GetPlanTemplate leaves the field as Nothing, Nothing is returned and the
            ' lookup is repeated on the next read.
            Return _planTemplate
        End Get
    End Property

    ''' <summary>
    ''' This property represents the plan template Resource mapped to this template.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Resource() As PlanTemplateResource
        Get
            ' ParentPlanTemplate is also loaded lazily, so the first read may trigger two
            ' engine lookups. If the lookup leaves _resource as Nothing, every later read
            ' tries again.
            If _resource Is Nothing Then PlanTemplateResourceEngine.GetResource(ParentPlanTemplate, _resourceId, _resource)
            Return _resource
        End Get
    End Property

    ''' <summary>
    ''' This property represents the datastore variable for the DnsRecordData.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property DnsRecordData() As String
        Get
            Dim ReturnString As String = "!$%NULL%$!"
            ' The stored record data is returned only while ResourceId equals the constant the
            ' setter below writes. For any other ResourceId, such as a template linked to a
            ' plan resource, the getter returns the fixed marker string instead.
            If Me.ResourceId = Structures.VoidValue.VoidInteger Then
                ReturnString = MyBase.DnsRecordData
            End If
            Return ReturnString
        End Get
        Set(ByVal value As String)
            MyBase.DnsRecordData = value
            ' Writing data directly unlinks the template from its resource. ResourceId is set
            ' to the value the getter checks, so the new data becomes readable at once.
            _resourceId = Structures.VoidValue.VoidInteger
            ' The cached resource is cleared so the Resource property does not keep returning
            ' the old link after ResourceId changed.
            _resource = Nothing
        End Set
    End Property
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' This method assigns an resource to this DnsTemplate object. It will set the ResourceId and Name
    ''' </summary>
    ''' <param name="ResourceRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AssignResource(ByRef ResourceRef As PlanTemplateResource) As Result
        Dim RtnResult As New Result
        Dim LtnResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", String.Format("Attempting to assign a Resource to Dns Template Id {0}.", DnsTemplateId))
        ' Demo logins are refused before the permission check, so they get the Generic failure
        ' rather than SecurityError.
        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", "The current Login is for Demonstration only. A Resource cannot be assigned to a DNS Template.")
            RtnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateDnsTemplate") Then
            ' A Nothing ResourceRef or a failed parent lookup throws here. The catch below
            ' turns that into a Generic failure instead of letting it reach the caller.
            Try
                'First check that the Parent Plan Template contains this Resource
                If Me.ParentPlanTemplate.Resources.Contains(ResourceRef.Key) Then
                    'Now make the assignment and save this template
                    Dim OldResourceId As Integer = _resourceId
                    Dim OldRecordData As String = MyBase.DnsRecordData
                    Dim OldResource As PlanTemplateResource = _resource
                    Dim OldIsDirty As Boolean = IsDirty
                    _resourceId = ResourceRef.ResourceId
                    _resource = Nothing
                    ' This mirrors the setter. Once linked to a resource, the stored data is
                    ' replaced by the marker string, the same string the getter returns for
                    ' any linked template.
                    MyBase.DnsRecordData = "!$%NULL%$!"
                    IsDirty = True 'so that we save on the resource ID
                    ' Save runs its own base and permission checks, so an assignment succeeds
                    ' only if the login also holds "UpdatePlanTemplate", not just
                    ' "UpdateDnsTemplate".
                    LtnResult = Me.Save
                    If LtnResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", String.Format("Successfully assigned Plan Template Resource id {0} to Dns Template Id {1}.", ResourceRef.ResourceId, DnsTemplateId))
                        RtnResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", String.Format("failed to assign Plan Template Resource id {0} to Dns Template Id {1}.", ResourceRef.ResourceId, DnsTemplateId))
                        RtnResult.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")
                        ' The engine's own result is attached as a child so the caller can see
                        ' why the save behind the assignment failed.
                        RtnResult.AppendChild(LtnResult)
                        MyBase.DnsRecordData = OldRecordData
                        _resourceId = OldResourceId
                        _resource = OldResource
                        IsDirty = OldIsDirty
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", String.Format("Unable to assign a Resource to Dns Template Id {0} as the specified Resource was invalid.", DnsTemplateId))
                    RtnResult.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", String.Format("The exception {0} occurred while attempting to assign a Resource to a Dns Template.", ex.Message))
                RtnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace goes into AdvancedErrors for the caller, while the log
                ' records only the message.
                RtnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to assign a Resource to a Dns Template: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignResource", String.Format("The Account Id: {0} has insufficient permissions to assign a Resource to a Dns Template.", SystemSetting.CurrentLogin.AccountId))
            RtnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If
        Return RtnResult
    End Function

    ''' <summary>
    ''' Saves the current state of the object to the datastore
    ''' </summary>
    ''' <returns>Result object indicating success or failure</returns>
    ''' <remarks></remarks>
    Public Overrides Function Save() As Result
        Dim RtnResult As Result = Nothing
        Dim LtnResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Dns Template Id {0}.", DnsTemplateId))
        ' Check for security, update settings etc.
        RtnResult = MyBase.Save()
        If RtnResult.Status = ResponseStatus.Success Then
            'This Save is valid. Check Permission
            If PermissionEngine.GetInstance.CheckPermission("UpdatePlanTemplate") Then
                'This method will process if the object is dirty or if it has never been saved
                If IsDirty OrElse IsNew Then
                    Try
                        ' Make sure a Last Modified date is always set on save
                        LastModifiedDateUTC = System.DateTime.UtcNow
                        ' Call Back to the engine
                        LtnResult = DnsTemplateEngine.GetInstance.Save(Me)
                        If LtnResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Dns Template Id {0}.", DnsTemplateId))
                            RtnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")
                            ' Just in case this was a new object
                            p_dnsTemplateId = LtnResult.GetInteger
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Dns Template Id {0}.", DnsTemplateId))
                            RtnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")
                            RtnResult.AppendChild(LtnResult)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the DNS Template.", ex.Message))
                        RtnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        RtnResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DNS Template: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for DNS Template Id {0}. A save is not required.", DnsTemplateId))
                    ' A clean object that has already been saved reports the same Success as a
                    ' real write, without calling the engine.
                    RtnResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")
                End If
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a DNS Template.", SystemSetting.CurrentLogin.AccountId))
                RtnResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        ' If Equal the Save is done and we return the Result
        Return RtnResult
    End Function

    ''' <summary>
    ''' This will delete a DNS Template from the datastore
    ''' </summary>
    ''' <returns>Result object indicating success or failure</returns>
    ''' <remarks></remarks>
    Public Overrides Function Delete() As Result
        'I need a DNS Template Result object
        Dim RtnDnsTemplateResult As Result = Nothing
        Dim LtnDnsTemplateResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the DNS Template Id {0}.", DnsTemplateId))
        ' Check for security, update settings etc.
        RtnDnsTemplateResult = MyBase.Delete()
        ' Delete is governed by the plan template delete permission, and Save by the plan
        ' template update permission, not by DNS template permissions.
        If RtnDnsTemplateResult.Status = ResponseStatus.Success Then
            'This Delete is valid. Check Permission
            If PermissionEngine.GetInstance.CheckPermission("DeletePlanTemplate") Then
                Try
                    'Verify this PT belongs to this account or a child
                    If SystemSetting.CurrentLogin.ParentAccount.AccountId = Me.ParentPlanTemplate.AccountId _
                    OrElse SystemSetting.CurrentLogin.ParentAccount.Customers(True).Contains(Me.ParentPlanTemplate.AccountId) Then
                        ' The engine delete runs only after the base, permission and ownership
                        ' checks all pass. Ownership means the parent plan template belongs to
                        ' the login's parent account or to one of its customers.
                        LtnDnsTemplateResult = DnsTemplateEngine.GetInstance.Delete(Me)
                        If LtnDnsTemplateResult.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted DNS Template Id {0}.", DnsTemplateId))
                            RtnDnsTemplateResult.SetResponse(Response.ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateSuccess")
                            ' IsDeleted is set only after the engine reports success. A failed
                            ' or refused delete leaves the flag as it was.
                            IsDeleted = True
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete DNS Template Id {0}.", DnsTemplateId))
                            RtnDnsTemplateResult.SetResponse(Response.ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")
                            RtnDnsTemplateResult.AppendChild(LtnDnsTemplateResult)
                        End If
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Dns Template {0} from the Account Id {1}.", Me.Key, SystemSetting.CurrentLogin.ParentAccount.AccountId))
                        ' Status 3 separates an ownership refusal from an engine failure,
                        ' which uses 2.
                        RtnDnsTemplateResult.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DnsTemplateError")
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the DNS Template.", ex.Message))
                    RtnDnsTemplateResult.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    RtnDnsTemplateResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DNS Template: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a DNS Template.", SystemSetting.CurrentLogin.AccountId))
                RtnDnsTemplateResult.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        Return RtnDnsTemplateResult
    End Function
#End Region

End Class

''' <summary>
''' This collection represents the list of DnsTemplate object attached to a plan template. 
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class DnsTemplateCollection
    Inherits HelmObjectList(Of DnsTemplate)

    Private Const ClassName As String = "DnsTemplateCollection"

    ' ''' <summary>
    ' ''' This constructor creates an empty collection.
    ' ''' </summary>
    ' ''' <remarks></remarks>
    Public Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#Region "Public Methods"
    ''' <summary>
    ''' This method returns a Dns Template Object
    ''' </summary>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public Shadows ReadOnly Property Item(ByVal Index As Integer) As DnsTemplate
        Get
            ' This shadows the base indexer only to return the DnsTemplate type. Lookups by
            ' DnsTemplateId go through Entry, which also loads missing templates.
            Return MyBase.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' This method returns a pointer to an DnsTemplate object
    ''' </summary>
    ''' <param name="DnsTemplateId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads ReadOnly Property Entry(ByVal DnsTemplateId As Integer) As DnsTemplate
        Get
            Dim LtnReturn As DnsTemplate = Nothing
            Dim LtnResult As Result = Nothing
            Try
                'This verifies the object is loaded into the collection
                'Reads a record if one is found in the cache
                If (Not Contains(DnsTemplateId, LtnReturn)) Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("DNS Template Id {0} is not in the collection. Attempting to retrieve the Dns Template from the database.", DnsTemplateId))
                    LtnResult = DnsTemplateEngine.GetInstance.GetDnsTemplate(DnsTemplateId, LtnReturn)
                    ' Only a successful lookup that returns an object is added. An unknown id
                    ' returns Nothing and queries the engine again on every call.
                    If LtnResult.Status = ResponseStatus.Success AndAlso Not LtnReturn Is Nothing Then Add(LtnReturn)
                End If
            Catch ex As Exception
                ' Errors are logged, not thrown. The property returns LtnReturn as it stood,
                ' so callers must check for Nothing.
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Dns Template Id {1} from the collection.", ex.Message, DnsTemplateId))
            End Try
            Return LtnReturn
        End Get
    End Property

    ''' <summary>
    ''' this method checks to see if the object key is in the properties collection.
    ''' </summary>
    ''' <param name="DnsTemplateId"></param>
    ''' <param name="DnsTemplateRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Contains(ByVal DnsTemplateId As Integer, ByRef DnsTemplateRef As DnsTemplate) As Boolean
        ' The collection is searched by the id's string form, for example 42 is looked up as
        ' "42".
        Return MyBase.Contains(DnsTemplateId.ToString, DnsTemplateRef)
    End Function
#End Region
End Class
