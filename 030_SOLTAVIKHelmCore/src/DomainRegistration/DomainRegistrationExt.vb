' Represents one domain registration extension with its availability, transfer and fee settings.
' It tracks changes through the inherited IsDirty and IsNew flags, so Save writes only new or
' changed objects. Related objects are fetched on demand from the singleton engines: the parent
' extension, the registrar, the periods, the template properties and the checkbox groups. The
' registrar, the periods and the checkbox groups are cached in fields once they are loaded. Both
' Create methods refuse a demo login, then check a named permission, then call an engine and wrap
' its outcome in a Result. Save and Delete pass the whole object to DomainRegistrationExtEngine,
' and GetWhoIsData walks up the parent chain to find the registrar whose config file holds the
' WHOIS settings.
Option Explicit On
Option Strict On

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports System.IO

Namespace DomainRegistration

    ''' <summary>
    ''' Inherits the record timestamps and the IsNew and IsDirty flags from HelmDataObject. An id of
    ''' -1 marks an object that has not been stored yet.
    ''' </summary>
    Public Class DomainRegistrationExt
        Inherits HelmDataObject

#Region "  Data Attributes "
        ''' <summary>
        ''' Holds the stored id, or -1 until Save receives an id from the engine.
        ''' </summary>
        Private _domainRegistrationExtId As Integer
        ''' <summary>
        ''' Only a value above zero counts as a parent link, both in ParentDomainRegistrationExt and
        ''' in GetWhoIsData.
        ''' </summary>
        Private _parentDomainRegistrationExtId As Integer
        ''' <summary>
        ''' Keeps the last parent loaded by ParentDomainRegistrationExt and stays Nothing until a
        ''' parent id above zero is read.
        ''' </summary>
        Private _parentDomainRegistrationExt As DomainRegistrationExt
        ''' <summary>
        ''' Set only in the constructor and used to load the Registrar.
        ''' </summary>
        Private _registrarId As Integer
        Private _extensionName As String
        Private _IsAvailable As Boolean
        Private _isTransferable As Boolean
        Private _transferExtPeriodId As Integer
        Private _availableStartDate As Date
        Private _availableEndDate As Date
        Private _domainRegistrationExtGUID As Guid
        Private _transferFee As Decimal
        ''' <summary>
        ''' Cache for the Registrar property, filled on the first read when _registrarId is above
        ''' zero.
        ''' </summary>
        Private _registrarObj As Registrar
        ''' <summary>
        ''' Cache for Periods. Nothing means not loaded yet, and that also tells
        ''' CreateDomainRegistrationExtensionPeriod not to append to it.
        ''' </summary>
        Private _periods As DomainRegistrationExtPeriodCollection
        ''' <summary>
        ''' Filled as a by-product of loading template properties for a non-manual registrar,
        ''' because the engine call receives this field as its last argument.
        ''' </summary>
        Private _DomainRegistrationTemplateCheckboxGroups As DomainRegistrationTemplateCheckboxGroupCollection = Nothing
        ''' <summary>
        ''' Passed to every Log call so that log entries can be traced to this type.
        ''' </summary>
        Private Const CLASS_NAME As String = "DomainRegistrationExt"
#End Region

#Region "  Constructors "

        ''' <summary>
        ''' Builds the object from stored values or for a new record. The fields are written
        ''' directly rather than through the setters, so construction never sets IsDirty.
        ''' </summary>
        Public Sub New(ByVal DomainRegistrationExtId As Integer, _
                       ByVal RegistrarId As Integer, _
                       ByVal ParentDomainRegistrationExtId As Integer, _
                       ByVal ExtensionName As String, _
                       ByVal IsAvailable As Boolean, _
                       ByVal IsTransferable As Boolean, _
                       ByVal TransferExtPeriodId As Integer, _
                       ByVal AvailableStartDate As Date, _
                       ByVal AvailableEndDate As Date, _
                       ByVal TransferFee As Decimal, _
                       ByVal CreationDate As Date, _
                       ByVal LastModifiedDate As Date)

            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug(CoreAssemblyName, CLASS_NAME, "New", "Creating a new object instance.")

            _domainRegistrationExtId = DomainRegistrationExtId
            _registrarId = RegistrarId
            _parentDomainRegistrationExtId = ParentDomainRegistrationExtId
            _extensionName = ExtensionName
            _IsAvailable = IsAvailable
            _isTransferable = IsTransferable
            _availableStartDate = AvailableStartDate
            _availableEndDate = AvailableEndDate
            _transferFee = TransferFee
            _transferExtPeriodId = TransferExtPeriodId
            ' An id of -1 marks a record that is not yet stored. For example, New(-1, ...) gives
            ' IsNew = True, which makes Save write the object even though IsDirty is still False.
            IsNew = (_domainRegistrationExtId = -1)

        End Sub

#End Region

#Region "  Public Properties "

        ''' <summary>
        ''' Holds the id of the period used for transfers. Like the other setters, it marks the
        ''' object dirty only when the value actually changes.
        ''' </summary>
        Public Property TransferExtPeriodId() As Integer
            Get
                Return _transferExtPeriodId
            End Get
            Set(ByVal value As Integer)
                ' Comparing first keeps IsDirty False when the same value is assigned again, so
                ' Save can report that no write was needed.
                If _transferExtPeriodId <> value Then
                    _transferExtPeriodId = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the DomainRegistrationExts unique indentifier
        ''' </summary>
        ''' <value>integer</value>
        Public ReadOnly Property DomainRegistrationExtId() As Integer
            Get
                Return _domainRegistrationExtId
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the ParentDomainRegistrationExtId
        ''' </summary>
        ''' <value>integer</value>
        Public Property ParentDomainRegistrationExtId() As Integer
            Get
                Return _parentDomainRegistrationExtId
            End Get
            Set(ByVal value As Integer)
                If _parentDomainRegistrationExtId <> value Then
                    _parentDomainRegistrationExtId = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the ParentDomainRegistrationExt object
        ''' </summary>
        ''' <value>DomainRegistrationExt</value>
        Public ReadOnly Property ParentDomainRegistrationExt() As DomainRegistrationExt
            Get
                ' While the parent id is above zero, every read reloads the parent from the
                ' engine. Otherwise the field is returned as it stands, which is Nothing unless a
                ' parent was loaded earlier.
                If _parentDomainRegistrationExtId > 0 Then
                    DomainRegistrationExtEngine.GetInstance().GetDomainRegistrationExt(_parentDomainRegistrationExtId, _parentDomainRegistrationExt)
                End If
                Return _parentDomainRegistrationExt
            End Get
        End Property

        ''' <summary>
        ''' Gets the RegistrarId
        ''' </summary>
        ''' <value>integer</value>
        Public ReadOnly Property RegistrarId() As Integer
            Get
                Return _registrarId
            End Get
        End Property

        ''' <summary>
        ''' Gets the registrar object
        ''' </summary>
        Public ReadOnly Property Registrar() As Registrar
            Get
                ' Loaded once and then reused. A registrar id of zero or less returns Nothing.
                If _registrarObj Is Nothing AndAlso _registrarId > 0 Then
                    RegistrarEngine.GetInstance().GetRegistrar(_registrarId, _registrarObj)
                End If
                Return _registrarObj
            End Get
        End Property


        ''' <summary>
        ''' Gets or sets the ExtensionName
        ''' </summary>
        ''' <value>string</value>
        Public Property ExtensionName() As String
            Get
                Return _extensionName
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and "" as equal, so assigning "" when the
                ' name is Nothing changes neither the field nor IsDirty.
                If _extensionName <> value Then
                    _extensionName = value
                    IsDirty = True
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the IsAvailable
        ''' </summary>
        ''' <value>boolean</value>
        Public Property IsAvailable() As Boolean
            Get
                Return _IsAvailable
            End Get
            Set(ByVal value As Boolean)
                If _IsAvailable <> value Then
                    _IsAvailable = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the IsTransferable
        ''' </summary>
        ''' <value>boolean</value>
        Public Property IsTransferable() As Boolean
            Get
                Return _isTransferable
            End Get
            Set(ByVal value As Boolean)
                If _isTransferable <> value Then
                    _isTransferable = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the AvailableStartDate
        ''' </summary>
        ''' <value>date</value>
        Public Property AvailableStartDate() As Date
            Get
                Return _availableStartDate
            End Get
            Set(ByVal value As Date)
                If _availableStartDate <> value Then
                    _availableStartDate = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the AvailableEndDate
        ''' </summary>
        ''' <value>date</value>
        Public Property AvailableEndDate() As Date
            Get
                Return _availableEndDate
            End Get
            Set(ByVal value As Date)
                If _availableEndDate <> value Then
                    _availableEndDate = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the TransferFee
        ''' </summary>
        ''' <value>decimal</value>
        Public Property TransferFee() As Decimal
            Get
                Return _transferFee
            End Get
            Set(ByVal value As Decimal)
                ' Decimal equality ignores scale, so replacing 10.0 with 10.00 counts as no change
                ' and leaves IsDirty as it was.
                If _transferFee <> value Then
                    _transferFee = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets the DomainRegistrationExtPeriods defined by this DomainRegistrationExt
        ''' </summary>
        ''' <value>DomainRegistrationExtPeriodCollection</value>
        Public ReadOnly Property Periods() As DomainRegistrationExtPeriodCollection
            Get
                ' Loaded once on the first read, using the current id, and then reused. Periods
                ' created later reach this cache only through the append in
                ' CreateDomainRegistrationExtensionPeriod.
                If _periods Is Nothing Then
                    DomainRegistrationExtPeriodEngine.GetInstance().GetDomainRegistrationExtPeriods(DomainRegistrationExtId, _periods)
                End If
                Return _periods
            End Get
        End Property

#End Region

#Region "  Public Overrides Methods "

        ''' <summary>
        ''' Gets the Key associated with this DomainRegistrationExtId
        ''' </summary>
        ''' <value>string</value>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' The collection indexes entries by this string; for example, id 42 gives the key
                ' "42". A new object keys as "-1" until Save assigns its id.
                Return _domainRegistrationExtId.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Gets the Template Properites based on this Domain Template Extension
        ''' </summary>
        ''' <value>DomainRegistrationTemplatePropertyCollection</value>
        Public ReadOnly Property DomainRegistrationTemplateProperties() As DomainRegistrationTemplatePropertyCollection
            Get
                ' The result is not cached, so every read asks the engine again.
                Dim templateProperty As DomainRegistrationTemplatePropertyCollection = Nothing
                ' A manual registrar keeps its properties in the store under this extension's id.
                ' Any other registrar's properties come from its config file, looked up by
                ' extension name.
                If Me.Registrar.IsManual Then
                    DomainRegistrationTemplateEngine.GetInstance().GetDomainRegistrationTemplateProperties(DomainRegistrationExtId, templateProperty)
                Else
                    ' Passing the groups field as the last argument also refreshes
                    ' _DomainRegistrationTemplateCheckboxGroups as a side effect of this read.
                    DomainRegistrationTemplateEngine.GetInstance().GetDomainRegistrationTemplateProperties(Me.ExtensionName, Me.Registrar.ConfigFilePath, templateProperty, Me._DomainRegistrationTemplateCheckboxGroups)
                End If

                Return templateProperty

            End Get
        End Property

        ''' <summary>
        ''' Gets the DomainRegistrationTemplateCheckboxGroups based on the template for this Domain Template Extension
        ''' </summary>
        ''' <value>DomainRegistrationTemplateCheckboxGroupCollection</value>
        Public ReadOnly Property DomainRegistrationTemplateCheckboxGroups() As DomainRegistrationTemplateCheckboxGroupCollection
            Get
                ' Receives the properties that the engine loads alongside the groups; only the
                ' groups are kept.
                Dim templateProperty As DomainRegistrationTemplatePropertyCollection = Nothing

                ' Once the groups are loaded they are reused. For a manual registrar nothing is
                ' loaded, so each read checks again and returns Nothing.
                If _DomainRegistrationTemplateCheckboxGroups Is Nothing Then
                    If Not Me.Registrar.IsManual Then
                        DomainRegistrationTemplateEngine.GetInstance().GetDomainRegistrationTemplateProperties(Me.ExtensionName, Me.Registrar.ConfigFilePath, templateProperty, Me._DomainRegistrationTemplateCheckboxGroups)
                    End If
                End If

                Return _DomainRegistrationTemplateCheckboxGroups
            End Get

        End Property

#End Region

#Region "  Public Methods "
        ''' <summary>
        '''  Create a DomainRegistrationExtPeriod
        ''' </summary>
        ''' <returns> Result . </returns>
        Public Function CreateDomainRegistrationExtensionPeriod(ByVal ParentDomainRegistrationExtPeriodId As Integer, _
                                                                ByVal Years As Integer, _
                                                                ByVal IsAvailable As Boolean, _
                                                                ByVal IsRenewable As Boolean, _
                                                                ByVal AvailableStartDate As Date, _
                                                                ByVal AvailableEndDate As Date, _
                                                                ByVal RenewalFee As Decimal, _
                                                                ByVal RegistrationFee As Decimal, _
                                                                ByRef DomainRegistrationExtPeriodRef As DomainRegistrationExtPeriod) As Result

            ' This Result is what the caller gets back. On success the new period comes back
            ' through DomainRegistrationExtPeriodRef, and on failure the engine's own Result is
            ' attached as a child.
            Dim result As New Result

            Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationExtensionPeriod", String.Format("Attempting to create a DomainRegistrationExtPeriod for Extension Id {0}.", _domainRegistrationExtId))

            ' Are we logged in as Demo? If yes then we can't create a DomainRegistrationExtPeriod
            If CoreEngine.GetInstance().IsCurrentLoginDemo Then
                Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationExtensionPeriod", "The current Login is for Demonstration only. A DomainRegistrationExtPeriod cannot be created.")
                ' A demo login is refused before the permission check. Response code 5
                ' distinguishes this case from the other failures, which use code 1.
                result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return result
            End If

            ' Requires the CreateDomainRegistrationExtPeriod permission. Without it no engine call
            ' is made and a SecurityError result is returned.
            If PermissionEngine.GetInstance().CheckPermission("CreateDomainRegistrationExtPeriod") Then
                Try
                    'Leaving the FK columns in the table NULL rather than creating a DummyRow in the DomainRegistrationExt table with Id = -1
                    Dim localResult As Result = DomainRegistrationExtPeriodEngine.GetInstance().Create(-1, _
                                                                                                       DomainRegistrationExtId, _
                                                                                                       ParentDomainRegistrationExtPeriodId, _
                                                                                                       Years, _
                                                                                                       IsAvailable, _
                                                                                                       IsRenewable, _
                                                                                                       AvailableStartDate, _
                                                                                                       AvailableEndDate, _
                                                                                                       RenewalFee, _
                                                                                                       RegistrationFee, _
                                                                                                       DomainRegistrationExtPeriodRef)

                    ' Only a Success status counts as success. Any other status is reported as a
                    ' failure, with the engine's Result appended as a child.
                    If localResult.Status = ResponseStatus.Success Then

                        ' If the periods were already loaded, the new period is appended so callers
                        ' see it without reloading. Otherwise the first read of Periods loads it.
                        Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationExtensionPeriod", String.Format("Successfully created DomainRegistrationExtPeriod (Extension Id: {0}, Period Id {1}.", DomainRegistrationExtId, DomainRegistrationExtPeriodRef.DomainRegistrationExtPeriodId))
                        ' The success response carries no id; the caller reads the new period's id
                        ' from DomainRegistrationExtPeriodRef.
                        result.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtPeriodSuccess")

                        ' Add DomainRegistrationExtPeriodRef to the loaded Periods collection before returning.
                        If _periods IsNot Nothing Then
                            _periods.Add(DomainRegistrationExtPeriodRef)
                        End If
                    Else
                        Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationExtensionPeriod", String.Format("Failed to create a Domain Registration Ext Period for Extension Id {0}.", _domainRegistrationExtId))
                        result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtPeriodError")
                        result.AppendChild(localResult)
                    End If
                Catch e As Exception
                    ' An exception from the engine becomes a Generic failure rather than being
                    ' thrown. The message goes to the log and the stack trace goes to
                    ' AdvancedErrors.
                    Log.Error(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationExtensionPeriod", String.Format("The exception {0} occurred while attempting to create a Domain Registration Extension Period.", e.Message))
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Domain Registration Extension Period: {0}.", e.StackTrace)
                End Try
            Else
                Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationExtensionPeriod", String.Format("The Account Id: {0} has insufficient permissions to create a Domain Registration Extension Period.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return result
        End Function


        ''' <summary>
        '''  Create a DomainRegistrationTemplateProperty
        ''' </summary>
        ''' <returns> Result . </returns>
        Public Function CreateDomainRegistrationManualProperty(ByVal PropertyName As String, _
                                                               ByVal FriendlyName As String, _
                                                                ByVal PropertyType As String, _
                                                                ByVal DataType As String, _
                                                                ByVal RegularExpression As String, _
                                                                ByVal MinimumValue As Integer, _
                                                                ByVal MaximumValue As Integer, _
                                                                ByVal DefaultValue As String, _
                                                                ByVal Required As Boolean, _
                                                                ByVal IsTransferProperty As Boolean, _
                                                                ByRef NewProperty As DomainRegistrationTemplateProperty) As Result

            ' There is no Try block in this method, so an exception from the engine propagates to
            ' the caller instead of becoming a failure Result.
            Dim result As New Result
            Dim localresult As New Result

            Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationManualProperty", String.Format("Attempting to create a DomainRegistrationExtPeriod for Extension Id {0}.", _domainRegistrationExtId))

            ' Are we logged in as Demo? If yes then we can't create a DomainRegistrationTemplateProperty
            If CoreEngine.GetInstance().IsCurrentLoginDemo Then
                Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationManualProperty", "The current Login is for Demonstration only. A DomainRegistrationTemplateProperty cannot be created.")
                result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Return result
            End If

            ' Uses the CreateDomainRegistrationExt permission; a caller without it gets a
            ' SecurityError result and no engine call.
            If PermissionEngine.GetInstance().CheckPermission("CreateDomainRegistrationExt") Then

                ' Stores the property under this extension's id, and the new object comes back
                ' through NewProperty. These stored properties are what
                ' DomainRegistrationTemplateProperties reads for a manual registrar.
                localresult = DomainRegistrationTemplateEngine.GetInstance().Create(DomainRegistrationExtId, PropertyName, FriendlyName, PropertyType, DataType, RegularExpression, MinimumValue, MaximumValue, DefaultValue, Required, IsTransferProperty, NewProperty)

                If localresult.Status = ResponseStatus.Success Then

                    Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationManualProperty", String.Format("Successfully created Domain Registration Ext Manual Property (Extension Id: {0}, Property Name {1}.", DomainRegistrationExtId, PropertyName))
                    result.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtManualPropertySuccess")

                Else
                    Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationManualProperty", String.Format("Failed to create a Domain Registration Ext Manual Property for Extension Id {0}.", _domainRegistrationExtId))
                    result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtManualPropertyError")
                    result.AppendChild(localresult)

                End If

            Else
                Log.Debug(CoreAssemblyName, CLASS_NAME, "CreateDomainRegistrationManualProperty", String.Format("The Account Id: {0} has insufficient permissions to create a Domain Registration Extension Manual Property.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return result

        End Function

        ''' <summary>
        ''' Creates or updates an DomainRegistrationExt
        ''' </summary>
        ''' <returns>Result</returns>
        Public Overrides Function Save() As Result
            ' Hands the whole object to DomainRegistrationExtEngine.Save and turns the engine's
            ' outcome into this object's own Result.
            Dim result As New Result
            Dim localResult As Result = Nothing

            Log.Debug(CoreAssemblyName, CLASS_NAME, "Save", String.Format("Attempting to save the DomainRegistrationExt '{0}'.", _domainRegistrationExtId))

            ' A new object is written even if no setter ran. An existing object is written only
            ' after a setter has changed a value.
            If IsDirty OrElse IsNew Then
                Try
                    ' The timestamp is set before the engine call, so the stored record carries
                    ' the save time. It is set even if the save then fails.
                    LastModifiedDateUTC = Date.UtcNow
                    localResult = DomainRegistrationExtEngine.GetInstance().Save(Me)
                    If localResult.Status = ResponseStatus.Success Then
                        ' The engine returns the record's id, which replaces -1 for a new object
                        ' (for example, -1 becomes 57). Key and both Create methods then use the
                        ' stored id.
                        _domainRegistrationExtId = localResult.GetInteger()
                        Log.Debug(CoreAssemblyName, CLASS_NAME, "Save", String.Format("Successfully saved DomainRegistrationExt '{0}'.", _domainRegistrationExtId))
                        ' The saved id is also placed in the response as
                        ' DomainRegistrationExtId=57 for the example above.
                        result.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtSuccess", String.Format("DomainRegistrationExtId={0}", _domainRegistrationExtId))
                    Else
                        Log.Debug(CoreAssemblyName, CLASS_NAME, "Save", String.Format("Failed to save DomainRegistrationExt '{0}'.", _domainRegistrationExtId))
                        result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError", String.Format("DomainRegistrationExtId={0}", _domainRegistrationExtId))
                        result.AppendChild(localResult)
                    End If
                Catch e As Exception
                    Log.Error(CoreAssemblyName, CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the DomainRegistrationExt.", e.Message))
                    result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DomainRegistrationExt: {0}.", e.StackTrace)
                End Try
            Else
                Log.Debug(CoreAssemblyName, CLASS_NAME, "Save", String.Format("No data has changed for DomainRegistrationExt '{0}'. A save is not required.", _domainRegistrationExtId))
                ' A Success status with code 3 tells the caller that nothing needed to be written.
                result.SetResponse(ResponseStatus.Success, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtSuccess")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Deletes a DomainRegistrationExt
        ''' </summary>
        ''' <returns>Result</returns>
        Public Overrides Function Delete() As Result
            Dim result As New Result
            Dim localResult As Result = Nothing

            Log.Debug(CoreAssemblyName, CLASS_NAME, "Delete", String.Format("Attempting to Delete the DomainRegistrationExt {0}'.", _domainRegistrationExtId))

            Try
                ' Unlike Save, this checks neither IsDirty nor IsNew and always calls the engine.
                ' A failure is reported with code 8 and the engine's Result attached.
                localResult = DomainRegistrationExtEngine.GetInstance().Delete(Me)
                If localResult.Status = ResponseStatus.Success Then
                    Log.Debug(CoreAssemblyName, CLASS_NAME, "Delete", String.Format("Successfully deleted DomainRegistrationExt '{0}'.", _domainRegistrationExtId))
                    result.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtSuccess", String.Format("DomainRegistrationExtId={0}", _domainRegistrationExtId))
                Else
                    Log.Debug(CoreAssemblyName, CLASS_NAME, "Delete", String.Format("Failed to delete DomainRegistrationExt '{0}'.", _domainRegistrationExtId))
                    result.SetResponse(ResponseStatus.Failure, 8, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError")
                    result.AppendChild(localResult)
                End If
            Catch e As Exception
                Log.Error(CoreAssemblyName, CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the DomainRegistrationExt.", e.Message))
                result.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DomainRegistrationExt: {0}.", e.StackTrace)
            End Try

            Return result
        End Function

        ''' <summary>
        ''' The WHOIS settings come back through the four ByRef arguments, and the engine's Result
        ''' is returned unchanged.
        ''' </summary>
        Public Function GetWhoIsData(ByRef PerformWhoIs As Boolean, ByRef WhoIsServer As String, ByRef WhoIsPort As Integer, ByRef ExpectedSuccessResult As String) As Result
            Dim result As New Result

            Dim CurrentXmlFilePath As String = String.Empty
            Dim localDomainRegistrationExt As DomainRegistrationExt = Nothing

            ' Loads a fresh copy by id, so the walk below starts from the stored parent link
            ' rather than from any unsaved change to ParentDomainRegistrationExtId.
            DomainRegistrationExtEngine.GetInstance().GetDomainRegistrationExt(Me.DomainRegistrationExtId, localDomainRegistrationExt)

            ' Climbs to the top of the parent chain, reloading at each step through
            ' ParentDomainRegistrationExt. For example, extension 12 with parent 5, whose own
            ' parent id is 0, ends on extension 5.
            If localDomainRegistrationExt.ParentDomainRegistrationExtId > 0 Then
                Do
                    localDomainRegistrationExt = localDomainRegistrationExt.ParentDomainRegistrationExt
                Loop While (localDomainRegistrationExt.ParentDomainRegistrationExtId > 0)
            End If

            ' The config file comes from the root extension's registrar, but the lookup uses this
            ' extension's own name. A child extension therefore reads its own entry in the root
            ' registrar's file.
            result = DomainRegistrationTemplateEngine.GetInstance().GetDomainRegistrationTemplateWhoisData(Me.ExtensionName, localDomainRegistrationExt.Registrar.ConfigFilePath, PerformWhoIs, WhoIsServer, WhoIsPort, ExpectedSuccessResult)

            Return result
        End Function
#End Region
    End Class
End Namespace
