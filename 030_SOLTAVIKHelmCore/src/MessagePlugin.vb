Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Notification
Imports SOLTAVIK.Notification.Parameters
Imports SOLTAVIK.Registry

''' <summary>
''' Represents an association between a Plugin and an Account.
''' </summary>
Public NotInheritable Class MessagePlugin
    Inherits HelmDataObject

    Private Const ClassName As String = "MessagePlugin"

    ''' <summary>
    ''' The account, property collections and settings are lazy caches. They stay Nothing until
    ''' first read through their properties.
    ''' </summary>
    Private _pluginGuid As Guid = Nothing
    Private _accountId As Int32
    Private _canSend As Boolean
    Private _canReceive As Boolean
    Private _canReceiveByDefault As Boolean
    Private _account As Account = Nothing
    Private _sendProperties As SendPropertyCollection = Nothing
    Private _receiveProperties As ReceivePropertyCollection = Nothing
    Private _defaultReceiveProperties As DefaultReceivePropertyCollection = Nothing

#Region " Constructors "

    ''' <summary>
    ''' Creates a new instance of the class.
    ''' </summary>
    ''' <param name="PluginGuid">The <seealso cref="Guid">Guid</seealso> of the Message Plugin.</param>
    ''' <param name="AccountId">The Message Plugin's Account Id</param>
    ''' <param name="CanSend">Whether or not the Message Plugin can send messages</param>
    ''' <param name="CanReceive">Whether or not the Message Plugin can receive messages</param>
    ''' <param name="CanReceiveByDefault">Whether or not the Message Plugin can receive messages by default</param>
    ''' <param name="CreationDate">The date/time the Message Plugin was created.</param>
    ''' <param name="LastModifiedDate">The date/time the Message Plugin was last modified.</param>
    ''' <remarks>This constructor is internal and should only be called by the <see cref="MessagePluginCollection"></see></remarks>
    Friend Sub New(ByVal PluginGuid As Guid, ByVal AccountId As Int32, _
            ByVal CanSend As Boolean, ByVal CanReceive As Boolean, ByVal CanReceiveByDefault As Boolean, _
            ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        ' The constructor is Friend, so instances come from this assembly, for example through
        ' the collection or the engine loading rows.
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        Me._pluginGuid = PluginGuid
        Me._accountId = AccountId
        Me._canSend = CanSend
        Me._canReceive = CanReceive
        Me._canReceiveByDefault = CanReceiveByDefault
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets the PluginGuid of the Message Plugin.
    ''' </summary>
    Public ReadOnly Property PluginGuid() As Guid
        Get

            Return Me._pluginGuid

        End Get
    End Property

    ''' <summary>
    ''' Gets the AccountId of the Message Plugin.
    ''' </summary>
    Public ReadOnly Property AccountId() As Int32
        Get

            Return Me._accountId

        End Get
    End Property

    ''' <summary>
    ''' The ability for this Message Plugin to deliver a message
    ''' </summary>
    Public Property CanSend() As Boolean
        Get

            Return Me._canSend

        End Get
        Set(ByVal Value As Boolean)

            ' The setter does nothing when the value is unchanged, so IsDirty is set only by a
            ' real change. Without the UpdateAccount permission the change is dropped
            ' silently, with no error result, and the object stays clean.
            If Value <> Me._canSend Then

                If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then

                    Me._canSend = Value
                    Me.IsDirty = True

                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' The ability for this Message Plugin to receive messages
    ''' </summary>
    Public Property CanReceive() As Boolean
        Get

            Return Me._canReceive

        End Get
        Set(ByVal Value As Boolean)

            ' Unchanged values and callers without the UpdateAccount permission leave the
            ' field and IsDirty untouched, and no error is raised. These setters check
            ' UpdateAccount, while Save and Delete check UpdateMessage.
            If Value <> Me._canReceive Then

                If PermissionEngine.GetInstance().CheckPermission("UpdateAccount") Then

                    Me._canReceive = Value
                    Me.IsDirty = True

                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' The ability for this Message Plugin to receive messages addressed specifically to it as well as 
    ''' messages addressed to email aliases that forward to it.
    ''' </summary>
    ''' <remarks>This is the same as <see cref="SOLTAVIK.Helm.Core.MessagePlugin.CanSend">CanSend</see></remarks>
    Public Property CanReceiveByDefault() As Boolean
        Get

            Return Me.CanSend

        End Get
        Set(ByVal Value As Boolean)

            Me.CanSend = Value

        End Set
    End Property

    ''' <summary>
    ''' Gets whether the Message Plugin is installed on the physical drive.
    ''' </summary>
    ReadOnly Property IsInstalled() As Boolean
        Get

            ' The registry path may use forward slashes, so they are normalised before the
            ' trailing backslash is trimmed. For example, "C:/Helm/" becomes "C:\Helm\", then
            ' "C:\Helm", and the folder checked is "C:\Helm\NotificationPlugins\" followed by
            ' the GUID. The registry is read on every call.
            Dim helmRootPath As String = SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath").Replace("/", "\")
            ' Guid.ToString gives the lower-case "D" format, so the folder name is the GUID in
            ' that form, unlike the upper-case form used in Key.
            Return System.IO.Directory.Exists(String.Concat(helmRootPath.TrimEnd(CChar("\")) & "\NotificationPlugins\", _
                Me._pluginGuid.ToString))

        End Get
    End Property

    ''' <summary>
    ''' Returns the unique identifier for this Message Plugin.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get

            ' The GUID is upper-cased so the key never depends on how the GUID text is cased.
            ' For account 42 the key is "<GUID in upper case>|42".
            ' MessagePluginCollection.Contains rebuilds the same string to find entries, so
            ' both must change together.
            Return String.Concat(Me._pluginGuid.ToString.ToUpper, "|", Me._accountId)

        End Get
    End Property

    ''' <summary>
    ''' Gets the <seealso cref="Account">Account</seealso> to which this Message Plugin is associated.
    ''' </summary>
    Public ReadOnly Property ParentAccount() As Account
        Get
            If Me._account Is Nothing Then
                ' GetAccount fills _account by reference and the result is cached for later
                ' reads. If the account is not found, _account stays Nothing and the next read
                ' asks again.
                AccountEngine.GetInstance().GetAccount(Me._accountId, Me._account)
            End If

            Return Me._account

        End Get
    End Property

#Region " Receive Property "

    ''' <summary>
    ''' Gets the collection containing the Message Plugin's <seealso cref="ReceiveProperty">Receive Properties</seealso>.
    ''' </summary>
    Public ReadOnly Property ReceiveProperties() As ReceivePropertyCollection
        Get

            ' The first access loads the collection from the database for this plugin and
            ' account. Later accesses reuse the cached instance and call Clean on it instead
            ' of reloading.
            If Me._receiveProperties Is Nothing Then

                Me._receiveProperties = New ReceivePropertyCollection
                ReceivePropertyEngine.GetInstance.GetProperties(Me._pluginGuid, Me._accountId, Me._receiveProperties)

            Else

                Me._receiveProperties.Clean()

            End If

            Return Me._receiveProperties

        End Get
    End Property

    ''' <summary>
    ''' Gets a <seealso cref="ReceiveProperty">Receive Property</seealso> of the Message Plugin.
    ''' </summary>
    Default Public ReadOnly Property ReceiveProperty(ByVal PropertyName As String) As ReceiveProperty
        Get

            ' This reads through ReceiveProperties, so the first call loads the collection
            ' from the database.
            Return Me.ReceiveProperties.Entry(PropertyName, Me._pluginGuid, Me._accountId)

        End Get
    End Property

#End Region

#Region " Default Receive Property "

    ''' <summary>
    ''' Gets the collection containing the Message Plugin's <seealso cref="DefaultReceiveProperty">Default Receive Properties</seealso>.
    ''' </summary>
    Public ReadOnly Property DefaultReceiveProperties() As DefaultReceivePropertyCollection
        Get

            ' The first access loads the collection from the database for this plugin and
            ' account. Later accesses reuse the cached instance and call Clean on it instead
            ' of reloading.
            If Me._defaultReceiveProperties Is Nothing Then

                Me._defaultReceiveProperties = New DefaultReceivePropertyCollection
                DefaultReceivePropertyEngine.GetInstance().GetProperties(Me._pluginGuid, Me._accountId, _
                    Me._defaultReceiveProperties)

            Else

                Me._defaultReceiveProperties.Clean()

            End If

            Return Me._defaultReceiveProperties

        End Get
    End Property

    ''' <summary>
    ''' Gets a <seealso cref="SOLTAVIK.Helm.Core.DefaultReceiveProperty">Default Receive Property</seealso> of the Message Plugin.
    ''' </summary>
    Public ReadOnly Property DefaultReceiveProperty(ByVal PropertyName As String) As DefaultReceiveProperty
        Get

            Return Me.DefaultReceiveProperties.Entry(PropertyName, Me._pluginGuid, Me._accountId)

        End Get
    End Property

#End Region

#Region " Send Property "

    ''' <summary>
    ''' Gets the collection containing the Message Plugin's <seealso cref="SendProperty">Send Properties</seealso>.
    ''' </summary>
    Public ReadOnly Property SendProperties() As SendPropertyCollection
        Get

            ' The first access loads the collection from the database for this plugin and
            ' account. Later accesses reuse the cached instance and call Clean on it instead
            ' of reloading.
            If Me._sendProperties Is Nothing Then

                Me._sendProperties = New SendPropertyCollection
                SendPropertyEngine.GetInstance().GetProperties(Me._pluginGuid, Me._accountId, Me._sendProperties)

            Else

                Me._sendProperties.Clean()

            End If

            Return Me._sendProperties

        End Get
    End Property

    ''' <summary>
    ''' Gets a <seealso cref="SOLTAVIK.Helm.Core.SendProperty">Send Property</seealso> of the Message Plugin.
    ''' </summary>
    Public ReadOnly Property SendProperty(ByVal PropertyName As String) As SendProperty
        Get

            Return Me.SendProperties.Entry(PropertyName, Me._pluginGuid, Me._accountId)

        End Get
    End Property

#End Region

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sets the value of the specific Message Plugin Property.
    ''' </summary>
    ''' <param name="PropertyName">The name of the property to be set</param>
    ''' <param name="PropertyValue">The value the property will be set to</param>
    ''' <param name="PluginPropertyType">The plugin property type, should be either "ReceiveProperty", "DefaultReceiveProperty" or "SendProperty"</param>
    ''' <remarks>This method only sets the value on the Message Plugin property.  To persist the Message Plugin property's value a 
    ''' call to the Save method should then be made.
    ''' </remarks>
    Public Function SetProperty(ByVal PropertyName As String, ByVal PropertyValue As String, ByVal PluginPropertyType As MessagePropertyTypeEnum) As Result

        Dim result As New Result()
        Dim tempResult As Result = Nothing

        Dim sendProp As SendProperty = Nothing
        Dim receiveProp As ReceiveProperty = Nothing
        Dim defaultRecvProp As DefaultReceiveProperty = Nothing
        Dim initParam As InitializationParameter = Nothing

        ' exists starts as True, so a PluginPropertyType that matches no case below still
        ' returns a success result without changing anything. Each failed delete, save or
        ' create sets it to False.
        Dim exists As Boolean = True

        'Determine whether or not the Message Plugin Property should
        Select Case PluginPropertyType
            Case MessagePropertyTypeEnum.SendProperty

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting set the Message Plugin Send Property {0}", PropertyName))

                If Me.SendProperties.Contains(PropertyName, Me._pluginGuid, Me._accountId, sendProp) Then

                    ' An empty value on an existing property deletes its row rather than
                    ' storing an empty string.
                    If PropertyValue = String.Empty Then
                        'An empty value was passed so we will attempt to remove the property
                        tempResult = sendProp.Delete()
                        If tempResult.Status = ResponseStatus.Failure Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to delete the Send Property {0}", PropertyName))
                            exists = False

                        End If

                    Else
                        'Set the property's value
                        sendProp.Value = PropertyValue
                        tempResult = sendProp.Save()
                        If tempResult.Status = ResponseStatus.Failure Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to update the Send Property {0}", PropertyName))
                            exists = False

                        End If

                    End If

                Else

                    ' An empty value for a property that does not exist is treated as success
                    ' with no database write. tempResult stays Nothing here, and it is never
                    ' appended because exists remains True.
                    If String.Compare(PropertyValue, String.Empty) = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", _
                            String.Format("A Null value for the Send Property {0} was passed. No database entry will be created.", _
                            PropertyName))
                        exists = True

                    Else

                        'Get the access rights from the notificaiton source initialization parameter collection
                        initParam = SystemEngine.GetInstance().AvailablePlugins.Item(PluginGuid).Notification.SourceParameters.Entry(PropertyName)
                        tempResult = SendPropertyEngine.GetInstance().Create(PropertyName, Me._pluginGuid, Me._accountId, PropertyValue, sendProp)
                        If tempResult.Status = ResponseStatus.Success Then

                            ' The field is not Nothing here because the SendProperties call in
                            ' the Contains check above loaded it. Adding the new property
                            ' keeps later lookups from needing a reload.
                            Me._sendProperties.Add(sendProp)

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to create the Send Property {0}", PropertyName))
                            exists = False

                        End If

                    End If

                End If


            Case MessagePropertyTypeEnum.ReceiveProperty

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting set the Message Plugin Receive Property {0}", PropertyName))

                If Me.ReceiveProperties.Contains(PropertyName, Me._pluginGuid, Me._accountId, receiveProp) Then

                    If PropertyValue = String.Empty Then
                        'An empty value was passed so we will attempt to remove the property
                        tempResult = receiveProp.Delete()
                        If tempResult.Status = ResponseStatus.Failure Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to delete the Receive Property {0}", PropertyName))
                            exists = False

                        End If

                    Else
                        'Set the property's value
                        receiveProp.Value = PropertyValue
                        tempResult = receiveProp.Save()
                        If tempResult.Status = ResponseStatus.Failure Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to update the Receive Property {0}", PropertyName))
                            exists = False

                        End If

                    End If

                Else

                    If String.Compare(PropertyValue, String.Empty) = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", _
                                  String.Format("A Null value for the Receive Property {0} was passed. No database entry will be created.", _
                                  PropertyName))
                        exists = True

                    Else

                        'Get the access rights from the notificaiton source initialization parameter collection
                        initParam = SystemEngine.GetInstance().AvailablePlugins.Item(PluginGuid).Notification.DestinationParameters.Entry(PropertyName)
                        tempResult = ReceivePropertyEngine.GetInstance().Create(PropertyName, Me._pluginGuid, Me._accountId, PropertyValue, receiveProp)
                        If tempResult.Status = ResponseStatus.Success Then

                            ' The ReceiveProperties call in the Contains check above has
                            ' already loaded this field. The new property is added so the
                            ' cached collection matches the database.
                            Me._receiveProperties.Add(receiveProp)

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to create the Receive Property {0}", PropertyName))
                            exists = False

                        End If

                    End If

                End If

            Case MessagePropertyTypeEnum.DefaultReceiveProperty

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Attempting set the Message Plugin Default Receive Property {0}", PropertyName))

                If Me.DefaultReceiveProperties.Contains(PropertyName, Me._pluginGuid, Me._accountId, defaultRecvProp) Then

                    If PropertyValue = String.Empty Then
                        'An empty value was passed so we will attempt to remove the property
                        tempResult = defaultRecvProp.Delete()
                        If tempResult.Status = ResponseStatus.Failure Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to delete the Default Receive Property {0}", PropertyName))
                            exists = False

                        End If

                    Else
                        'Set the property's value
                        defaultRecvProp.Value = PropertyValue
                        tempResult = defaultRecvProp.Save()
                        If tempResult.Status = ResponseStatus.Failure Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to update the Default Receive Property {0}", PropertyName))
                            exists = False

                        End If

                    End If

                Else

                    If String.Compare(PropertyValue, String.Empty) = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", _
                                  String.Format("A Null value for the Default Receive Property {0} was passed. No database entry will be created.", _
                                  PropertyName))
                        exists = True

                    Else

                        'Get the access rights from the notificaiton source initialization parameter collection
                        initParam = SystemEngine.GetInstance().AvailablePlugins.Item(PluginGuid).Notification.DestinationParameters.Entry(PropertyName)
                        tempResult = DefaultReceivePropertyEngine.GetInstance().Create(PropertyName, Me._pluginGuid, Me._accountId, PropertyValue, defaultRecvProp)
                        If tempResult.Status = ResponseStatus.Success Then

                            ' The DefaultReceiveProperties call in the Contains check above
                            ' has already loaded this field. The new property is added so the
                            ' cached collection matches the database.
                            Me._defaultReceiveProperties.Add(defaultRecvProp)

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to create the Default Receive Property {0}", PropertyName))
                            exists = False

                        End If

                    End If

                End If

        End Select

        'Check the exists variable to determine whether or not the setting was successful
        If exists Then

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Successfully set the Message Plugin Property {0}", PropertyName))
            result.SetResponse(ResponseStatus.Success, ResponseSeverity.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "MessageSuccess", String.Format("propertyname={0}", PropertyName))

        Else

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperty", String.Format("Failed to set the Message Plugin Property {0}", PropertyName))
            result.SetResponse(ResponseStatus.Failure, ResponseSeverity.Information, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                "MessageError", String.Format("propertyname={0}", PropertyName))
            ' tempResult carries the failed delete, save or create result from the branch
            ' above. That result is attached so the caller sees the underlying cause.
            result.AppendChild(tempResult)

        End If

        Return result

    End Function

    ''' <summary>
    ''' Saves the details for the Message Plugin
    ''' </summary>
    Public Overrides Function Save() As Result

        Dim result As Result = Nothing

        Dim tempResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
            String.Format("Attempting to save the Message Plugin {0}.", Me.Key))

        ' The base class checks run first. If the base result is a failure, it is returned as
        ' is and nothing else here runs.
        result = MyBase.Save()

        If result.Status = ResponseStatus.Success Then

            ' Saving needs the UpdateMessage permission. Without it, nothing is written and a
            ' SecurityError result is returned.
            If PermissionEngine.GetInstance().CheckPermission("UpdateMessage") Then

                ' A plugin that is neither dirty nor new skips the database call and still
                ' reports success.
                If Me.IsDirty OrElse Me.IsNew Then

                    Try

                        'Save the Message Plugin details
                        Me.LastModifiedDateUTC = DateTime.UtcNow
                        ' Exceptions from the engine are caught below and turned into a
                        ' failure result, so Save does not throw for them.
                        tempResult = MessagePluginEngine.GetInstance().Save(Me)
                        If tempResult.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("Successfully saved Message Plugin {0}.", Me.Key))
                            result.SetResponse(ResponseStatus.Success, ResponseSeverity.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                        "MessageSuccess")

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                String.Format("Failed to save Message Plugin {0}.", Me.Key))
                            result.SetResponse(ResponseStatus.Failure, ResponseSeverity.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                        "MessageError")
                            result.AppendChild(tempResult)

                        End If

                    Catch ex As Exception

                        Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("The exception {0} occurred while attempting to save the Message Plugin.", ex.Message))
                        result.SetResponse(ResponseStatus.Failure, ResponseSeverity.[Error], "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                            "Generic")
                        ' The stack trace goes into AdvancedErrors, while the response itself
                        ' uses the generic message key.
                        result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Message Plugin: {0}.", ex.StackTrace)

                    End Try

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                        String.Format("No data has changed for Message Plugin {0}. A save is not required.", Me.Key))
                    result.SetResponse(ResponseStatus.Success, ResponseSeverity.Success, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                                        "MessageSuccess")

                End If

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                    String.Format("The Account Id: {0} has insufficient permissions to save a Message Plugin.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Failure, ResponseSeverity.[Error], "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Deletes an existing Message Plugin.
    ''' </summary>
    ''' <remarks>Before calling this method you should make sure the Message Plugin is not being used in any <seealso cref="Notification">Notifications</seealso>
    ''' because those Notifications will become invalid after the Message Plugin is deleted.
    ''' </remarks>
    Public Overrides Function Delete() As Result

        Dim result As Result = Nothing

        Dim tempResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
            String.Format("Attempting to delete the Message Plugin {0}.", Me.Key))

        ' The base class checks run first. If the base result is a failure, it is returned
        ' without checking permission or touching any rows.
        result = MyBase.Delete()

        If result.Status = ResponseStatus.Success Then

            ' Deleting needs the UpdateMessage permission, the same one Save checks. Without
            ' it, nothing is removed and a SecurityError result is returned.
            If PermissionEngine.GetInstance().CheckPermission("UpdateMessage") Then

                Try

                    'Delete all Recieve Properties first
                    tempResult = ReceivePropertyEngine.GetInstance().DeleteAll(Me._pluginGuid, Me._accountId)

                    If tempResult.Status = ResponseStatus.Success Then

                        ' Clearing through the property keeps the cached collection in step
                        ' with the database. If the collection was never loaded, the getter
                        ' loads it first and then it is cleared.
                        Me.ReceiveProperties.Clear()

                        'Delete all Send Properties first
                        tempResult = SendPropertyEngine.GetInstance().DeleteAll(Me._pluginGuid, Me._accountId)

                        If tempResult.Status = ResponseStatus.Success Then

                            Me.SendProperties.Clear()

                            'Delete all Default Recieve Properties first
                            tempResult = DefaultReceivePropertyEngine.GetInstance().DeleteAll(Me._pluginGuid, Me._accountId)

                            If tempResult.Status = ResponseStatus.Success Then

                                Me.DefaultReceiveProperties.Clear()

                                If tempResult.Status = ResponseStatus.Success Then

                                    'Delete the Message Plugin details from the object
                                    tempResult = MessagePluginEngine.GetInstance().Delete(Me)

                                End If

                            End If

                        End If

                    End If

                    ' tempResult holds the result of the last step that ran, so a failure in
                    ' any step of the chain above is reported here, and its result is attached
                    ' as a child. Deletions that already succeeded before the failing step are
                    ' not undone.
                    If tempResult.Status = ResponseStatus.Success Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Successfully deleted Message Plugin {0}.", Me.Key))
                        result.SetResponse(ResponseStatus.Success, ResponseSeverity.Confirmation, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                            "MessageSuccess")
                        ' The object is marked deleted only when every step succeeded. A
                        ' failure part-way leaves it undeleted.
                        Me.IsDeleted = True

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                            String.Format("Failed to delete Message Plugin {0}.", Me.Key))
                        result.SetResponse(ResponseStatus.Failure, ResponseSeverity.Failure, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                                            "MessageError")
                        result.AppendChild(tempResult)

                    End If

                Catch ex As Exception

                    Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The exception {0} occurred while attempting to delete the Message Plugin.", ex.Message))
                    result.SetResponse(ResponseStatus.Failure, ResponseSeverity.[Error], "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", _
                        "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Account: {0}.", ex.StackTrace)

                End Try

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("The Account Id: {0} has insufficient permissions to delete the Message Plugin.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Failure, ResponseSeverity.[Error], "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If

        End If

        Return result

    End Function

#End Region

End Class


#Region " Nested Classes "

''' <summary>
''' A collection of <seealso cref="MessagePlugin">Message Plugins</seealso>.
''' </summary>
Public NotInheritable Class MessagePluginCollection
    Inherits SOLTAVIK.Base.HelmObjectList(Of MessagePlugin)

    Private Const ClassName As String = "MessagePluginCollection"

#Region " Constructors "

    ''' <summary>
    ''' Creates a new instance of the class.
    ''' </summary>
    ''' <remarks>This constructor is internal and should only be called by the <see cref="MessageEngine"></see></remarks>
    Friend Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Gets the Message Plugin at the specified position.
    ''' </summary>
    ''' <param name="Index">The position of the Message Plugin in the collection.</param>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As MessagePlugin
        Get

            Return MyBase.Item(Index)

        End Get
    End Property

    ''' <summary>
    ''' Gets the Message Plugin specified.
    ''' </summary>
    ''' <param name="PluginGuid">The plugin's Guid value.</param>
    ''' <param name="AccountId">The plugin's Account Id</param>
    Public Overloads ReadOnly Property Entry(ByVal PluginGuid As Guid, ByVal AccountId As Integer) As MessagePlugin
        Get

            Dim plugin As MessagePlugin = Nothing
            Dim tempResult As Result = Nothing

            Try

                ' The cached collection is checked first. The database is queried only on a
                ' miss, and a plugin found there is added so later calls hit the cache.
                If Not Me.Contains(PluginGuid, AccountId, plugin) Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                        String.Format("Message Plugin (Guid: {0}, Account Id: {1}) is not in the collection. Attempting to retrieve the Message Plugin from the database.", _
                        PluginGuid.ToString, AccountId))

                    tempResult = MessagePluginEngine.GetInstance().GetMessagePlugin(PluginGuid, AccountId, plugin)
                    ' A successful call can still leave plugin as Nothing. Only a real
                    ' instance is added, so the collection never holds Nothing.
                    If tempResult.Status = ResponseStatus.Success AndAlso Not plugin Is Nothing Then
                        'Add the Message Plugin to the collection
                        Me.Add(plugin)
                    End If

                End If

            Catch ex As Exception

                Log.[Error]("SOLTAVIK.Helm.Core.dll", ClassName, "Entry", _
                            String.Format("The exception {0} occurred while attempting to retrieve the Message Plugin from the collection.", _
                            ex.Message))

            End Try

            ' The result is Nothing when the plugin is in neither the collection nor the
            ' database, or when an exception occurred. Exceptions are logged, not thrown.
            Return plugin

        End Get
    End Property

    ''' <summary>
    ''' Gets the Message Plugin specified.
    ''' </summary>
    ''' <param name="PluginGuid">The plugin's Guid value.</param>
    ''' <param name="AccountId">The plugin's Account Id</param>
    ''' <param name="MessagePluginRef">The Message Plugin whose value is set to the matching entry.</param>
    Friend Overloads Function Contains(ByVal PluginGuid As Guid, ByVal AccountId As Integer, ByRef MessagePluginRef As MessagePlugin) As Boolean

        ' This must build the key exactly as MessagePlugin.Key does: the GUID in upper case, a
        ' pipe, then the account id, e.g. "<GUID>|42". If either side changes format, lookups
        ' miss and Entry reloads the plugin from the database and adds it again.
        Return Contains(String.Concat(PluginGuid.ToString.ToUpper, "|", AccountId), MessagePluginRef)

    End Function

    ''' <summary>
    ''' Creates a new Message Plugin.
    ''' </summary>
    ''' <param name="PluginGuid">The plugin's Guid value.</param>
    ''' <param name="AccountId">The plugin's Account Id.</param>
    ''' <param name="CanDeliver">If the plugin can be used for Message delivery</param>
    ''' <param name="CanReceive">If the plugin can be used to receive Messages.</param>
    ''' <param name="CanReceiveByDefault">If the plugin can be used to receive Messages by default.</param>
    ''' <param name="MessagePluginRef">A reference to the <see cref="MessagePlugin">Message Plugin</see> instance that will be populated with the new record's values.</param>
    Public Function Create(ByVal PluginGuid As Guid, ByVal AccountId As Int32, _
            ByVal CanDeliver As Boolean, ByVal CanReceive As Boolean, ByVal CanReceiveByDefault As Boolean, _
            ByRef MessagePluginRef As MessagePlugin) As Result

        ' The engine creates the record and fills MessagePluginRef.
        Return MessagePluginEngine.GetInstance().Create(PluginGuid, AccountId, CanDeliver, CanReceive, CanReceiveByDefault, MessagePluginRef)

    End Function

#End Region

End Class

#End Region
