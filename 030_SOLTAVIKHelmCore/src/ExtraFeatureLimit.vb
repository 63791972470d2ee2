' Holds one resource limit tied to an extra feature: the feature id, an unlimited flag and a
' quantity on top of the fields kept by Limit. The two editable values change only when the
' current login has the UpdateExtraFeature permission, and each accepted change marks the object
' dirty so that Save writes it. Parent and ParentResource load related objects on first use and
' cache them. Parent is read from the database unless SetParent supplied it, and ParentResource is
' looked up through that parent's plan template. Save and Delete each run the base operation
' first, then check permission, call ExtraFeatureLimitEngine and build one Result.
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Core.SystemSetting
Imports SOLTAVIK.Helm.Diagnostics

''' <summary>
''' Represents a Resource 'Limit' that is linked to an Extra Feature.
''' </summary>
Public NotInheritable Class ExtraFeatureLimit
    Inherits Limit

    ' class constants
    Private Const ClassName As String = "ExtraFeatureLimit"

    ' class variables - to store property values
    Private _extraFeatureId As Integer
    ''' <summary>
    ''' Set by the constructor and afterwards changed only through the permission-checked setters
    ''' below.
    ''' </summary>
    Private _isUnlimited As Boolean
    Private _quantity As Long

    ' flag to indicate whether the Extra Feature is currently linked
    Private _isInstalled As Boolean = False

    ' helm object references
    Private _extraFeature As ExtraFeature = Nothing
    ''' <summary>
    ''' Cache filled by ParentResource; while no match is found it stays Nothing, so every later
    ''' read repeats the search.
    ''' </summary>
    Private _planTemplateResource As PlanTemplateResource = Nothing

#Region "Constructors"
    ''' <summary>
    ''' Values are stored directly, with no permission check and without marking the object dirty,
    ''' so a freshly loaded limit does not count as changed.
    ''' </summary>
    Friend Sub New(ByVal LimitName As String, ByVal ExtraFeatureId As Integer, ByVal ProviderGuid As Guid, ByVal ProviderTypeCode As Integer, ByVal OnlineServiceTypeCode As Integer, ByVal IsInstalled As Boolean, ByVal FriendlyName As String, ByVal DataType As DataTypeEnum, ByVal IsUnlimited As Boolean, ByVal Quantity As Long, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(LimitName, FriendlyName, DataType, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, CreationDate, LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        'assign property values
        Me._extraFeatureId = ExtraFeatureId
        Me._isInstalled = IsInstalled
        Me._isUnlimited = IsUnlimited
        Me._quantity = Quantity
    End Sub
#End Region

#Region "Helm Object Properties"
    Public ReadOnly Property ExtraFeatureId() As Integer
        Get
            Return Me._extraFeatureId
        End Get
    End Property


    Public Property IsUnlimited() As Boolean
        Get
            Return Me._isUnlimited
        End Get
        Set(ByVal Value As Boolean)
            ' A value equal to the current one is ignored before the permission check runs. A
            ' change without UpdateExtraFeature permission is dropped with no error, so the caller
            ' must read the property back to see whether the change took effect.
            If Value <> Me._isUnlimited AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateExtraFeature") Then
                Me._isUnlimited = Value
                Me.IsDirty = True
            End If
        End Set
    End Property


    Public Property Quantity() As Long
        Get
            Return Me._quantity
        End Get
        Set(ByVal Value As Long)
            ' Same rule as IsUnlimited: setting 5 when Quantity is already 5 does nothing, and so
            ' does setting 8 without permission.
            If Value <> Me._quantity AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateExtraFeature") Then
                Me._quantity = Value
                Me.IsDirty = True
            End If
        End Set
    End Property

    'gets the extra feature to which the extra fetaure Limit belongs
    Friend ReadOnly Property Parent() As ExtraFeature
        Get
            ' Lazy load by id; if the engine leaves the field Nothing, the next read tries the
            ' database again.
            If Me._extraFeature Is Nothing Then
                ExtraFeatureEngine.GetExtraFeature(Me._extraFeatureId, Me._extraFeature)
            End If
            Return Me._extraFeature
        End Get
    End Property

    Public ReadOnly Property ParentResource() As PlanTemplateResource
        Get
            If Me._planTemplateResource Is Nothing Then
                For Each PtResource As PlanTemplateResource In Me.Parent.ParentPlanTemplate.Resources
                    ' A resource matches only when all three agree: provider GUID, provider type
                    ' code and online service type code. The first match in list order is kept.
                    If Me.ProviderGuid.CompareTo(PtResource.ProviderGuid) = 0 AndAlso Me.ProviderType.Code = PtResource.Type.Code AndAlso Me.OnlineServiceType.Code = PtResource.OnlineServiceType.Code Then
                        Me._planTemplateResource = PtResource
                        Exit For
                    End If
                Next
            End If
            Return Me._planTemplateResource
        End Get
    End Property

    Friend ReadOnly Property IsInstalled() As Boolean
        Get
            Return Me._isInstalled
        End Get
    End Property

    Public Overrides ReadOnly Property Key() As String
        Get
            ' Appending the feature id keeps limits apart that share every base field but belong
            ' to different extra features; a base key "K" with id 12 gives "K|12".
            Return String.Concat(MyBase.Key, "|", Me._extraFeatureId)
        End Get
    End Property

#End Region

#Region "Accessor Methods"
    ''' <summary>
    ''' Lets the loader hand over an already loaded parent, so Parent skips its database lookup.
    ''' </summary>
    Friend Sub SetParent(ByRef ExtraFeatureRef As ExtraFeature)
        Me._extraFeature = ExtraFeatureRef
    End Sub
#End Region

#Region "Engine Methods"
    ''' <summary>
    ''' If the base Save fails, its Result is returned unchanged. An unchanged, non-new object with
    ''' permission returns success without calling the engine.
    ''' </summary>
    Public Overloads Overrides Function Save() As SOLTAVIK.Helm.Response.Result
        Dim Response As SOLTAVIK.Helm.Response.Result = Nothing
        Dim EngineResponse As SOLTAVIK.Helm.Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "String", String.Format("Attempting to save the Extra Feature Limit (Name: {0}, Extra Feature Id: {1}).", Me.Name, Me._extraFeatureId))
        Response = MyBase.Save()
        If Response.Status = Helm.Response.ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("UpdateExtraFeature") Then
                If Me.IsDirty OrElse Me.IsNew Then
                    Try
                        ' The timestamp is set before the engine call so the stored row carries
                        ' it. It is not rolled back if the engine save fails or throws.
                        Me.LastModifiedDateUTC = DateTime.UtcNow
                        EngineResponse = ExtraFeatureLimitEngine.Save(Me)

                        If EngineResponse.Status = Helm.Response.ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "String", String.Format("Successfully saved Extra Feature Limit (Name: {0}, Extra Feature Id: {1}).", Me.Name, Me._extraFeatureId))
                            Response.SetResponse(Helm.Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", String.Format("extrafeaturelimitname={0}", Me.Name))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "String", String.Format("Failed to save Extra Feature Limit (Name: {0}, Extra Feature Id: {1}).", Me.Name, Me._extraFeatureId))
                            Response.SetResponse(Helm.Response.ResponseStatus.Fail, 10, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", String.Format("extrafeaturelimitname={0}", Me.Name))
                            ' Attaching the engine's Result lets the caller see the underlying
                            ' reason behind the generic code 10.
                            Response.AppendChild(EngineResponse)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "String", String.Format("The exception {0} occurred while attempting to save the Extra Feature Limit.", ex.Message))
                        Response.SetResponse(Helm.Response.ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' Only the stack trace goes into AdvancedErrors; the exception message is
                        ' written to the log only.
                        Response.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Extra Feature Limit: {0}.", ex.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "String", String.Format("No data has changed for Extra Feature Limit (Name: {0}, Extra Feature Id: {1}). A save is not required.", Me.Name, Me._extraFeatureId))
                    ' Reports the same code 6 as a real save, so callers cannot tell an unchanged
                    ' object from one that was written.
                    Response.SetResponse(Helm.Response.ResponseStatus.Success, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", String.Format("extrafeaturelimitname={0}", Me.Name))
                End If
            Else
                'log the situation
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "String", String.Format("The Account Id: {0} has insufficient permissions to save an Extra Feature Limit.", CurrentLogin.AccountId))
                Response.SetResponse(Helm.Response.ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        'return a value
        Return Response
    End Function

    ''' <summary>
    ''' Declared Shadows, not Overrides: a call made through a Limit-typed reference runs the base
    ''' Delete and skips this permission check and engine delete.
    ''' </summary>
    Public Shadows Function Delete() As SOLTAVIK.Helm.Response.Result
        Dim Response As SOLTAVIK.Helm.Response.Result = Nothing
        Dim EngineResponse As SOLTAVIK.Helm.Response.Result = Nothing
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Extra Feature Limit (Name: {0}, Extra Feature Id: {1}).", Me.Name, Me._extraFeatureId))
        Response = MyBase.Delete()
        If Response.Status = Helm.Response.ResponseStatus.Success Then
            If PermissionEngine.GetInstance().CheckPermission("DeleteExtraFeature") Then
                Try
                    EngineResponse = ExtraFeatureLimitEngine.Delete(Me)
                    If EngineResponse.Status = Helm.Response.ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted the Extra Feature Limit (Name: {0}, Extra Feature Id: {1}).", Me.Name, Me._extraFeatureId))
                        Response.SetResponse(Helm.Response.ResponseStatus.Success, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureSuccess", String.Format("extrafeaturelimitname={0}", Me.Name))
                        ' Only a successful engine delete marks the object deleted; failures and
                        ' exceptions leave the flag as it was.
                        Me.IsDeleted = True
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete the Extra Feature Limit (Name: {0}, Extra Feature Id: {1}).", Me.Name, Me._extraFeatureId))
                        Response.SetResponse(Helm.Response.ResponseStatus.Fail, 11, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "ExtraFeatureError", String.Format("extrafeaturelimitname={0}", Me.Name))
                        Response.AppendChild(EngineResponse)
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Extra Feature Limit.", ex.Message))
                    Response.SetResponse(Helm.Response.ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    Response.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Extra Feature Limit: {0}.", ex.StackTrace)
                End Try
            Else
                'log the situation
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete an Extra Feature Limit.", CurrentLogin.AccountId))
                Response.SetResponse(Helm.Response.ResponseStatus.Fail, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If
        End If
        'return a value
        Return Response
    End Function
#End Region

End Class
