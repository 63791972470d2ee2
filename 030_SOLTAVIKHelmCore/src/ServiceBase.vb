' Holds one provider-backed service on a server as a persistable data object. The constructor sets
' the scalar fields once, and related data is loaded lazily through static or singleton engine
' classes the first time a property is read. Collection properties cache their loaded collection
' in a private field and call Clean on it on later reads instead of reloading. Writes go through
' FriendlyName, SetProperty, Save and Delete, which check a named permission and report outcomes
' as Result objects, appending the engines' results as children on failure. Save and Delete first
' run the base class version and continue only when it succeeds and the runtime type qualifies.
Option Strict On
Option Explicit On 
Option Infer Off

Imports SOLTAVIK.Base, SOLTAVIK.Base.Provider, SOLTAVIK.Helm.Response, SOLTAVIK.Helm.Diagnostics
Imports System.Text.RegularExpressions

''' <summary>
''' Subclasses supply the concrete service kind; Save skips its own work for three specific
''' subclasses, and Delete does its work only when the exact runtime type is Service.
''' </summary>
Public MustInherit Class ServiceBase
	Inherits HelmDataObject

#Region " Class Variables "

	Private Const ClassName As String = "ServiceBase"

	Private _serviceId As Integer
	Private _serverId As Integer
	Private _name As String
    Private _friendlyName As String

	Private _providerGuid As Guid
	Private _providerTypeCode As Integer
	''' <summary>
	''' Combined with _providerTypeCode to resolve Type, and used alone to resolve
	''' OnlineServiceType.
	''' </summary>
	Private _OnlineServiceTypeCode As Integer
	Private _providerVersion As String
	Private _isInstalled As Boolean
    Private _providerFriendlyName As String
	Private _isIpRequired As Boolean

#End Region

#Region " Constructors "

	''' <summary>
	''' Copies every argument into its field without validation; the creation and modification dates
	''' go to the base class.
	''' </summary>
	Protected Sub New( _
	 ByVal ServiceId As Integer, _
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
     ByVal LastModifiedDate As Date _
    )
		MyBase.New(CreationDate, LastModifiedDate)

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

		_serviceId = ServiceId
		_serverId = ServerId
		_name = Name
		_friendlyName = FriendlyName

		_providerGuid = ProviderGuid
		_providerTypeCode = ProviderTypeCode
		_OnlineServiceTypeCode = OnlineServiceTypeCode
		_providerVersion = ProviderVersion
		_isInstalled = IsInstalled
        _providerFriendlyName = ProviderFriendlyName
		_isIpRequired = IsIpRequired

		' A ServiceId of -1 marks an object not yet stored: constructing with -1 gives IsNew True,
		' while 42 gives IsNew False.
		IsNew = (_serviceId = -1)
	End Sub

#End Region

#Region " Public Properties "

	Public Overridable ReadOnly Property ServiceId() As Integer
		Get
			Return Me._serviceId
		End Get
	End Property

	Public ReadOnly Property ServerId() As Integer
		Get
			Return Me._serverId
		End Get
	End Property

	Public ReadOnly Property ProviderGuid() As Guid
		Get
			Return Me._providerGuid
		End Get
	End Property

	Public ReadOnly Property ProviderTypeCode() As Integer
		Get
			Return Me._providerTypeCode
		End Get
	End Property

	Public ReadOnly Property Version() As String
		Get
			Return Me._providerVersion
		End Get
	End Property

	Public ReadOnly Property IsInstalled() As Boolean
		Get
			Return Me._isInstalled
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			Return Me._name
		End Get
	End Property

	Public ReadOnly Property ProviderFriendlyName() As String
		Get
			Return Me._providerFriendlyName
		End Get
	End Property

	Public Property FriendlyName() As String
		Get
			Return Me._friendlyName
		End Get
		Set(ByVal Value As String)
			' The comparison is case-sensitive, so changing "mail" to "Mail" counts as a change.
			' When the value is equal or the login lacks UpdateService permission, the assignment
			' is silently dropped and IsDirty is left alone.
			If String.Compare(Value, Me._friendlyName, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateService") Then
				Me._friendlyName = Value
				' Setting IsDirty is what lets Save get past its no-change shortcut.
				Me.IsDirty = True
			End If
		End Set
	End Property

	Public ReadOnly Property IsIpRequired() As Boolean
		Get
			Return Me._isIpRequired
		End Get
	End Property


    Private _serviceType As ProviderType = Nothing
	Public ReadOnly Property Type() As ProviderType
		Get
			' The engine fills the field through its last argument; if it leaves it Nothing, the
			' lookup is repeated on the next read.
			If Me._serviceType Is Nothing Then
                ProviderTypeEngine.GetProviderType(Me._OnlineServiceTypeCode, Me._providerTypeCode, Me._serviceType)
			End If
			Return Me._serviceType
		End Get
	End Property

	Private _server As Server = Nothing
	Public ReadOnly Property ParentServer() As Server
		Get
			' Loaded once per instance by server id; RequestRefresh, Save, Delete and both
			' real-time property methods read ParentServer, so the first of them triggers the
			' lookup.
			If Me._server Is Nothing Then
				ServerEngine.GetServer(Me._serverId, Me._server)
			End If
			Return Me._server
		End Get
	End Property

	Private _limits As ServiceLimitCollection = Nothing
	Public ReadOnly Property Limits() As ServiceLimitCollection
		Get
			' The first read creates and fills the collection; later reads return the same
			' instance after Clean, so changes made through it stay visible across reads.
			If Me._limits Is Nothing Then
				Me._limits = New ServiceLimitCollection
				ServiceLimitEngine.GetLimits(Me, Me._limits)
			Else
				Me._limits.Clean()
			End If
			Return Me._limits
		End Get
	End Property

	Private _nameServers As NameServerCollection = Nothing
	''' <summary>
	''' Returns a new filtered collection on each call rather than the cache. A mask without a
	''' leading dot gets one, so "example.com" is matched as ".example.com", while a mask that
	''' already starts with a dot passes unchanged.
	''' </summary>
	Public ReadOnly Property NameServers(ByVal NameServerMask As String) As NameServerCollection
		Get
			Dim o As New NameServerCollection
			Dim f As New HelmCollectionFilter
			If NameServerMask.StartsWith(".") Then
				f.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Like, NameServerMask))
			Else
				f.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Like, String.Concat(".", NameServerMask)))
			End If
			Me.NameServers.Filter(f, o)

			' When no name server matches the mask, the filter is replaced by one selecting
			' entries whose IsDefault equals CStr(True), so callers get the default set instead of
			' an empty result.
			If o.Count = 0 Then
				f.Criteria.Clear()
                f.Criteria.Add(New HelmCollectionFilterCriteria("IsDefault", FilterOperators.Equal, CStr(True)))
                Me.NameServers.Filter(f, o)
			End If
			Return o
		End Get
	End Property

	Public ReadOnly Property NameServer(ByVal Name As String) As NameServer
		Get
			' Looks the entry up by name together with this service's id in the full cached
			' collection.
			Return Me.NameServers.Entry(Name, Me.ServiceId)
		End Get
	End Property

	Public ReadOnly Property NameServers() As NameServerCollection
		Get
			' Only DNS and DNS_Backup services load name servers; for any other type the field
			' stays Nothing and the getter returns Nothing.
			If Me._nameServers Is Nothing Then
				If (Me.Type.Code = ProviderTypeEnum.DNS OrElse Me.Type.Code = ProviderTypeEnum.DNS_Backup) Then
					Me._nameServers = New NameServerCollection
					NameServerEngine.GetInstance().GetNameServers(Me.ServiceId, Me._nameServers)
				End If
			Else
				Me._nameServers.Clean()
			End If
			Return Me._nameServers
		End Get
	End Property

	Private _properties As ServicePropertyCollection = Nothing
	Public ReadOnly Property Properties() As ServicePropertyCollection
		Get
			' A plain read returns the stored properties only, without contacting the provider.
			Return Me.Properties(False)
		End Get
	End Property

	Public ReadOnly Property Properties(ByVal CrossReferenceProviderProperties As Boolean) As ServicePropertyCollection
		Get
			Dim propColl As ServicePropertyCollection = Nothing
			' Loads the stored properties by service id on the first read, and cleans the cached
			' collection on later reads.
			If Me._properties Is Nothing Then
				Me._properties = New ServicePropertyCollection
				ServicePropertyEngine.GetProperties(Me._serviceId, Me._properties)
			Else
				Me._properties.Clean()
			End If

			' With cross-referencing, the result is a fresh collection built from the provider's
			' declared properties. Each stored value overwrites the matching provider entry's
			' value, and stored properties the provider does not declare are appended. Example:
			' the provider declares A and B, and the store holds B=5 and C=1; the result is A as
			' the provider built it, B with 5, and C. If the server is unavailable, the provider
			' list is empty and the result holds only the stored entries.
			If CrossReferenceProviderProperties = True Then
                propColl = Me.GetRealtimeProperties2()
                For Each so As ServiceProperty In Me._properties
                    Dim p As ServiceProperty = Nothing
                    If propColl.Contains(so.Key, p) = True Then
                        p.Value = so.Value
                    Else
                        propColl.Add(so)
                    End If
                Next
			Else
				propColl = Me._properties
			End If
			Return propColl
		End Get
	End Property

	Private _serviceMethods As ServiceMethodCollection = Nothing
	Public ReadOnly Property Method(ByVal Name As String) As ServiceMethod
		Get
			' Exact-name filter over Methods; returns Nothing when no method matches or when more
			' than one does.
			Dim o As New HelmCollectionFilter
			Dim so As ServiceMethod = Nothing
			Dim co As New ServiceMethodCollection

			o.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.Equal, Name))
			Me.Methods.Filter(o, co)

			If co.Count = 1 Then
				so = co.Entry(0)
			End If
			Return so
		End Get
	End Property

	Public ReadOnly Property Methods() As ServiceMethodCollection
		Get
			' Cached like Limits: loaded by service id on the first read and cleaned on later
			' reads.
			If Me._serviceMethods Is Nothing Then
				Me._serviceMethods = New ServiceMethodCollection()
				ServiceMethodEngine.GetInstance().GetMethods(Me._serviceId, Me._serviceMethods)
			Else
				Me._serviceMethods.Clean()
			End If
			Return Me._serviceMethods
		End Get
	End Property

	Private _onlineServiceType As OnlineServiceType = Nothing
	Public ReadOnly Property OnlineServiceType() As OnlineServiceType
		Get
			' Resolved once from the online service type code and kept; a Nothing result is
			' retried on the next read.
			If (Me._onlineServiceType Is Nothing) Then
                OnlineServiceTypeEngine.GetOnlineServiceType(Me._OnlineServiceTypeCode, Me._onlineServiceType)
			End If
			Return Me._onlineServiceType
		End Get
	End Property

#End Region

#Region " Public Methods "

	''' <summary>
	''' These Friend setters mark the object dirty so the next Save writes the new installed flag or
	''' version; neither checks permissions.
	''' </summary>
	Friend Sub SetIsInstalled(ByVal IsInstalled As Boolean)
		Me._isInstalled = IsInstalled
		Me.IsDirty = True
	End Sub

	Friend Sub SetVersion(ByVal Version As String)
		Me._providerVersion = Version
		Me.IsDirty = True
	End Sub

	Public Function GetProperty(ByVal PropertyName As String) As ServiceProperty
        ' Reads through Properties, so the first call loads the stored properties; the entry is
        ' found by name plus this service's id.
        Return Me.Properties().Entry(PropertyName, Me._serviceId)
	End Function

	''' <summary>
	''' Registers the service in the configuration file and then commits the file, committing only
	''' when the add succeeds. ForceRefresh is passed through to the add step. Exceptions become a
	''' failure Result with the stack trace in AdvancedErrors rather than propagating.
	''' </summary>
	Public Function RequestRefresh(ByVal ForceRefresh As Boolean, ByVal Propogate As Boolean) As Result
		Dim res As New Result()
		Dim subResult As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Requesting a refresh for Service Id {0}", Me._serviceId))
		Try
			subResult = CoreEngine.AddServiceToConfigFile(Me.ParentServer, Me._providerGuid, Me._providerVersion, True, ForceRefresh, -1L)
			If subResult.Status = ResponseStatus.Success Then
				subResult = CoreEngine.GetInstance().CommitConfigFileChanges()
			End If

			If subResult.Status = ResponseStatus.Success Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Successfully requested a refresh for Service Id {0}", Me._serviceId))
				res.SetResponse(ResponseStatus.Success, 14, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")

			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Failed to request a refresh for Service Id {0}", Me._serviceId))
				res.SetResponse(ResponseStatus.Failure, 22, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
				' The engine result from whichever step failed is kept as a child so the caller
				' can see the cause.
				res.AppendChild(subResult)
			End If

		Catch ex As Exception
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("The exception {0} occurred while attempting to request a refresh of the Service Id {1}.", ex.Message, Me._serviceId))
			res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			res.AdvancedErrors = String.Format("The following exception occurred while attempting to request a refresh of Service Id {0}: {1}.", Me._serviceId, ex.StackTrace)
		End Try

		Return res
	End Function

	''' <summary>
	''' Builds the provider-declared properties not yet stored for this service, matched on a key of
	''' name, "|", service id, for example "Port|7". It reads _properties directly, so Properties
	''' must have loaded it first. Returns an empty collection when the server is not available; an
	''' exception is logged and the partly built collection is returned.
	''' </summary>
	Private Function GetRealtimeProperties() As ServicePropertyCollection
		Dim p As Provider = Nothing
		Dim res As Result = Nothing
		Dim propColl As New ServicePropertyCollection

		res = Nothing
		Dim ts As DateTime = DateTime.UtcNow

		If Me.ParentServer.IsAvailable.Status = ResponseStatus.Success Then
			Try
				res = ProviderEngine.GetProvider(Me.ParentServer, Me._providerGuid, Me._providerVersion, p)
				If res.Status = ResponseStatus.Success Then
					For Each pp As ProviderProperty In p.Properties
						If Me._properties.Contains(String.Concat(pp.Name, "|", Me._serviceId)) = False Then
							' Each new entry gets the order Count+1 of the stored collection, so
							' all entries built in one call share the same order value, and both
							' dates are set to the same UTC timestamp.
							propColl.Add(New ServiceProperty(pp.Name, _
								Me._serviceId, _
								pp.FriendlyName, _
								pp.Type, _
								pp.IsPublic, _
								pp.RegularExpression, _
								pp.MinValue, _
								pp.MaxValue, _
								Me._properties.Count + 1, _
								pp.DefaultValue, _
								pp.PossibleValues, _
								pp.IsRequired, _
								pp.AllowTagText, _
								pp.PermittedTags, _
								ts, ts))
						End If
					Next
				End If
			Catch ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRealtimeProperties", String.Format("The exception {0} occurred while attempting to retrieve real-time properties of the Service Id {1}.", ex.Message, Me._serviceId))
			End Try
		End If
		Return propColl
	End Function

    ''' <summary>
    ''' Works like GetRealtimeProperties but keeps every provider-declared property, stored or not;
    ''' Properties(True) merges the stored values into this list. It also reads _properties
    ''' directly, which Properties loads before calling it.
    ''' </summary>
    Private Function GetRealtimeProperties2() As ServicePropertyCollection
        Dim p As Provider = Nothing
        Dim res As Result = Nothing
        Dim propColl As New ServicePropertyCollection

        res = Nothing
        Dim ts As DateTime = DateTime.UtcNow

        If Me.ParentServer.IsAvailable.Status = ResponseStatus.Success Then
            Try
                res = ProviderEngine.GetProvider(Me.ParentServer, Me._providerGuid, Me._providerVersion, p)
                If res.Status = ResponseStatus.Success Then
                    For Each pp As ProviderProperty In p.Properties
                        propColl.Add(New ServiceProperty(pp.Name, _
                            Me._serviceId, _
                            pp.FriendlyName, _
                            pp.Type, _
                            pp.IsPublic, _
                            pp.RegularExpression, _
                            pp.MinValue, _
                            pp.MaxValue, _
                            Me._properties.Count + 1, _
                            pp.DefaultValue, _
                            pp.PossibleValues, _
                            pp.IsRequired, _
                            pp.AllowTagText, _
                            pp.PermittedTags, _
                            ts, ts))
                    Next
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetRealtimeProperties2", String.Format("The exception {0} occurred while attempting to retrieve real-time properties of the Service Id {1}.", ex.Message, Me._serviceId))
            End Try
        End If
        Return propColl
    End Function

	''' <summary>
	''' Creates or updates a stored property. Demo logins are refused before the permission check,
	''' so a demo login never reaches the store even when it holds UpdateService.
	''' </summary>
	Public Function SetProperty(ByVal PropertyName As String, ByVal PropertyFriendlyName As String, ByVal PropertyType As String, ByVal IsPublic As Boolean, ByVal RegularExpression As Regex, ByVal MinimumValue As Integer, ByVal MaximumValue As Integer, ByVal PropertyValue As String, ByVal PossibleValues As String, ByVal IsRequired As Boolean, ByVal AllowTagText As Boolean, ByVal PermittedTags As String) As Result
		Dim res As New Result()
		Dim subResult As Result = Nothing
		Dim sp As ServiceProperty = Nothing
		Dim proceed As Boolean = True

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting Set Service Property {0}", PropertyName))

		If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", "The current Login is for Demonstration only. A Service Property cannot be set.")
			res.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance().CheckPermission("UpdateService") Then
			Try
				' GetProperty loads the cache if needed, so _properties is normally set by the
				' time a new property is added below.
				sp = Me.GetProperty(PropertyName)
				If sp Is Nothing Then
					' A missing property is created with an order equal to the current property
					' count; for example, with three properties stored, the new one gets 3.
					subResult = ServicePropertyEngine.Create(PropertyName, _
					 Me._serviceId, _
					 PropertyFriendlyName, _
					 PropertyType, _
					 IsPublic, _
					 RegularExpression, _
					 MinimumValue, _
					 MaximumValue, _
					 Me.Properties.Count, _
					 PropertyValue, _
					 PossibleValues, _
					 IsRequired, _
					 AllowTagText, _
					 PermittedTags, sp)
					' The new property is added to the cache only on success, which keeps the
					' cache aligned with the store.
					If subResult.Status = ResponseStatus.Success AndAlso Not Me._properties Is Nothing Then
						Me._properties.Add(sp)
					End If
				Else
					' For an existing property only the value is changed and saved; all other
					' arguments are ignored.
					sp.Value = PropertyValue
					subResult = sp.Save()
				End If

				If subResult.Status = ResponseStatus.Success Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Service Property {0} has been successfully set.", PropertyName))
					res.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess", String.Format("propertyname={0}", PropertyName))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Service Property {0} has been not been set.", PropertyName))
					res.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError", String.Format("propertyname={0}", PropertyName))
					res.AppendChild(subResult)
				End If
			Catch ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The exception {0} occurred while attempting to set the Property {1} for Service Id {2}.", ex.Message, PropertyName, Me._serviceId))
				res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				res.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Property {0} for Service Id {1}: {2}.", PropertyName, Me._serviceId, ex.StackTrace)
			End Try

		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set a Service Property.", SystemSetting.CurrentLogin.AccountId))
			res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If

		Return res
	End Function

	''' <summary>
	''' Both helpers read through Limits, so limits are loaded on first use.
	''' </summary>
	Friend Function GetMethodLimits(ByVal MethodName As String) As ServiceLimitCollection
		Return Me.Limits.MethodLimits(MethodName)
	End Function

	Friend Function GetLimit(ByVal LimitName As String, ByVal MethodName As String) As ServiceLimit
		Return Me.Limits.Entry(LimitName, MethodName, Me)
	End Function

	''' <summary>
	''' When the base save fails or the type is one of the three excluded subclasses, the base class
	''' result is returned unchanged.
	''' </summary>
	Public Overrides Function Save() As Result
		Dim subResult As Result = Nothing
		Dim res As Result = Nothing
		Dim serv As Service = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Service Id {0}.", Me._serviceId))

		res = MyBase.Save()
		If res.Status = ResponseStatus.Success AndAlso _
		 Me.GetType() IsNot GetType(OnlineServiceServiceBackup) AndAlso _
		 Me.GetType() IsNot GetType(OnlineServiceService) AndAlso _
		 Me.GetType() IsNot GetType(DomainService) Then

			If PermissionEngine.GetInstance().CheckPermission("UpdateService") Then

				If (Me.IsDirty = True OrElse Me.IsNew = True) Then
					Try
						' A service on the same server with the same friendly name blocks the save
						' unless it is this service. Renaming onto another service's name
						' therefore fails, while saving again with an unchanged name succeeds.
						serv = Me.ParentServer.Services.GetByName(Me._friendlyName)
						If serv Is Nothing OrElse serv.ServiceId = Me._serviceId Then
							' The timestamp is set before the engine save so the stored record
							' carries it.
							Me.LastModifiedDateUTC = DateTime.UtcNow
							subResult = ServiceEngine.Save(Me)
							If subResult.Status = ResponseStatus.Success Then
								' The engine returns the stored service id, which replaces the -1
								' of a new service.
								Me._serviceId = subResult.GetInteger
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Service Id {0}.", Me._serviceId))
								res.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
							Else
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Service Id {0}.", Me._serviceId))
								res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
								res.AppendChild(subResult)
							End If

						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to update Service Id {0} as a Service of the name {1} already exists.", Me._serviceId, Me._friendlyName))
							res.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
						End If

					Catch ex As Exception
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save Service Id {1}.", ex.Message, Me._serviceId))
						res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
						res.AdvancedErrors = String.Format("The following exception occurred while attempting to save Service Id {0}: {1}.", Me._serviceId, ex.StackTrace)
					End Try
				Else
					' When nothing has changed and the object is not new, success is reported
					' without any engine call.
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Service Id {0}. A save is not required.", Me._serviceId))
					res.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
				End If
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Service.", SystemSetting.CurrentLogin.AccountId))
				res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
			End If
		End If
		Return res
	End Function

	''' <summary>
	''' Removes the service and its dependents, running only for the exact Service type and only
	''' after the base delete succeeds.
	''' </summary>
	Public Overrides Function Delete() As Result
		Dim res As Result = Nothing
		Dim subResult As Result = Nothing
		Dim proceed As Boolean = True

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Service Id {0}.", Me._serviceId))

		res = MyBase.Delete()
		If res.Status = ResponseStatus.Success AndAlso Me.GetType() Is GetType(Service) Then

			If PermissionEngine.GetInstance().CheckPermission("DeleteService") Then

				Try
					' Children are deleted in the order properties, methods, limits. Each loop
					' takes the first entry and rereads the count through the getter, which cleans
					' the cache each time. A failed child delete stops that loop, records the
					' child result and blocks the later stages and the service delete itself.
					While Me.Properties.Count <> 0
						subResult = Me.Properties()(0).Delete
						If subResult.Status = ResponseStatus.Failure Then
							res.AppendChild(subResult)
							proceed = False
							Exit While
						End If
					End While

					' Methods are attempted only once no properties remain, and limits only once
					' no methods remain.
					If Me.Properties.Count = 0 Then
						While Me.Methods.Count <> 0
							subResult = Me.Methods(0).Delete
							If subResult.Status = ResponseStatus.Failure Then
								res.AppendChild(subResult)
								proceed = False
								Exit While
							End If
						End While

						If Me.Methods.Count = 0 Then
							While Me.Limits.Count <> 0
								subResult = Me.Limits(0).Delete
								If subResult.Status = ResponseStatus.Failure Then
									res.AppendChild(subResult)
									proceed = False
									Exit While
								End If
							End While
						End If
					End If

					If proceed = True Then
						subResult = ServiceEngine.Delete(Me)
						If subResult.Status = ResponseStatus.Success Then
							' The provider entry is removed from the server's configuration file
							' only when no other service on that server uses the same provider
							' GUID and version.
							If Me.ParentServer.Services.Contains(Me.ProviderGuid, Me.Version) = False Then
								subResult = CoreEngine.GetInstance().RemoveServiceFromConfigFile(Me.ParentServer, Me._providerGuid, Me._providerVersion)
								If subResult.Status = ResponseStatus.Success Then
									subResult = CoreEngine.GetInstance().CommitConfigFileChanges()
									If subResult.Status = ResponseStatus.Success Then
										' Interface files are deleted only when no service
										' anywhere in the system uses that provider GUID and
										' version; the key is "providers|", the upper-case GUID,
										' "|" and the version.
										If Not SystemSetting.Services.Contains(Me.ProviderGuid, Me.Version) Then
											Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "No more Services exists for this Provider Type. Attempting to delete the interface files.")
											subResult = CoreEngine.GetInstance().DeleteInterfaces(String.Format("providers|{0}|{1}", Me.ProviderGuid.ToString.ToUpper(), Me.Version))
											If subResult.Status = ResponseStatus.Failure Then
												res.AppendChild(subResult)
												proceed = False
											End If
										End If
									Else
										res.AppendChild(subResult)
										proceed = False
									End If
								Else
									res.AppendChild(subResult)
									proceed = False
								End If
							End If
						Else
							res.AppendChild(subResult)
							proceed = False
						End If
					End If

					If proceed = True Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Id {0}.", Me._serviceId))
						res.SetResponse(ResponseStatus.Success, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")
						' On success the deleted id is returned in the result and the object is
						' flagged as deleted.
						res.SetInteger(Me._serviceId)
						Me.IsDeleted = True
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Id {0}.", Me._serviceId))
						res.SetResponse(ResponseStatus.Failure, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")
					End If

				Catch ex As Exception
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete Service Id {1}.", ex.Message, Me._serviceId))
					res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
					res.AdvancedErrors = String.Format("The following exception occurred while attempting to delete Service Id {0}: {1}.", Me._serviceId, ex.StackTrace)
				End Try

			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Service.", SystemSetting.CurrentLogin.AccountId))
				res.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
			End If

		End If
		Return res
	End Function

	''' <summary>
	''' Returns the friendly name, which is Nothing when the object was constructed with Nothing.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Me._friendlyName
	End Function

#End Region

End Class
