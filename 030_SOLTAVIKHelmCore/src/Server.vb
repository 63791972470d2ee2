' Represents one remote machine managed by the control side. The object holds the server's stored
' columns and loads its services, extensions and properties on first use, after which it reuses
' them. Most public operations follow the same order: refuse a demonstration login, check the
' UpdateServer permission (DeleteServer for Delete), then do the work inside a Try. Every outcome
' comes back as a Result with a status, a message number and a category. Remote work goes through
' TaskCollection and CoreEngine.ExecuteBrokerTasks. A configuration file entry, keyed by the
' communication IP, holds the synchronising flag and last synchronised ticks that Refresh,
' RequestRefresh and UpdateConfigSettings read and write.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml
Imports SOLTAVIK.Base
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Broker
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Diagnostics.Enumerators
Imports SOLTAVIK.Helm.GatewayBase
Imports SOLTAVIK.Helm.RegistrarBase
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Language

''' <summary>
''' The Server class is used to associate a physical Server (Web, Application, Exchange etc) with
''' the Helm environment. Once associated, Services may be added to the Server and the remote
''' Server is managed through the Broker.
''' </summary>
Public NotInheritable Class Server
	Inherits HelmDataObject

#Region "Class Members"
#Region "Private Constants"
	''' <summary>
	''' Passed as the class label in every Log call so log lines can be traced back to this type.
	''' </summary>
	Private Const ClassName As String = "Server"
#End Region

#Region "Private Variables"
	'Database columns
	Private _serverId As Integer
	''' <summary>
	''' Changed only through the FriendlyName setter, which also marks the object dirty so Save
	''' writes it.
	''' </summary>
	Private _friendlyName As String
	''' <summary>
	''' Exposed read-only as Name; Save checks it for duplicates on new servers, and the
	''' configuration file entries are written with it.
	''' </summary>
	Private _netBiosName As String
	''' <summary>
	''' Doubles as the key of this server's configuration file entry: IsSynchronising,
	''' RequestRefresh, Refresh and Delete all look the entry up by this value, and Save looks it up
	''' in the global IP list.
	''' </summary>
	Private _ipAddress As String
	''' <summary>
	''' Held as text, not a number; the setter compares it as a string, so "80" and "080" count as
	''' different values.
	''' </summary>
	Private _port As String
	''' <summary>
	''' SetPassword stores the output of SymmetricEncryptionLib.Encrypt here; the constructor stores
	''' whatever value it is given.
	''' </summary>
	Private _accessPassword As String
	''' <summary>
	''' Ticks of a UTC DateTime. Read by the two LastSynchronisedDate properties and replaced by
	''' SetLastSynchronisedDateUTC with the remote clock value that UpdateConfigSettings obtains.
	''' </summary>
	Private _lastSynchronisedDateUTC As Long
	''' <summary>
	''' Set only by the constructor and SetHelmVersion; nothing here compares it with the installed
	''' version.
	''' </summary>
	Private _helmVersionInstalled As String

	''' <summary>
	''' Nothing until Extensions is first read; after that the same collection is kept and only
	''' Clean() is called on it, so a change made elsewhere in the database is not reloaded into it.
	''' </summary>
	Private _extensions As ServerExtensionCollection = Nothing
	''' <summary>
	''' Filled on the first Services read. AddService appends new services to it only once it has
	''' been loaded, so an unloaded cache picks them up from the database on its first read.
	''' </summary>
	Private _services As ServiceCollection = Nothing
	''' <summary>
	''' Filled on the first Properties read. SetProperty adds newly created properties to it so
	''' later GetProperty calls find them without a reload.
	''' </summary>
	Private _properties As ServerPropertyCollection = Nothing
#End Region
#End Region

	''' <summary>
	''' Creates a new instance of the <see cref="Server"/> Class.
	''' </summary>
	Friend Sub New(ByVal ServerId As Integer, ByVal FriendlyName As String, ByVal NetBiosName As String, ByVal IpAddress As String, ByVal Port As String, ByVal AccessPassword As String, ByVal LastSynchronisedDate As Long, ByVal HelmVersionInstalled As String, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
		' Creation and modification dates are handed to the base class, which owns them; Refresh
		' and Save later overwrite LastModifiedDateUTC.
		MyBase.New(CreationDate, LastModifiedDate)
		' Every Log call in this class passes the assembly name, ClassName and the method name, in
		' that order.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

		_serverId = ServerId
		_friendlyName = FriendlyName
		_netBiosName = NetBiosName
		_ipAddress = IpAddress
		_port = Port
		_accessPassword = AccessPassword
		_lastSynchronisedDateUTC = LastSynchronisedDate
		_helmVersionInstalled = HelmVersionInstalled
		' An id of -1 marks a record not yet in the database. Save then runs the duplicate-name
		' check and replaces _serverId with the id that ServerEngine.Save returns.
		IsNew = (ServerId = -1)
	End Sub

#Region "Properties"
	''' <summary>
	''' Gets the unique reference for the Server object.
	''' </summary>
	Public ReadOnly Property ServerId() As Integer
		Get
			Return _serverId
		End Get
	End Property

	''' <summary>
	''' Gets or sets the Server Friendly Name.
	''' </summary>
	Public Property FriendlyName() As String
		Get
			Return _friendlyName
		End Get
		Set(ByVal Value As String)
			' The value is compared case-sensitively (ignoreCase False), so "Web01" replacing
			' "web01" counts as a change. The permission is checked only when the value differs. A
			' caller without UpdateServer sees no change and gets no error, because a setter
			' cannot return a Result.
			If (String.Compare(Value, _friendlyName, False) <> 0) AndAlso _
			   PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
				_friendlyName = Value
				IsDirty = True
			End If
		End Set
	End Property

	''' <summary>
	''' Gets the Server NetBios Name.
	''' </summary>
	Public ReadOnly Property Name() As String
		Get
			Return _netBiosName
		End Get
	End Property

	''' <summary>
	''' Gets or sets the Server Communication IP Address.
	''' </summary>
	Public Property CommunicationIp() As String
		Get
			Return _ipAddress
		End Get
		Set(ByVal Value As String)
			' Same rule as FriendlyName. The new value also changes which configuration file entry
			' IsSynchronising, RequestRefresh and Delete read, so the IP should be changed only
			' while no refresh is running.
			If (String.Compare(Value, _ipAddress, False) <> 0) AndAlso _
			   PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
				_ipAddress = Value
				IsDirty = True
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or sets the port used to communicate with the remote Server.
	''' </summary>
	Public Property Port() As String
		Get
			Return _port
		End Get
		Set(ByVal Value As String)
			' Same compare-then-permission pattern as the other setters; the port is sent on as
			' text and is not checked for being numeric here.
			If (String.Compare(Value, _port, False) <> 0) AndAlso _
			   PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
				_port = Value
				IsDirty = True
			End If
		End Set
	End Property

	''' <summary>
	''' Gets the Server access password.
	''' </summary>
	Friend ReadOnly Property Password() As String
		Get
			' Friend only, so the stored password value is not exposed outside the assembly.
			Return _accessPassword
		End Get
	End Property

	''' <summary>
	''' Determines if the Server is currently synchronising.
	''' </summary>
	Public ReadOnly Property IsSynchronising() As Boolean
		Get
			Dim _synchronisingStatus As Boolean = False
			Dim _serverNode As XmlNode

			' The configuration file is read on every call; nothing is cached. When no entry
			' exists for the IP, the result stays False.
			_serverNode = CoreEngine.GetInstance.GetServerFromConfigFile(_ipAddress)
			If Not _serverNode Is Nothing Then
				' The attribute text goes through CBool, so the stored value must be a form CBool
				' accepts, such as "True" or "False".
				_synchronisingStatus = CBool(_serverNode.Attributes("IsSynchronising").Value)
			End If
			Return _synchronisingStatus
		End Get
	End Property

	''' <summary>
	''' Gets the last date and time the server was synchronised in UTC Time.
	''' </summary>
	''' <remarks>
	''' Date is stored as UTC in ticks.
	''' </remarks>
	Friend ReadOnly Property LastSynchronisedDateUTC() As DateTime
		Get
			' Convert to UTC
			Dim d As New DateTime(_lastSynchronisedDateUTC, DateTimeKind.Utc)

			' The stored ticks are read as UTC without any conversion. A stored value of 0 gives
			' the earliest DateTime, which Refresh's date comparison then treats as never
			' synchronised on this side.
			Return d
		End Get
	End Property

	''' <summary>
	''' Gets the last date and time the server was synchronised in local Server time.
	''' </summary>
	''' <remarks>
	''' Date is stored as UTC. The property converts the date into local server time.
	''' </remarks>
	Public ReadOnly Property LastSynchronisedDateLocal() As DateTime
		Get
			' Convert to UTC
			Dim d As New DateTime(_lastSynchronisedDateUTC, DateTimeKind.Utc)

			' ToLocalTime uses the time zone of the machine running this code, not the remote
			' server's zone.
			Return d.ToLocalTime
		End Get
	End Property

	''' <summary>
	''' Gets the Helm version installed on the Server.
	''' </summary>
	Public ReadOnly Property VersionInstalled() As String
		Get
			Return _helmVersionInstalled
		End Get
	End Property

	''' <summary>
	''' Gets the Result of whether the Server is available.
	''' </summary>
	Public ReadOnly Property IsAvailable() As Result
		Get
			' Each read contacts the remote server again. CheckAvailability keeps a list of
			' servers that succeeded so that repeated checks within one operation avoid new
			' contacts.
			Return ServerEngine.ContactServer(Me, True)
		End Get
	End Property

	''' <summary>
	''' Gets the Server Licence Key.
	''' </summary>
	Public ReadOnly Property LicenceKey() As Result
		Get
			' Each read calls ServerEngine afresh; the key is not stored on the object.
			Return ServerEngine.GetServerLicenceKey(Me)
		End Get
	End Property

	''' <summary>
	'''	Gets all providers available on a given Server.
	''' </summary>
	Public ReadOnly Property Providers() As ProviderCollection
		Get
			Dim ProviderCollection As ProviderCollection

			' A new collection is built and filled on every read, so callers should hold the
			' returned collection rather than reading the property inside a loop.
			ProviderCollection = New ProviderCollection
			ProviderEngine.GetProviders(Me, ProviderCollection)
			Return ProviderCollection
		End Get
	End Property

	''' <summary>
	'''	Gets the available Services on the given Server.
	''' </summary>
	Public ReadOnly Property Services() As ServiceCollection
		Get
			' The second argument passed to GetServices is always False from here.
			If _services Is Nothing Then
				_services = New ServiceCollection
				ServiceEngine.GetServices(_serverId, False, _services)
			Else
				_services.Clean()
			End If
			Return _services
		End Get
	End Property

	''' <summary>
	''' Retrieves the Service Extensions from all Services installed on the remote Server.
	''' </summary>
	''' <remarks>
	''' This operation requires the pre-retrieval of Services.
	''' </remarks>
	Friend ReadOnly Property ServiceExtensions() As ServiceExtensionCollection
		Get
			' A new collection is built on each read. Reading Services inside the loop loads the
			' services if they are not yet cached, and each service's own Extensions supplies the
			' entries.
			Dim _serviceExtensions As New ServiceExtensionCollection

			For Each _service As Service In Services
				For Each _serviceExtension As ServiceExtension In _service.Extensions
					_serviceExtensions.Add(_serviceExtension)
				Next
			Next
			Return _serviceExtensions
		End Get
	End Property

	''' <summary>
	'''	Gets the specified Service of a given Server.
	''' </summary>
	''' <param name="ServiceId">The Id of the Service to be retrieved.</param>
	Default Public ReadOnly Property Service(ByVal ServiceId As Integer) As Service
		Get
			' Default property, so server(5) is the same as server.Services.Entry(5); it goes
			' through the Services property and so shares its cache.
			Return Me.Services.Entry(ServiceId)
		End Get
	End Property

	''' <summary>
	'''	Gets the IP Address(s) of a given Server.
	''' </summary>
	Public ReadOnly Property IpAddresses() As InternetProtocolAddressCollection
		Get
			Dim _filter As HelmCollectionFilter
			Dim _collection As New InternetProtocolAddressCollection

			' Filters the global SystemSetting.IpAddresses list by ServerId equal to Key, the id
			' as text. The result is a new collection, so changes made to addresses while
			' iterating it, as Delete does, do not disturb the iteration.
			_filter = New HelmCollectionFilter
			_filter.Criteria.Add(New HelmCollectionFilterCriteria("ServerId", FilterOperators.Exactly, Key))
			SystemSetting.IpAddresses.Filter(_filter, _collection)
			Return _collection
		End Get
	End Property

	''' <summary>
	'''	Gets the available IP Address(s) of a given Server, that is IP Addresses which
	''' are dedicated and not yet assigned.
	''' </summary>
	Public ReadOnly Property AvailableIpAddresses() As InternetProtocolAddressCollection
		Get
			Dim _collection As New InternetProtocolAddressCollection
			Dim _filter As New HelmCollectionFilter

			' The filter compares text, so the flags are given as Boolean.TrueString and
			' Boolean.FalseString ("True" and "False"). Both criteria go into one filter over this
			' server's addresses only.
			_filter.Criteria.Add(New HelmCollectionFilterCriteria("IsDedicated", FilterOperators.Exactly, Boolean.TrueString))
			_filter.Criteria.Add(New HelmCollectionFilterCriteria("IsAssigned", FilterOperators.Exactly, Boolean.FalseString))

			Me.IpAddresses.Filter(_filter, _collection)
			Return _collection
		End Get
	End Property

	''' <summary>
	'''	Gets the available Server Extension(s) of a given Server.
	''' </summary>
	Public ReadOnly Property Extensions() As ServerExtensionCollection
		Get
			' Same lazy pattern as Services: load once from ServerExtensionEngine, then only
			' Clean() on later reads.
			If _extensions Is Nothing Then
				_extensions = New ServerExtensionCollection
				ServerExtensionEngine.GetExtensions(_serverId, _extensions)
			Else
				_extensions.Clean()
			End If
			Return _extensions
		End Get
	End Property

	''' <summary>
	''' Gets the time of the Server.
	''' </summary>
	Friend ReadOnly Property CacheTicks() As Long
		Get
			' Asks the remote server for its clock through the broker rather than reading the
			' local clock. The value returned is 0 whenever the broker reports failure or an
			' exception is thrown, and callers must treat 0 as "time unknown".
			Dim _result As Result = Nothing
			Dim _timeTicks As Long
			Dim _tasks As New TaskCollection

			_timeTicks = 0

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerTime", String.Format("Starting retrieval of system time from Server Id {0}.", ServerId))

			Try
				' Construct the TaskCollection passing in the MethodName, Server Instance and the Parameters
				_tasks.Add("GetServerTime", Me, Nothing, True)

				' Execute the Methods
				_result = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)

				' On success the ticks come from the Result's long value, so the remote side must
				' return its time as a long tick count.
				If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					' As the response is a Result object, the GetLong property can be 
					' utilised to retrieve the long value of the ticks
					_timeTicks = _result.GetLong

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerTime", String.Format("Successfully retrieved system time of {0} from remote Server.", _timeTicks))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerTime", String.Format("Failed to retrieve the system time from remote Server due to an error in the Broker."))
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetServerTime", String.Format("The exception {0} occurred while attempting to retrieve the Server time.", _ex.Message))

				' Only the log line and the 0 return reach the caller; the Result built here stays
				' local to the getter.
				_result = New Result
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Server time: {0}.", _ex.StackTrace)
			End Try
			Return _timeTicks
		End Get
	End Property

	''' <summary>
	'''	Gets the associated properties for the Server.
	''' </summary>
	Friend ReadOnly Property Properties() As ServerPropertyCollection
		Get
			' Same lazy load-then-Clean pattern as Services and Extensions; SetProperty and Delete
			' both work through this cache.
			If _properties Is Nothing Then
				_properties = New ServerPropertyCollection
				ServerPropertyEngine.GetProperties(_serverId, _properties)
			Else
				_properties.Clean()
			End If
			Return _properties
		End Get
	End Property
#End Region

#Region "Functions"
	''' <summary>
	''' Gets the Server's unique identifier for its respective collection.
	''' </summary>
	Public Overrides ReadOnly Property Key() As String
		Get
			' The id as text. A new server's key is "-1" until Save assigns the database id;
			' IpAddresses filters on this value.
			Return _serverId.ToString
		End Get
	End Property

	''' <summary>
	''' Backups the Server and all installed Services and Online Services.
	''' </summary>
	Public Function Backup() As Result
		' Child results from every online service backup are appended to this one Result, and its
		' own status is set last.
		Dim _result As New Result
		Dim _response As Result = Nothing
		Dim _backupLabel As String

		' The label is computed once, from the UTC clock with invariant culture, so every backup
		' in one run carries the same label. The format uses dots instead of colons in the time
		' part, presumably so it can be used where colons are not accepted.
		_backupLabel = DateTime.UtcNow.ToString("dd.MM.yyyy HH.mm.ss", CultureInfo.InvariantCulture)
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Backup", String.Format("Attempting to perform a Backup of Server {0}.", Key))

		' The demonstration check comes before the permission check, so a demo login gets its own
		' message number even when it also lacks permission.
		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Backup", "The current Login is for Demonstration only. Server cannot be backed up.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				For Each _serviceObject As Service In Services
					For Each _onlineServiceObject As OnlineService In _serviceObject.OnlineServices
						For Each _onlineServiceServiceObject As OnlineServiceService In _onlineServiceObject.Services
							' A backup runs only for an online-service entry that points at this
							' same service on this server. Exit For stops after the first matching
							' entry, so each online service is backed up at most once per service.
							If (_serviceObject.ServerId = _serverId) AndAlso _
							(_onlineServiceServiceObject.ServiceId = _serviceObject.ServiceId) Then
								_response = _onlineServiceServiceObject.Backup(_backupLabel)
								_result.AppendChild(_response)
								Exit For
							End If
						Next
					Next
				Next

				' AllStatus looks across the appended children; the SetResponse that follows then
				' sets the top-level message for the whole run.
				If _result.AllStatus = Response.ResponseStatus.STATUS_SUCCESS Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Backup", String.Format("Succesfully performed Backup of Server {0}.", Key))
					_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Backup", String.Format("Failed to Backup Server {0}.", Key))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 18, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Backup", String.Format("The exception {0} occurred while attempting to perform a Server Backup.", _ex.Message))

				' An exception replaces the Result, so children appended before the failure are
				' not returned.
				_result = New Result
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to perform a Server Backup: {0}", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Backup", String.Format("The Account Id: {0} has insufficient permissions to perform a Server Backup.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	''' Gets a Server Extension object to an unique Guid.
	''' </summary>
	Public Function GetExtension(ByVal ExtensionGuid As Guid) As ServerExtension
		' The GUID is compared as upper-case text, the same form that GetExtension and Execute
		' write into log lines.
		Dim _filter As New HelmCollectionFilter
		Dim _serverExtensionCollection As ServerExtensionCollection
		Dim _serverExtension As ServerExtension = Nothing

		_serverExtensionCollection = New ServerExtensionCollection

		_filter.Criteria.Add(New HelmCollectionFilterCriteria("ExtensionGuid", FilterOperators.Exactly, ExtensionGuid.ToString.ToUpper))
		Extensions.Filter(_filter, _serverExtensionCollection)

		' A match is returned only when the filter finds exactly one extension; zero matches or
		' duplicates both give Nothing.
		If _serverExtensionCollection.Count = 1 Then
			_serverExtension = _serverExtensionCollection(0)
		End If
		Return _serverExtension
	End Function

	''' <summary>
	''' Gets the Diskspace utilisation of a Server.
	''' </summary>
	Public Function GetDiskspace() As Result
		' Runs one broker call per online service, each carrying one DiskSpaceUsage task for every
		' one of that online service's services that sits on this server.
		Dim _parameters As ParameterPropertyCollection
		Dim _result As New Result
		Dim _response As Result = Nothing
		Dim _task As Task = Nothing
		Dim _tasks As TaskCollection = Nothing

		_parameters = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Attempting to retrieve the Diskspace against Server {0}.", Key))
		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", "The current Login is for Demonstration only. Server's Diskspace cannot be analysed.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' The filter argument passed to SystemSetting.OnlineServices here is VoidInteger;
				' GetBandwidth passes a different value.
				For Each _onlineService As OnlineService In SystemSetting.OnlineServices(Structures.VoidValue.VoidInteger)
					' A fresh TaskCollection for each online service, so tasks never cross from
					' one online service to another.
					_tasks = New TaskCollection
					For Each _onlineServiceService As OnlineServiceService In _onlineService.Services
						If _onlineServiceService.ServerId = Me.ServerId Then
							_parameters = New ParameterPropertyCollection

							' Task ids are the running count plus one as text: the first task is
							' "1", the second "2", and so on within that online service.
							_task = New Task((_tasks.Count + 1).ToString, "DiskSpaceUsage", _onlineServiceService, _parameters, Nothing)
							' Each task is tied to the parent online service of its entry before
							' it is queued.
							_task.SetOnlineService(_onlineServiceService.Parent)
							_tasks.Add(_task)
						End If
					Next

					' Execute the Methods
					_response = OnlineServiceEngine.GetDiskspace(_onlineService, _tasks)
					' Each online service's result is kept as a child whether it succeeded or
					' failed.
					_result.AppendChild(_response)

					If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Successfully retrieved the Diskspace for Online Service Services {0} on Online Service Id {1} based upon Server {2}.", _onlineService.Services.Keys, _onlineService.Key, Key))
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Failed to retrieve the Diskspace for Online Service Services {0} on Online Service Id {1} based upon Server {2}.", _onlineService.Services.Keys, _onlineService.Key, Key))
					End If
				Next

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("Completed retrieval of Diskspace for Server {0}.", Key))
				' The top-level status is set to success once the loop completes; failures for
				' individual online services are carried only in the children. The friendly name
				' is passed as a token for the message.
				_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess", String.Format("serverfriendlyname={0}", FriendlyName))
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("The exception {0} occurred while attempting to retrieve the Server's Diskspace.", _ex.Message))

				_result = New Result
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Server Diskspace: {0}", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetDiskspace", String.Format("The Account Id: {0} has insufficient permissions to retrieve the Server's Diskspace.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	''' Gets the Bandwidth usage of a Server.
	''' </summary>
	Public Function GetBandwidth() As Result
		' Like GetDiskspace, but each task also carries the date of the last bandwidth retrieval
		' for its service, so the remote side can report usage since then.
		Dim _parameters As ParameterPropertyCollection
		Dim _result As New Result
		Dim _response As New Result
		Dim _task As Task = Nothing
		Dim _tasks As TaskCollection = Nothing

		_parameters = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Attempting to retrieve the Bandwidth against Server {0}.", Key))
		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", "The current Login is for Demonstration only. Server's Bandwidth cannot be analysed.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' The value 255 is passed to SystemSetting.OnlineServices as given.
				For Each _onlineService As OnlineService In SystemSetting.OnlineServices(255)
					_tasks = New TaskCollection
					For Each _onlineServiceService As OnlineServiceService In _onlineService.Services
						If _onlineServiceService.ServerId = Me.ServerId Then
							_parameters = New ParameterPropertyCollection

							' The last retrieval date is looked up per service from the online
							' service type code and service id before any task is built.
							_response = ServiceEngine.GetLatestBandwidthRetrievalDate(_onlineService.OnlineServiceType.Code, _onlineServiceService.ServiceId)
							If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
								' The date is passed on as the string the lookup returned, under
								' the parameter name LastBandwidthRetrievalDate.
								_parameters.Add("LastBandwidthRetrievalDate", _response.GetString)

								_task = New Task((_tasks.Count + 1).ToString, "BandwidthUsage", _onlineServiceService, _parameters, Nothing)
								_task.SetOnlineService(_onlineServiceService.Parent)
								_tasks.Add(_task)
							Else
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Failed to retrieve latest Bandwidth retrieval for Domain Service Id {0}.", _onlineServiceService.Key))
								' A failed date lookup is kept as a child, and Exit For abandons
								' the remaining services of this online service.
								_result.AppendChild(_response)
								Exit For
							End If
						End If
					Next

					' Execute the Methods
					If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
						' The broker call runs only when the last date lookup succeeded, so an
						' online service whose lookup failed sends no tasks at all.
						_response = OnlineServiceEngine.GetBandWidth(_onlineService, _tasks)
						_result.AppendChild(_response)

						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Successfully retrieved the Bandwidth for Domain Services {0} on Online Service Id {1} based upon Server {2}.", _onlineService.Services.Keys, _onlineService.Key, Key))
						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Failed to retrieve the Bandwidth for Domain Services {0} on Online Service {1} based upon Server {2}.", _onlineService.Services.Keys, _onlineService.Key, Key))
						End If
					End If
				Next

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("Completed retrieval of Bandwidth for Server {0}.", Key))
				' As with GetDiskspace, the top-level status is success once the loop ends, and
				' failures appear only among the children.
				_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 12, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess", String.Format("serverfriendlyname={0}", FriendlyName))
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("The exception {0} occurred while attempting to retrieve the Server's Bandwidth.", _ex.Message))

				_result = New Result
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve the Server Bandwidth: {0}", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetBandwidth", String.Format("The Account Id: {0} has insufficient permissions to retrieve the Server's Bandwidth.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	''' Executes the specified method in the provider specific to the Server.
	''' </summary>
	''' <param name="MethodName"></param>
	''' <param name="Parameters"></param>
	Public Function Execute(ByVal MethodName As String, ByVal Parameters As ParameterPropertyCollection) As Result
		' Runs one named method on the remote server through the broker, with this server as the
		' task target.
		Dim _result As Result = Nothing
		Dim _tasks As TaskCollection = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Attempting to execute method {0} against Server {1}.", MethodName, Key))
		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", "The current Login is Demo. Unable to execute Server Method.")
			_result = New Result
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Construct the TaskCollection passing in the MethodName, Server Instance and the Parameters
				_tasks = New TaskCollection
				' The fourth argument is False here, while CacheTicks, GetLog and
				' RetrieveAvailableLogs pass True.
				_tasks.Add(MethodName, Me, Parameters, False)

				' Execute the Methods
				_result = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("The exception {0} occurred while attempting to set a execute a Server Method.", _ex.Message))

				_result = New Result
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to execute a Server Method: {0}", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("The Account Id: {0} has insufficient permissions to Execute a Server method.", SystemSetting.CurrentLogin.AccountId))
			_result = New Result
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	''' Executes the specified method against the specified Server Extension.
	''' </summary>
	''' <param name="ExtensionGuid"></param>
	''' <param name="MethodName"></param>
	''' <param name="Parameters"></param>
	Public Function Execute(ByVal ExtensionGuid As Guid, ByVal MethodName As String, ByVal Parameters As ParameterPropertyCollection) As Result
		' Finds an extension of this server by GUID and forwards the call to that extension's own
		' Execute.
		Dim _found As Boolean
		Dim _result As Result = Nothing
		Dim _serverExtension As ServerExtension = Nothing

		_found = False

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Attempting to execute method {0} against (Server Id: {1}, ExtensionGuid: {2}).", MethodName, _serverId, ExtensionGuid.ToString.ToUpper))

		Try
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Searching for Server Extension using Guid {0}.", ExtensionGuid.ToString.ToUpper))

			' Locate the Server Extension object
			For Each _serverExtension In Extensions
				' A linear scan of the cached Extensions; the first GUID that compares equal wins,
				' and Exit For stops the search.
				If _serverExtension.ExtensionGuid.CompareTo(ExtensionGuid) = 0 Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", "Found Service matching Server Extension.")

					' Call the Server Extension method
					_result = _serverExtension.Execute(MethodName, Parameters)
					_found = True
					Exit For
				End If
			Next

			' _found separates "extension not present" from "extension ran and failed": only the
			' first gets message 6 with a methodname token.
			If _found Then
				If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Successfully executed method {0} against (Server Id: {1}, ExtensionGuid: {2}).", MethodName, _serverId, ExtensionGuid.ToString.ToUpper))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Failed to execute method {0} against (Server Id: {1}, ExtensionGuid: {2}).", MethodName, _serverId, ExtensionGuid.ToString.ToUpper))
				End If
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("No match could be found for Guid {0} to execute method {1}.", ExtensionGuid.ToString.ToUpper, MethodName))

				_result = New Result
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError", String.Format("methodname={0}", MethodName))
			End If
		Catch _ex As Exception
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("The exception {0} occurred while attempting to execute a Method against a Server Extension.", _ex.Message))

			_result = New Result
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			_result.AdvancedErrors = String.Format("The following exception occurred while attempting to execute a Method against a Server Extension: {0}", _ex.StackTrace)
		End Try
		Return _result
	End Function

	''' <summary>
	''' Executes the specified method against the specified Server Extension.
	''' </summary>
	''' <param name="MethodName"></param>
	Public Function Execute(ByVal ExtensionGuid As Guid, ByVal MethodName As String) As Result
		' Convenience overload that sends no parameters.
		Return Execute(ExtensionGuid, MethodName, Nothing)
	End Function

	''' <summary>
	''' Executes the specified method in the provider specific to the Server.
	''' </summary>
	''' <param name="MethodName"></param>
	Public Function Execute(ByVal MethodName As String) As Result
		' Convenience overload that sends no parameters.
		Return Execute(MethodName, Nothing)
	End Function

	''' <summary>
	''' Gets the log for a Server.
	''' </summary>
	''' <param name="LogType">The type of Log to be retrieved (Error/Summary/Transactions).</param>
	''' <param name="LogSource">The log required for the Server.</param>
	''' <param name="StartDateUTC">The start date to be used to filter entries to be returned.</param>
	''' <param name="EndDateUTC">The end date to be used to filter entries to be returned.</param>
	''' <returns>A Response encapsulating the Result object.</returns>
	Public Function GetLog(ByVal LogType As LogTypeEnum, ByVal LogSource As LogSourceEnum, ByVal StartDateUTC As DateTime, ByVal EndDateUTC As DateTime) As Result
		' Sends a RetrieveLog request to the remote server. The enums and dates are flattened to
		' text so they fit a string parameter collection.
		Dim _parameters As ParameterPropertyCollection
		Dim _result As Result = Nothing
		Dim _tasks As New TaskCollection

		_parameters = New ParameterPropertyCollection

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveLog", String.Format("Attempting to retrieve Log (Server Id: {0}, Log Type: {1}, Log Source: {2}, Start Date: {3}, End Date: {4}).", _serverId, LogType, LogSource, StartDateUTC, EndDateUTC))

		Try
			' The enum's numeric value is sent, not its name: a LogType whose value is 2 travels
			' as "2". Convert.ToByte throws for values above 255, and the Catch below turns that
			' into a Generic failure.
			_parameters.Add("LogType", Convert.ToByte(LogType).ToString)
			_parameters.Add("LogSource", Convert.ToByte(LogSource).ToString)
			' The dates go across as raw ticks. Their Kind is not converted, so callers must
			' already pass UTC values as the parameter names expect.
			_parameters.Add("StartDateUtc", StartDateUTC.Ticks.ToString)
			_parameters.Add("EndDateUtc", EndDateUTC.Ticks.ToString)

			_tasks.Add("RetrieveLog", Me, _parameters, True)

			_result = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)

			If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveLog", String.Format("Successfully retrieved Log (Server Id: {0}, Log Type: {1}, Log Source: {2}, Start Date: {3}, End Date: {4}).", _serverId, LogType, LogSource, StartDateUTC, EndDateUTC))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveLog", String.Format("Failed to retrieve Log (Server Id: {0}, Log Type: {1}, Log Source: {2}, Start Date: {3}, End Date: {4}).", _serverId, LogType, LogSource, StartDateUTC, EndDateUTC))
			End If
		Catch _ex As Exception
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveLog", String.Format("The exception {0} occurred while attempting to retrieve Log information.", _ex.Message))

			_result = New Result
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			_result.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve Log information: {0}.", _ex.StackTrace)
		End Try
		Return _result
	End Function

	''' <summary>
	''' Gets the Available Dates for which there is log information.
	''' </summary>
	Public Function RetrieveAvailableLogs(ByVal LogType As LogTypeEnum, ByVal LogSource As LogSourceEnum) As Result
		' Asks the remote server which dates have log data, using the same byte-as-text encoding
		' for the two enums as GetLog.
		Dim _parameters As ParameterPropertyCollection
		Dim _result As Result = Nothing
		Dim _tasks As New TaskCollection

		_parameters = New ParameterPropertyCollection

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveAvailableLogs", String.Format("Attempting to retrieve Available Log Dates (Server Id: {0}, Log Type: {1}, Log Source: {2}.", _serverId, LogType, LogSource))

		Try
			_parameters.Add("LogType", Convert.ToByte(LogType).ToString)
			_parameters.Add("LogSource", Convert.ToByte(LogSource).ToString)

			_tasks.Add("RetrieveAvailableLogs", Me, _parameters, True)

			_result = CoreEngine.GetInstance.ExecuteBrokerTasks(_tasks)

			If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveAvailableLogs", String.Format("Successfully retrieved Available Log Dates for Server Id: {0}.", _serverId))
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveAvailableLogs", String.Format("Failed to retrieve Available Log Dates for Server Id: {0}.", _serverId))
			End If
		Catch _ex As Exception
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RetrieveAvailableLogs", String.Format("The exception {0} occurred while attempting to retrieve Available Logs.", _ex.Message))

			_result = New Result
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			_result.AdvancedErrors = String.Format("The following exception occurred while attempting to retrieve Available Logs: {0}.", _ex.StackTrace)
		End Try
		Return _result
	End Function

	''' <summary>
	''' Sets the NetBios Name of the Server.
	''' </summary>
	''' <param name="NetBiosName"></param>
	Friend Sub SetNetBiosName(ByVal NetBiosName As String)
		' Sets the field without marking the object dirty and without a permission check, so a
		' later Save writes it only when something else makes the object dirty or new.
		_netBiosName = NetBiosName
	End Sub

	''' <summary>
	''' Sets the Helm version installed on the Server.
	''' </summary>
	''' <param name="Version"></param>
	Friend Sub SetHelmVersion(ByVal Version As String)
		' Same as SetNetBiosName: no dirty flag and no permission check.
		_helmVersionInstalled = Version
	End Sub

	''' <summary>
	''' Adds a Server Refresh request to the configuration file.
	''' </summary>
	''' <param name="ForceRefresh"></param>
	Public Function RequestRefresh(ByVal ForceRefresh As Boolean) As Result
		Dim _result As New Result
		Dim _response As Result = Nothing

		' Only records a refresh request in the configuration file; the refresh itself is not run
		' here.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Attempting to request a refresh for Server Id: {0}.", _serverId))
		Try
			' Writes the entry for this IP and name, passing ForceRefresh through and -1 as the
			' last synchronised value. The commit is attempted only if this write succeeded, and a
			' failure at either step gives the same message.
			_response = CoreEngine.AddServerToConfigFile(_ipAddress, _netBiosName, True, ForceRefresh, False, -1L)
			If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
				_response = CoreEngine.GetInstance.CommitConfigFileChanges()
			End If

			If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Successfully requested a refresh for Server Id {0}", _serverId))
				_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Failed to request a refresh for Server Id {0}", _serverId))
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
			End If
		Catch _ex As Exception
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("The exception {0} occurred while attempting to request a refresh of the Server Id {1}.", _ex.Message, _serverId))

			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			_result.AdvancedErrors = String.Format("The following exception occurred while attempting to request a refresh of Server Id {0}: {1}.", _serverId, _ex.StackTrace)
		End Try
		Return _result
	End Function

	''' <summary>
	'''	Refreshes/Synchronises a given Server.
	''' </summary>
	''' <param name="ForceRefresh"></param>
	Public Function Refresh(ByVal ForceRefresh As Boolean) As Result
		' Synchronises this server: its services, its extensions and the configuration file sync
		' date, guarded by a synchronising flag in the configuration file.
		Dim _counter As Integer
		Dim _refresh As Boolean
		Dim _lastSynchronisedDate As String
		Dim _providerTypeServicesRefreshed As List(Of String)
		Dim _result As New Result
		Dim _response As Result = Nothing
		Dim _serverExtension As ServerExtension
		Dim _currentServerExtensions As List(Of String)
		Dim _configSynchronisedDateUTC As DateTime
		Dim _serverExtensions As New ServerExtensionCollection

		_serverExtension = Nothing
		_refresh = True
		_currentServerExtensions = New List(Of String)
		_counter = 0
		_providerTypeServicesRefreshed = New List(Of String)

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Starting refresh for Server (Ip Address: {0}, NetBios Name: {1}, Force: {2}).", _ipAddress, _netBiosName, ForceRefresh.ToString))

		' A refresh already in progress is reported with success message 13 rather than as a
		' failure, so callers do not treat the skipped run as an error.
		If IsSynchronising Then
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Unable to start refresh for Server (Ip Address: {0}, NetBios Name: {1}) as a refresh is currently in progress.", _ipAddress, _netBiosName))

			_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
		Else
			Try
				' Check if the server can be contacted.
				_response = ServerEngine.ContactServer(Me, True)
				If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					' Set the synchronisation status to true.
					CoreEngine.GetInstance.OverridePermissionChecks = True
					' The flag is set and committed before any work, so a second Refresh reading
					' IsSynchronising sees True and backs off.
					If CoreEngine.GetInstance.SetServerSynchronisationStatus(Me, True) Then
						_response = CoreEngine.GetInstance.CommitConfigFileChanges()
						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							' A non-forced refresh compares the configuration file's
							' LastSynchronisedDate with the object's own LastSynchronisedDateUTC.
							' It goes ahead only when the object's date is later.
							If Not ForceRefresh Then
								' Fetches the last time this server was refreshed.
								_lastSynchronisedDate = CoreEngine.GetInstance.GetServerFromConfigFile(CommunicationIp).Attributes("LastSynchronisedDate").Value

								' An empty attribute means this side has never synchronised, so
								' DateTime.MinValue is used and any stored object date larger than
								' 0 ticks triggers a refresh.
								If _lastSynchronisedDate = String.Empty Then
									' The server has not refreshed before.
									_configSynchronisedDateUTC = DateTime.MinValue
								Else
									' The server has refreshed before.
									_configSynchronisedDateUTC = New DateTime(Convert.ToInt64(_lastSynchronisedDate), DateTimeKind.Utc)
								End If
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Control Server last synchronised with the Server at {0}.", _configSynchronisedDateUTC.ToString("yyyy-MM-dd HH:mm:ss.ff")))
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Server was last synchronised by a Control Server at {0}.", LastSynchronisedDateUTC.ToString("yyyy-MM-dd HH:mm:ss.ff")))

								' Checks if the calculated date is greater than the server date.
								If (DateTime.Compare(LastSynchronisedDateUTC, _configSynchronisedDateUTC) <= 0) Then
									_refresh = False
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "The Server does not require synchronisation.")
								End If
							End If

							If _refresh Then
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Starting synchronisation of the Services installed on Server. {0} Services will be affected.", Services.Count))
								For Each _serviceObject As Service In Services
									' Services sharing the same provider GUID, provider type code,
									' online service type code and version are refreshed only
									' once. Only successful refreshes are recorded, so after a
									' failure the next service with the same key tries again.
									If Not _providerTypeServicesRefreshed.Contains(String.Format("{0}|{1}|{2}|{3}", _serviceObject.ProviderGuid, _serviceObject.ProviderTypeCode, _serviceObject.OnlineServiceType.Code, _serviceObject.Version)) Then
										' Synchronise the Services behind each Online Service.
										_response = _serviceObject.Refresh(ForceRefresh, True, True)
										If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
											_providerTypeServicesRefreshed.Add(String.Format("{0}|{1}|{2}|{3}", _serviceObject.ProviderGuid, _serviceObject.ProviderTypeCode, _serviceObject.OnlineServiceType.Code, _serviceObject.Version))
										Else
											_result.AppendChild(_response)
										End If
									End If
								Next
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed synchronisation of the Services installed on Server.")

								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Starting synchronisation of the Server Extensions installed on Server. {0}.", ServerId))

								' Performs refresh on the server extensions installed on the server.
								_response = ServerExtensionEngine.RetrieveServerExtensions(Me, _serverExtensions, True)
								If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Successfully retrieved {0} Server Extensions installed on Server. {1}.", _serverExtensions.Count, ServerId))

									' Iterates through the server extensions retrieved from the server.
									_currentServerExtensions.Capacity = _serverExtensions.Count
									' Every remote extension is added or updated, and its key is
									' recorded so the next loop can find stale entries.
									For Each _serverExtension In _serverExtensions
										_currentServerExtensions.Add(_serverExtension.Key)

										' Adds/Updates the server extension.
										_response = ServerExtensionEngine.UpdateServerExtension(Nothing, _serverExtension, Me, ForceRefresh, True, True)
										If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
											' Appends the result to the result of the main refresh method only if the refresh of a server extension fails.
											_result.AppendChild(_response)
										End If
									Next

									' Iterates through all the server extensions already defined in the system.
									_counter = 0
									' A counter is used instead of For Each because entries are
									' deleted during the walk. The counter advances only when an
									' entry is kept or its delete fails. After a successful delete
									' the same index is read again, which relies on the deleted
									' extension leaving Extensions.
									Do While _counter < Extensions.Count
										_serverExtension = Extensions(_counter)

										If _currentServerExtensions.Contains(_serverExtension.Key) Then
											Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Server Extension {0} is installed on Server {1}.", _serverExtension.Key, ServerId))

											_counter = _counter + 1
										Else
											Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Server Extension {0} is not longer installed on Server {1}. Attempting to delete..", _serverExtension.Key, ServerId))
											_response = _serverExtension.Delete()
											If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
												Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to delete the Server Extension (Guid: {0}, Version: {1}).", _serverExtension.ExtensionGuid.ToString, _serverExtension.Version))

												' Appends the result to the result of the main refresh method only if the deletion of a server extension fails.
												_result.AppendChild(_response)
												_counter = _counter + 1
											End If
										End If
									Loop
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed synchronisation of the Server Extensions installed on Server.")
								End If
							End If
						End If

						' Updates the last modified date for the Server Object.
						LastModifiedDateUTC = DateTime.UtcNow
						' Forced so that Save takes its full path, which contacts the server again
						' and writes through ServerEngine.Save.
						IsDirty = True
						' Saves any new information about the Server.
						_response = Save()
						If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
							' Appends the result to the result of the main refresh method only if the operation fails.
							_result.AppendChild(_response)
						End If

						' Sets the LastSynchronisedDate in the configuration file.
						_response = UpdateConfigSettings()
						If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
							' Appends the result to the result of the main refresh method only if the operation fails.
							_result.AppendChild(_response)
						End If

						' Sets the synchronisation flag to false.
						CoreEngine.GetInstance.SetServerSynchronisationStatus(Me, False)
						_response = CoreEngine.GetInstance.CommitConfigFileChanges()
						If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
							' Appends the result to the result of the main refresh method only if the operation fails.
							_result.AppendChild(_response)
						End If

						' The outcome is decided by the children appended so far: any failed step
						' turns the whole refresh into message 8.
						If _result.AllStatus = Response.ResponseStatus.STATUS_SUCCESS Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Successfully completed refresh for Server (Ip Address: {0}, NetBios Name: {1}).", _ipAddress, _netBiosName))
							_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to refresh Server (Ip Address: {0}, NetBios Name: {1}).", _ipAddress, _netBiosName))
							_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
						End If
					End If
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to establish a connection to Server (Ip Address: {0}, NetBios Name: {1}).", _ipAddress, _netBiosName))

					' An unreachable server gets its configuration entry rewritten with the ticks
					' already held on the object, so its recorded sync date does not move.
					_response = CoreEngine.AddServerToConfigFile(CommunicationIp, Name, False, False, False, _lastSynchronisedDateUTC)
					_result.AppendChild(_response)
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The exception {0} occurred while attempting to refresh Server Id {1}.", _ex.Message, _serverId))

				' Unlike Backup, the same Result is kept, so children appended before the
				' exception are still returned along with the Generic failure.
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh Server Id {0}: {1}.", _serverId, _ex.StackTrace)
			Finally
				CoreEngine.GetInstance.OverridePermissionChecks = False
			End Try
		End If
		Return _result
	End Function

	''' <summary>
	''' Sets the password on the Server on the Gateway, Registrar and Database.
	''' </summary>
	''' <param name="Password"></param>
	''' <returns>A Result class.</returns>
	Public Function SetPassword(ByVal Password As String) As Result
		Dim _result As New Result
		Dim _response As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("Attempting to reset password for Server Id {0}.", _serverId))

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", "The current Login is for Demonstration only. A Server password cannot be set.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Only the encrypted value is kept on the object, and Password returns that
				' encrypted form.
				_accessPassword = CoreEngine.SymmetricEncryptionLib.Encrypt(Password)
				IsDirty = True
				' Saved straight through ServerEngine.Save, so the name, IP and contact checks of
				' this class's own Save do not run for a password change.
				_response = ServerEngine.Save(Me)
				If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("Succesfully reset password for Server Id {0}.", _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
					' On success, the cache entry for this server id is removed so a later lookup
					' does not return the copy holding the old password.
					CoreEngine.Cache.Remove(ServerId)
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("Failed to reset password for Server Id {0}.", _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
					_result.AppendChild(_response)
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("The exception {0} occurred while attempting to reset a Server password.", _ex.Message))

				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to reset a Server password: {0}.", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetPassword", String.Format("The Account Id: {0} has insufficient permissions to reset a Server password.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	''' Adds a Service to the server.
	''' </summary>
	''' <param name="ServiceFriendlyName">The Services friendly name to be added.</param>
	''' <param name="ProviderRef">The Provider associated with the Service.</param>
	''' <param name="IpAddressRef">The IP Address to be associated with the Service.</param>
	Public Function AddService(ByVal ServiceFriendlyName As String, ByRef ProviderRef As Provider, ByRef IpAddressRef As InternetProtocolAddress) As Result
		' _success threads through the steps below: once any step fails, the later steps are
		' skipped and the failure message is built from the last response.
		Dim _success As Boolean
		Dim _result As New Result
		Dim _response As Result = Nothing
		Dim _serviceExtension As ServiceExtension
		Dim _serviceExtensionCollection As ServiceExtensionCollection
		Dim _serviceObject As Service = Nothing

		_success = True

		_serviceExtension = Nothing
		_serviceExtensionCollection = New ServiceExtensionCollection

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Attempting to Add Service {0} to Server Id: {1}.", ServiceFriendlyName, _serverId))

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", "The current Login is for Demonstration only. A Service cannot be added to a Server.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Creates a reference to see if a Service of the same name exists.
				_serviceObject = Services.GetByName(ServiceFriendlyName)

				' Checks if the reference to the Service was created.
				If _serviceObject Is Nothing Then
					' Ensures that the IP Address which has been passed in is not resident on
					' the same server i.e. a dedicated server tied to a Service.
					If Not IpAddressRef Is Nothing Then
						' A dedicated address that already belongs to this server is refused. An
						' address of Nothing passes this check and is judged by the provider
						' requirement next.
						If IpAddressRef.IsDedicated AndAlso IpAddresses.Contains(IpAddressRef.Ip) Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", "Unable to create Service as the IP Address is dedicated and is assigned to the Server.")
							_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
							_success = False
						End If
					End If

					If _success Then
						' Assess whether the Provider requires an IP Address
						If ProviderRef.IsIpAddressRequired AndAlso IpAddressRef Is Nothing Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Unable to create Service as an IP Address was required but was not specified for Provider {0}.", ProviderRef.FriendlyName))
							_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", "Attempting to create Service on the database.")

							' Call the Service Engine to create a reference to the object.
							_response = ServiceEngine.Create(Me, ServiceFriendlyName, ProviderRef, _serviceObject)
							If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
								If ProviderRef.IsIpAddressRequired Then
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Successfully created Service Id {0} on the database.", _serviceObject.ServiceId))

									' Add the IP Address to the Service
									_response = _serviceObject.SetProperty("IpAddress", String.Format("{0}|Properties|1", "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70"), "String", False, New Regex("\b(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\b"), Structures.VoidValue.VoidInteger, Structures.VoidValue.VoidInteger, IpAddressRef.Ip, "!$%NULL%$!", True, False, String.Empty)
									If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
										Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Failed to create IP Address for Service Id {0} on the database.", _serviceObject.ServiceId))
										_success = False
									End If
								End If
							Else
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Failed to create Service {0} on the database.", ServiceFriendlyName))
								_success = False
							End If

							If _success Then
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Attempting to create Service Extensions for Service {0} on the database.", _serviceObject.FriendlyName))
								' One service extension is created for each extension the provider
								' declares, and creation stops at the first failure.
								For Each _providerExtension As ProviderExtension In ProviderRef.Extensions
									'Call the Service Extension Engine to create a reference to the object.
									_response = ServiceExtensionEngine.GetInstance.Create(_serviceObject, _providerExtension, _serviceExtension)
									If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
										Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Failed to create Service Extension {0} for Service {1} on the database.", _providerExtension.FriendlyName, _serviceObject.FriendlyName))
										_success = False
										Exit For
									End If
								Next
							End If

							If _success Then
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Successfully created Service Extensions for Service {0} on the database.", _serviceObject.FriendlyName))

								' Commit the changes to the Configuration File
								_response = CoreEngine.GetInstance.CommitConfigFileChanges()
								If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
									_success = False
								End If
							End If

							If _success Then
								' Appended only to an already loaded cache; an unloaded one will
								' read the new service from the database on first use.
								If Not _services Is Nothing Then
									_services.Add(_serviceObject)
								End If

								' Service creation succesful. Return Response.
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Succesfully registered Service Id {0} on Server Id: {1}.", _serviceObject.ServiceId, _serverId))
								_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
								' The new service id travels back in the Result so the caller can
								' fetch the service.
								_result.SetInteger(_serviceObject.ServiceId)
							Else
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Failed to register Service {0} on Server Id: {1}.", ServiceFriendlyName, _serverId))
								_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
								' The appended child is the response from the step that failed,
								' such as the create, the property set, an extension create or the
								' commit.
								_result.AppendChild(_response)
							End If
						End If
					End If
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("Unable to create a Service on Server Id {0} as a Service of the name {1} already exists.", _serverId, ServiceFriendlyName))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("The exception {0} occurred while attempting to create a Service.", _ex.Message))

				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Service: {0}.", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddService", String.Format("The Account Id: {0} has insufficient permissions to add a Service.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	'''	Assigns an IP Address to a given Server.
	''' </summary>
	''' <param name="IpAddressRef"></param>
	Public Function AssignIpAddress(ByRef IpAddressRef As InternetProtocolAddress) As Result
		' Moves an address onto this server when it is free or has no services, saving the change
		' at once.
		Dim _ip As InternetProtocolAddress
		Dim _result As New Result
		Dim _response As Result = Nothing

		_ip = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("Attempting to assign an IP Address to Server Id: {0}.", _serverId))

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", "The current Login is for Demonstration only. An IP Address cannot be added to a Server.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Checks if the IP Address is already assigned to the Server.
				If IpAddresses.Contains(IpAddressRef.Ip, _ip) Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("Unable to assign an IP Address {0} to Server Id {1} as the specified IP Address is already assigned.", IpAddressRef.Ip, _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
				Else
					' Checks if the IP Address is unassigned or has no services linked to it.
					If (IpAddressRef.ServerId = Structures.VoidValue.VoidInteger) OrElse (IpAddressRef.Services.Count = 0) Then
						' Mark the IpAddress Object with the ServerId.
						IpAddressRef.SetServerId(_serverId)

						' Changes the assignment to database.
						_response = IpAddressRef.Save()
						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("Successfully assigned a IP Address {0} to Server Id {1}.", IpAddressRef.Ip, _serverId))
							_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("Failed to assign IP Address {0} to Server Id {1}.", IpAddressRef.Ip, _serverId))
							_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 26, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
						End If
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("Unable to assign IP Address {0} to Server {1} as the Ip Address is allocated to {2} Services.", IpAddressRef.Ip, _serverId, IpAddressRef.Services.Count))

						_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 30, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError", String.Format("count={0}", IpAddressRef.Services.Count))
					End If
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("The exception {0} occurred while attempting to assign an IP Address to a Server.", _ex.Message))

				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to assign an IP Address to a Server: {0}.", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddress", String.Format("The Account Id: {0} has insufficient permissions to assign an IP Address to a Server.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If

		Return _result
	End Function

	''' <summary>
	'''	Unassigns an IP Address from a given Server.
	''' </summary>
	''' <param name="IpAddressRef"></param>
	Public Function UnassignIpAddress(ByRef IpAddressRef As InternetProtocolAddress) As Result
		' Takes an address off this server only when no service uses it.
		Dim _ip As InternetProtocolAddress
		Dim _result As New Result
		Dim _response As Result = Nothing

		_ip = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("Attempting to un-assign an IP Address to Server Id: {0}.", _serverId))

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", "The current Login is for Demonstration only. An IP Address cannot be removed from a Server.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Checks if the IP Address is already assigned to the Server.
				If IpAddresses.Contains(IpAddressRef.Ip, _ip) Then
					' Checks for services linked to the IP Address.
					If _ip.Services.Count = 0 Then
						' Mark the IpAddress Object with an Empty ServerId.
						_ip.SetServerId(Structures.VoidValue.VoidInteger)

						' Changes the assignment to database.
						_response = _ip.Save()
						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("Successfully removed an IP Address {0} from Server Id {1}.", IpAddressRef.Ip, _serverId))
							_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
						Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("Failed to remove IP Address {0} from Server Id {1}.", IpAddressRef.Ip, _serverId))
							_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 27, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
						End If
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("Unable to unassign IP Address {0} from Server {1} as the Ip Address is allocated to {2} Services.", _ip.Ip, _serverId, _ip.Services.Count))

						_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 29, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError", String.Format("count={0}", _ip.Services.Count))
					End If
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("The IP Address {0} is not assigned to Server Id: {1}.", IpAddressRef.Ip, _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 28, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("The exception {0} occurred while attempting to remove an IP Address from a Server.", _ex.Message))

				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to remove an IP Address from a Server: {0}.", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "UnassignIpAddress", String.Format("The Account Id: {0} has insufficient permissions to remove an IP Adress from a Server.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If

		Return _result
	End Function

	''' <summary>
	'''	Assigns an IP Address Range to a given Server.
	''' </summary>
	''' <param name="IpAddressRange"></param>
	Public Function AssignIpAddressRange(ByRef IpAddressRange As InternetProtocolAddressCollection) As Result
		' Assigns each address in order through AssignIpAddress, which saves each one as it goes.
		Dim _result As New Result
		Dim _response As Result = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", String.Format("Attempting to assign an IP Address range to Server Id: {0}.", _serverId))

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", "The current Login is for Demonstration only. An IP Address range cannot be added to a Server.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Stops at the first failure. Addresses assigned before it have already been saved
				' and stay assigned, so a partial range can result.
				For Each _ipAddress As InternetProtocolAddress In IpAddressRange
					_response = AssignIpAddress(_ipAddress)

					' Checks if the response is set to failed and apends it to the error report.
					If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", String.Format("Failed to assign the IP Address range to Server Id {0}.", _serverId))

						_result.AppendChild(_response)
						Exit For
					End If
				Next

				' The outcome is taken from the last AssignIpAddress response. A range with no
				' addresses leaves _response as Nothing, which counts as success.
				If _response Is Nothing OrElse _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", String.Format("Successfully assigned the IP Address range to Server Id {0}.", _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", String.Format("Failed to assign the IP Address range to Server Id {0}.", _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", String.Format("The exception {0} occurred while attempting to assign an IP Address range to a Server.", _ex.Message))

				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to assign an IP Address range to a Server: {0}.", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AssignIpAddressRange", String.Format("The Account Id: {0} has insufficient permissions to assign an IP Address range to a Server.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	''' Sets the LastSynchronisedDate property.
	''' </summary>
	''' <param name="LastSynchronisedDate"></param>
	Friend Sub SetLastSynchronisedDateUTC(ByVal LastSynchronisedDate As Long)
		' Writes the new tick value and marks the object dirty, so the next Save stores it.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLastSynchronisedDateUTC", String.Format("Setting last synchronised date of Server (Ip Address: {0}, NetBios Name: {1}) to {2}.", _ipAddress, _netBiosName, LastSynchronisedDate.ToString))

		_lastSynchronisedDateUTC = LastSynchronisedDate
		IsDirty = True
	End Sub

	''' <summary>
	''' Updates the Configuration settings with Server synchronisation time.
	''' </summary>
	''' <returns>A Result object, which encapsulates the success or failure operation.</returns>
	Friend Function UpdateConfigSettings() As Result
		' The sync time comes from the remote server's clock through CacheTicks, not from this
		' machine's clock. When that time cannot be read, CacheTicks yields 0; nothing is
		' written then and a failure is returned.
		Dim _result As Result = Nothing
		' Holds remote-clock ticks, the same unit as _lastSynchronisedDateUTC.
		Dim _time As Long

		' Marks the time when the server was last synchronised.
		_time = CacheTicks
		If _time = 0 Then
			_result = New Result
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
			Return _result
		End If

		' The configuration entry is written first. Only when that succeeds are the object's date
		' and the database updated, so the database never gets ahead of the configuration file.
		_result = CoreEngine.AddServerToConfigFile(CommunicationIp, Name, False, False, False, _time)
		If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
			' Updates the last synchronised date property.
			SetLastSynchronisedDateUTC(_time)

			' The Save result is kept as a child; the top-level status stays the one from the
			' configuration file write.
			_result.AppendChild(Save)
		End If
		Return _result
	End Function

	''' <summary>
	''' Gets a Server Property from the collection.
	''' </summary>
	''' <param name="PropertyName">The Property Name.</param>
	''' <returns>The Server Property object.</returns>
	Public Function GetProperty(ByVal PropertyName As String) As ServerProperty
		' Looks the name up in the cached Properties collection together with this server's id.
		Return Properties.Entry(PropertyName, _serverId)
	End Function

	''' <summary>
	''' Sets a Server Property.
	''' </summary>
	''' <param name="PropertyName">The Property Name.</param>
	''' <param name="PropertyValue">The Property Value.</param>
	''' <returns>The Result object which encapsulates success/failure information.</returns>
	Public Function SetProperty(ByVal PropertyName As String, ByVal PropertyType As DataTypeEnum, ByVal PropertyValue As String) As Result
		' _executeSave is False only when nothing was done: a missing property was asked to take
		' an empty value.
		Dim _executeSave As Boolean
		Dim _serverProperty As ServerProperty
		Dim _result As New Result
		Dim _response As Result = Nothing

		_serverProperty = Nothing
		_executeSave = True

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to set Server Property {0} for Server Id {1}.", PropertyName, _serverId))

		If CoreEngine.GetInstance.IsCurrentLoginDemo Then
			' Abort execution as the Login is for demonstration only.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", "The current Login is for Demonstration only. A Server Property cannot be set.")
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		ElseIf PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
			Try
				' Four cases follow: missing with a value creates it, missing with no value does
				' nothing, present with a value updates it, and present with no value deletes it.
				_serverProperty = GetProperty(PropertyName)
				If _serverProperty Is Nothing Then
					' A Nothing value throws on Length and ends in the Generic failure; callers
					' should pass String.Empty to mean "no value".
					If PropertyValue.Length > 0 Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to create Server Property {0} for Server Id {1}.", PropertyName, _serverId))
						_response = ServerPropertyEngine.Create(PropertyName, PropertyType, PropertyValue, _serverId, _serverProperty)

						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							' Added to the cache so a following GetProperty finds the new property
							' without a reload.
							Properties.Add(_serverProperty)
						End If
					Else
						' Server Property creation not required as there is no value to create.
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to create Server Property {0} with no value, no data will be saved.", PropertyName))
						_executeSave = False
					End If
				Else
					If PropertyValue.Length > 0 Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to update existing Server Property {0} for Server Id {1}.", PropertyName, _serverId))

						_serverProperty.Value = PropertyValue
						_response = _serverProperty.Save
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting to delete existing Server Property {0} for Server Id {1}.", PropertyName, _serverId))

						' Delete the Server Property.
						_response = _serverProperty.Delete
						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully deleted Server Property {0} from the Server Id {1}.", PropertyName, _serverId))
						End If
					End If
				End If

				' The "nothing to do" case also lands in the Else branch, so setting an empty
				' value on a missing property reports message 17 with no child.
				If _executeSave AndAlso _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully set the Server Property {0} for Server Id {1}.", PropertyName, _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 16, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess", String.Format("propertyname={0}|friendlyname={1}", PropertyName, _friendlyName))
				Else
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to set the Server Property {0} for Server Id {1}.", PropertyName, _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 17, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError", String.Format("propertyname={0}|friendlyname={1}", PropertyName, _friendlyName))
					If Not _response Is Nothing Then
						_result.AppendChild(_response)
					End If
				End If
			Catch _ex As Exception
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The exception {0} occurred while attempting to set a Server Property.", _ex.Message))

				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
				_result.AdvancedErrors = String.Format("The following exception occurred while attempting to set a Server Property: {0}", _ex.StackTrace)
			End Try
		Else
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set a Server Property.", SystemSetting.CurrentLogin.AccountId))
			_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
		End If
		Return _result
	End Function

	''' <summary>
	'''	Saves the Server object to the database.
	''' </summary>
	Public Overrides Function Save() As Result
		' Receives the global list's entry for this server's IP, if there is one; it stays Nothing
		' when the address is unknown.
		Dim _ip As InternetProtocolAddress
		Dim _result As Result = Nothing
		Dim _response As Result = Nothing

		_ip = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Server Id {0}.", _serverId))

		' The base class runs first; only when it succeeds does the server-specific processing
		' below take place.
		_result = MyBase.Save

		' If saved was successful at the Data Access level, perform processing
		If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
			If PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
				' Checks if the server has been modified.
				If IsDirty OrElse IsNew Then
					Try
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Checking for existing Server using NetBios name {0}.", Name))

						' Checks if a Server of the same name already exists.
						If (ServerEngine.CheckServerNameExists(Name)) AndAlso (IsNew) Then
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to create Server {0} as a Server of this NetBios name already exists.", Name))

							_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
						Else
							' Looks the communication IP up in the global address list: a
							' dedicated address is refused with 31, and one owned by another
							' server with 25.
							If SystemSetting.IpAddresses.Contains(_ipAddress, _ip) Then
								' Checks if the IP Address is dedicated.
								If _ip.IsDedicated Then
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to assign the dedicated IP Address {0} to Server {1}.", _ip.Ip, ServerId))
									_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 31, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
								ElseIf (_ip.ServerId <> Structures.VoidValue.VoidInteger) AndAlso (_ip.ServerId <> _serverId) Then
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Unable to assign the IP Address {0} to Server {1} as the IP Address is currently assigned to Server {2}.", _ip.Ip, ServerId, _ip.ServerId))

									_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 25, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
								End If
							End If

							' Both IP checks above report through _result, so its status decides
							' whether the save goes on.
							If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
								' Before saving the server, make the sure the server can be contacted.
								_result = ServerEngine.ContactServer(Me, True)
								If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
									' Updates the last modified date and time to the current time on the web server.
									LastModifiedDateUTC = DateTime.UtcNow

									_response = ServerEngine.Save(Me)

									If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
										' Retrieves the server Id which has been saved in the database.
										_serverId = _response.GetInteger

										If _ip Is Nothing Then
											' The IP Address does not exist yet, so it is created and assigned.
											Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The IP Address {0} does not exist. Attempting to create and assign the IP address to the Server {1}.", _ipAddress, ServerId))
											' An address unknown to the system is created first
											' with the IP as both its name and value, then fetched
											' back by the returned key and assigned here.
											_response = SystemSetting.AddIpAddress(_ipAddress, String.Empty, _ipAddress, False)

											If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
												_response = AssignIpAddress(SystemSetting.IpAddresses.Entry(_response.GetString))
											End If
										ElseIf _ip.ServerId <> ServerId Then
											If _ip.ServerId = Structures.VoidValue.VoidInteger Then
												Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The IP Address {0} is not currently assigned to a Server. Assigning to Server {1}.", _ip.Ip, ServerId))
											Else
												Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The IP Address {0} is currently assigned to Server {1}. Assigning to Server {2}.", _ip.Ip, _ip.ServerId, ServerId))
											End If
											_response = AssignIpAddress(_ip)
										End If
									End If

									' When the address already belonged to this server, _response
									' is still the ServerEngine.Save result; otherwise it is the
									' result of the IP step.
									If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
										Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Server Id {0}.", _serverId))
										_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
									Else
										Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Server (Friendly Name: {0}, IP Address: {1}, Port: {2}).", _friendlyName, _ipAddress, _port))

										_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
										_result.AppendChild(_response)
									End If
								End If
							End If
						End If
					Catch _ex As Exception
						Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Server.", _ex.Message))

						_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
						_result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Server: {0}.", _ex.StackTrace)
					End Try
				Else
					' Object has not been modified, return success.
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Server Id {0}. A save is not required.", _serverId))
					_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
				End If
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Server.", SystemSetting.CurrentLogin.AccountId))
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
			End If
		End If

		Return _result
	End Function

	''' <summary>
	'''	Marks the Server object as deleted and schedules the actual delete.
	''' </summary>
	Public Overrides Function Delete() As Result
		' Once cleared, the remaining removal steps are skipped and message 11 is returned.
		Dim _conitnue As Boolean
		Dim _serviceScheduledTasksProperty As ServerProperty
		Dim _result As Result = Nothing
		Dim _response As Result = Nothing
		Dim _scheduledTasks() As String

		_conitnue = True
		_serviceScheduledTasksProperty = Nothing

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Server Id {0}.", _serverId))

		' Call the base class to set the Deleted status 
		_result = MyBase.Delete

		' If the delete was successful at the Data Access level, perform processing
		If _result.Status = Response.ResponseStatus.STATUS_SUCCESS Then
			' Only process if the account is allowed to delete
			If PermissionEngine.GetInstance.CheckPermission("DeleteServer") Then
				Try
					' Remove the Services
					While Services.Count <> 0
						_response = Services(0).Delete()
						If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
							_result.AppendChild(_response)
							_conitnue = False
							Exit While
						End If
					End While

					If _conitnue Then
						' Remove the Server Extensions
						While Extensions.Count <> 0
							_response = Extensions(0).Delete()
							If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
								_result.AppendChild(_response)
								_conitnue = False
								Exit While
							End If
						End While
					End If

					If _conitnue Then
						' IpAddresses builds a new collection, so unassigning each address does
						' not change the list being iterated.
						For Each _objIP As InternetProtocolAddress In IpAddresses
							_response = UnassignIpAddress(_objIP)
							If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
								_result.AppendChild(_response)
								_conitnue = False
								Exit For
							End If
						Next
					End If

					If _conitnue Then
						If Not Properties.Count = 0 Then
							_serviceScheduledTasksProperty = GetProperty("scheduledtasks")

							If Not _serviceScheduledTasksProperty Is Nothing Then
								Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Scheduled Tasks from Server Id {0}.", _serverId))

								' The property value holds task names separated by "¬"; empty
								' pieces are dropped, so "a¬¬b" gives "a" and "b".
								_scheduledTasks = _serviceScheduledTasksProperty.Value.Split("¬".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
								For Each _scheduledTask As String In _scheduledTasks
									_response = CoreEngine.GetInstance.DeleteScheduledTask(_scheduledTask)
									' A task that fails to delete is kept as a child but does not
									' stop the loop or the rest of the delete.
									If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
										Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the Scheduled Task {0} for Server Id {1}.", _scheduledTask, _serverId))
										_result.AppendChild(_response)
									End If
								Next
							End If

							' Properties are removed one at a time from index 0. A failure ends
							' this loop but leaves _conitnue as it was, so the server record is
							' still deleted.
							While Properties.Count <> 0
								_serviceScheduledTasksProperty = Properties(0)
								_response = _serviceScheduledTasksProperty.Delete
								If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
									Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the Server Property {0} for Server Id {1}.", _serviceScheduledTasksProperty.Key, _serverId))
									_result.AppendChild(_response)
									Exit While
								End If
							End While
						End If
					End If

					If _conitnue Then
						' Delete self.
						_response = ServerEngine.Delete(Me)
						If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
							_response = CoreEngine.GetInstance.RemoveServerFromConfigFile(_ipAddress)
							If _response.Status = Response.ResponseStatus.STATUS_SUCCESS Then
								_response = CoreEngine.GetInstance.CommitConfigFileChanges()
								If _response.Status = Response.ResponseStatus.STATUS_FAILED Then
									_conitnue = False
									_result.AppendChild(_response)
								End If
							Else
								_conitnue = False
								_result.AppendChild(_response)
							End If
						Else
							_conitnue = False
							_result.AppendChild(_response)
						End If
					End If

					If _conitnue Then
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Server Id {0}.", _serverId))
						_result.SetResponse(Response.ResponseStatus.STATUS_SUCCESS, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerSuccess")
						_result.SetInteger(_serverId)

						' IsDeleted is set only when every step succeeded.
						IsDeleted = True
					Else
						Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Server Id {0}.", _serverId))
						_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerError")
					End If
				Catch _ex As Exception
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Server.", _ex.Message))

					_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
					_result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Server: {0}.", _ex.StackTrace)
				End Try
			Else
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Server.", SystemSetting.CurrentLogin.AccountId))
				_result.SetResponse(Response.ResponseStatus.STATUS_FAILED, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
			End If
		End If

		Return _result
	End Function

	''' <summary>
	''' Outputs the class representation to a string.
	''' </summary>
	Public Overrides Function ToString() As String
		' Returns the friendly name, so a server shows by that name wherever it is turned into
		' text.
		Return FriendlyName
	End Function

	''' <summary>
	''' Checks the availability of the current Server. 
	''' </summary>
	Public Shared Function CheckAvailability(ByVal ServerId As Integer, ByRef AvailableServersRef As List(Of Integer)) As Boolean
		' Shared helper that remembers servers which answered in the caller's list. Only successes
		' are stored, so an unavailable server is contacted again on every call.
		Dim _serverAvailable As Boolean = False

		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "CheckAvailabilty", String.Format("Attempting to check the availabilty of Server Id {0}.", ServerId))
		Try
			' Initially check if the server is already in the list.
			If AvailableServersRef.Contains(ServerId) Then
				_serverAvailable = True
			Else
				' Perform an Availability check of the Server.
				If SystemSetting.Servers.Entry(ServerId).IsAvailable.Status = Response.ResponseStatus.STATUS_SUCCESS Then
					_serverAvailable = True
					AvailableServersRef.Add(ServerId)
				End If
			End If
		Catch _ex As Exception
			Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "CheckAvailabilty", String.Format("The exception {0} occurred while attempting to check the availability of Server id {1}.", _ex.Message, ServerId))
			_serverAvailable = False
		End Try

		Return _serverAvailable
	End Function
#End Region
End Class
