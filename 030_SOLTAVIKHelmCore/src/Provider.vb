' Represents one provider record whose identity fields are fixed by the constructor, while its
' type, online service type, parent server and its property, method, limit and extension
' collections are fetched from the engines on first access and then cached in fields. Save and
' Delete defer to the base class first and call ProviderEngine only when that base step reports
' Success, so base-level checks can stop persistence. The shared GetEnumerator builds enumerators
' from a pipe-delimited type string and a list of value/label pairs, and registers them once per
' name in CoreEngine's Enumerators.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

#Region "Provider"
Public NotInheritable Class Provider
    Inherits HelmDataObject

    Private Const ClassName As String = "Provider"

    ''' <summary>
    ''' Starts as Guid.Empty until the constructor assigns it; Key and both collection lookups are
    ''' derived from this value.
    ''' </summary>
    Private _providerGuid As Guid = Guid.Empty
    Private _providerTypeCode As Integer
    ''' <summary>
    ''' Every reference field from here on starts as Nothing to mean "not loaded yet"; the matching
    ''' property fills it on first read and reuses it afterwards.
    ''' </summary>
    Private _providerType As ProviderType = Nothing
    Private _onlineServiceTypeCode As Integer
    Private _onlineServiceType As OnlineServiceType
    Private _providerName As String
    Private _providerFriendlyName As String
    Private _providerVersion As String
    Private _providerCulture As String
    Private _providerPublicKeyToken As String
    Private _isIpAddressRequired As Boolean
    Private _serverId As Integer
    Private _server As Server = Nothing

    Private _properties As Base.Provider.ProviderPropertyCollection = Nothing
    Private _methods As ProviderMethodCollection = Nothing
    Private _limits As ProviderLimitCollection = Nothing
    Private _extensions As ProviderExtensionCollection = Nothing

    ''' <summary>
    ''' Friend, so instances are created only inside this assembly; only codes and ids are stored
    ''' here, and the related objects are resolved later from them.
    ''' </summary>
    Friend Sub New(ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal ServerId As Integer, ByVal ProviderName As String, ByVal ProviderFriendlyName As String, ByVal ProviderVersion As String, ByVal ProviderCulture As String, ByVal PublicKeyToken As String, ByVal IsIpAddressRequired As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        Me._providerGuid = ProviderGuid
        Me._providerTypeCode = ProviderTypeCode
        Me._onlineServiceTypeCode = OnlineServiceTypeCode
        Me._serverId = ServerId
        Me._providerName = ProviderName
        Me._providerFriendlyName = ProviderFriendlyName
        Me._providerVersion = ProviderVersion
        Me._providerCulture = ProviderCulture
        Me._providerPublicKeyToken = PublicKeyToken
        Me._isIpAddressRequired = IsIpAddressRequired
    End Sub

    Public ReadOnly Property ProviderGuid() As Guid
        Get
            Return Me._providerGuid
        End Get
    End Property

    Public ReadOnly Property [Type]() As ProviderType
        Get
            ' The lookup needs both codes; if the engine leaves the field Nothing, the getter
            ' returns Nothing and calls the engine again on the next read.
            If Me._providerType Is Nothing Then
                ProviderTypeEngine.GetProviderType(Me._onlineServiceTypeCode, Me._providerTypeCode, Me._providerType)
            End If

            Return Me._providerType
        End Get
    End Property

    Public ReadOnly Property OnlineServiceType() As OnlineServiceType
        Get
            If Me._onlineServiceType Is Nothing Then
                OnlineServiceTypeEngine.GetOnlineServiceType(Me._onlineServiceTypeCode, Me._onlineServiceType)
            End If

            Return Me._onlineServiceType
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return Me._providerName
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            ' Always returns the translated text; Save reads the raw stored value through
            ' GetFriendlyName(False) instead.
            Return Me.GetFriendlyName(True)
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return Me._providerVersion
        End Get
    End Property

    Friend ReadOnly Property Culture() As String
        Get
            Return Me._providerCulture
        End Get
    End Property

    Friend ReadOnly Property PublicKeyToken() As String
        Get
            Return Me._providerPublicKeyToken
        End Get
    End Property

    Public ReadOnly Property IsIpAddressRequired() As Boolean
        Get
            Return Me._isIpAddressRequired
        End Get
    End Property

    Friend ReadOnly Property ServerId() As Integer
        Get
            Return Me._serverId
        End Get
    End Property

    Friend ReadOnly Property ParentServer() As Server
        Get
            ' Loaded on demand from the stored server id, so the constructor never touches
            ' ServerEngine.
            If Me._server Is Nothing Then
                ServerEngine.GetServer(Me._serverId, Me._server)
            End If

            Return Me._server
        End Get
    End Property

    Public ReadOnly Property Properties() As Base.Provider.ProviderPropertyCollection
        Get
            ' The collection is created before the engine fills it, so even an empty result stays
            ' cached and the engine is not called again for this instance.
            If Me._properties Is Nothing Then
                Me._properties = New Base.Provider.ProviderPropertyCollection()
                ProviderEngine.GetProviderProperties(Me, Me._properties)
            End If
            Return Me._properties
        End Get
    End Property

    Public ReadOnly Property Extensions() As ProviderExtensionCollection
        Get
            If Me._extensions Is Nothing Then
                Me._extensions = New ProviderExtensionCollection
                ProviderExtensionEngine.GetProviderExtensions(Me, Me._extensions)
            End If

            Return Me._extensions
        End Get
    End Property

    Friend ReadOnly Property Methods() As ProviderMethodCollection
        Get
            If Me._methods Is Nothing Then
                Me._methods = New ProviderMethodCollection()
                ProviderEngine.GetMethods(Me, Me._methods)
            End If
            Return Me._methods
        End Get
    End Property

    Friend ReadOnly Property Limits() As ProviderLimitCollection
        Get
            If Me._limits Is Nothing Then
                Me._limits = New ProviderLimitCollection()
                ProviderEngine.GetLimits(Me, Me._limits)
            End If
            Return Me._limits
        End Get
    End Property

    ''' <summary>
    ''' The GUID in the default ToString format is the identity string, the same form
    ''' ProviderCollection.Contains passes to its base lookup.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return Me._providerGuid.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Replaces the cached collection and skips the lazy load, but unlike SetName it does not set
    ''' IsDirty, so Save will not write because of this call.
    ''' </summary>
    Friend Overloads Sub SetProperties(ByRef ProviderPropertiesRef As Base.Provider.ProviderPropertyCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetProperties", String.Format("Setting Properties for Provider (Guid: {0}, Version: {1}).", Me.ProviderGuid.ToString.ToUpper(), Me.Version))

        Me._properties = ProviderPropertiesRef
    End Sub

    Friend Sub SetLimits(ByRef ProviderLimitsRef As ProviderLimitCollection)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimits", String.Format("Setting Limits for Provider (Guid: {0}, Version: {1}).", Me.ProviderGuid.ToString.ToUpper(), Me.Version))

        Me._limits = ProviderLimitsRef
    End Sub

    Friend Sub SetName(ByVal Name As String)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetName", String.Format("Setting Provider (Guid: {0}, Version: {1}) Name to {2}.", Me.ProviderGuid.ToString.ToUpper(), Me.Version, Name))

        Me._providerName = Name
        ' Marking the object dirty is what makes the next Save call ProviderEngine.Save.
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' With Translate False the stored friendly name is returned unchanged, so persisting never
    ''' overwrites it with a translated form.
    ''' </summary>
    Friend Function GetFriendlyName(ByVal Translate As Boolean) As String
        Dim FriendlyNameValue As String = Me._providerFriendlyName

        If Translate = True Then
            FriendlyNameValue = SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(Me._providerFriendlyName)
        End If

        Return FriendlyNameValue
    End Function

    Friend Overloads Function Save() As SOLTAVIK.Helm.Response.Result
        Dim SaveResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Provider (Guid: {0}, Version {1}).", Me._providerGuid.ToString.ToUpper(), Me._providerVersion))

        ' If the base step fails, its result is returned as is and nothing is written.
        SaveResult = MyBase.Save()

        If SaveResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
            Try
                ' An unchanged existing provider skips the write and returns the base Success
                ' result.
                If (Me.IsDirty = True OrElse Me.IsNew = True) Then
                    ' Set before the engine call, so the timestamp changes even when the engine
                    ' save then fails.
                    Me.LastModifiedDateUTC = DateTime.UtcNow

                    ' Reading Me.Type here forces the lazy type lookup; both codes are written
                    ' from the resolved type rather than the raw constructor codes, and culture,
                    ' public key token and server id are not passed.
                    SaveResult = Core.ProviderEngine.Save(Me.ProviderGuid, Me.Type.Code, Me.Type.OnlineServiceTypeCode, Me.Name, GetFriendlyName(False), Me.IsIpAddressRequired, Me.Version)

                    If SaveResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved the Provider (Guid: {0}, Version {1}).", Me._providerGuid.ToString.ToUpper(), Me._providerVersion))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save the Provider (Guid: {0}, Version {1}).", Me.ProviderGuid.ToString.ToUpper(), Me.Version))
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Provider.", ex.Message))

                ' The error is written onto whichever result the variable holds when the exception
                ' occurs, either the base result or the engine result.
                SaveResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Error, ResponseDetail.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                SaveResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Provider: {0}.", ex.StackTrace)
            End Try
        End If

        Return SaveResult
    End Function

    Friend Overloads Function Delete() As SOLTAVIK.Helm.Response.Result
        Dim DeleteResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Provider (Guid: {0}, Version {1}).", Me._providerGuid.ToString.ToUpper(), Me._providerVersion))

        ' The engine delete runs only if the base step succeeds; otherwise the base result is
        ' returned.
        DeleteResult = MyBase.Delete()

        If DeleteResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
            Try
                DeleteResult = Core.ProviderEngine.Delete(Me)

                If DeleteResult.Status = SOLTAVIK.Helm.Response.ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully delete the Provider (Guid: {0}, Version {1}).", Me._providerGuid.ToString.ToUpper(), Me._providerVersion))

                    ' The deleted flag is set only after the engine reports Success, so a failed
                    ' delete leaves the object usable.
                    Me.IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the Provider (Guid: {0}, Version {1}).", Me._providerGuid.ToString.ToUpper(), Me._providerVersion))
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Provider.", ex.Message))

                DeleteResult.SetResponse(SOLTAVIK.Helm.Response.ResponseStatus.Error, ResponseDetail.GenericError, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                DeleteResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Provider: {0}.", ex.StackTrace)
            End Try
        End If

        Return DeleteResult
    End Function

    ''' <summary>
    ''' Returns Nothing for any type not starting with "ENUM" (case-insensitive); names act as a
    ''' global cache key, so a second call with the same name returns the first enumerator whatever
    ''' type or values it is given.
    ''' </summary>
    Public Overloads Shared Function GetEnumerator(ByVal Name As String, ByVal [Type] As String, ByVal PossibleValues As String) As Base.Enumerators.Enumerator
        Dim EnumeratorValue As Base.Enumerators.Enumerator = Nothing

        If [Type].StartsWith("ENUM", True, Nothing) Then
            If CoreEngine.GetInstance.Enumerators.Contains(Name, EnumeratorValue) = False Then
                ' The type string needs at least three pipe-separated parts, since indexes 1 and 2
                ' are read in the loop.
                Dim TypeValues As String() = [Type].Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                ' Splitting on both ',' and '=' turns "1=One,2=Two" into 1, One, 2, Two, so the
                ' array has to hold an even count of entries in value, label order.
                Dim PossibleValuesArray As String() = PossibleValues.Split(",=".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                EnumeratorValue = New SOLTAVIK.Base.Enumerators.Enumerator(Name)

                ' With type "ENUM|A|B" and the values above, the loop adds ("1", "B|A|One", "One")
                ' and ("2", "B|A|Two", "Two"), stepping two entries at a time.
                For Index As Integer = 0 To PossibleValuesArray.Length - 1 Step 2
                    EnumeratorValue.Values.Add(New SOLTAVIK.Base.Enumerators.EnumeratorValue(PossibleValuesArray(Index), TypeValues(2) & "|" & TypeValues(1) & "|" & PossibleValuesArray(Index + 1), PossibleValuesArray(Index + 1)))
                Next

                ' Registering the new enumerator lets later calls with this name reuse it instead
                ' of parsing again.
                CoreEngine.GetInstance.Enumerators.Add(EnumeratorValue)
            End If
        End If

        Return EnumeratorValue
    End Function

End Class
#End Region
