Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a Helm Provider's Type.
''' </summary>
Public NotInheritable Class ProviderType
    Inherits HelmDataObject

#Region "Private Constants"
    ''' <summary>
    ''' Key, logs and comments here are what callers see; the stored codes are never changed
    ''' after construction.
    ''' </summary>
    Private Const ClassName As String = "ProviderType"
#End Region
#Region "Private Member Variables"
    Private _OnlineServiceTypeCode As Integer
    Private _providerTypeCode As Integer
    Private _isMultiplePermitted As Boolean
    Private _name As String
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Creates a new instance of the ProviderType class.
    ''' </summary>
    ''' <param name="OnlineServiceTypeCode">The code that identifies the owning Online Service Type.</param>
    ''' <param name="ProviderTypeCode">The code that identifies the Provider Type within the owning Online Service Type.</param>
    ''' <param name="PermitMultipleInstances">Indicates whether multiple instances of Providers of this Provider Type are permitted.</param>
    ''' <param name="Name">The name of the Provider Type.</param>
    Public Sub New(ByVal OnlineServiceTypeCode As Integer, _
                   ByVal ProviderTypeCode As Integer, _
                   ByVal PermitMultipleInstances As Boolean, _
                   ByVal Name As String, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)
        ' The dates go to the base class unchanged; the engine supplies UTC values, while None
        ' below passes local Date.Now.
        MyBase.New(CreationDate, LastModifiedDate)
        Diagnostics.Log.Debug("SOLTAVIK.Helm.Core.dll", _
                              ClassName, _
                              "Constructor", _
                              "Creating a new object instance.")
        _OnlineServiceTypeCode = OnlineServiceTypeCode
        _providerTypeCode = ProviderTypeCode
        _isMultiplePermitted = PermitMultipleInstances
        _name = Name
    End Sub
#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Gets the code the identifies the Online Service Type that owns the Provider Type.
    ''' </summary>
    Public ReadOnly Property OnlineServiceTypeCode() As Integer
        Get
            Return _OnlineServiceTypeCode
        End Get
    End Property
    ''' <summary>
    ''' Gets the code that identifies the Provider Type.
    ''' </summary>
    Public ReadOnly Property Code() As Integer
        Get
            Return _providerTypeCode
        End Get
    End Property
    ''' <summary>
    ''' Indicates whether Providers of this Provider Type can have multiple instances.
    ''' </summary>
    Public ReadOnly Property IsMultiplePermitted() As Boolean
        Get
            Return _isMultiplePermitted
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the ProviderType.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            ' The stored name is passed through the translation engine on every read, so
            ' callers get translated text rather than the value given to the constructor.
            Return TranslationEngine.GetInstance.Translation.Translate(_name)
        End Get
    End Property
#End Region
#Region "Key Property"
    ''' <summary>
    ''' Unique key to identify a Provider Type object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Only the provider type code forms the key; OnlineServiceTypeCode is left out, so
            ' two types with the same code under different online service types share a key.
            Return _providerTypeCode.ToString
        End Get
    End Property
#End Region
#Region "Shared Properties"
    ''' <summary>
    ''' Gets a ProviderType representing the absence of a Provider Type.
    ''' </summary>
    Public Shared ReadOnly Property None() As ProviderType
        Get
            ' Builds a new instance on every call, so compare by Code or Key rather than by
            ' reference. Both codes are zero and multiple instances are not permitted.
            Return New ProviderType(0, 0, False, "Helm4|ProviderTypes|0", Date.Now, Date.Now)
        End Get
    End Property
#End Region
End Class
