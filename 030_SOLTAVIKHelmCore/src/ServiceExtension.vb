' Keeps a service extension that sits under a parent service on a server in line with the provider
' extension that server reports. Refresh is the central path. It fetches the provider extension
' and marks the record installed or not. It then uses the config file's last-sync value to decide
' whether to synchronise, rebuilds methods, parameters and properties, prunes those the provider
' no longer lists, and finally writes the new version back to the config file. Save, Delete,
' Restore and Diagnose each check the demo login, a permission or the install state before handing
' work to engines or broker tasks, and each reports back through a Result whose children collect
' step failures. Parent and Domains are loaded lazily and cached in fields, and Delete removes
' domain links from that cached domain collection while it loops.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators

''' <summary>
''' Extends ServiceBase with a link to a parent service. The parent id is the only extra value set
''' at construction; the other fields are filled on first use.
''' </summary>
Public Class ServiceExtension
  Inherits SOLTAVIK.Helm.Core.ServiceBase


#Region " Class Member Declarations "
  ''' <summary>
  ''' Class name passed to every log call in this file.
  ''' </summary>
  Private Const ClassName As String = "ServiceExtension"
  ''' <summary>
  ''' Id of the parent service. It is fixed at construction, feeds the lazy lookup in Parent and
  ''' forms the second half of Key.
  ''' </summary>
  Private _parentServiceId As Integer
  ''' <summary>
  ''' Cache for Parent. It stays Nothing until Parent is first read, then ServiceEngine.GetService
  ''' fills it through its last argument.
  ''' </summary>
  Private _service As Service = Nothing
  ''' <summary>
  ''' Cache for Domains. It is created and loaded on the first read, then reused by later reads and
  ''' by the domain removal loop in Delete.
  ''' </summary>
  Private _domains As DomainCollection = Nothing
#End Region


#Region " Constructors "
  ''' <summary>
  ''' The constructor is Friend, so it can be called from code in this assembly. Every value except
  ''' ParentServiceId goes to the base constructor unchanged; the parent id is kept here because the
  ''' base constructor has no parameter for it.
  ''' </summary>
  Friend Sub New(ByVal ServiceId As Integer, ByVal ParentServiceId As Integer, ByVal ServerId As Integer, ByVal Name As String, ByVal FriendlyName As String, ByVal ProviderGuid As Guid, _
  ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ProviderVersion As String, ByVal IsInstalled As Boolean, ByVal ProviderFriendlyName As String, _
  ByVal IsIpRequired As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
    MyBase.New(ServiceId, ServerId, Name, FriendlyName, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, ProviderVersion, IsInstalled, ProviderFriendlyName, IsIpRequired, CreationDate, LastModifiedDate)
    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
    _parentServiceId = ParentServiceId
  End Sub
#End Region

#Region " Public Properties and Methods "

  ''' <summary>
  ''' Picks one of two translated messages by IsInstalled: the success text when installed and the
  ''' error text otherwise. Each is given the friendly name as a "friendlyname=" substitution. No
  ''' other state affects the result.
  ''' </summary>
  Public ReadOnly Property Availability() As String
    Get
      Dim sMessage As String = String.Empty

      If Me.IsInstalled = True Then
        sMessage = TranslationEngine.GetInstance().Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess", 9, String.Format("friendlyname={0}", Me.FriendlyName))
      Else
        sMessage = TranslationEngine.GetInstance().Translation.Translate("7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError", 9, String.Format("friendlyname={0}", Me.FriendlyName))
      End If
      Return sMessage
    End Get
  End Property

  ''' <summary>
  ''' The parent service is fetched once by id and then cached. If the lookup leaves the field
  ''' Nothing, the next read tries the lookup again.
  ''' </summary>
  Public ReadOnly Property Parent() As Service
    Get
      If Me._service Is Nothing = True Then
        SOLTAVIK.Helm.Core.ServiceEngine.GetService(Me._parentServiceId, False, Me._service)
      End If
      Return Me._service
    End Get
  End Property

  ''' <summary>
  ''' Shorthand for Properties(True), so a plain read also includes provider properties that have
  ''' not been stored yet.
  ''' </summary>
  Public ReadOnly Property Properties() As SOLTAVIK.Helm.Core.ServicePropertyCollection
    Get
      Return Me.Properties(True)
    End Get
  End Property

  ''' <summary>
  ''' Returns a new collection on each call. It first copies the stored properties from the base
  ''' class. Then, if cross-referencing is requested and the parent server's IsAvailable reports
  ''' Success, it adds one unsaved ServiceProperty for each provider property whose "Name|ServiceId"
  ''' key is not already stored. Adding to or removing from the returned collection does not change
  ''' the base collection's membership.
  ''' </summary>
  Public ReadOnly Property Properties(ByVal CrossReferenceProviderProperties As Boolean) As SOLTAVIK.Helm.Core.ServicePropertyCollection
    Get
      Dim propCollectionToReturn As SOLTAVIK.Helm.Core.ServicePropertyCollection = New SOLTAVIK.Helm.Core.ServicePropertyCollection()
      Dim providerExtensionCurrent As SOLTAVIK.Helm.Core.ProviderExtension = Nothing
      Dim propertyCurrent As SOLTAVIK.Helm.Core.ServiceProperty
      Dim dtLastModifiedDateUTC As DateTime
      Dim providerPropertyCurrent As SOLTAVIK.Base.Provider.ProviderProperty
      Dim objResult As SOLTAVIK.Helm.Response.Result = Nothing
      Dim propCollectionAll As SOLTAVIK.Helm.Core.ServicePropertyCollection = Nothing

      objResult = Nothing
      ' Read once and reused for both the copy and the key lookup, so duplicates are checked
      ' against stored properties, not against entries added during this call.
      propCollectionAll = MyBase.Properties

      For Each propertyCurrent In propCollectionAll
        propCollectionToReturn.Add(propertyCurrent)
      Next

      ' If cross-referencing is off, or the server is not reported available, the result holds the
      ' stored properties alone and no provider lookup is made.
      If CrossReferenceProviderProperties = True AndAlso Me.ParentServer.IsAvailable.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
        ' One timestamp is taken before the loop, so every generated property gets the same
        ' creation and modification time.
        dtLastModifiedDateUTC = DateTime.UtcNow
        objResult = SOLTAVIK.Helm.Core.ProviderExtensionEngine.GetProviderExtension(Me.ParentServer, Me.ProviderGuid, Me.Version, providerExtensionCurrent, True)

        If objResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
          For Each providerPropertyCurrent In providerExtensionCurrent.Properties
            ' Keys take the form "Name|ServiceId"; for example, provider property "Quota" on
            ' service 12 is looked up as "Quota|12".
            If propCollectionAll.Contains(String.Format("{0}|{1}", providerPropertyCurrent.Name, Me.ServiceId)) = False Then
              ' The ninth argument grows with each added entry. With 3 stored properties, the
              ' return collection already holds the 3 copies, so the first generated entry gets 3
              ' + 3 + 1 = 7 and the next gets 3 + 4 + 1 = 8.
              propCollectionToReturn.Add(New ServiceProperty(providerPropertyCurrent.Name, Me.ServiceId, providerPropertyCurrent.FriendlyName, providerPropertyCurrent.Type, providerPropertyCurrent.IsPublic, providerPropertyCurrent.RegularExpression, providerPropertyCurrent.MinValue, providerPropertyCurrent.MaxValue, propCollectionToReturn.Count + propCollectionAll.Count + 1, providerPropertyCurrent.DefaultValue, providerPropertyCurrent.PossibleValues, providerPropertyCurrent.IsRequired, providerPropertyCurrent.AllowTagText, providerPropertyCurrent.PermittedTags, dtLastModifiedDateUTC, dtLastModifiedDateUTC))
            End If
          Next
        End If
      End If

      Return propCollectionToReturn
    End Get
  End Property


  ''' <summary>
  ''' The first read creates the collection and loads the domains for this service. Later reads do
  ''' not reload; they call Clean on the cached collection instead. Delete removes entries from this
  ''' same cached object while it loops over it.
  ''' </summary>
  Public ReadOnly Property Domains() As DomainCollection
    Get
      If Me._domains Is Nothing = True Then
        Me._domains = New DomainCollection()
        ServiceEngine.GetDomains(Me.ServiceId, True, Me._domains)
      Else
        Me._domains.Clean()
      End If
      Return Me._domains
    End Get
  End Property

  ''' <summary>
  ''' The key has the form "ServiceId|ParentServiceId"; for example, service 12 under parent 4 gives
  ''' "12|4". Restore builds this form into the key it expects for an online service link.
  ''' </summary>
  Public Overrides ReadOnly Property Key() As String
    Get
      Return String.Format("{0}|{1}", Me.ServiceId, Me._parentServiceId)
    End Get
  End Property

  ''' <summary>
  ''' Asks for a refresh without running one. It writes this extension's entry into the config file,
  ''' passing ForceRefresh through and -1 where Refresh passes the server's CacheTicks. The returned
  ''' Result carries success or error alone; the child result of a failed step is not attached.
  ''' </summary>
  Public Function RequestRefresh(ByVal ForceRefresh As Boolean) As SOLTAVIK.Helm.Response.Result
    Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result()
    Dim objConfigFileResult As SOLTAVIK.Helm.Response.Result = Nothing

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Requesting a refresh for Service Extension Id {0}", Me.ServiceId))

    objConfigFileResult = SOLTAVIK.Helm.Core.CoreEngine.AddServiceExtensionToConfigFile(Me.Parent, Me.ProviderGuid, Me.Version, True, ForceRefresh, -1)

    ' A failed write never reaches CommitConfigFileChanges, and whichever status was last set
    ' decides the response below.
    If objConfigFileResult.Status = ResponseStatus.Success Then
      objConfigFileResult = SOLTAVIK.Helm.Core.CoreEngine.GetInstance().CommitConfigFileChanges()
    End If

    If objConfigFileResult.Status = ResponseStatus.Success Then
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Successfully requested a refresh for Service Extension Id {0}", Me.ServiceId))
      objResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")
    Else
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "RequestRefresh", String.Format("Failed to request a refresh for Service Extension Id {0}", Me.ServiceId))
      objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError")
    End If

    Return objResult
  End Function

  ''' <summary>
  ''' A standalone refresh: IsParentRefreshing is False, so this call handles the permission
  ''' override, the server config settings and the config file commit itself.
  ''' </summary>
  Public Function Refresh(ByVal ForceRefresh As Boolean) As SOLTAVIK.Helm.Response.Result
    Return Me.Refresh(ForceRefresh, False)
  End Function

  ''' <summary>
  ''' Runs the full synchronisation. With IsParentRefreshing set to True it may run while the parent
  ''' server is synchronising, and it does not toggle OverridePermissionChecks, update server config
  ''' settings or commit the config file. Failed steps are appended as children, and most later
  ''' stages run only while AllStatus is still Success, so one failure stops the pruning and version
  ''' update that follow.
  ''' </summary>
  Public Function Refresh(ByVal ForceRefresh As Boolean, ByVal IsParentRefreshing As Boolean) As SOLTAVIK.Helm.Response.Result
    Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result()
    Dim objResultChild As SOLTAVIK.Helm.Response.Result = Nothing
    Dim objExtension As SOLTAVIK.Helm.Core.ProviderExtension = Nothing
    Dim lngLastSyncDate As Long
    Dim objMethod As SOLTAVIK.Helm.Core.ServiceMethod = Nothing
    Dim objMethodParameter As SOLTAVIK.Helm.Core.ServiceMethodParameter = Nothing
    Dim strLastSyncDate As String
    Dim objModuleMethod As ModuleMethod = Nothing
    Dim objProviderMethodParameter As ProviderMethodParameter = Nothing
    ' Stays True unless the config file shows that this extension synchronised at or after the
    ' server's last sync. When ForceRefresh is True that check is skipped and the value stays
    ' True.
    Dim boolSynchronise As Boolean = True
    ' Keys of properties that matched the provider; the obsolete-property sweep deletes every
    ' property whose key is not listed here.
    Dim sbUpdatedServicePropertyList As New System.Collections.Generic.List(Of String)
    Dim objServiceProperty As SOLTAVIK.Helm.Core.ServiceProperty = Nothing
    ' Keys of parameters recorded for the current method; the list is cleared after each method's
    ' pruning pass.
    Dim sbUpdatedMethodParameterList As New System.Collections.Generic.List(Of String)
    ' "ModuleGuid|Name" keys of every provider method; any existing method not listed here is
    ' pruned.
    Dim sbUpdatedMethodList As New System.Collections.Generic.List(Of String)
    Dim intLoop As Integer = 0

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Attempting to refresh Service Extension (ServiceExtensionId: {0}, ForceRefresh: {1}, IsParentRefreshing: {2}).", Me.ServiceId, ForceRefresh.ToString(), IsParentRefreshing.ToString()))

    ' The refresh is refused while the server is synchronising, unless IsParentRefreshing is True.
    If Me.ParentServer.IsSynchronising = False OrElse IsParentRefreshing = True Then
      Try
        ' For a standalone run, permission checks are overridden for the whole refresh and
        ' switched back in Finally, even after an exception. A nested call leaves the flag as its
        ' caller set it.
        If IsParentRefreshing = False Then
          CoreEngine.GetInstance().OverridePermissionChecks = True
        End If

        objResultChild = SOLTAVIK.Helm.Core.ProviderExtensionEngine.GetProviderExtension(Me.ParentServer, Me.ProviderGuid, Me.Version, objExtension, True)

        ' If the lookup fails or returns no extension, the Else branch below marks the record
        ' uninstalled instead of synchronising.
        If objResultChild.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success AndAlso objExtension Is Nothing = False Then
          ' Me.Save runs this class's Save, so its permission check and dirty test apply. When
          ' permission is granted and nothing has changed, it still returns Success.
          Me.SetIsInstalled(True)
          objResultChild = Me.Save()

          If objResultChild.Status = ResponseStatus.Success Then
            If ForceRefresh = False Then
              ' The LastSynchronisedDate attribute of this extension's config entry is parsed as a
              ' Long and compared with server ticks; an empty value becomes -1.
              strLastSyncDate = SOLTAVIK.Helm.Core.CoreEngine.GetInstance().GetServiceExtensionFromConfigFile(Me.Parent, Me.ProviderGuid, Me.Version).Attributes("LastSynchronisedDate").Value
              If strLastSyncDate = String.Empty Then
                lngLastSyncDate = -1
              Else
                lngLastSyncDate = Long.Parse(strLastSyncDate)
              End If

              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Service Extension Id {0} last synchronised at {1}.", Me.ServiceId, lngLastSyncDate.ToString()))

              ' Example: if the server last synchronised at tick 500 and the entry holds 600,
              ' synchronisation is skipped. If the entry holds -1, any server tick count is
              ' larger, because DateTime ticks are never negative, so synchronisation runs.
              If Me.ParentServer.LastSynchronisedDateUTC.Ticks <= lngLastSyncDate Then
                boolSynchronise = False

                ' When synchronisation is skipped, the entry is rewritten with the server's
                ' CacheTicks and False for both flags. An error from this write is recorded; any
                ' other outcome is ignored.
                objResultChild = SOLTAVIK.Helm.Core.CoreEngine.AddServiceExtensionToConfigFile(Me.Parent, Me.ProviderGuid, Me.Version, False, False, Me.ParentServer.CacheTicks)

                If objResultChild.Status = ResponseStatus.Error Then
                  objResult.AppendChild(objResultChild)
                End If
              End If
            End If

            If boolSynchronise = True Then
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The Service Extension Id {0} requires synchronisation.", Me.ServiceId))

              ' Synchronisation goes ahead when CompareDottedNumber returns zero or more for the
              ' provider's version against the stored one, or when ForceRefresh is True. Otherwise
              ' nothing below changes and the result stays successful.
              If SOLTAVIK.Base.Utility.CompareDottedNumber(objExtension.Version, Me.Version) >= 0 OrElse ForceRefresh = True Then
                ' The provider extension itself is updated first; methods and parameters are
                ' rebuilt only after this succeeds.
                objResultChild = SOLTAVIK.Helm.Core.ProviderExtensionEngine.UpdateProviderExtension(objExtension, Me.ParentServer, True)

                If objResultChild.Status = ResponseStatus.Success Then
                  ' Create Methods, MethodParameters and add Method Names to the sbUpdatedMethods and sbUpdatedMethodParameters string Lists
                  ' so we can cleanup old Methods and MethodParameters when we exit the for each loop.
                  For Each providerMethodCurrent In objExtension.Methods(True)
                    ' Method keys take the form "ModuleGuid|Name" and are matched against existing
                    ' methods in the pruning pass after the loop.
                    sbUpdatedMethodList.Add(String.Format("{0}|{1}", providerMethodCurrent.ModuleGuid.ToString(), providerMethodCurrent.Name))

                    objResultChild = SOLTAVIK.Helm.Core.ModuleMethodEngine.GetInstance().GetMethod(objExtension.ExtensionGuid, providerMethodCurrent.Name, objModuleMethod)

                    If objResultChild.Status = ResponseStatus.Success Then
                      ' Existing service methods are matched by the module method's name. A match
                      ' has just its friendly name refreshed and saved; without a match, a new
                      ' service method is created with the provider's sub-domain and alias list
                      ' flags.
                      objMethod = Me.Method(objModuleMethod.Name)
                      If objMethod Is Nothing = True Then
                        objResultChild = SOLTAVIK.Helm.Core.ServiceMethodEngine.GetInstance().Create(Me, objModuleMethod, providerMethodCurrent.IsSubDomainListRequired, providerMethodCurrent.IsDomainAliasListRequired, objMethod)
                      Else
                        objMethod.SetFriendlyName(objModuleMethod.GetFriendlyName(False))
                        objResultChild = objMethod.Save()
                      End If

                      If objResultChild.Status = ResponseStatus.Success Then
                        ' Create Method Parameters and add the Method Parameter Names to the sbUpdatedMethodParameters string list
                        ' so we can cleanup old Method Parameters when we exit the for each loop.
                        For Each providerMethodParameterCurrent In providerMethodCurrent.Parameters
                          ' Only parameters that the module method also knows are handled; a
                          ' provider parameter with no match is neither recorded nor created.
                          If objModuleMethod.Parameters.Find(providerMethodParameterCurrent.Name, objProviderMethodParameter) = True Then
                            ' Create a Method Parameter if it does not exist.
                            sbUpdatedMethodParameterList.Add(String.Format("{0}|{1}", objProviderMethodParameter.ParameterId, objProviderMethodParameter.Name))
                            ' A parameter is created when the method's current list lacks its key.
                            ' A failed creation is logged and collected, but the loop carries on
                            ' with the next parameter.
                            If objMethod.GetParameters(False).Contains(String.Format("{0}|{1}", objProviderMethodParameter.ProviderMethodId, objProviderMethodParameter.Name)) = False Then
                              objResultChild = SOLTAVIK.Helm.Core.ServiceMethodParameterEngine.GetInstance().Create(objMethod, objProviderMethodParameter, objMethodParameter)

                              If objResultChild.Status = ResponseStatus.Error Then
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to create Service Extension Method Parameter."))
                                objResult.AppendChild(objResultChild)
                              End If
                            End If
                          End If
                        Next

                        ' Obsolete parameters are pruned only while no error has been collected in
                        ' this refresh, including errors from earlier methods.
                        If objResult.AllStatus = ResponseStatus.Success Then
                          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting deletion of old Service Extension Method Parameters.")

                          intLoop = 0
                          ' GetParameters(False) is read again on each pass. The index moves on
                          ' when a parameter is kept or its delete fails; after a successful
                          ' delete it stays put, so the entry that moves into that slot is checked
                          ' next. Example, where a delete removes the entry from the list, with A,
                          ' B and C and only B recorded: A is deleted at index 0, B moves to 0 and
                          ' is kept, C moves to 1 and is deleted, and the loop ends when the count
                          ' reaches 1.
                          Do While intLoop < objMethod.GetParameters(False).Count
                            objMethodParameter = objMethod.GetParameters(False).Item(intLoop)
                            If sbUpdatedMethodParameterList.Contains(String.Format("{0}|{1}", objMethodParameter.ParameterId, objMethodParameter.Name)) = True Then
                              intLoop += 1
                            Else
                              objResultChild = objMethodParameter.Delete()

                              If objResultChild.Status = ResponseStatus.Error Then
                                intLoop += 1
                                objResult.AppendChild(objResultChild)
                              End If
                            End If
                          Loop

                          ' Cleared after each method, so the next method's parameters are judged
                          ' against that method's own recorded keys.
                          sbUpdatedMethodParameterList.Clear()
                          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed deletion of old Service Extension Method Parameters.")
                        End If
                      Else
                        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Failed to create Service Extension Method.")
                        objResult.AppendChild(objResultChild)
                      End If
                    Else
                      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to retrieve Service Extension Method (Guid: {0}, Name: {1}).", objExtension.ExtensionGuid.ToString(), providerMethodCurrent.Name))
                      objResult.AppendChild(objResultChild)
                    End If
                  Next

                  ' Method pruning uses the same index rule as the parameter loop and re-reads
                  ' Methods on each pass. It runs only when every step so far has succeeded.
                  If objResult.AllStatus = ResponseStatus.Success Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Starting deletion of old Service Extension Methods.")

                    intLoop = 0
                    Do While intLoop < Me.Methods.Count
                      objMethod = Me.Methods.Item(intLoop)
                      If sbUpdatedMethodList.Contains(String.Format("{0}|{1}", objMethod.ModuleGuid.ToString(), objMethod.Name)) = True Then
                        intLoop += 1
                      Else
                        objResultChild = objMethod.Delete()

                        If objResultChild.Status = ResponseStatus.Error Then
                          intLoop += 1
                          objResult.AppendChild(objResultChild)
                        End If
                      End If
                    Loop

                    sbUpdatedMethodList.Clear()
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed deletion of old Service Extension Methods.")
                  End If

                  ' Complete Service Extension Method Synchronisation.
                  SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", "Completed Service Extension Methods synchronisation.")
                Else
                  SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to update the Provider Extension (Guid: {0}).", objExtension.ExtensionGuid.ToString()))
                  objResult.AppendChild(objResultChild)
                End If

                ' Property updates, like the pruning passes, run only while no error has been
                ' collected.
                If objResult.AllStatus = ResponseStatus.Success Then
                  SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Updating Service Extension Properties."))

                  For Each providerPropertyCurrent In objExtension.Properties
                    ' Me.Properties rebuilds the collection and includes unsaved entries derived
                    ' from the provider. A provider property with no stored row can therefore
                    ' match a generated entry, which is then passed to Save like the stored ones.
                    If Me.Properties.Contains(providerPropertyCurrent.Name, Me.ServiceId, objServiceProperty) = True Then
                      ' The key of each matched property is recorded so the obsolete sweep below
                      ' keeps it.
                      sbUpdatedServicePropertyList.Add(objServiceProperty.Key)
                      objServiceProperty.FriendlyName = providerPropertyCurrent.FriendlyName
                      objServiceProperty.SetIsPublic(providerPropertyCurrent.IsPublic)
                      objServiceProperty.SetIsRequired(providerPropertyCurrent.IsRequired)
                      objServiceProperty.SetMaximumValue(providerPropertyCurrent.MaxValue)
                      objServiceProperty.SetMinimumValue(providerPropertyCurrent.MinValue)
                      objServiceProperty.SetPossibleValues(providerPropertyCurrent.PossibleValues)
                      objServiceProperty.SetRegularExpression(providerPropertyCurrent.RegularExpression)
                      objServiceProperty.SetType(providerPropertyCurrent.Type)

                      objServiceProperty.SetEnabledTags(providerPropertyCurrent.AllowTagText)
                      objServiceProperty.SetPermittedTags(providerPropertyCurrent.PermittedTags)

                      objResultChild = objServiceProperty.Save()

                      If objResultChild.Status = ResponseStatus.Error Then
                        objResult.AppendChild(objResultChild)
                      End If
                    End If
                  Next

                  If objResult.AllStatus = ResponseStatus.Success Then
                    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Starting deletion of obsolete Service Extension Properties."))

                    intLoop = 0
                    ' Each read of Me.Properties builds a fresh collection, so the count and the
                    ' item at the index are re-read after every delete. A kept key or a failed
                    ' delete moves the index on.
                    Do While intLoop < Me.Properties.Count
                      If sbUpdatedServicePropertyList.Contains(Me.Properties.Item(intLoop).Key) = True Then
                        intLoop += 1
                      Else
                        objResultChild = Me.Properties.Item(intLoop).Delete()

                        If objResultChild.Status = ResponseStatus.Error Then
                          intLoop += 1
                          objResult.AppendChild(objResultChild)
                        End If
                      End If
                    Loop
                  End If
                End If

                If objResult.AllStatus = ResponseStatus.Success Then
                  ' Limits are updated from the provider extension only after methods and
                  ' properties have succeeded.
                  objResultChild = SOLTAVIK.Helm.Core.ServiceExtensionEngine.GetInstance().UpdateServiceExtensionLimits(objExtension, Me)

                  If objResultChild.Status = ResponseStatus.Error Then
                    objResult.AppendChild(objResultChild)
                  End If
                End If

                If objResult.AllStatus = ResponseStatus.Success Then
                  ' The provider's version is copied onto this record and saved only after the
                  ' interface update succeeds. A failure at any earlier step leaves the stored
                  ' version unchanged, so the next version check still sees the old value.
                  objResultChild = SOLTAVIK.Helm.Core.ProviderExtensionEngine.UpdateProviderExtensionInterface(objExtension, ForceRefresh)

                  If objResultChild.Status = ResponseStatus.Error Then
                    objResult.AppendChild(objResultChild)
                  End If

                  If objResultChild.Status = ResponseStatus.Success Then
                    Me.SetVersion(objExtension.Version)
                    objResultChild = Me.Save()

                    ' Server config settings are updated only for a standalone refresh.
                    If objResultChild.Status = ResponseStatus.Success AndAlso IsParentRefreshing = False Then
                      objResultChild = Me.ParentServer.UpdateConfigSettings()
                    End If

                    If objResultChild.Status = ResponseStatus.Success Then
                      ' The config entry is rewritten with the server's CacheTicks. In a nested
                      ' refresh the commit below is skipped.
                      objResultChild = SOLTAVIK.Helm.Core.CoreEngine.AddServiceExtensionToConfigFile(Me.Parent, Me.ProviderGuid, Me.Version, False, False, Me.ParentServer.CacheTicks)
                      If objResultChild.Status = ResponseStatus.Success Then
                        If IsParentRefreshing = False Then
                          objResultChild = SOLTAVIK.Helm.Core.CoreEngine.GetInstance().CommitConfigFileChanges()

                          If objResultChild.Status = ResponseStatus.Error Then
                            objResult.AppendChild(objResultChild)
                          End If
                        End If
                      Else
                        objResult.AppendChild(objResultChild)
                      End If
                    Else
                      objResult.AppendChild(objResultChild)
                    End If

                  Else
                    objResult.AppendChild(objResultChild)
                  End If
                End If
              End If
            End If
          Else
            ' Save's status decides this branch: an error is recorded, and any other status leaves
            ' the result successful with no synchronisation done.
            If objResultChild.Status = ResponseStatus.Error Then
              objResult.AppendChild(objResultChild)
            End If
          End If
        Else
          ' No provider extension was found, so the record is marked uninstalled and saved. The
          ' overall result still reports success unless that save fails.
          Me.SetIsInstalled(False)
          objResultChild = Me.Save()

          If objResultChild.Status = ResponseStatus.Error Then
            objResult.AppendChild(objResultChild)
          End If
        End If

        ' AllStatus covers every appended child, so any recorded step failure turns the whole
        ' refresh into an error.
        If objResult.AllStatus = ResponseStatus.Success Then
          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Successfully refreshed Service Extension Id {0}.", Me.ServiceId))
          objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")
        Else
          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Failed to refresh Service Extension Id {0}.", Me.ServiceId))
          objResult.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError")
        End If

      Catch excError As Exception
        ' An exception ends the refresh with a generic error and puts the stack trace in
        ' AdvancedErrors. Work already saved before the exception is not undone here.
        SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("The exception {0} occurred while attempting to refresh the Service Extension.", excError.Message))
        objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to refresh the Service Extension: {0}.", excError.StackTrace)
      Finally
        If IsParentRefreshing = False Then
          CoreEngine.GetInstance().OverridePermissionChecks = False
        End If
      End Try
    Else
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Refresh", String.Format("Unable to start refresh for Service Extension {0} as a refresh is currently in progress on the parent Server.", Me.Key))
      ' A refresh blocked by server synchronisation is reported as Success, with the friendly name
      ' in the message.
      objResult.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess", String.Format("friendlyname={0}", Me.FriendlyName))
    End If

    Return objResult
  End Function

  ''' <summary>
  ''' Restores backed-up data through one broker task, then makes sure the online service is linked
  ''' to this extension. It is refused for demo logins and for accounts without the
  ''' UpdateOnlineService permission.
  ''' </summary>
  Public Function Restore(ByRef OnlineServiceRef As OnlineService, ByVal TimeStamp As String) As SOLTAVIK.Helm.Response.Result
    Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result()
    Dim objResultServiceExtension As SOLTAVIK.Helm.Response.Result = Nothing
    Dim objTask As SOLTAVIK.Helm.Core.Task = Nothing
    Dim objTaskCollection As SOLTAVIK.Helm.Core.TaskCollection = Nothing
    Dim objParams As SOLTAVIK.Base.ParameterPropertyCollection = Nothing
    Dim sbFileName As New System.Text.StringBuilder()
    Dim doc As System.Xml.XmlDocument = Nothing
    Dim fi As System.IO.FileInfo = Nothing
    Dim fs As System.IO.FileStream = Nothing
    Dim osse As SOLTAVIK.Helm.Core.OnlineServiceServiceExtension = Nothing
    Dim boolCreate As Boolean = False

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Attempting to restore data for Online Service {0} via Service Extension Id {1} at timestamp {2}.", OnlineServiceRef.Key, Me.Key, TimeStamp))

    ' The existing link is looked up by the provider guid in upper case. It may be Nothing, in
    ' which case a new link is created after a successful restore.
    osse = OnlineServiceRef.GetExtension(Me.ProviderGuid.ToString().ToUpper())

    If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("The current Login is for Demonstration only. Domain data cannot be restored via the Service Extension."))
      objResult.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
    Else
      If PermissionEngine.GetInstance().CheckPermission("UpdateOnlineService") = True Then
        ' Path example: with BackUpPath "D:\Backups", online service name "site1" and timestamp
        ' "T1", the file is "D:\Backups\site1\<provider guid in upper case>\T1\data.xml".
        sbFileName.Append(SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "BackUpPath"))
        sbFileName.AppendFormat("\{0}\{1}\{2}\data.xml", OnlineServiceRef.Name, Me.ProviderGuid.ToString().ToUpper(), TimeStamp)

        fi = New System.IO.FileInfo(sbFileName.ToString())
        If fi.Exists = True Then
          doc = New System.Xml.XmlDocument()
          objTaskCollection = New SOLTAVIK.Helm.Core.TaskCollection()
          ' The file is opened read-only with FileShare.None, so other access is blocked while it
          ' loads. The stream is closed in Finally even if the XML fails to parse.
          fs = fi.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
          Try
            doc.Load(fs)
          Finally
            fs.Close()
            fs.Dispose()
          End Try

          objParams = New SOLTAVIK.Base.ParameterPropertyCollection()
          ' The whole document is passed as one Base64 string parameter named RestoreData.
          objParams.Add(New SOLTAVIK.Base.ParameterProperty("RestoreData", System.Convert.ToBase64String(SOLTAVIK.Helm.Response.Result.ConvertXmlToByteArray(doc))))

          ' The collection is still empty, so the task id is "1". The task also carries the public
          ' properties of the online service's link to this extension.
          objTask = New SOLTAVIK.Helm.Core.Task((objTaskCollection.Count + 1).ToString(), "Restore", Me, objParams, SOLTAVIK.Helm.Core.OnlineServiceServiceEngine.GetPublicProperties(osse, OnlineServiceRef.Services))

          objTask.SetOnlineService(OnlineServiceRef)
          objTaskCollection.Add(objTask)
          ' The broker's result becomes this method's result, so a broker failure is returned with
          ' its own status and message and no further handling.
          objResult = CoreEngine.GetInstance().ExecuteBrokerTasks(objTaskCollection)

          If objResult.Status = ResponseStatus.Success Then
            ' After a successful restore, the link must exist and point at this extension. A
            ' missing link is created. An existing link whose key differs from
            ' "OnlineServiceKey|Key" (for example "7|12|4" for online service 7 and Key "12|4") is
            ' deleted and recreated. If the key already matches, nothing changes and
            ' objResultServiceExtension stays Nothing.
            If osse Is Nothing = True Then
              objResultServiceExtension = SOLTAVIK.Helm.Core.OnlineServiceServiceExtensionEngine.Create(Me, OnlineServiceRef, osse)
              boolCreate = True
            Else
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Successfully restored data for Domain Id {0} on Online Service Service Extension {1}.", OnlineServiceRef.Key, osse.Key))

              If String.Compare(osse.Key, String.Format("{0}|{1}", OnlineServiceRef.Key, Me.Key)) <> 0 Then
                objResultServiceExtension = SOLTAVIK.Helm.Core.OnlineServiceServiceExtensionEngine.Delete(osse)
                osse.IsDeleted = True

                If objResultServiceExtension.Status = ResponseStatus.Success Then
                  objResultServiceExtension = SOLTAVIK.Helm.Core.OnlineServiceServiceExtensionEngine.Create(Me, OnlineServiceRef, osse)
                End If
              End If
            End If

            ' Nothing here means no link change was needed, which counts as success.
            If objResultServiceExtension Is Nothing = True OrElse objResultServiceExtension.Status = ResponseStatus.Success Then
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Successfully restored data for Online Service {0} on Domain Service Extension {1}.", OnlineServiceRef.Key, osse.Key))
            Else
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Failed to create Domain Service based upon Service Extension {0} for Online Service {1}.", If(osse Is Nothing, Me.Key, osse.Key), OnlineServiceRef.Key))
              ' A failed link change turns the broker's success into an error and keeps the rest
              ' of the broker result's content.
              objResult.Status = ResponseStatus.Error
              objResult.AppendChild(objResultServiceExtension)
            End If
          Else
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Failed to restore data for Online Service {0} on Online Service Service Extension {1}. An error occurred in the Broker.", OnlineServiceRef.Key, If(osse Is Nothing, Me.Key, osse.Key)))
          End If
        Else
          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("Unable to restore data for Online Service {0} as the file {1} does not exist.", OnlineServiceRef.Key, sbFileName.ToString()))
          ' When the backup file is missing, the error carries the service friendly name, the
          ' online service name and the full path as substitutions.
          objResult.SetResponse(ResponseStatus.Error, 39, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "DomainError", String.Format("servicefriendlyname={0}|domainname={1}|restorepath={2}", If(osse Is Nothing, Me.FriendlyName, osse.FriendlyName), OnlineServiceRef.Name, sbFileName.ToString()))
        End If
      Else
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Restore", String.Format("The Account Id: {0} has insufficient permissions to restore a Domain.", SystemSetting.CurrentLogin.AccountId))
        objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
      End If
    End If

    Return objResult
  End Function

  ''' <summary>
  ''' When installed, runs a single Diagnose broker task with no parameters. Otherwise it returns an
  ''' error without contacting the broker.
  ''' </summary>
  Public Function Diagnose() As SOLTAVIK.Helm.Response.Result
    Dim objResult As SOLTAVIK.Helm.Response.Result = Nothing
    Dim objTaskCollection As SOLTAVIK.Helm.Core.TaskCollection = Nothing

    If Me.IsInstalled = True Then
      objTaskCollection = New SOLTAVIK.Helm.Core.TaskCollection()
      objTaskCollection.Add(New SOLTAVIK.Helm.Core.Task((objTaskCollection.Count + 1).ToString(), "Diagnose", Me, Nothing, Nothing))
      objResult = CoreEngine.GetInstance().ExecuteBrokerTasks(objTaskCollection)
    Else
      objResult = New SOLTAVIK.Helm.Response.Result()
      objResult.SetResponse(ResponseStatus.Error, 68, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
    End If

    Return objResult
  End Function

  ''' <summary>
  ''' Shadows rather than overrides, so only calls made through a ServiceExtension reference reach
  ''' this method; calls through a base reference run the base Save alone. The base save runs first,
  ''' and if it fails its result is returned unchanged. After that, the permission is checked, and
  ''' the extension-specific save runs only when the record is dirty or new.
  ''' </summary>
  Public Shadows Function Save() As SOLTAVIK.Helm.Response.Result
    Dim objResult As SOLTAVIK.Helm.Response.Result = Nothing
    Dim objResultServiceExtension As SOLTAVIK.Helm.Response.Result = Nothing
    Dim sbAudit As SOLTAVIK.Base.TagTextValueCollection = Nothing

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Service Extension Id {0}.", Me.ServiceId))
    objResult = MyBase.Save()

    If objResult.Status = ResponseStatus.Success Then
      If PermissionEngine.GetInstance().CheckPermission("UpdateService") = True Then
        If (Me.IsDirty = True OrElse Me.IsNew = True) Then
          Try
            ' Stamped just before the engine save, so the stored row carries the time of this
            ' save.
            Me.LastModifiedDateUTC = DateTime.UtcNow
            objResultServiceExtension = ServiceExtensionEngine.GetInstance().Save(Me)
            If objResultServiceExtension.Status = ResponseStatus.Success Then
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Service Extension Id {0}.", Me.ServiceId))
              objResult.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")
            Else
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Service Extension Id {0}.", Me.ServiceId))
              objResult.SetResponse(ResponseStatus.Error, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError")
              objResult.AppendChild(objResultServiceExtension)
            End If
          Catch excError As Exception
            SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Service Extension.", excError.Message))
            objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Service Extension: {0}.", excError.StackTrace)
          End Try
        Else
          SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Service Extension Id {0}. A save is not required.", Me.ServiceId))
          ' An unchanged record still reports success, so callers such as Refresh can call Save
          ' without checking whether anything changed.
          objResult.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")
        End If
      Else
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Service Extension.", SystemSetting.CurrentLogin.AccountId))
        objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
      End If
    End If

    Return objResult
  End Function

  ''' <summary>
  ''' Refused for demo logins, for accounts without the DeleteService permission, and while
  ''' installed with domains assigned. Otherwise it removes domain links when uninstalled, then
  ''' removes the service from the parent's resources, the extension record, its stored properties,
  ''' methods and limits, and the service row. Last come the interfaces and the config file entry.
  ''' </summary>
  Public Overrides Function Delete() As SOLTAVIK.Helm.Response.Result
    Dim objResult As SOLTAVIK.Helm.Response.Result = New SOLTAVIK.Helm.Response.Result()
    Dim intDomainCount As Integer = 0
    Dim objResultChild As SOLTAVIK.Helm.Response.Result = Nothing
    Dim objDomain As SOLTAVIK.Helm.Core.Domain = Nothing
    Dim objShared As SOLTAVIK.Helm.Core.ServiceExtension = Nothing
    Dim osse As SOLTAVIK.Helm.Core.OnlineServiceServiceExtension
    Dim propCurrent As SOLTAVIK.Helm.Core.ServiceProperty
    Dim methodCurrent As SOLTAVIK.Helm.Core.ServiceMethod
    Dim limitCurrent As SOLTAVIK.Helm.Core.ServiceLimit
    Dim objResource As SOLTAVIK.Helm.Core.ResourceCollection

    SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to Delete Service Extension Id: {0}.", Me.ServiceId))

    If CoreEngine.GetInstance().IsCurrentLoginDemo = True Then
      SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The current Login is for Demonstration only. A Delete is not permitted."))
      objResult.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
    Else
      If PermissionEngine.GetInstance().CheckPermission("DeleteService") = True Then
        Try
          ' Example: an installed extension with 2 domains returns an error with "domaincount=2".
          If Me.IsInstalled = True AndAlso Me.Domains.Count > 0 Then
            SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete the Service Extension Id {0} as it is currently assigned by {1} Domains.", Me.ServiceId, Me.Domains.Count))
            objResult.SetResponse(ResponseStatus.Error, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError", String.Format("domaincount={0}", Me.Domains.Count))
          Else
            ' Domain links are removed only when this extension or its parent is uninstalled. An
            ' installed extension that reaches this point has no domains.
            If Me.IsInstalled = False OrElse Me.Parent.IsInstalled = False Then
              objDomain = Nothing
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Service Extension Id {0} is uninstalled. Attempting to delete Domain Related Data.", Me.ServiceId))

              ' The domain at the counter's position is read. A successful extension delete
              ' removes that domain and the counter nets to zero (-1 then +1), so the list
              ' shrinks while the counter holds. A domain with no matching extension is not
              ' removed but the counter advances past it, so the loop still ends. A failed
              ' delete leaves the loop with the remaining domains untouched.
              While intDomainCount < Me.Domains.Count
                objDomain = Me.Domains(intDomainCount)
                For Each osse In objDomain.Extensions
                  If osse.ServiceId = Me.ServiceId Then
                    objResultChild = osse.Delete()
                    If objResultChild.Status = ResponseStatus.Success Then
                      ' Removes the domain from the cached field directly; Domains has just been
                      ' read, so the field is set.
                      Me._domains.Remove(objDomain)
                      intDomainCount = intDomainCount - 1
                      Exit For
                    Else
                      objResult.AppendChild(objResultChild)
                      Exit While
                    End If
                  End If
                Next

                intDomainCount = intDomainCount + 1
              End While
            End If

            ' Each later stage runs only while nothing has failed.
            If objResult.AllStatus = ResponseStatus.Success Then
              objResource = Me.Parent.Resources
              objResultChild = SOLTAVIK.Helm.Core.SystemSetting.DeleteService(objResource, Me.ServiceId, Me.ProviderGuid, Me.Type)
              If objResultChild.Status = ResponseStatus.Error Then
                objResult.AppendChild(objResultChild)
              End If
            End If


            If objResult.AllStatus = ResponseStatus.Success Then
              objResultChild = SOLTAVIK.Helm.Core.ServiceExtensionEngine.GetInstance().Delete(Me)

              If objResultChild.Status = ResponseStatus.Success Then

                ' Properties(False) limits the sweep to stored properties and leaves out the
                ' placeholders derived from the provider. With no properties, objResultChild still
                ' holds the engine delete's success, so the next stage runs.
                For Each propCurrent In Me.Properties(False)
                  objResultChild = propCurrent.Delete()

                  If objResultChild.Status = ResponseStatus.Error Then
                    objResult.AppendChild(objResultChild)
                    Exit For
                  End If
                Next

                If objResultChild.Status = ResponseStatus.Success Then
                  ' Methods, and the limits below, follow the same pattern of stopping at the
                  ' first failed delete.
                  For Each methodCurrent In Me.Methods
                    objResultChild = methodCurrent.Delete()
                    If objResultChild.Status = ResponseStatus.Error Then
                      objResult.AppendChild(objResultChild)
                      Exit For
                    End If
                  Next

                  If objResultChild.Status = ResponseStatus.Success Then
                    For Each limitCurrent In Me.Limits
                      objResultChild = limitCurrent.Delete()
                      If objResultChild.Status = ResponseStatus.Error Then
                        objResult.AppendChild(objResultChild)
                        Exit For
                      End If
                    Next

                    If objResultChild.Status = ResponseStatus.Success Then
                      objResultChild = SOLTAVIK.Helm.Core.ServiceEngine.Delete(Me)
                      If objResultChild.Status = ResponseStatus.Success Then
                        ' IsDeleted is set once the service row is gone. From here on the method
                        ' reports success whatever the interface and config file steps return, and
                        ' their failures are kept as child results.
                        Me.IsDeleted = True
                        If SOLTAVIK.Helm.Core.SystemSetting.ServiceExtensions.Contains(Me.ProviderGuid, Me.Version, objShared) = False Then 'Aggressively delete Provider Extensions only if no other Server has the same Provider Extension.
                          objResultChild = CoreEngine.GetInstance().DeleteInterfaces(String.Format("providerextensions|{0}|{1}", Me.ProviderGuid.ToString().ToUpper(), Me.Version))
                        End If

                        If objResultChild.Status = ResponseStatus.Success Then
                          ' The config entry is removed only when the parent server no longer
                          ' lists this guid and version, and the change is committed straight
                          ' away.
                          If Me.ParentServer.ServiceExtensions.Contains(Me.ProviderGuid, Me.Version) = False Then
                            objResultChild = SOLTAVIK.Helm.Core.CoreEngine.GetInstance().RemoveServiceExtensionFromConfigFile(Me.Parent, Me.ProviderGuid, Me.Version)
                            If objResultChild.Status = ResponseStatus.Success Then
                              objResultChild = SOLTAVIK.Helm.Core.CoreEngine.GetInstance().CommitConfigFileChanges()
                              If objResultChild.Status = ResponseStatus.Success Then
                                SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully Deleted Service Extension (Service Extension Id: {0} and all related data.", Me.ServiceId))
                              Else
                                objResult.AppendChild(objResultChild)
                              End If
                            Else
                              objResult.AppendChild(objResultChild)
                            End If
                          End If
                        Else
                          objResult.AppendChild(objResultChild)
                        End If
                      Else
                        objResult.AppendChild(objResultChild)
                      End If
                    End If
                  End If
                End If
              Else
                objResult.AppendChild(objResultChild)
              End If
            End If

            ' The outcome follows IsDeleted alone; an error before the service row was deleted
            ' leaves it False.
            If Me.IsDeleted = True Then
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Service Extension Id {0}.", Me.ServiceId))
              objResult.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionSuccess")
            Else
              SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Service Extension Id {0}.", Me.ServiceId))
              objResult.SetResponse(ResponseStatus.Error, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ServiceExtensionError")
            End If
          End If

        Catch excError As Exception
          ' An exception gives a generic error with the stack trace in AdvancedErrors; deletes
          ' already done are not undone here.
          SOLTAVIK.Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete a Service Extension.", excError.Message))
          objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
          objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete a Service Extension: {0}.", excError.StackTrace)
        End Try
      Else
        SOLTAVIK.Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Service Extension.", SystemSetting.CurrentLogin.AccountId))
        objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
      End If

    End If


    Return objResult
  End Function


#End Region

End Class
