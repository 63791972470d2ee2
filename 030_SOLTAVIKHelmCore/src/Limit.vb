Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents one configurable limit bound to a provider (non-empty ProviderGuid), to a
''' provider type (non-zero provider type code) or to the whole system. Name, provider GUID,
''' provider type code and online service type code together identify it.
''' </summary>
Public Class Limit
    Inherits SOLTAVIK.Helm.Core.HelmDataObject

#Region "Private Members"

    'Class name constant used for log statements
    Private Const CLASS_NAME As String = "Limit"
    'Class level variable that stores the Limit name
    Private _limitName As String
    'Class level variable that stores the Limit friendly name
    Private _friendlyName As String
    'Class level variable that stores the Limit data type
    Private _dataType As SOLTAVIK.Base.Enumerators.DataTypeEnum
    'Class level variable that stores the provider identifier
    Private _providerGuid As Guid
    'Class level variable that stores the provider type code
    Private _providerTypeCode As Integer
    'Class level variable that stores the online service type code
    Private _onlineServiceTypeCode As Integer
    'Class level variable that stores the online service type object
    Private _onlineServiceType As OnlineServiceType = Nothing
    'Class level variable that stores the provider type object
    Private _providerType As ProviderType = Nothing

#End Region

#Region "Constructors"

    'Constructor for internal instantiation of the Limit class, since clients
    'should not instantiate themselves.
    Friend Sub New(ByVal LimitName As String, _
                   ByVal LimitFriendlyName As String, _
                   ByVal LimitDataType As SOLTAVIK.Base.Enumerators.DataTypeEnum, _
                   ByVal ProviderGuid As Guid, _
                   ByVal ProviderTypeCode As Integer, _
                   ByVal OnlineServiceTypeCode As Integer, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        MyBase.New(CreationDate, LastModifiedDate)

        _limitName = LimitName
        _friendlyName = LimitFriendlyName
        _dataType = LimitDataType
        _providerGuid = ProviderGuid
        _providerTypeCode = ProviderTypeCode
        ' Only the codes are kept here. The OnlineServiceType and ProviderType objects are
        ' looked up on first access to their properties.
        _onlineServiceTypeCode = OnlineServiceTypeCode

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets the Name of this Limit
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public ReadOnly Property Name() As String
        Get
            Return _limitName
        End Get
    End Property

    ''' <summary>
    ''' Gets the display name of this Limit, which may be translated depending
    ''' on certain circumstances.  This value is also a reference into the
    ''' GlobalizationService.
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public ReadOnly Property FriendlyName() As String
        Get
            ' Always translated. Persistence uses GetFriendlyName(False) so the stored value
            ' stays untranslated.
            Return GetFriendlyName(True)
        End Get
    End Property

    ''' <summary>
    ''' Gets the Data Type of this Limit
    ''' </summary>
    ''' <value>SOLTAVIK.Base.Enumerators.DataTypeEnum</value>
    ''' <returns>SOLTAVIK.Base.Enumerators.DataTypeEnum</returns>
    Public ReadOnly Property Type() As SOLTAVIK.Base.Enumerators.DataTypeEnum
        Get
            Return _dataType
        End Get
    End Property

    ''' <summary>
    ''' Gets the Online Service Type that is used to configure this Limit
    ''' </summary>
    ''' <value>OnlineServiceType</value>
    ''' <returns>OnlineServiceType</returns>
    Public ReadOnly Property OnlineServiceType() As OnlineServiceType
        Get
            ' Loaded on first access and cached. If the lookup leaves the reference as
            ' Nothing, it is retried on every later access.
            If _onlineServiceType Is Nothing Then
                OnlineServiceTypeEngine.GetOnlineServiceType(_onlineServiceTypeCode, _onlineServiceType)
            End If
            Return _onlineServiceType
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the provider identifier to which this Limit is bound
    ''' </summary>
    ''' <value>Guid</value>
    ''' <returns>Guid</returns>
    ''' <remarks>
    ''' Assigning the GUID String.Empty to the property value will disassociate 
    ''' this Limit value from a provider moving it back to it's default system
    ''' level limit settings (if set).
    ''' </remarks>
    Public Property ProviderGuid() As Guid
        Get
            Return _providerGuid
        End Get
        Set(ByVal Value As Guid)
            ' GUIDs are compared as text ignoring case, so assigning the current value again
            ' leaves IsDirty unchanged. Assigning Guid.Empty makes the limit system-level only
            ' if the provider type code is also that of ProviderType.None.
            If String.Compare(Value.ToString, _providerGuid.ToString, True) <> 0 Then
                _providerGuid = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the Provider Type to which this Limit is bound
    ''' </summary>
    ''' <value>ProviderType</value>
    ''' <returns>ProviderType</returns>
    Public ReadOnly Property ProviderType() As ProviderType
        Get
            If _providerType Is Nothing Then
                ' A provider type code of 0 maps straight to ProviderType.None without any
                ' lookup.
                If _providerTypeCode = 0 Then
                    _providerType = SOLTAVIK.Helm.Core.ProviderType.None
                Else
                    ' This lookup needs the online service type code, so reading ProviderType
                    ' may also trigger the OnlineServiceType lookup first.
                    ProviderTypeEngine.GetProviderType(Me.OnlineServiceType.Code, _providerTypeCode, _providerType)
                End If
            End If
            Return _providerType
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating if the current Limit instance is a System Limit
    ''' i.e. the Provider Guid is String.Empty and the Provider Type Code is 0.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public ReadOnly Property IsSystem() As Boolean
        Get
            ' Checks the stored code rather than the ProviderType property, so no lookup is
            ' triggered.
            Return (String.Compare(_providerGuid.ToString, "00000000-0000-0000-0000-000000000000", True) = 0 AndAlso _
                        _providerTypeCode = SOLTAVIK.Helm.Core.ProviderType.None.Code)
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating if this Limit needs to be refreshed
    ''' This property is not persisted at all.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Public ReadOnly Property IsRefreshRequired() As Boolean
        Get
            ' Only the reserved name !$%NULL%$! marks a refresh. The match ignores case and
            ' uses the invariant culture, so it does not vary with the current culture.
            Return (String.Compare(_limitName, "!$%NULL%$!", True, Globalization.CultureInfo.InvariantCulture) = 0)
        End Get
    End Property

    ''' <summary>
    ''' Gets the key for this piece of data capturing it's uniqueness
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The GUID is upper-cased so keys built from the same GUID match whatever its text
            ' case. Example: name MaxDomains, empty GUID, provider type code 0 and online
            ' service type code 5 give MaxDomains|00000000-0000-0000-0000-000000000000|0|5.
            Return _limitName & "|" & _providerGuid.ToString.ToUpper & "|" & _
                    _providerTypeCode & "|" & _onlineServiceTypeCode
        End Get
    End Property

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Sets the display name of this limit
    ''' </summary>
    ''' <param name="Value">
    ''' The value to which the display name will be set.
    ''' </param>
    Friend Sub SetFriendlyName(ByVal Value As String)
        ' Case-sensitive comparison, so changing only the letter case of the name still counts
        ' as an edit and marks the limit dirty.
        If String.Compare(_friendlyName, Value, False, Globalization.CultureInfo.InvariantCulture) <> 0 Then
            _friendlyName = Value
            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Gets the display name of this Limit
    ''' </summary>
    ''' <param name="Translate">A boolean value indicating if the display name
    ''' must be translated into a different language if so specified.</param>
    ''' <returns>A string containing the display name of this Limit.</returns>
    Friend Function GetFriendlyName(ByVal Translate As Boolean) As String
        Dim friendlyName As String
        friendlyName = _friendlyName
        If Translate Then
            ' The untranslated name is the lookup key for the translation.
            friendlyName = SOLTAVIK.Base.TranslationEngine.GetInstance.Translation.Translate(_friendlyName)
        End If

        Return friendlyName
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Saves a Limit to the data store.  Takes data that has been passed to the object and
    ''' persists it to the data store.  If data has been retrieved and then edited, then
    ''' only edited values will be updated.
    ''' </summary>
    Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result

        'Declare private members
        Dim _result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim _me As Limit = Nothing

        'First thing is to save the base
        Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   CLASS_NAME, _
                                   "Save", _
                                   String.Format("Attempting to save the Limit {0}.", _limitName))
        ' The base save runs first. If it does not succeed, its result is returned unchanged
        ' and nothing is written here.
        _result = MyBase.Save()

        If _result.Status = ResponseStatus.Success Then
            ' Only a limit with a non-empty provider GUID, or with provider type code 0, is
            ' written here. An empty GUID with a non-zero provider type code skips the write,
            ' and the base result is returned.
            Try

                'For delete and save with a valid provider
                If _providerGuid.CompareTo(New Guid("00000000-0000-0000-0000-000000000000")) <> 0 OrElse _
                   _providerTypeCode = 0 Then

                    ' The modification time is stamped before the engine call because
                    ' LimitUpdate sends LastModifiedDateUTC as ticks. A limit that is neither
                    ' new nor dirty keeps the base result.
                    If IsNew OrElse IsDirty Then
                        LastModifiedDateUTC = Date.UtcNow
                        _result = LimitEngine.Save(Me)
                    End If
                End If

            Catch ex As Exception

                Helm.Diagnostics.Log.Error("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "Save", _
                                           String.Format("The exception {0} occurred while attempting to save the Limit.", ex.Message))

                ' LimitEngine catches only SqlException, so other exceptions thrown during the
                ' engine call end here with code 1. The stack trace, not the message, goes
                ' into AdvancedErrors.
                _result.SetResponse(ResponseStatus.Failure, 1)
                _result.AdvancedErrors = _
                    String.Format("The following exception occurred while attempting to save the Limit: {0}.", _
                                  ex.StackTrace)

            End Try
        End If

        'Now return
        Return _result

    End Function

    ''' <summary>
    ''' Method used internally for updating the data store to indicate that this 
    ''' Limit object has been deleted by the user.  The only time a limit is
    ''' actually deleted from the database is when the provider type code and the
    ''' provider guid pair is set to system in which value is not being persisted
    ''' to the database anymore and it should be deleted indeed.
    ''' </summary>
    ''' <returns>Result</returns>
    Friend Overridable Shadows Function Delete() As SOLTAVIK.Helm.Response.Result

        'First get the base class to delete
        Dim _result As SOLTAVIK.Helm.Response.Result = Nothing

        ' Shadows hides the base Delete. A call through a HelmDataObject reference runs the
        ' base version and never reaches the data store code below.
        Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                   CLASS_NAME, _
                                   "Delete", _
                                   String.Format("Attempting to delete the Limit {0}.", _limitName))
        _result = MyBase.Delete()

        ' Only an instance of exactly Limit deletes its row here. For derived types the base
        ' result is returned and this method does not set IsDeleted.
        If _result.Status = ResponseStatus.Success AndAlso Me.GetType Is GetType(Limit) Then

            _result = LimitEngine.Delete(Me)
            If _result.Status = ResponseStatus.Success Then
                Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "Delete", _
                                           String.Format("Successfully deleted the Limit {0}.", _limitName))

                ' Set only after the stored procedure reports success, so IsDeleted stays
                ' False when LimitDelete fails.
                Me.IsDeleted = True
            Else
                Helm.Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                           CLASS_NAME, _
                                           "Delete", _
                                           String.Format("Failed to delete the Limit {0}.", _limitName))
            End If
        End If

        'Now return
        Return _result

    End Function

#End Region

End Class

''' <summary>
''' Data access for Limit. All members are Shared and the constructor is private. Each call
''' opens and closes its own SQL connection.
''' </summary>
Friend NotInheritable Class LimitEngine
    'Class name constant used for log statements
    Private Const CLASS_NAME As String = "LimitEngine"

#Region "Public Shared Methods"

    ''' <summary>
    ''' Default constructor just to create a default of this classes as this is an utility class
    ''' </summary>
    Private Sub New()
        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  CLASS_NAME, _
                  "Constructor", _
                  "Creating a new object instance.")
    End Sub

    ''' <summary>
    ''' This method is used for saving Limits into the data store.
    ''' </summary>
    ''' <param name="LimitRef">An instance object reference pointing to the
    ''' Limit to be saved.</param>
    ''' <returns>A result object referencing the outcome of saving the Limit
    ''' into the data store.</returns>
    Friend Shared Function Save(ByRef LimitRef As Limit) As SOLTAVIK.Helm.Response.Result

        ' If a stored procedure returns a non-zero code without throwing, this result is
        ' returned as newly constructed, SetResponse is never called, and the object flags
        ' stay unchanged.
        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _response As Integer
        Dim _sqlParams As Integer
        Dim _conn As New System.Data.SqlClient.SqlConnection
        ' Builds parameter text for the debug log only; it is not sent to the database.
        Dim _parameters As New Text.StringBuilder

        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  CLASS_NAME, _
                  "Save", _
                  "Attempting to save Limit data to the database.")

        ' A new limit is inserted with LimitAdd and an existing dirty one is updated with
        ' LimitUpdate. An existing limit that is not dirty makes no database call.
        If LimitRef.IsNew Then
            _conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr
            Try
                _parameters.AppendFormat("(@LimitName: {0}, @ProviderGuid: {1}, ", _
                                         LimitRef.Name, _
                                         LimitRef.ProviderGuid.ToString)
                _parameters.AppendFormat("@ProviderTypeCode: {0}, @OnlineServiceTypeCode: {1}", _
                                         LimitRef.ProviderType.Code, _
                                         LimitRef.OnlineServiceType.Code)
                _parameters.AppendFormat("@DataType: {0}, @FriendlyName: {1}", _
                                         LimitRef.Type, _
                                         LimitRef.GetFriendlyName(False))
                _parameters.AppendFormat("@CreationDate: {0})", _
                                         LimitRef.CreationDateUTC.Ticks)

                _conn.Open()

                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "Save", _
                          String.Format("Executing stored procedure LimitAdd with parameters {0}.", _
                                        _parameters.ToString))

                ' Dates are sent as Ticks, counts of 100-nanosecond intervals; one second is
                ' 10,000,000 ticks. The provider type code comes from the ProviderType
                ' property, so a stored code of 0 is sent as ProviderType.None.Code.
                _response = Helm4DB.LimitAdd(_conn, LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, LimitRef.OnlineServiceType.Code, LimitRef.Type, LimitRef.GetFriendlyName(False), LimitRef.CreationDateUTC.Ticks, _sqlParams)

                If _response = 0 Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              CLASS_NAME, _
                              "Save", _
                              "The stored procedure LimitAdd executed successfully.")

                    _result.SetResponse(ResponseStatus.Success, 2, , , String.Format("storedprocedurename={0}", "LimitAdd"))
                    _result.SetString(LimitRef.Name)

                    'We need to reset the new and dirty flags
                    If LimitRef.GetType Is GetType(Limit) Then
                        ' Only reached for an exact Limit. Derived types keep IsNew and
                        ' IsDirty set after a successful add and must clear them themselves.
                        LimitRef.IsNew = False
                        LimitRef.IsDirty = False
                    End If
                End If
            Catch ex As System.Data.SqlClient.SqlException

                ' Only SQL errors are handled here. Each SqlError is logged separately, and
                ' the result gets failure code 3 with the stack trace.
                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "Save", _
                          "The stored procedure LimitAdd failed with the following exceptions...")

                _result.SetResponse(ResponseStatus.Failure, 3, , , String.Format("storedprocedurename={0}", "LimitAdd"))

                Dim _sqlError As System.Data.SqlClient.SqlError
                For Each _sqlError In ex.Errors

                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                              CLASS_NAME, _
                              "Save", _
                              String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                            _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
                Next

                _result.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to add a Limit: {0}", _
                                  ex.StackTrace)

            Finally
                ' Runs after success or a SQL error. The connection is closed and disposed
                ' only if it reached the Open state.
                If _conn.State = ConnectionState.Open Then
                    _conn.Close()
                    _conn.Dispose()
                End If
            End Try
        Else
            If LimitRef.IsDirty Then
                _conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

                Try
                    _parameters.AppendFormat("(@LimitName: {0}, @ProviderGuid: {1}, ", _
                                             LimitRef.Name, _
                                             LimitRef.ProviderGuid.ToString)
                    _parameters.AppendFormat("@ProviderTypeCode: {0}, @OnlineServiceTypeCode: {1} ", _
                                             LimitRef.ProviderType.Code, _
                                             LimitRef.OnlineServiceType.Code)
                    _parameters.AppendFormat("@DataType: {0}, @FriendlyName: {1} ", _
                                             LimitRef.Type, _
                                             LimitRef.GetFriendlyName(False))
                    _parameters.AppendFormat("@LastModifiedDate: {0})", _
                                             LimitRef.LastModifiedDateUTC.Ticks)

                    _conn.Open()

                    Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              CLASS_NAME, _
                              "Save", _
                              String.Format("Executing stored procedure LimitUpdate with parameters {0}.", _
                                            _parameters.ToString))

                    ' LastModifiedDateUTC was set by Limit.Save just before this call.
                    ' CreationDateUTC is not sent on update.
                    _response = Helm4DB.LimitUpdate(_conn, LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, LimitRef.OnlineServiceType.Code, LimitRef.Type, LimitRef.GetFriendlyName(False), LimitRef.LastModifiedDateUTC.Ticks, _sqlParams)


                    If _response = 0 Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                                  CLASS_NAME, _
                                  "Save", _
                                  "The stored procedure LimitUpdate executed successfully.")

                        _result.SetResponse(ResponseStatus.Success, 2, , , String.Format("storedprocedurename={0}", "LimitUpdate"))
                        _result.SetString(LimitRef.Name)

                        'We need to reset the new and dirty flags
                        If LimitRef.GetType Is GetType(Limit) Then
                            ' As with LimitAdd, the flags are cleared only for an exact Limit.
                            LimitRef.IsNew = False
                            LimitRef.IsDirty = False
                        End If
                    End If
                Catch ex As System.Data.SqlClient.SqlException

                    Log.Error("SOLTAVIK.Helm.Core.dll", _
                              CLASS_NAME, _
                              "Save", _
                              "The stored procedure LimitUpdate failed with the following exceptions...")

                    _result.SetResponse(ResponseStatus.Failure, 3, , , String.Format("storedprocedurename={0}", "LimitUpdate"))

                    Dim _sqlError As System.Data.SqlClient.SqlError
                    For Each _sqlError In ex.Errors

                        Log.Error("SOLTAVIK.Helm.Core.dll", _
                                  CLASS_NAME, _
                                  "Save", _
                                  String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                                _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
                    Next

                    _result.AdvancedErrors = _
                    String.Format("An exception occurred while attempting to update a Limit: {0}", _
                                  ex.StackTrace)

                Finally
                    If _conn.State = ConnectionState.Open Then
                        _conn.Close()
                        _conn.Dispose()
                    End If
                End Try
            End If
        End If

        Return _result

    End Function

    ''' <summary>
    ''' This method is used internally for deleting Limits from the data store
    ''' </summary>
    ''' <param name="LimitRef">An instance object reference pointing to the
    ''' Limit to be deleted.</param>
    ''' <returns>A result object referencing the outcome of deleting the Limit
    ''' from the data store.</returns>
    Friend Shared Function Delete(ByRef LimitRef As Limit) As SOLTAVIK.Helm.Response.Result

        Dim _result As New SOLTAVIK.Helm.Response.Result
        Dim _sqlParams As Integer
        Dim _conn As New System.Data.SqlClient.SqlConnection

        Log.Debug("SOLTAVIK.Helm.Core.dll", _
                  CLASS_NAME, "Delete", _
                  "Attempting to delete a Limit from the database.")

        _conn.ConnectionString = Data.HelmData.GetInstance.GetConnStr

        Try
            Dim _response As Integer

            _conn.Open()

            Log.Debug("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, _
                      "Delete", _
                      String.Format("Executing stored procedure LimitDelete with parameters (@LimitName: {0}, @ProviderGuid: {1}, @ProviderTypeCode: {2}, @OnlineServiceTypeCode: {3}).", _
                                    LimitRef.Name, _
                                    LimitRef.ProviderGuid.ToString, _
                                    LimitRef.ProviderType.Code, _
                                    LimitRef.OnlineServiceType.Code))

            ' The row is identified by name, provider GUID, provider type code and online
            ' service type code, the same four parts that make up Limit.Key.
            _response = Helm4DB.LimitDelete(_conn, LimitRef.Name, LimitRef.ProviderGuid, LimitRef.ProviderType.Code, LimitRef.OnlineServiceType.Code, _sqlParams)

            ' A non-zero return code leaves the result as newly constructed and IsDeleted
            ' unset by the caller.
            If _response = 0 Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "Delete", _
                          "The stored procedure LimitDelete executed successfully.")

                _result.SetResponse(ResponseStatus.Success, 2, , , String.Format("storedprocedurename={0}", "LimitDelete"))
                _result.SetString(LimitRef.Name)

            End If

        Catch ex As System.Data.SqlClient.SqlException

            Log.Error("SOLTAVIK.Helm.Core.dll", _
                      CLASS_NAME, "Delete", _
                      "The stored procedure LimitDelete failed with the following exceptions...")

            _result.SetResponse(ResponseStatus.Failure, 3, , , String.Format("storedprocedurename={0}", "LimitDelete"))

            Dim _sqlError As System.Data.SqlClient.SqlError
            For Each _sqlError In ex.Errors

                Log.Error("SOLTAVIK.Helm.Core.dll", _
                          CLASS_NAME, _
                          "Delete", _
                          String.Format("Procedure: {0}, Error Number: {1}, Message: {2}.", _
                                        _sqlError.Procedure, _sqlError.Number, _sqlError.Message))
            Next
            _result.AdvancedErrors = _
                String.Format("An exception occurred while attempting to delete a Limit: {0}", _
                              ex.StackTrace)
        Finally
            If _conn.State = ConnectionState.Open Then
                _conn.Close()
                _conn.Dispose()
            End If
        End Try

        Return _result

    End Function

#End Region

End Class
