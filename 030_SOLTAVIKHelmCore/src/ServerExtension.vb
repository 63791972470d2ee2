' Represents one extension installed on one server. The extension GUID, version and server id
' together form its Key. Method records load lazily through ServerExtensionMethodEngine on the
' first read of Methods, and the owning Server loads lazily through ServerEngine. Execute,
' RequestRefresh, Save and Delete catch exceptions and report them in Response.Result objects,
' while Refresh hands straight to ServerExtensionEngine. Save and Delete first call the base class
' and continue only when it succeeds. FriendlyName edits and Save check the UpdateServer
' permission, and edits set IsDirty so Save knows there is something to write.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics


''' -----------------------------------------------------------------------------
''' Project	 : SystemManagement
''' Class	 : ServerExtension
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Provides access storing information about Server Extensions.
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class ServerExtension
    Inherits HelmDataObject

#Region "Variables - Private"

    ''' <summary>
    ''' Passed to every Log call in this class as the source name.
    ''' </summary>
    Private Const ClassName As String = "ServerExtension"

    ''' <summary>
    ''' The GUID, version and server id together identify the record; Key and
    ''' ServerExtensionCollection.Contains join them as guid|version|serverId.
    ''' </summary>
    Private _extensionGuid As Guid = System.Guid.Empty
    Private _version As String
    Private _serverId As Int32
    Private _name As String
    Private _friendlyName As String
    ''' <summary>
    ''' Cache for ParentServer; it stays Nothing until that property is first read.
    ''' </summary>
    Private _server As Server = Nothing
    ''' <summary>
    ''' Cache for Methods; Nothing means not yet loaded, but AddMethod may also create it empty.
    ''' </summary>
    Private _methods As ServerExtensionMethodCollection = Nothing

#End Region

#Region "Constructors"

    ''' <summary>
    ''' No argument is checked; every value is stored as given, and the two dates go unchanged to
    ''' HelmDataObject.
    ''' </summary>
    Friend Sub New(ByVal ExtensionGuid As Guid, ByVal ExtensionVersion As String, ByVal ServerId As Int32, ByVal Name As String, ByVal FriendlyName As String, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        'Set Variables
        Me._extensionGuid = ExtensionGuid
        Me._version = ExtensionVersion
        Me._serverId = ServerId
        Me._name = Name
        Me._friendlyName = FriendlyName
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property ExtensionGuid() As Guid
        Get
            Return Me._extensionGuid
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return Me._version
        End Get
    End Property

    Public ReadOnly Property ServerId() As Int32
        Get
            Return Me._serverId
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me._name
        End Get
    End Property

    Public Property FriendlyName() As String
        Get
            Return Me._friendlyName
        End Get
        Set(ByVal Value As String)
            'Only actually set the value if the FriendlyName has been changed
            If String.Compare(Value, Me._friendlyName, False) <> 0 AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
                ' The comparison is case-sensitive, so a change of letter case alone counts as a
                ' change; an equal value, or a caller without the UpdateServer permission, leaves
                ' both the name and IsDirty untouched and raises no error.
                Me._friendlyName = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' On first read, creates the collection and has ServerExtensionMethodEngine fill it by
    ''' reference for this GUID, version and server. Later reads return the same instance after
    ''' calling Clean on it.
    ''' </summary>
    Public ReadOnly Property Methods() As ServerExtensionMethodCollection
        Get
            'Check to see if the ExtensionMethods collection has been yet initialized
            If Me._methods Is Nothing Then

                'ExtensionMethods not yet initialized therefore
                'Create a new Instance
                Me._methods = New ServerExtensionMethodCollection

                'Retrieve methods from the DB and from Source
                ServerExtensionMethodEngine.GetInstance.GetMethods(Me._extensionGuid, Me._version, Me._serverId, Me._methods)
            Else

                ' Runs on every later read, including each pass of the delete loop in Delete,
                ' which reads Methods again each time.
                Me._methods.Clean()
            End If

            Return Me._methods
        End Get
    End Property

    ''' <summary>
    ''' Default indexer: filters Methods on an exact Name match and returns a method only when
    ''' exactly one has that name. Reading it triggers the lazy load of Methods.
    ''' </summary>
    Default Public ReadOnly Property Method(ByVal Name As String) As ServerExtensionMethod
        Get
            Dim filter As New HelmCollectionFilter
            Dim methodItem As ServerExtensionMethod = Nothing
            Dim methodList As New ServerExtensionMethodCollection

            filter.Criteria.Add(New HelmCollectionFilterCriteria("Name", FilterOperators.EqualTo, Name))

            Me.Methods.Filter(filter, methodList)


            ' If two methods share the name, Count is 2 and the result stays Nothing, just as with
            ' no match.
            If methodList.Count = 1 Then
                methodItem = methodList(0)
            End If

            Return methodItem
        End Get
    End Property


    'Property added to assist in the search for server extensions.
    Public ReadOnly Property OnlineServiceType() As OnlineServiceType
        Get
            ' Always System, whatever the instance.
            Return OnlineServiceType.System
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' For GUID g, version 2.1 on server 7, the key is g.ToString followed by "|2.1|7".
            ' ServerExtensionCollection.Contains builds the same string, so the two formats must
            ' change together.
            Return Me._extensionGuid.ToString + "|" + Me._version + "|" + Me._serverId.ToString
        End Get
    End Property
#End Region

#Region "Properties - Friend"

    Friend ReadOnly Property ParentServer() As Server
        Get
            'Check to see if the server item has been initialized
            If Me._server Is Nothing Then
                ' GetServer fills _server by reference; if it leaves Nothing, the next read tries
                ' again. RequestRefresh, Refresh and Delete all pass this server on.
                ServerEngine.GetServer(Me._serverId, Me._server)
            End If

            Return Me._server
        End Get
    End Property

#End Region

#Region "Methods - Friend"

    ''' <summary>
    ''' Adds a method only in memory, marked IsNew and stamped with the current UTC time for both
    ''' dates. The current count is passed as the method's position argument, so the first added
    ''' gets 0 and the next 1. Exceptions are logged, not rethrown, and if construction fails the
    ''' result is Nothing.
    ''' </summary>
    Friend Function AddMethod(ByVal Name As String, ByVal FriendlyName As String, ByVal IsReadOnly As Boolean) As ServerExtensionMethod
        Dim defaultDateTime As DateTime = DateTime.UtcNow
        Dim newMethod As ServerExtensionMethod = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "AddMethod", String.Format("Attempting to add the method {0} to Server Extension {1}.", Name, Me.Key))

        Try
            'Check to see if the method collection has been initialized
            If Me._methods Is Nothing Then
                ' A collection created here counts as loaded, so a later Methods read skips the
                ' engine load and sees only the added methods.
                Me._methods = New ServerExtensionMethodCollection
            End If

            'Create the new method
            newMethod = New ServerExtensionMethod(Me._extensionGuid, Me._version, Me._serverId, Me._methods.Count, Name, FriendlyName, IsReadOnly, defaultDateTime, defaultDateTime)
            newMethod.IsNew = True

            'Add the method to the collection
            Me._methods.Add(newMethod)

        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "AddMethod", String.Format("The exception {0} occurred while attempting to add a method to a Server Extension.", ex.Message))
        End Try

        Return newMethod
    End Function

#End Region

#Region "Methods - Public"

    ''' <summary>
    ''' Wraps the named method, this extension and the parameters in a one-item TaskCollection. It
    ''' runs them through CoreEngine.ExecuteBrokerTasks and returns that call's result.
    ''' </summary>
    Public Function Execute(ByVal MethodName As String, ByVal Parameters As ParameterPropertyCollection) As SOLTAVIK.Helm.Response.Result
        Dim result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim tasks As New TaskCollection
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Attempting to execute the method {0} against Server Extension {1}.", MethodName, Me.Key))

        ' For a demo login, only an existing read-only method may run. An unknown name or a
        ' writable method gets a Failure with code 5 and nothing is sent. Method is read twice
        ' here, and each read filters Methods again.
        If CoreEngine.GetInstance.IsCurrentLoginDemo AndAlso (Me.Method(MethodName) Is Nothing OrElse Not Me.Method(MethodName).IsReadOnly) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", "The current Login is Demo. Unable to execute Server Extension Method.")
            result = New SOLTAVIK.Helm.Response.Result
            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        Else
            Try
                'Add the method to the TaskCollection.
                tasks.Add(MethodName, Me, Parameters)

                'Execute the method
                result = CoreEngine.GetInstance.ExecuteBrokerTasks(tasks)

                ' A non-success status is only logged; the broker's result is returned as it is.
                If result.Status = Response.ResponseStatus.Success Then
                    'The method was successfully executed.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Succesfully executed method {0} against Server Extension {1}.", MethodName, Me.Key))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("Failed to execute method {0} against Server Extension {1}.", MethodName, Me.Key))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Execute", String.Format("The exception {0} occurred while attempting to execute a Server Extension Method.", ex.Message))
                ' result is still Nothing when the exception came before ExecuteBrokerTasks
                ' returned, so a fresh one is created before the failure is set.
                If result Is Nothing Then
                    result = New SOLTAVIK.Helm.Response.Result
                End If
                result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                ' The stack trace goes into AdvancedErrors for the caller, while the exception
                ' message goes only to the log; the other catch blocks follow the same split.
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to execute a Server Extension Method: {0}", ex.StackTrace)
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Changes the version with no permission check and marks the object dirty; Key includes the
    ''' version, so Key changes with it.
    ''' </summary>
    Friend Sub SetVersion(ByVal Version As String)
        Me._version = Version
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Writes this extension into the parent server's config file, passing ForceRefresh through,
    ''' then commits the change. The commit is attempted only if the config write succeeded.
    ''' </summary>
    Public Function RequestRefresh(ByVal ForceRefresh As Boolean) As SOLTAVIK.Helm.Response.Result
        Dim result As New SOLTAVIK.Helm.Response.Result
        Dim tempResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Attempting to request a refresh for Server Extension {0}.", Me.Key))

        Try
            'First add the server extension to the config file, Then publish the server extensions
            tempResult = CoreEngine.AddServerExtensionToConfigFile(Me.ParentServer, Me._extensionGuid, Me._version, True, ForceRefresh, -1)

            If tempResult.Status = Response.ResponseStatus.Success Then

                tempResult = CoreEngine.GetInstance.CommitConfigFileChanges()
            End If

            ' tempResult now holds either the failed config write or the commit result, so one
            ' check covers both steps.
            If tempResult.Status = Response.ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Successfully requested a refresh for Server Extension {0}", Me.Key))
                ' Both outcomes replace the response on a fresh Result; tempResult is not attached
                ' as a child.
                result.SetResponse(Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Failed to request a refresh for Server Extension {0}", Me.Key))
                result.SetResponse(Response.ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError")
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("The exception {0} occurred while attempting to request a refresh of the Server Extension {1}.", ex.Message, Me.Key))
            result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            result.AdvancedErrors = String.Format("The following exception occurred while attempting to request a refresh of Server Extension {0}: {1}.", Me.Key, ex.StackTrace)
        End Try

        Return result
    End Function

    Public Function Refresh(ByVal ForceRefresh As Boolean) As SOLTAVIK.Helm.Response.Result

        ' The public entry point always passes IsParentRefreshing as False.
        Return Me.Refresh(ForceRefresh, False)

    End Function

    Friend Function Refresh(ByVal ForceRefresh As Boolean, ByVal IsParentRefreshing As Boolean) As SOLTAVIK.Helm.Response.Result

        ' Hands the whole job to ServerExtensionEngine.UpdateServerExtension. Nothing is caught
        ' here, so exceptions from the engine or from loading ParentServer reach the caller.
        Return ServerExtensionEngine.UpdateServerExtension(Me, Nothing, Me.ParentServer, ForceRefresh, True, IsParentRefreshing)

    End Function

    ''' <summary>
    ''' Returns the base result untouched if it failed, if the caller lacks UpdateServer, or if the
    ''' object is neither dirty nor new. Only otherwise is ServerExtensionEngine.Save called and the
    ''' response replaced.
    ''' </summary>
    Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result
        Dim result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim tempResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Server Extension {0}.", Me.Key))

        result = MyBase.Save()

        If result.Status = Response.ResponseStatus.Success Then
            'Check to see if the user has the permissions to SAVE the server extension permission in the system.
            If PermissionEngine.GetInstance.CheckPermission("UpdateServer") Then
                'Check to see if there are changes to save.
                If Me.IsDirty OrElse Me.IsNew Then
                    'Proceed to update the server extension data.
                    Try
                        'Set Last Modified Date to Current Date.
                        MyBase.LastModifiedDateUTC = DateTime.UtcNow

                        'Save the Server Extension
                        tempResult = ServerExtensionEngine.Save(Me)

                        If tempResult.Status = Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Server Extension {0}.", Me.Key))
                            result.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Server Extension {0}.", Me.Key))
                            ' The engine's result is kept as a child so its details are not lost
                            ' behind this summary response.
                            result.SetResponse(Response.ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError")
                            result.AppendChild(tempResult)
                        End If

                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Server Extension.", ex.Message))
                        result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Server Extension: {0}.", ex.StackTrace)
                    End Try
                End If
            End If
        End If

        Return result
    End Function

    Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
        Dim result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim tempResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim remainingExtensions As ServerExtensionCollection = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Server Extension {0}.", Me.Key))

        ' If the base check fails, its result is returned and nothing is removed.
        result = MyBase.Delete

        If result.Status = Response.ResponseStatus.Success Then
            Try
                'Delete All Methods in the Server Extension
                While Me.Methods.Count <> 0
                    ' Always deletes the first entry. The loop ends only when Methods is empty or
                    ' a delete returns Failure, so each successful delete must take the method out
                    ' of the collection.
                    tempResult = Methods(0).Delete
                    If tempResult.Status = Response.ResponseStatus.Failure Then
                        result.AppendChild(tempResult)
                        Exit While
                    End If
                End While

                'Delete the Server Extension from the Application DB
                If result.AllStatus = Response.ResponseStatus.Success Then
                    ' Reached only when every method was deleted; after any appended child
                    ' failure, later steps are gated on AllStatus.
                    tempResult = ServerExtensionEngine.Delete(Me)

                    If tempResult.Status = Response.ResponseStatus.Success Then
                        remainingExtensions = New ServerExtensionCollection

                        ' Looks in SystemSetting.ServerExtensions for records with the same GUID
                        ' and version on any server, filling remainingExtensions. The interface
                        ' files are removed only when none is found. Their key uses the uppercase
                        ' GUID, unlike Key, which uses Guid.ToString as it is.
                        If Not SystemSetting.ServerExtensions.Contains(Me.ExtensionGuid, Me.Version, remainingExtensions) Then

                            'Delete the interfaces for this extension from the server.
                            tempResult = CoreEngine.GetInstance.DeleteInterfaces(String.Format("serverextensions|{0}|{1}", Me.ExtensionGuid.ToString.ToUpper(), Me.Version))

                            If tempResult.Status = Response.ResponseStatus.Failure Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", "Failed to delete the Server Extension interface files.")
                                result.AppendChild(tempResult)
                            End If
                        End If

                        ' Skipped when deleting the interface files appended a failure.
                        If result.AllStatus = Response.ResponseStatus.Success Then
                            'Remove the Server Extension from the Config File
                            tempResult = CoreEngine.GetInstance.RemoveServerExtensionFromConfigFile(Me.ParentServer, Me._extensionGuid, Me._version)

                            If tempResult.Status = Response.ResponseStatus.Success Then

                                'We now need to commit the config file changes to the backend server.
                                tempResult = CoreEngine.GetInstance.CommitConfigFileChanges()

                                If tempResult.Status = Response.ResponseStatus.Failure Then
                                    result.AppendChild(tempResult)
                                End If
                            Else
                                ' A failed config removal or a failed commit is appended as a
                                ' child, so the final check reports Failure.
                                result.AppendChild(tempResult)
                            End If
                        End If
                    Else
                        result.AppendChild(tempResult)
                    End If
                End If

                ' Any appended failure leads to code 4 Failure, with the children carrying the
                ' cause; IsDeleted is set only on full success.
                If result.AllStatus = Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Server Extension {0}.", Me.Key))
                    result.SetResponse(Response.ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionSuccess")
                    Me.IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Server Extension {0}.", Me.Key))
                    result.SetResponse(Response.ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServerExtensionError")
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Server Extension.", ex.Message))
                ' An exception also leaves IsDeleted unset, even if some methods were already
                ' deleted.
                result.SetResponse(Response.ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Server Extension: {0}.", ex.StackTrace)
            End Try
        End If

        Return result
    End Function

#End Region
End Class
