' Models a usage limit tied to one online service. It keeps its own usage count and hands off to
' the service's parent package when the service belongs to one. The parent service is loaded
' lazily through OnlineServiceEngine the first time Parent is read, or is supplied directly by
' SetParent. IsAvailable, IsReached, Value and SetUsage all test Parent.PackageId to decide
' whether the package takes part. SetUsage changes the local count, stores it through Save, and
' can pass the matching change up to the package's PackageLimit so both counters stay in step.
' Outcomes are reported as Result objects, with exceptions caught and turned into failure results.
Imports SOLTAVIK.Base.Enumerators
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

''' <summary>
''' An <see cref="OnlineServiceLimit" /> represents a resource constraint for an <see cref="OnlineService" />.
''' </summary>
''' <remarks>This class cannot be inherited.</remarks>
Public NotInheritable Class OnlineServiceLimit
    Inherits SOLTAVIK.Helm.Core.Limit

#Region " Private Declarations "

    ''' <summary>
    ''' Class name passed to every Log call so entries can be traced to this type.
    ''' </summary>
    Private Const CLASS_NAME As String = "OnlineServiceLimit"

    ''' <summary>
    ''' Identifier of the owning online service; used for the lazy Parent lookup and as the last
    ''' segment of Key.
    ''' </summary>
    Private _onlineServiceId As Integer
    Private _isInstalled As Boolean
    ''' <summary>
    ''' Local usage count, changed only by the constructor and SetUsage; Save decides between
    ''' storing and deleting from it.
    ''' </summary>
    Private _usageValue As Long
    ''' <summary>
    ''' Cached parent service; stays Nothing until Parent loads it or SetParent assigns it.
    ''' </summary>
    Private _onlineService As SOLTAVIK.Helm.Core.OnlineService = Nothing

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Initializes a new instance of an <see cref="OnlineServiceLimit" />.
    ''' </summary>
    Public Sub New(ByVal LimitName As String, _
                   ByVal LimitFriendlyName As String, _
                   ByVal LimitDataType As DataTypeEnum, _
                   ByVal OnlineServiceId As Integer, _
                   ByVal ProviderGuid As System.Guid, _
                   ByVal ProviderTypeCode As Integer, _
                   ByVal OnlineServiceTypeCode As Integer, _
                   ByVal IsInstalled As Boolean, _
                   ByVal LimitUsage As Long, _
                   ByVal CreationDate As Date, _
                   ByVal LastModifiedDate As Date)

        ' Name, provider and type data are held by the base Limit, which is why this class reads
        ' Name, ProviderGuid, ProviderType and OnlineServiceType rather than fields of its own.
        MyBase.New(LimitName, _
                   LimitFriendlyName, _
                   LimitDataType, _
                   ProviderGuid, _
                   ProviderTypeCode, _
                   OnlineServiceTypeCode, _
                   CreationDate, _
                   LastModifiedDate)

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Constructor", "Creating a new object instance.")

        ' Only the identifier is kept here; the OnlineService object itself is not fetched until
        ' Parent is first read.
        _onlineServiceId = OnlineServiceId
        _isInstalled = IsInstalled
        _usageValue = LimitUsage

    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Specifies the online service identifier.
    ''' </summary>
    ''' <value>A <see cref="System.Int32" /> value.</value>
    Public ReadOnly Property OnlineServiceId() As Integer
        Get
            Return _onlineServiceId
        End Get

    End Property

    ''' <summary>
    ''' Specifies the limit usage.
    ''' </summary>
    ''' <value>A <see cref="System.Int64" /> value.</value>
    Public ReadOnly Property Usage() As Long
        Get
            Return _usageValue
        End Get

    End Property

    ''' <summary>
    ''' Specifies whether or not the limit is available.
    ''' </summary>
    ''' <value>A <see cref="System.Boolean" /> value.</value>
    Public ReadOnly Property IsAvailable() As Boolean
        Get
            ' Starts as True, so a service that belongs to no package always reports the limit as
            ' available.
            Dim Available As Boolean = True

            ' A PackageId equal to the VoidInteger sentinel means the service has no parent
            ' package, so there is nothing to ask.
            If Parent.PackageId <> Structures.VoidValue.VoidInteger Then
                Available = Parent.ParentPackage.CheckLimitIsAvailable(Name, _
                                                                       ProviderGuid, _
                                                                       ProviderType.Code, _
                                                                       OnlineServiceType.Code)
            End If

            Return Available

        End Get

    End Property

    ''' <summary>
    ''' Specifies whether or not the limit value has been reached.
    ''' </summary>
    ''' <value>A <see cref="System.Boolean" /> value.</value>
    Public ReadOnly Property IsReached() As Boolean
        Get
            ' Starts as True, so with no parent package the property reports the limit as reached.
            Dim Reached As Boolean = True

            If Parent.PackageId <> Structures.VoidValue.VoidInteger Then
                ' For Boolean limits there is no count to compare, so "reached" simply mirrors the
                ' package's availability answer.
                If Me.Type = DataTypeEnum.Boolean Then

                    Reached = IsAvailable

                Else

                    ' For counted limits the package is asked whether the limit is reached for an
                    ' Increment action, using the same name, provider and type codes that identify
                    ' this limit.
                    Reached = Parent.ParentPackage.CheckLimit(Name, _
                                                              ProviderGuid, _
                                                              ProviderType.Code, _
                                                              OnlineServiceType.Code, _
                                                              LimitActionType.Increment)
                End If
            End If

            Return Reached
        End Get

    End Property

    ''' <summary>
    ''' Specifies whether or not this online service limit is installed.
    ''' </summary>
    ''' <value>A <see cref="System.Boolean" /> value.</value>
    Friend ReadOnly Property IsInstalled() As Boolean
        Get
            Return _isInstalled
        End Get

    End Property

    ''' <summary>
    ''' Specifies a reference to the <see cref="OnlineService" /> this limit applies to.
    ''' </summary>
    ''' <value>A <see cref="OnlineService" /> object reference.</value>
    Public ReadOnly Property Parent() As SOLTAVIK.Helm.Core.OnlineService
        Get
            ' Lazy load: the engine fills _onlineService through its ByRef argument, and later
            ' reads reuse the cached reference without another lookup.
            If _onlineService Is Nothing Then
                OnlineServiceEngine.GetOnlineService(_onlineServiceId, _onlineService)
            End If
            Return _onlineService
        End Get

    End Property

    ''' <summary>
    ''' Specifies the value assigned to the limit.
    ''' </summary>
    ''' <value>A <see cref="System.Int64" /> value.</value>
    Public ReadOnly Property Value() As Long
        Get
            Dim LimitValue As Long

            ' With no parent package the limit's value is its own usage; otherwise the value
            ' assigned on the package's matching limit wins.
            If Parent.PackageId = Structures.VoidValue.VoidInteger Then

                LimitValue = Usage

            Else

                LimitValue = Parent.ParentPackage.GetLimit(Name, _
                                                           ProviderGuid, _
                                                           ProviderType.Code, _
                                                           OnlineServiceType.Code).Value

            End If

            Return LimitValue
        End Get

    End Property

    ''' <summary>
    ''' Specifies the <see cref="OnlineServiceLimit" /> key.
    ''' </summary>
    ''' <value>A <see cref="System.String" /> value.</value>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' Appends the service id to the base key so the same limit on different services gets
            ' distinct keys, for example base key "K" and id 42 give "K|42".
            Return String.Concat(MyBase.Key, "|", _onlineServiceId)

        End Get

    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Reports whether a stored limit matching the given one exists. Reading Parent on the argument
    ''' may trigger the lazy service load, and a limit counts as found only when the lookup succeeds
    ''' and also returns an object.
    ''' </summary>
    Public Shared Function Exists(ByRef OnlineServiceLimitRef As SOLTAVIK.Helm.Core.OnlineServiceLimit) As Boolean
        Dim Found As Boolean
        Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim OnlineServiceLimit As SOLTAVIK.Helm.Core.OnlineServiceLimit = Nothing

        Result = OnlineServiceLimitEngine.GetLimit(OnlineServiceLimitRef.Parent, _
                                                    OnlineServiceLimitRef.Name, _
                                                    OnlineServiceLimitRef.ProviderGuid, _
                                                    OnlineServiceLimitRef.ProviderType.Code, _
                                                    OnlineServiceLimitRef.OnlineServiceType.Code, _
                                                    OnlineServiceLimit)

        If Result.Status = ResponseStatus.Success AndAlso Not (OnlineServiceLimit Is Nothing) Then
            Found = True
        Else
            Found = False
        End If

        Return Found

    End Function

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Lets code inside the assembly supply an already-loaded service, so Parent skips the engine
    ''' lookup.
    ''' </summary>
    Friend Sub SetParent(ByRef [ParentRef] As SOLTAVIK.Helm.Core.OnlineService)
        _onlineService = ParentRef
    End Sub

    ''' <summary>
    ''' Changes the usage according to Operation and saves it. When UpdateHierarchy is True and the
    ''' service has a package, it also applies the matching change to the package's limit. The
    ''' outcome is judged by ParentResult, which holds the local Save result unless a package call
    ''' replaces it.
    ''' </summary>
    Friend Function SetUsage(ByVal Value As Long, _
                             ByVal Operation As SOLTAVIK.Base.Enumerators.LimitActionType, _
                             ByVal UpdateHierarchy As Boolean) As SOLTAVIK.Helm.Response.Result

        Dim Result As New SOLTAVIK.Helm.Response.Result
        Dim ParentResult As SOLTAVIK.Helm.Response.Result = Nothing
        Dim ParentLimit As SOLTAVIK.Helm.Core.PackageLimit = Nothing

        Try

            ' The package limit is fetched before any change so every branch below can pass the
            ' update up; when UpdateHierarchy is False it stays Nothing and only this limit
            ' changes.
            If Parent.PackageId <> Structures.VoidValue.VoidInteger AndAlso UpdateHierarchy Then

                ParentLimit = Parent.ParentPackage.GetLimit(Name, ProviderGuid, ProviderType.Code, OnlineServiceType.Code)

            End If

            Select Case Operation

                Case SOLTAVIK.Base.Enumerators.LimitActionType.Set

                    ' The old value is kept so the package can be adjusted by the difference
                    ' rather than overwritten.
                    Dim CurrentValue As Long = _usageValue

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Attempting to set the usage value for an Online Service Limit {0}.", Key))

                    _usageValue = Value

                    IsDirty = True

                    ParentResult = Save()

                    If Not (ParentLimit Is Nothing) Then
                        ' Package usage becomes its old total minus this limit's old share plus
                        ' the new share, for example package 10, old 3, new 5 gives 12.
                        ParentResult = ParentLimit.SetUsage((ParentLimit.Usage - CurrentValue) + _usageValue, SOLTAVIK.Base.Enumerators.LimitActionType.Set, UpdateHierarchy)
                    End If

                Case SOLTAVIK.Base.Enumerators.LimitActionType.Increment

                    ' The increment is refused when usage is already at Long.MaxValue, so adding
                    ' cannot overflow, or when it holds the VoidInteger sentinel.
                    If _usageValue = Long.MaxValue OrElse _usageValue = Structures.VoidValue.VoidInteger Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Unable to increment the usage value for Online Service Id {0} as the Usage is currently set to the highest possible value.", _onlineServiceId))

                        Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("limitname={0}", Name))

                    Else

                        _usageValue = _usageValue + Value

                        IsDirty = True

                        ParentResult = Save()

                    End If

                    If Not (ParentLimit Is Nothing) Then
                        ParentResult = ParentLimit.SetUsage(Value, Operation, UpdateHierarchy)
                    End If

                Case Is = SOLTAVIK.Base.Enumerators.LimitActionType.Decrement

                    ' Decrement has no lower bound check; the resulting usage goes to Save, which
                    ' deletes the stored limit when it falls below 1 for counted limits.
                    _usageValue = _usageValue - Value

                    IsDirty = True

                    ParentResult = Save()

                    If Not (ParentLimit Is Nothing) Then
                        ParentResult = ParentLimit.SetUsage(Value, Operation, UpdateHierarchy)
                    End If

                ' Add sets usage to Value outright, then works out the direction of the change so
                ' the package can be adjusted by the delta.
                Case Is = SOLTAVIK.Base.Enumerators.LimitActionType.Add

                    Dim PreviousValue As Long = _usageValue

                    ' When the previous usage is the sentinel there is no prior count to compare,
                    ' so Operation stays Add and the package receives the full Value.
                    If _usageValue <> Structures.VoidValue.VoidInteger Then
                        If _usageValue > Value Then

                            ' Usage is shrinking, so the package must be decremented; for example
                            ' 7 going to 5 decrements the package by 2.
                            Operation = SOLTAVIK.Base.Enumerators.LimitActionType.Decrement

                        ElseIf _usageValue < Value Then

                            ' Usage is growing, so the package must be incremented; for example 3
                            ' going to 5 increments the package by 2.
                            Operation = SOLTAVIK.Base.Enumerators.LimitActionType.Increment

                        End If
                    End If

                    _usageValue = Value

                    IsDirty = True

                    ParentResult = Save()

                    If Not (ParentLimit Is Nothing) Then
                        ' Operation is still Add here either when there was no prior count or when
                        ' the old and new values are equal.
                        If Operation = SOLTAVIK.Base.Enumerators.LimitActionType.Add Then
                            ParentResult = ParentLimit.SetUsage(Value, Operation, UpdateHierarchy)
                        Else
                            ' Math.Abs turns the signed difference into the positive amount the
                            ' Increment or Decrement call expects.
                            ParentResult = ParentLimit.SetUsage(Math.Abs(Value - PreviousValue), Operation, UpdateHierarchy)
                        End If
                    End If

            End Select

            ' A Nothing ParentResult is treated as failure; that happens in the refused Increment
            ' branch when there is no package limit to call, because Save never ran.
            If (ParentResult Is Nothing) OrElse ParentResult.Status <> ResponseStatus.Success Then

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Failed to set the usage value for Online Service Limit {0}.", Key))

                Result.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("limitname={0}", Name))
                ' The inner result is attached so callers can see which step failed.
                Result.AppendChild(ParentResult)

            Else

                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("Successfully set the usage value for Online Service Limit {0}.", Key))

                Result.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("limitname={0}", Name))

            End If

        Catch ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "SetUsage", String.Format("The exception {0} occurred while attempting to set the Online Service Limit's usage.", ex.Message))

            ' Any exception replaces the outcome with a generic failure, and the stack trace is
            ' kept in AdvancedErrors.
            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to set the Online Service Limit's usage: {0}.", ex.StackTrace)

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Saves the <see cref="OnlineServiceLimit" />.
    ''' </summary>
    ''' <returns>A reference to a <see cref="SOLTAVIK.Helm.Response.Result" />.</returns>
    Public Overrides Function Save() As SOLTAVIK.Helm.Response.Result

        Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim SaveResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Attempting to save the Online Service Limit {0}.", Key))

        Try

            ' AndAlso binds tighter than OrElse, so this reads as counted limits with usage below
            ' 1, or Boolean limits with usage exactly 0. Either case removes the stored row
            ' instead of saving it.
            If Usage < 1 AndAlso Type <> DataTypeEnum.Boolean OrElse Usage = 0 AndAlso Type = DataTypeEnum.Boolean Then

                Result = New SOLTAVIK.Helm.Response.Result

                ' An empty limit is persisted by deleting it, so saving usage 0 on a counted limit
                ' removes its record.
                SaveResult = OnlineServiceLimitEngine.Delete(Me)

                If SaveResult.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Limit {0}.", Key))

                    Result.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("limitname={0}", Name))

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Limit {0}.", Name))

                    Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("limitname={0}", Name))
                    Result.AppendChild(SaveResult)

                End If

            Else

                ' The base Limit is saved first, and this type's own data is written only if that
                ' succeeds.
                Result = MyBase.Save()

                If Result.Status = ResponseStatus.Success Then

                    ' The engine write runs only for new or changed objects; otherwise a success
                    ' with its own code reports that nothing needed saving.
                    If IsDirty OrElse IsNew Then
                        ' The modification time is stamped before the engine write so the stored
                        ' row carries it.
                        LastModifiedDateUTC = System.DateTime.UtcNow

                        SaveResult = OnlineServiceLimitEngine.Save(Me)

                        If SaveResult.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Successfully saved Online Service Limit {0}.", Key))

                            Result.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("limitname={0}", Name))

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("Failed to save Online Service Limit {0}.", Name))

                            Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("limitname={0}", Name))
                            Result.AppendChild(SaveResult)

                        End If

                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("No data has changed for Online Service Limit {0}. A save is not required.", Key))

                        Result.SetResponse(ResponseStatus.Success, 35, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceSuccess", String.Format("limitname={0}", Name))

                    End If

                End If

            End If

        Catch ex As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", String.Format("The exception {0} occurred while attempting to save the Online Service Limit.", ex.Message))

            ' Result is still Nothing if the exception came before it was assigned, so a fresh one
            ' is made before the failure is recorded.
            If Result Is Nothing Then
                Result = New SOLTAVIK.Helm.Response.Result
            End If

            Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Online Service Limit: {0}.", ex.StackTrace)

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Deletes the <see cref="OnlineServiceLimit" />.
    ''' </summary>
    ''' <returns>A reference to a <see cref="SOLTAVIK.Helm.Response.Result" />.</returns>
    ''' <remarks>You cannot delete an <see cref="OnlineServiceLimit" /> from outside the assembly.</remarks>
    Friend Shadows Function Delete() As SOLTAVIK.Helm.Response.Result

        Dim Result As SOLTAVIK.Helm.Response.Result = Nothing
        Dim DeleteResult As SOLTAVIK.Helm.Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to delete the Online Service Limit {0}.", Key))

        ' The base Delete runs first, and the engine delete is attempted only when it succeeds; on
        ' base failure its result is returned unchanged.
        Result = MyBase.Delete()

        If Result.Status = ResponseStatus.Success Then

            Try

                DeleteResult = OnlineServiceLimitEngine.Delete(Me)

                If DeleteResult.Status = ResponseStatus.Success Then

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted the Online Service Limit {0}.", Name))

                    ' The object is flagged deleted only after the engine confirms the stored row
                    ' is gone.
                    MyBase.IsDeleted = True

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete the Online Service Limit {0}.", Name))

                    Result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "OnlineServiceError", String.Format("limitname={0}", Name))
                    Result.AppendChild(DeleteResult)

                End If

            Catch ex As Exception

                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the Online Service Limit.", ex.Message))

                ' On an exception the base result is discarded and replaced by a fresh generic
                ' failure.
                Result = New SOLTAVIK.Helm.Response.Result

                Result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                Result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete an Online Service Limit: {0}.", ex.StackTrace)

            End Try

        End If

        Return Result

    End Function

#End Region

End Class
