Imports System.Configuration.ConfigurationManager
Imports SOLTAVIK
Imports SOLTAVIK.Notification.Interface.Message
Imports SOLTAVIK.Notification.Interface
Imports SOLTAVIK.Helm
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Helm.Caching
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Language
Imports SOLTAVIK.Base
Imports SOLTAVIK.Registry

''' <summary>
''' A backup service attached to a parent service. Its identity is the pair of service id and parent
''' service id.
''' </summary>
Public Class ServiceBackup
	Inherits ServiceBase

	'Inherits -NOT- from HelmCoreObject.

#Region " Class Constants "

	'The name of this class (for tracing and error handling purposes).
	Private Const ClassName As String = "ServiceBackup"

#End Region

#Region " Class Member Declarations "

	Private _parentServiceId As Integer
	Private _parentService As Service = Nothing

#End Region

#Region " Constructors "

	Friend Sub New(ByVal ServiceId As Integer, ByVal ParentServiceId As Integer, ByVal ServerId As Integer, _
	 ByVal Name As String, ByVal FriendlyName As String, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, _
	 ByVal OnlineServiceTypeCode As Integer, ByVal ProviderVersion As String, ByVal IsInstalled As Boolean, _
	 ByVal ProviderFriendlyName As String, ByVal IsIpRequired As Boolean, _
	 ByVal CreationDate As Date, ByVal LastModifiedDate As Date)

		MyBase.New(ServiceId, ServerId, Name, FriendlyName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, _
		 ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)

		'Populate the Class Level Member Declarations.
		Me._parentServiceId = ParentServiceId

		'Add the success trace log message.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

	End Sub

#End Region

#Region " Public Properties "

	Public ReadOnly Property ParentServiceId() As Integer
		Get
			Return Me._parentServiceId
		End Get
	End Property

	Public Overrides ReadOnly Property Key() As String '1|25 = Service Backups Id 1 of Parent Service 25.
		Get
			' For example, ServiceId 1 with ParentServiceId 25 gives "1|25". The service id alone
			' is not unique across parents.
			Return String.Concat(Me.ServiceId, "|", Me._parentServiceId)
		End Get
	End Property

#End Region

#Region " Public Methods "

	''' <summary>
	''' Runs a single broker "Restore" task with the saved data.xml for the given timestamp. A demo
	''' login, a missing permission or a missing file each returns a failure Result without running
	''' the task.
	''' </summary>
	Public Function Restore(ByRef OnlineServiceRef As OnlineService, ByRef ParentOnlineServiceServiceRef As OnlineServiceService, ByVal TimeStamp As String) As SOLTAVIK.Helm.Response.Result

		'Define the return object.
		Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
		Dim Task As Task = Nothing
		Dim Tasks As TaskCollection = Nothing
		Dim Parameters As ParameterPropertyCollection = Nothing
		Dim Path As System.Text.StringBuilder = New System.Text.StringBuilder
		Dim File As System.IO.FileInfo = Nothing
		Dim FileStream As System.IO.FileStream = Nothing
		Dim BackupData As System.Xml.XmlDocument = Nothing

		'Add the trace log message.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Attempting to restore data for Domain Id {0} via Service Id {1} at timestamp {2}.", OnlineServiceRef.Key, Me.Key, TimeStamp))

		'Check if we are in a Demo Login, and if so throw a permission denied error.
		If CoreEngine.GetInstance.IsCurrentLoginDemo Then

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", "The current Login is for Demonstration only. Domain data cannot be restored via the Service Backup.")
			Result = New SOLTAVIK.Helm.Response.Result

			Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")

			Return Result

		End If 'Current Login is Demo.

		' Restore is governed by the "UpdateOnlineService" permission.
		If PermissionEngine.GetInstance.CheckPermission("UpdateOnlineService") Then 'Check if we have permission to restore the service backup.

			'Check if the backup files exist.
			Path.Append(SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "BackUpPath"))
			' The layout is BackUpPath\DomainName\PROVIDERGUID\TimeStamp\data.xml. For example,
			' with BackUpPath C:\Backups and timestamp 20240101 this gives
			' C:\Backups\example.com\{GUID}\20240101\data.xml.
			Path.AppendFormat("\{0}\{1}\", OnlineServiceRef.Name, Me.ProviderGuid.ToString.ToUpper)

			' Captured before the timestamp is appended, so it names only the domain's provider
			' folder. The trailing backslash stays, so a sibling folder whose name merely starts
			' the same does not pass the prefix test.
			Dim BackupFolder As String = System.IO.Path.GetFullPath(Path.ToString)

			Path.AppendFormat("{0}\data.xml", TimeStamp)

			File = New System.IO.FileInfo(Path.ToString)

			' FileInfo resolves ".." segments, so a TimeStamp that climbs out of the backup folder
			' gives a FullName that no longer starts with BackupFolder and takes the failure
			' branch.
			If File.FullName.StartsWith(BackupFolder, System.StringComparison.OrdinalIgnoreCase) AndAlso File.Exists Then

				'XML object for the restore.
				BackupData = New System.Xml.XmlDocument

				Tasks = New TaskCollection

				' FileShare.None blocks any other open of the file while it is being loaded.
				FileStream = File.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
				Try
					BackupData.Load(FileStream)
				Finally
					FileStream.Close()
					FileStream.Dispose()
				End Try

				'Add the task to add content to the domain (if found).
				Parameters = New ParameterPropertyCollection

				' The XML is turned into bytes and then Base64 so it can travel as a plain string
				' parameter.
				Parameters.Add(New ParameterProperty("RestoreData", System.Convert.ToBase64String(SOLTAVIK.Helm.Response.Result.ConvertXmlToByteArray(BackupData))))
				' The collection is new, so this task id is always "1".
				Task = New Task((Tasks.Count + 1).ToString, "Restore", Me, Parameters, OnlineServiceServiceEngine.GetPublicProperties(ParentOnlineServiceServiceRef, OnlineServiceRef.Services))
				Task.SetOnlineService(OnlineServiceRef)
				Tasks.Add(Task)

				'Execute the tasks.
				Result = CoreEngine.GetInstance.ExecuteBrokerTasks(Tasks)

				If Result.Status = ResponseStatus.Success Then

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Successfully restored data for Domain Id {0} on Service Backup {1}.", OnlineServiceRef.Key, Me.Key))

				Else

					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Failed to restore data for Domain Id {0} on Service Backup {1}.", OnlineServiceRef.Key, Me.Key))

				End If

			Else

				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Unable to restore data for Domain Id {0} as the file {1} does not exist.", OnlineServiceRef.Key, Path.ToString))

				'Error on the return object.
				Result = New SOLTAVIK.Helm.Response.Result
				' Message parameters are pipe-separated name=value pairs.
				Result.SetResponse(ResponseStatus.Failure, 39, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("servicefriendlyname={0}|domainname={1}|restorepath={2}", Me.FriendlyName, OnlineServiceRef.Name, Path.ToString))

			End If

		Else

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("The Account Id: {0} has insufficient permissions to restore a Domain.", SystemSetting.CurrentLogin.AccountId))

			'Permission denied for the Account.
			Result = New SOLTAVIK.Helm.Response.Result
			Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

		End If 'Checking permissions to perform this operation.


		Return Result

	End Function

	Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result

		'Define the return object.
		Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
		Dim TempResult As SOLTAVIK.Helm.Response.Result = Nothing

		'Add the trace log message.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete Service Backup {0}.", Me.Key))

		'Check the permissions and state of the manager.
		Result = CoreEngine.GetInstance.CheckPermission(PermissionTypeEnum.Delete)

		' Both the engine-level delete check and "DeleteService" must pass. The Result from the
		' engine check is reused and overwritten below.
		If Result.Status = ResponseStatus.Success AndAlso PermissionEngine.GetInstance.CheckPermission("DeleteService") Then 'Check if we have permission to delete the service backup.

			'Delete the Service Backup.
			TempResult = ServiceBackupEngine.Delete(Me._parentServiceId, Me.ServiceId)

			If TempResult.Status = ResponseStatus.Success Then

				'Add the success trace log message.
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Backup Id {0}.", Me.Key))

				'Assign the success message to the response.
				Result.SetResponse(ResponseStatus.Success, 13, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceSuccess")

				' The response carries the deleted ServiceId so callers can identify which entry
				' went away.
				Result.SetInteger(Me.ServiceId)

				'Mark the service backup as deleted.
				Me.IsDeleted = True

			Else

				'Add the failed trace log message.
				Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Backup Id {0}.", Me.Key))

				'Assign the error message to the response.
				Result.SetResponse(ResponseStatus.Failure, 20, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceError")

			End If

		Else

			'Add the cancelled trace log message.
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Service Backup.", SystemSetting.CurrentLogin.AccountId))

			'Permission denied for the Account.
			Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

		End If 'Checking permissions to perform this operation.

		Return Result

	End Function

#End Region


End Class

''' <summary>
''' Backups keyed by "ServiceId|ParentServiceId", filled on demand from the database through Entry.
''' </summary>
Public NotInheritable Class ServiceBackupCollection
	Inherits HelmObjectList(Of ServiceBackup)

#Region " Class Constants "

	'The name of this class (for tracing and error handling purposes).
	Private Const ClassName As String = "ServiceBackupCollection"

#End Region

#Region " Constructors "

	Public Sub New()

		'Call the MyBase Sub New() methods.
		MyBase.New

		'Add the success trace log message.
		Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

	End Sub

#End Region

#Region " Public Properties "

	Default Overloads Public ReadOnly Property Item(ByVal Index As Integer) As ServiceBackup
		Get
			Return MyBase.Item(Index)
		End Get
	End Property

	Friend ReadOnly Property Entry(ByVal ServiceId As Integer, ByVal ParentServiceId As Integer) As ServiceBackup
		Get

			'Define the return object.
			Dim ServiceBackup As ServiceBackup = Nothing
			Dim Result As SOLTAVIK.Helm.Response.Result = Nothing

			' Exceptions are logged and swallowed. Callers get whatever ServiceBackup held at that
			' point, usually Nothing, and must check for it.
			Try

				' On a hit, Contains fills ServiceBackup through its ByRef argument.
				If Not Me.Contains(ServiceId, ParentServiceId, ServiceBackup) Then

					'Add the cache miss trace log message.
					Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("Service Id {0} is not in the collection. Attempting to retrieve the Service from the database.", ServiceId))

					'Check that the database layer can return a valid object, if so add it to the service collection within this object (which acts as a local cache on each object).
					Result = ServiceBackupEngine.GetBackup(ServiceId, ParentServiceId, ServiceBackup)

					' Only a successful, non-Nothing result is cached, so a failed lookup is
					' retried on the next call.
					If Result.Status = ResponseStatus.Success AndAlso Not ServiceBackup Is Nothing Then

						Me.Add(ServiceBackup)

					End If 'Checking for a valid object after the database call.

				End If 'Checking if service is already in the collection.

			Catch ex As Exception

				'Add the error trace log message.
				Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", String.Format("The exception {0} occurred while attempting to retrieve the Service Backup Id {1} from the collection.", ex.Message, ServiceId))

			End Try 'Attempt to retrieve the Service Backup.

			Return ServiceBackup

		End Get
	End Property

#End Region

#Region " Public Methods "

	Public Overloads Function Contains(ByVal ServiceId As Integer, ByVal ParentServiceId As Integer, ByRef ServiceBackupRef As ServiceBackup) As Boolean

		' This must build the same "ServiceId|ParentServiceId" string as ServiceBackup.Key, or
		' lookups never match. Change both together.
		Return MyBase.Contains(String.Concat(ServiceId, "|", ParentServiceId), ServiceBackupRef)

	End Function

#End Region

End Class
