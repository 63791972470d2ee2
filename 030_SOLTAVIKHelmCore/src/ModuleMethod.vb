' Holds one method of a module: its id, owning module guid, name, friendly name, read-only flag
' and parameters. The Friend constructor fills the fields, and SetFriendlyName and SetReadOnly
' change them and mark the object dirty. Save first runs the base save, then writes through
' ModuleMethodEngine and takes the id the engine returns. Parameters are loaded through
' ProviderMethodParameterEngine on first read, and the same collection is reused afterwards.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics

Public Class ModuleMethod

    Inherits HelmDataObject

#Region "Class Definitions"

    Private Const ClassName As String = "ModuleMethod"

    Private _methodId As Integer
    Private _guid As Guid = New Guid()
    Private _name As String
    Private _friendlyName As String
    Private _isReadOnly As Boolean
    Private _parameters As ProviderMethodParameterCollection = Nothing

#End Region 'Class Definitions

#Region "Constructors/Destructors"

    Friend Sub New(ByVal MethodId As Integer, _
                   ByVal ModuleGuid As Guid, _
                   ByVal MethodName As String, _
                   ByVal MethodFriendlyName As String, _
                   ByVal IsMethodReadOnly As Boolean, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        MyBase.New(CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        _methodId = MethodId
        _guid = ModuleGuid
        _name = MethodName
        _friendlyName = MethodFriendlyName
        _isReadOnly = IsMethodReadOnly
        ' An id of -1 marks a method that has not been stored yet, so -1 gives IsNew True and an
        ' id such as 12 gives False.
        IsNew = -1 = _methodId

    End Sub

#End Region 'Constructors/Destructors

#Region "Properties"

    Public ReadOnly Property MethodId() As Integer
        Get
            Return _methodId
        End Get
    End Property

    Public ReadOnly Property ModuleGuid() As Guid
        Get
            Return _guid
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            Return GetFriendlyName(True)
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return _isReadOnly
        End Get
    End Property

    Public ReadOnly Property Parameters() As ProviderMethodParameterCollection
        Get
            ' On first read the collection is created and filled for this MethodId. Later reads
            ' call Clean on the existing collection instead of loading it again.
            If _parameters Is Nothing Then
                _parameters = New ProviderMethodParameterCollection()
                ProviderMethodParameterEngine.GetParameters(MethodId, _parameters)
            Else
                _parameters.Clean()
            End If
            Return _parameters
        End Get
    End Property

#Region "Overrides"

    Public Overrides ReadOnly Property Key() As String
        Get
            ' The upper-cased guid text and the name are joined with a pipe, so equal names in
            ' different modules give different keys. The name keeps its own case, so "Run" and
            ' "run" give distinct keys.
            Return _guid.ToString.ToUpper & "|" & _name
        End Get
    End Property

#End Region

#End Region 'Properties

#Region "Methods"

    Friend Sub SetFriendlyName(ByVal FriendlyName As String)
        _friendlyName = FriendlyName
        IsDirty = True
    End Sub

    '''<param name="Translate">Boolean that specifies whether the friendly name should be translated.</param>
    Friend Function GetFriendlyName(ByVal Translate As Boolean) As String
        Dim TranslatedName As String = String.Empty
        If Translate Then
            TranslatedName = SOLTAVIK.Base.TranslationEngine.GetInstance().Translation.Translate(_friendlyName)
        Else
            TranslatedName = _friendlyName
        End If
        Return TranslatedName
    End Function

    Friend Sub SetReadOnly(ByVal IsReadOnly As Boolean)
        _isReadOnly = IsReadOnly
        IsDirty = True
    End Sub

#Region "Overrides"

    Public Overrides Function Save() As Result

        Dim ResultRef As Result = Nothing
        Dim EngineResult As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Module Method Id {0}.", _methodId))

        ' If the base save does not succeed, its result is returned as it is and the engine is
        ' never called.
        ResultRef = MyBase.Save()
        If ResultRef.Status = ResponseStatus.Success Then

            ' The write is skipped only for a clean object that is either already stored or a
            ' subclass. For example, a clean, new, plain ModuleMethod is still written, while any
            ' dirty object is always written.
            If Not (Not IsDirty AndAlso (Not IsNew OrElse Me.GetType() IsNot GetType(ModuleMethod))) Then

                'refresh LastModifiedDate
                LastModifiedDateUTC = Date.UtcNow

                'save to the database
                EngineResult = ModuleMethodEngine.GetInstance().Save(Me)

                If EngineResult.Status = ResponseStatus.Success Then
                    ' The engine's integer replaces the id, so a method created with -1 takes the
                    ' id it was stored under.
                    _methodId = EngineResult.GetInteger
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Module Method Id {0}.", _methodId))
                    ResultRef.SetResponse(ResponseStatus.Success, 8, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Module Method Id {0}.", _methodId))
                    ResultRef.SetResponse(ResponseStatus.Failure, 9, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    ' The engine result is attached as a child, so the caller gets the engine's
                    ' own failure detail under the generic failure.
                    ResultRef.AppendChild(EngineResult)
                End If

            End If

        End If

        Return ResultRef

    End Function

#End Region 'Overrides

#End Region 'Methods

End Class
