Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Core.DomainRegistration

Namespace DomainRegistration
''' <summary>Class that represent the web hosting automation Registrar object.</summary>
Public Class Registrar
    Inherits HelmDataObject

#Region "Constants"
    Private Const CLASS_NAME As String = "Registrar"
#End Region

#Region "Member Variables"
    ''' <summary>Registrar Id</summary>
    ''' <value>Numeric Identifier for the Registrar object.</value>
    ''' <remarks>This Identifier is unique for the entire Helm system.</remarks>
    Private _RegistrarId As Int32
    ''' <summary>Registrar object GUID</summary>
    ''' <value>Unique identifier (GUID) that is an alternate key used to store and retrieve Registrars from the data store.</value>
    ''' <remarks>The Registrar GUID corresponds to the specific Registrar services the Registrar object provides. Different versions of a Registrar (i.e. updates) will often have the same GUID.</remarks>
    Private _RegistrarGUID As Guid
    ''' <summary>Registrar Account Id</summary>
    ''' <value>Account Identifier of the Account that owns the Registrar.</value>
    Private _AccountId As Integer
    ''' <summary>Registrar enabled/disabled property.</summary>
    ''' <value>Boolean value determining whether the Registrar is enabled or disabled.</value>
    Private _Enabled As Boolean
    Private _AutoPay As Boolean
    Private _AutoProcess As Boolean
    ''' <summary>
    ''' Tri-state cache for IsManual: 0 means not yet worked out, 1 means manual and 2 means not
    ''' manual. Once set, it stays until RegistrarGUID is changed to a different value, which
    ''' resets it.
    ''' </summary>
    Private _IsManual As Byte = 0
    Private _RegistrarTemplate As RegistrarTemplate
    Private _properties As RegistrarPropertyCollection
    Private _extensions As DomainRegistrationExtCollection
#End Region

#Region "Constructors"
    ''' <summary>Constructor for the Registrar class.</summary>
    ''' <param name="RegistrarId">Id of the Registrar to be created.</param>
    ''' <param name="RegistrarGUID">GUID of the observed Registrar Template.</param>
    ''' <param name="AccountID">Account Id of the owner.</param>
    ''' <param name="Enabled">Enabled property.</param>
    Public Sub New(ByVal RegistrarId As Int32, ByVal RegistrarGUID As Guid, ByVal AccountID As Integer, ByVal Enabled As Boolean, ByVal AutoPay As Boolean, ByVal AutoProcess As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
        MyBase.New(CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")
        _RegistrarId = RegistrarId
        _RegistrarGUID = RegistrarGUID
        _AccountId = AccountID
        _Enabled = Enabled
        _AutoPay = AutoPay
        _AutoProcess = AutoProcess

        ' An id of -1 marks a registrar with no stored record yet. Save then replaces the id with
        ' the one returned by the engine.
        IsNew = (_RegistrarId = -1)
    End Sub

#End Region

#Region " Accessor Functions "

    ''' <summary>
    ''' Extensions are loaded on the first call only. If the load leaves the list as Nothing, the
    ''' next call tries again.
    ''' </summary>
    Public Function DomainRegistrationExts() As DomainRegistrationExtCollection
        If _extensions Is Nothing Then
            DomainRegistrationExtEngine.GetInstance.GetDomainRegistrationExts(Me.RegistrarId, _extensions)
        End If
        Return _extensions
    End Function

    Public ReadOnly Property RegistrarProperties() As RegistrarPropertyCollection
        Get
            If _properties Is Nothing Then
                ' The collection is created before loading. That way it is never Nothing
                ' afterward, even when no properties are stored.
                _properties = New RegistrarPropertyCollection(RegistrarId)
                RegistrarPropertyEngine.GetInstance.GetRegistrarProperties(RegistrarId, _properties)
            End If
            Return _properties
        End Get
    End Property

#End Region

#Region "Overridden Properties"

    ''' <summary>Accessor property for the Registrar Id (unique record ID) stored in the data store.</summary>
    ''' <value>Numeric Registrar Id (Registrar Id) to assign to the created Registrar record.</value>
    Public ReadOnly Property RegistrarId() As Int32
        Get
            Return _RegistrarId
        End Get
    End Property

    ''' <summary>This property disambiguates manual Registrars.</summary>
    ''' <value>A boolean value, True or False.</value>
    Public ReadOnly Property IsManual() As Boolean
        Get
            If _IsManual = 0 Then
                ' Only a registrar whose GUID equals this fixed GUID counts as manual. The
                ' comparison runs on the first read after the GUID is set.
                If _RegistrarGUID.CompareTo(New Guid("C0454C8F-B3FF-4773-8BD3-3E236963E0AE")) = 0 Then
                    _IsManual = 1
                Else
                    _IsManual = 2
                End If
            End If

            Return _IsManual = 1
        End Get
    End Property

    ''' <summary>Accessor for the Registrar GUID.</summary>
    ''' <value>The Registrar GUID identifies the specific Registrar implementation that this Registrar object provides. A Registrar GUID is defined by the SOLTAVIK Provider.</value>
    Public Property RegistrarGUID() As Guid
        Get
            Return _RegistrarGUID
        End Get
        Set(ByVal Value As Guid)
            ' IsDirty is set only on a real change, so assigning the same value leaves Save with
            ' nothing to write. Enabled, AutoPay and AutoProcess follow the same rule.
            If Not Value.CompareTo(_RegistrarGUID) = 0 Then
                _RegistrarGUID = Value
                _IsManual = 0
                IsDirty = True
            End If
        End Set
    End Property

    Public Overloads ReadOnly Property HasParent() As Boolean
        Get
            ' HasParent and ParentAccount load the owning account through Account on every read.
            ' No copy is kept between reads.
            Return Me.Account.HasParent
        End Get
    End Property

    Public Overloads ReadOnly Property ParentAccount() As Account
        Get
            Dim objResult As Result
            Dim objAccount As Account

            objResult = New Result()
            objAccount = Nothing

            If HasParent() Then
                ' The lookup result is not inspected. ParentAccount is Nothing when there is no
                ' parent.
                objResult = AccountEngine.GetInstance().GetAccount(Me.Account.Parent.AccountId, objAccount)
            End If

            Return objAccount
        End Get
    End Property

    Public ReadOnly Property Template() As RegistrarTemplate
        Get
            ' The template is fetched again on every read while the GUID is set. With an empty
            ' GUID, this returns whatever an earlier read stored, or Nothing if there was none.
            If Not _RegistrarGUID = Guid.Empty Then
                RegistrarTemplateEngine.GetInstance.GetRegistrarTemplate(_RegistrarGUID.ToString, _RegistrarTemplate)
            End If

            Return _RegistrarTemplate
        End Get
    End Property

    ''' <summary>Accessor for the Registrar Account Id.</summary>
    ''' <value>The Registrar Account Id identifies the Account that owns the Registrar.</value>
    Public Property AccountId() As Integer
        Get
            Return _AccountId
        End Get
        Set(ByVal ID As Integer)
            ' Like the other setters, this one sets IsDirty only on a real change.
            If Not ID = _AccountId Then
                _AccountId = ID
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property Account() As Account
        Get
            Dim objResult As New Result
            Dim objAccount As Account = Nothing

            ' The lookup status is not checked. Callers get whatever the engine left in
            ' objAccount, which is Nothing if it was not filled.
            objResult = AccountEngine.GetInstance().GetAccount(AccountId, objAccount)

            Return objAccount
        End Get
    End Property

    ''' <summary>Accessor for the Enabled property.</summary>
    ''' <value>Boolean value defining whether the Registrar is enabled or disabled.</value>
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _Enabled Then
                _Enabled = Value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property AutoPay() As Boolean
        Get
            Return _AutoPay
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _AutoPay Then
                _AutoPay = Value
                IsDirty = True
            End If
        End Set
    End Property

    Public Property AutoProcess() As Boolean
        Get
            Return _AutoProcess
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _AutoProcess Then
                _AutoProcess = Value
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property DllExists() As Boolean
        Get
            Dim bReturn As Boolean = False
            Try
                ' DllExists is False for an empty path, a missing file or any exception raised
                ' while checking.
                If (Not String.IsNullOrEmpty(DllPath) AndAlso System.IO.File.Exists(DllPath)) Then
                    bReturn = True
                End If
            Catch ex As Exception

            End Try
            Return bReturn
        End Get
    End Property

    ''' <summary>Accessor for the file system path to the assembly (dll file) that provides this Registrar. READ ONLY.</summary>
    ''' <value>String containing the file system based path to the Registrar assembly.</value>
    Public ReadOnly Property DllPath() As String
        Get
            Dim strPath As String = String.Empty
            Try
                If Not RegistrarGUID = Guid.Empty Then
                    ' Builds InstallationPath\DomainRegistrars\<GUID>\<qualified name>.dll. For
                    ' example, an installation path of C:\Helm gives
                    ' C:\Helm\DomainRegistrars\<GUID>\<name>.dll. If the template cannot be
                    ' loaded, the exception is swallowed and the path stays empty.
                    strPath = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") & "\DomainRegistrars\" & RegistrarGUID.ToString() & "\" & RegistrarTemplate.RegistrarFullQualifiedName & ".dll"
                End If
            Catch ex As Exception

            End Try
            ' return the result
            Return strPath
        End Get
    End Property

    Public ReadOnly Property ConfigFilePath() As String
        Get
            ' This path has no try block and no empty-GUID check, so registry read errors reach
            ' the caller.
            Return RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") & "\DomainRegistrars\" & RegistrarGUID.ToString() & "\Config.xml"
        End Get
    End Property

    ''' <summary>Accessor for the Registrar Key.</summary>
    ''' <value>String containing the Key for Registrar. The Key is the HelmObject's unique identifier when compared against other Registrars.</value>
    ''' <remarks>In the Registrar object, this Key is the Registrar Id.</remarks>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Collection lookups by id depend on the key being the id as plain text, so 42 gives
            ' "42". Every unsaved registrar has the same key, "-1".
            Return _RegistrarId.ToString()
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Function CreateDomainRegistrationExtension(ByVal ParentDomainRegistrationExtId As Integer, ByVal Extension As String, ByVal IsAvailable As Boolean, ByVal IsTransferable As Boolean, ByVal TransferExtPeriodId As Integer, ByVal AvailableStartDate As DateTime, ByVal AvailableEndDate As DateTime, ByVal TransferFee As Decimal, ByRef DomainRegistrationExtRef As DomainRegistrationExt) As Result
        Dim objResult As New Result()
        Dim objDbResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomainRegistrationExtension", String.Format("Attempting to create a DomainRegistrationExt for Registrar Id {0}.", _RegistrarId))

        ' The demo login is checked first, then the permission. The store is written only when
        ' both pass.
        If (CoreEngine.GetInstance().IsCurrentLoginDemo()) Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomainRegistrationExtension", "The current Login is for Demonstration only. A DomainRegistrationExt cannot be created.")
            objResult.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf (PermissionEngine.GetInstance().CheckPermission("CreateDomainRegistrationExt")) Then
            Try
                ' -1 asks the engine to create a new extension record for this registrar.
                objDbResult = DomainRegistrationExtEngine.GetInstance.Create(-1, Me.RegistrarId, ParentDomainRegistrationExtId, Extension, IsAvailable, IsTransferable, TransferExtPeriodId, AvailableStartDate, AvailableEndDate, TransferFee, DomainRegistrationExtRef)

                If objDbResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomainRegistrationExtension", String.Format("Successfully created DomainRegistrationExt (Extension Id: {0}, Registrar Id {1}.", DomainRegistrationExtRef.DomainRegistrationExtId, RegistrarId))
                    objResult.SetResponse(ResponseStatus.Success, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtSuccess")
                    ' The new extension is appended only to a loaded list. Otherwise the first call
                    ' of DomainRegistrationExts loads it with the stored extensions.
                    If _extensions IsNot Nothing Then
                        _extensions.Add(DomainRegistrationExtRef)
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomainRegistrationExtension", String.Format("Failed to create a Registrar for Account Id {0}.", _AccountId))
                    objResult.SetResponse(ResponseStatus.Error, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtError")
                    objResult.AppendChild(objDbResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomainRegistrationExtension", String.Format("The exception {0} occurred while attempting to create a Domain Registration Extension.", ex.Message))
                objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to create a Domain Registration Extension: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "CreateDomainRegistrationExtension", String.Format("The Account Id: {0} has insufficient permissions to create a Domain Registration Extension.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return objResult
    End Function

    ''' <summary>Method to persist Registrar data to the data store.</summary>
    Public Overrides Function Save() As Response.Result
        Dim objResult As New Result
        Dim objDbResult As Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Registrar '{0}'.", _RegistrarId))

        ' Save writes only when something changed or the record is new. Otherwise it reports
        ' success without touching the data store.
        If (IsDirty OrElse IsNew) Then
            Try
                ' The timestamp is set before the engine call so that it is included in the saved
                ' record.
                LastModifiedDateUTC = System.DateTime.UtcNow
                objDbResult = RegistrarEngine.GetInstance.Save(Me)

                ' On success the id is always taken from the engine result, for new and existing
                ' records alike.
                If objDbResult.Status = ResponseStatus.Success Then
                    ' get the generated RegistrarId
                    _RegistrarId = objDbResult.GetInteger

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Registrar '{0}'.", _RegistrarId))
                    objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationRegistrarSuccess", String.Format("RegistrarId={0}", _RegistrarId))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Registrar '{0}'.", _RegistrarId))
                    objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationRegistrarError", String.Format("RegistrarId={0}", _RegistrarId))
                    objResult.AppendChild(objDbResult)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Registrar.", ex.Message))
                objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Registrar: {0}.", ex.StackTrace)
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Registrar '{0}'.", _RegistrarId))
            objResult.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationRegistrarSuccess", String.Format("RegistrarId={0}", _RegistrarId))
        End If

        Return objResult
    End Function

    ''' <summary>Method to delete a Registrar from the data store.</summary>
    Public Overrides Function Delete() As Response.Result
        Dim objResult As New Result
        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the Registrar {0}'.", _RegistrarId))

        Try
            ' The engine result is returned as it stands. No demo or permission check is made in
            ' this method.
            objResult = RegistrarEngine.GetInstance.Delete(Me)
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Registrar.", ex.Message))
            ' If the engine call threw, objResult is still the empty Result created above, and the
            ' error is set on it.
            objResult.SetResponse(ResponseStatus.Error, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
            objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Registrar: {0}.", ex.StackTrace)
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' Returns Nothing when no property has this name. The first call loads all properties.
    ''' </summary>
    Public Function RegistrarProperty(ByVal PropertyName As String) As RegistrarProperty
        Dim objProperty As RegistrarProperty = Nothing

        RegistrarProperties.Contains(PropertyName, objProperty)

        Return objProperty
    End Function

    ''' <summary>
    ''' The template is fetched fresh on each call and never cached. The result is Nothing for an
    ''' empty GUID or when the lookup does not succeed.
    ''' </summary>
    Public Function RegistrarTemplate() As RegistrarTemplate
        If Not RegistrarGUID = Guid.Empty Then
            Dim objResult As New Result()
            Dim objTemplate As RegistrarTemplate = Nothing

            objResult = RegistrarTemplateEngine.GetInstance().GetRegistrarTemplate(RegistrarGUID.ToString(), objTemplate)

            If objResult.Status = Response.ResponseStatus.Success Then
                Return objTemplate
            End If
        End If

        Return Nothing
    End Function

    Public Function SetProperty(ByVal Name As String, ByVal Value As String) As Result
        Dim objResult As New Result
        Dim objProperty As RegistrarProperty = Nothing
        Dim objDbResult As Result

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("Attempting Set Registrar Property {0}", Name))

        ' The demo-login check comes before the permission check. A demo login therefore gets the
        ' demo error even if it holds the permission.
        If CoreEngine.GetInstance().IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", "The current Login is for Demonstration only. A Registrar Property cannot be set.")
            objResult.SetResponse(ResponseStatus.Error, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance().CheckPermission("UpdateRegistrar") Then
            Try
                ' Reading RegistrarProperties here forces the lazy load, so _properties is not
                ' Nothing when the new property is added below.
                If RegistrarProperties.Contains(Name, objProperty) = False Then
                    objDbResult = RegistrarPropertyEngine.GetInstance.Create(RegistrarId, Name, Value, objProperty)
                    If objDbResult.Status = ResponseStatus.Success Then
                        ' The new property is cached only if it was stored. A failed create leaves
                        ' the cache unchanged.
                        _properties.Add(objProperty)
                    End If
                Else
                    ' The new value is set in memory before saving. If the save fails, the cached
                    ' property still holds the new value.
                    objProperty.PropertyValue = Value
                    objDbResult = objProperty.Save()
                End If

                If objDbResult.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("The Registrar Property {0} has been successfully set.", Name))
                    objResult.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "RegistrarSuccess", String.Format("Name={0}", Name))
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("The Registrar Property {0} has been not been set.", Name))
                    objResult.SetResponse(ResponseStatus.Error, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "RegistrarError", String.Format("Name={0}", Name))
                    objResult.AppendChild(objDbResult)
                End If

            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("The exception {0} occurred while attempting to set the Property {1} for Registrar Id {2}.", ex.Message, Name, Me.RegistrarId))
                objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                objResult.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Property {0} for Registrar Id {1}: {2}.", Name, Me.RegistrarId, ex.StackTrace)
            End Try

        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetProperty", String.Format("The Account Id: {0} has insufficient permissions to set a Registrar Property.", SystemSetting.CurrentLogin.AccountId))
            objResult.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return objResult
    End Function

#End Region

End Class
End Namespace
