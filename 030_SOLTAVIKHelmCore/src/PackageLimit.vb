' Models one limit as applied to a single package: its limit value, an optional extension, the
' current usage, an unlimited flag and the state used to schedule usage notifications.
' SetUnlimited, SetLimited and SetUsage change these fields and then call Save. Save either
' deletes the stored row, when the limit no longer carries anything, or runs the base save
' followed by PackageLimitEngine.Save. SetUsage can pass each change up to the matching limit on
' the parent plan. ParentPackage is loaded on first use and then cached; the shared totals and the
' hierarchy update both read through it.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Public NotInheritable Class PackageLimit
	Inherits Limit

#Region "Private Variables"

	Private Const ClassName As String = "PackageLimit"

	''' <summary>
	''' Identifies the owning package, is appended to Key, and is the id that ParentPackage uses to
	''' load the package.
	''' </summary>
	Private _packageId As Integer
	''' <summary>
	''' Set only by the constructor and exposed only through the Friend IsInstalled property.
	''' </summary>
	Private _isInstalled As Boolean = False
	''' <summary>
	''' The base amount of the limit, before any extension. SetUnlimited stores -1 here when it sets
	''' _unlimited.
	''' </summary>
	Private _limitValue As Long
	''' <summary>
	''' Holds Structures.VoidValue.VoidInteger64 when there is no extension; IsExtended and Value
	''' both test against that marker.
	''' </summary>
	Private _extendedValue As Long
	Private _usageValue As Long
	Private _unlimited As Boolean
	''' <summary>
	''' Cache for ParentPackage, filled on first access rather than in the constructor.
	''' </summary>
	Private _package As Package = Nothing

	Private _lastUsageNotificationPercent As Integer
    ''' <summary>
    ''' Stored as DateTime ticks. The VoidInteger64 marker means no notification date is set, and
    ''' both date properties then return Nothing.
    ''' </summary>
    Private _nextUsageNotificationDateUTC As Long
    
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Only code in the same assembly can create instances. It copies stored values into the fields
    ''' without setting IsDirty or IsNew, so an unchanged object needs no write on Save.
    ''' </summary>
    Friend Sub New(LimitName As String, LimitFriendlyName As String, LimitDataType As Base.Enumerators.DataTypeEnum, PackageId As Integer, ProviderGuid As Guid, ProviderTypeCode As Integer, OnlineServiceTypeCode As Integer, IsInstalled As Boolean, LimitValue As Long, LimitExtendedValue As Long, LimitUsage As Long, Unlimited As Boolean, LastUsageNotificationPercent As Integer, NextUsageNotificationDate As Long, CreationDate As DateTime, LastModifiedDate As DateTime)
        MyBase.New(LimitName, LimitFriendlyName, LimitDataType, ProviderGuid, ProviderTypeCode, OnlineServiceTypeCode, CreationDate, LastModifiedDate)

	    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        _packageId = PackageId
        _isInstalled = IsInstalled
        _limitValue = LimitValue
        _extendedValue = LimitExtendedValue
        _usageValue = LimitUsage
        _unlimited = Unlimited
	    _lastUsageNotificationPercent = LastUsageNotificationPercent
	    _nextUsageNotificationDateUTC = NextUsageNotificationDate
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property PackageId As Integer
        Get
            Return _packageId
        End Get
    End Property

    ''' <summary>
    ''' Effective limit: the extension (0 when absent) plus LimitValue. For example, LimitValue 10
    ''' with ExtendedValue 5 on a non-Bool limit gives 15.
    ''' </summary>
    Public ReadOnly Property Value() As Long
        Get
            Dim x As Long = 0

            If IsExtended Then
                x = ExtendedValue
            End If

            ' On a Bool limit whose extension is exactly 1, the result is 1 and LimitValue is not
            ' added, which keeps an extended true from being summed into 2. A Bool limit with no
            ' extension starts from 0 and so still takes the sum path.
            If Type <> Base.Enumerators.DataTypeEnum.Bool OrElse x <> 1 Then
                ' If the value of the extended value is default value the extended value is ignored.
                If x <> Structures.VoidValue.VoidInteger64 Then
                    ' Combine the value and extended value.
                    x = x + _limitValue
                End If
            End If

            Return (x)
        End Get
    End Property

    Public ReadOnly Property LimitValue() As Long
        Get
            Return (_limitValue)
        End Get
    End Property

    Public ReadOnly Property ExtendedValue() As Long
        Get
            Return (_extendedValue)
        End Get
    End Property

    Public ReadOnly Property IsExtended() As Boolean
        Get
            Return (_extendedValue <> Structures.VoidValue.VoidInteger64)
        End Get
    End Property

    Public ReadOnly Property Usage() As Long
        Get
            Return (_usageValue)
        End Get
    End Property

    Public ReadOnly Property IsUnlimited() As Boolean
        Get
            Return (_unlimited)
        End Get
    End Property

    ''' <summary>
    ''' For a shared package, this sums Value, extension included, over every shared package with
    ''' the same account and plan template. Packages without this limit add nothing. For a package
    ''' that is not shared, it returns its own Value, extension included.
    ''' </summary>
    Public ReadOnly Property SharedValue As Long
        Get
            Dim value As Long = 0
            Dim packages As PackageCollection = Nothing
            Dim limit As PackageLimit = Nothing

            ' Each sibling package is searched by this limit's name, provider guid, provider type
            ' code and online service type code, so only the same limit is summed.
            If ParentPackage.IsShared Then
                packages = ParentPackage.ParentPlan.Packages.GetShared(ParentPackage.AccountId, ParentPackage.ParentPlan.TemplateId)

                  For Each p As Package In packages
                    limit = p.GetLimit(Me.Name, Me.ProviderGuid, Me.ProviderType.Code, Me.OnlineServiceType.Code)

                    If limit IsNot Nothing Then
                        value += limit.Value
                    End If
                Next
            Else
                value = Me.Value
            End If

            Return (value)
        End Get
    End Property

    Public ReadOnly Property SharedUsage As Long
        Get
            Dim value As Long
            Dim packages As PackageCollection = Nothing
            Dim limit As PackageLimit = Nothing

            ' Mirrors SharedValue but sums Usage. The non-shared branch reads the usage field
            ' directly, which gives the same value as Usage.
            If ParentPackage.IsShared Then
                packages = ParentPackage.ParentPlan.Packages.GetShared(ParentPackage.AccountId, ParentPackage.ParentPlan.TemplateId)

                For Each p As Package In packages
                    limit = p.GetLimit(Me.Name, Me.ProviderGuid, Me.ProviderType.Code, Me.OnlineServiceType.Code)

                    If limit IsNot Nothing Then
                        value += limit.Usage
                    End If
                Next
            Else
                value = _usageValue
            End If

            Return (value)
        End Get
    End Property

    Public ReadOnly Property ParentPackage() As Package
        Get
            ' The package is fetched by _packageId on first access. If GetPackage leaves _package
            ' as Nothing, the next access tries again.
            If _package Is Nothing Then
                PackageEngine.GetPackage(_packageId, _package)
            End If

            Return (_package)
        End Get
    End Property

    Public ReadOnly Property UsagePercent() As Decimal
        Get
            Dim r As Decimal

            ' Returns 0 unless Value is positive and Usage is not negative. The division runs in
            ' Double before it is converted to Decimal; Usage 25 against Value 200 gives 12.5.
            If Value > 0 And Usage >= 0 Then
                r = Convert.ToDecimal(Usage / Value * 100)
            End If

            Return (r)
        End Get
    End Property

    Public ReadOnly Property SharedUsagePercent() As Decimal
        Get
            Dim r As New Decimal

            ' The guard tests this package's own Value and Usage, but the ratio uses the shared
            ' totals. For example, SharedUsage 30 over SharedValue 120 gives 25.
            If Value > 0 AndAlso Usage >= 0 Then
                r = Convert.ToDecimal(SharedUsage / SharedValue * 100)
            End If

            Return (r)
        End Get
    End Property

    Public Property NextUsageNotificationDateUTC() As DateTime?
        Get
            Dim r As New DateTime?
            ' The ticks are read back as a UTC DateTime whatever Kind the value had when it was
            ' set.
            If _nextUsageNotificationDateUTC <> Structures.VoidValue.VoidInteger64 Then
                Dim d As New DateTime(_nextUsageNotificationDateUTC, DateTimeKind.Utc)
                r = d
            End If
            Return (r)
        End Get
        Set(value As DateTime?)
            ' Ignores Nothing, an unchanged value and callers without the "UpdateLogin"
            ' permission. It only marks the object dirty; a later Save writes the change.
            If value.HasValue AndAlso value.Value.Ticks <> _nextUsageNotificationDateUTC AndAlso PermissionEngine.GetInstance.CheckPermission("UpdateLogin") Then
                _nextUsageNotificationDateUTC = value.Value.Ticks
                IsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property NextUsageNotificationDateLocal() As DateTime?
        Get
            Dim r As New DateTime?
            ' Same stored ticks as the UTC property, converted to the local time zone of the
            ' machine.
            If _nextUsageNotificationDateUTC <> Structures.VoidValue.VoidInteger64 Then
                Dim d As New DateTime(_nextUsageNotificationDateUTC, DateTimeKind.Utc)
                r = d.ToLocalTime()
            End If
            Return (r)
        End Get
    End Property

    ''' <summary>
    ''' Raw stored ticks, including the marker value when no date is set.
    ''' </summary>
    Public ReadOnly Property NextUsageNotificationDateTicks As Long
        Get
            Return (_nextUsageNotificationDateUTC)
        End Get
    End Property

    ''' <summary>
    ''' The setter does not set IsDirty, so changing only this value does not make Save write
    ''' anything.
    ''' </summary>
    Public Property LastUsageNotificationPercent As Integer
        Get
            Return (_lastUsageNotificationPercent)
        End Get
        Set(value As Integer)
            _lastUsageNotificationPercent = value
        End Set
    End Property

    Friend ReadOnly Property IsInstalled As Boolean
        Get
            Return (_isInstalled)
        End Get
    End Property

    ''' <summary>
    ''' Appending PackageId keeps the same limit in different packages under distinct keys.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            Return (MyBase.Key & "|" & PackageId)
        End Get
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Looks up the stored limit by name, package, provider, type codes and the master plan
    ''' template id. It reaches that template id through ParentPackage, so the package must be
    ''' loadable. The result is True only when the lookup succeeds and returns an object.
    ''' </summary>
    Public Shared Function Exists(ByRef PackageLimitRef As PackageLimit) As Boolean
        Dim r As Result = Nothing
        Dim x As PackageLimit = Nothing

        ' x receives the stored copy, if one exists. PackageLimitRef itself is not reassigned.
        r = PackageLimitEngine.GetLimit(PackageLimitRef.Name, PackageLimitRef.PackageId, PackageLimitRef.ProviderGuid, PackageLimitRef.ProviderType.Code, PackageLimitRef.OnlineServiceType.Code, PackageLimitRef.ParentPackage.ParentPlan.ParentTemplate.MasterTemplate.PlanTemplateId, x)

        Return (r.Status = ResponseStatus.Success AndAlso Not x Is Nothing)
    End Function

    ''' <summary>
    ''' Marks the object dirty only when the value actually changes. The caller must still call
    ''' Save.
    ''' </summary>
    Friend Sub SetExtendedValue(Value As Long)
        If _extendedValue <> Value Then
            _extendedValue = Value

            IsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Changes only the field, without setting IsDirty; it has no effect on a later Save unless
    ''' something else marks the object dirty or new.
    ''' </summary>
    Friend Sub SetValue(LimitValue As Long)
        _limitValue = LimitValue
    End Sub

    ''' <summary>
    ''' Demo logins are refused first, then the "UpdatePackage" permission is checked. An already
    ''' unlimited limit returns success without saving.
    ''' </summary>
    Public Function SetUnlimited() As Result
        Dim r As New Result
        Dim q As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", $"Attempting to set the Package Limit {Key} to unlimited.")

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", "The current Login is for Demonstration only. A Package Limit cannot be set to unlimited.")

            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
            Try
                If _unlimited = True Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", $"The Package Limit {Key} is unlimited. No change is required.")

                    r.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                Else
                    ' The state is tested before it changes. A limit with zero usage, zero value,
                    ' no extension and no unlimited flag is treated as not yet stored, so it is
                    ' flagged IsNew rather than IsDirty.
                    If _usageValue = 0 AndAlso _limitValue = 0 AndAlso _unlimited = False AndAlso IsExtended = False Then IsNew = True Else IsDirty = True

                    _limitValue = -1
                    _unlimited = True

				' Because _unlimited is now True, Save's delete branch cannot run, and the limit
				' is written through the base save and PackageLimitEngine.Save.
				q = Save()

                    If q.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", $"Successfully set the Package Limit {Key} to unlimited.")

                        r.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", $"Failed to set the Package Limit {Key} to unlimited.")

                        r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                        r.AppendChild(q)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", $"The exception {ex.Message} occurred while attempting to set a Package Limit to Unlimited.")

                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                r.AdvancedErrors = $"The following exception occurred while attempting to set a Package Limit to Unlimited: {ex.StackTrace}."
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUnlimited", $"The Account Id: {SystemSetting.CurrentLogin.AccountId} has insufficient permissions to set a Package Limit to Unlimited.")

            r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return (r)
    End Function

    ''' <summary>
    ''' Follows the same demo and permission checks as SetUnlimited. It also clears the unlimited
    ''' flag whenever the requested value differs or the limit is currently unlimited.
    ''' </summary>
    Public Function SetLimited(ByVal LimitValue As Long) As Result
        Dim r As New Result
        Dim q As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", $"Attempting to set the Package Limit {Key} to limited.")

        If CoreEngine.GetInstance.IsCurrentLoginDemo Then
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", "The current Login is for Demonstration only. A Package Limit cannot be set to limited.")

            r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
        ElseIf PermissionEngine.GetInstance.CheckPermission("UpdatePackage") Then
            Try
                ' It does nothing only when the limit is already limited and the value is
                ' unchanged. An unlimited limit is always rewritten, even if LimitValue matches.
                If _unlimited = False AndAlso _limitValue = LimitValue Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", $"The Package Limit {Key} is limited. No change is required.")

                    r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                Else
                    If _usageValue = 0 AndAlso _limitValue = 0 AndAlso _unlimited = False AndAlso IsExtended = False Then IsNew = True Else IsDirty = True

                    _limitValue = LimitValue
                    _unlimited = False

					' Save may delete the row instead of writing it. For example, SetLimited(0) on
					' a non-Bool limit with zero usage and no extension removes the stored limit.
					q = Save()

                    If q.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", $"Successfully set the Package Limit {Key} to Limited.")

                        r.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", $"Failed to set the Package Limit {Key} to Limited.")

                        r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                        r.AppendChild(q)
                    End If
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", $"The exception {ex.Message} occurred while attempting to set a Package Limit to Limited.")

                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                r.AdvancedErrors = $"The following exception occurred while attempting to set a Package Limit to Limited: {ex.StackTrace}."
            End Try
        Else
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetLimited", $"The Account Id: {SystemSetting.CurrentLogin.AccountId} has insufficient permissions to set a Package Limit to Limited.")

            r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
        End If

        Return (r)
    End Function

    ''' <summary>
    ''' Applies Operation to this package's usage and saves it. When UpdateHierarchy is set and the
    ''' save succeeds, it passes the change on to the same limit on the parent plan, with
    ''' UpdateHierarchy passed on as well.
    ''' </summary>
    Friend Function SetUsage(Value As Long, Operation As Base.Enumerators.LimitActionType, UpdateHierarchy As Boolean) As Result
        Dim r As New Result
        Dim q As Result = Nothing
        Dim pl As PlanLimit = Nothing
        Dim previousValue As Long

		Try
		    If UpdateHierarchy Then
                ' The plan limit is looked up before any change, and it is used only after a
                ' successful save.
                pl = ParentPackage.ParentPlan.GetLimit(Name, ProviderGuid, Me.ProviderType.Code, Me.OnlineServiceType.Code)
            End If

            Select Case Operation
                Case Base.Enumerators.LimitActionType.Overwrite
                    previousValue = _usageValue

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUsage", $"Attempting to set the usage value for Package Limit {Key}.")
                    _usageValue = Value
                    IsDirty = True

                    q = Save()

                    If q.Status = ResponseStatus.Success AndAlso UpdateHierarchy Then
                        ' The plan is overwritten with its usage corrected by this package's
                        ' delta. For example, plan usage 50, previous package usage 10 and new
                        ' usage 15 give the plan 55.
                        q = pl.SetUsage(pl.Usage - previousValue + _usageValue, Base.Enumerators.LimitActionType.Overwrite, UpdateHierarchy)
                    End If
                Case Base.Enumerators.LimitActionType.Increment
                    ' It refuses when usage is already Long.MaxValue or holds the marker. q then
                    ' stays Nothing, nothing is saved and the plan is untouched.
                    If _usageValue = Long.MaxValue OrElse _usageValue = Structures.VoidValue.VoidInteger64 Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUsage", $"Unable to increment the usage value for Package Id {_packageId} as the Usage is currently set to the highest possible value.")

                        r.SetResponse(ResponseStatus.Failure, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                    Else
                        _usageValue = _usageValue + Value
                        IsDirty = True

                        q = Save()

                        If q.Status = ResponseStatus.Success AndAlso UpdateHierarchy Then
                            ' The plan receives the same increment amount, not the new total.
                            q = pl.SetUsage(Value, Base.Enumerators.LimitActionType.Increment, UpdateHierarchy)
                        End If
                    End If
                Case Base.Enumerators.LimitActionType.Decrement
                    ' At zero usage the decrement is skipped entirely: no save and no plan update.
                    ' Otherwise Value is subtracted as given.
                    If _usageValue <> 0 Then
                        _usageValue = _usageValue - Value
                        IsDirty = True

                        q = Save()

                        If q.Status = ResponseStatus.Success AndAlso UpdateHierarchy Then
                            q = pl.SetUsage(Value, Base.Enumerators.LimitActionType.Decrement, UpdateHierarchy)
                        End If
                    End If
                Case Base.Enumerators.LimitActionType.OverwriteEvaluate
                    ' When usage holds the marker value, or already equals Value, the operation
                    ' passed to the plan stays OverwriteEvaluate, with Value; else the plan gets
                    ' the difference.
                    previousValue = _usageValue
                    If _usageValue <> Structures.VoidValue.VoidInteger64 Then
                        ' Turns the overwrite into a relative change for the plan. Usage 10 and
                        ' Value 14 become Increment; usage 10 and Value 7 become Decrement.
                        If Value > _usageValue Then
                            Operation = Base.Enumerators.LimitActionType.Increment
                        ElseIf Value < _usageValue Then
                            Operation = Base.Enumerators.LimitActionType.Decrement
                        End If
                    End If

                    _usageValue = Value
                    IsDirty = True

                    q = Save()

                    If q.Status = ResponseStatus.Success AndAlso UpdateHierarchy Then
                        If Operation = Base.Enumerators.LimitActionType.OverwriteEvaluate Then
                            q = pl.SetUsage(Value, Operation, UpdateHierarchy)
                        Else
                            ' The plan gets the size of the change. In the examples above, the
                            ' plan is incremented by 4 or decremented by 3.
                            q = pl.SetUsage(Math.Abs(Value - previousValue), Operation, UpdateHierarchy)
                        End If
                    End If
            End Select

            If q Is Nothing AndAlso r.Status <> ResponseStatus.Success Then
                ' A refused increment keeps its failure.
            ElseIf q Is Nothing OrElse q.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUsage", $"Successfully set the usage value for Package Limit {Key}.")

                r.SetResponse(ResponseStatus.Success, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "SetUsage", $"Failed to set the usage value for Package Limit {Key}.")

                r.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                r.AppendChild(q)
            End If
		Catch ex As Exception
		    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "SetUsage", $"The exception {ex.Message} occurred while attempting to set the Package Limit's usage.")

		    r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
		    r.AdvancedErrors = $"The following exception occurred while attempting to set the Package Limit's usage: {ex.StackTrace}."
		End Try

		Return (r)
    End Function

    ''' <summary>
    ''' When the limit carries nothing it deletes the stored row. Otherwise it runs the base save
    ''' first, and writes this limit only if the base save succeeded and the object is dirty or new.
    ''' </summary>
    Public Overrides Function Save() As Result
        Dim r As Result = Nothing
        Dim q As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"Attempting to save the Package Limit {Key}.")

        ' A limit counts as empty when it has zero usage, is not unlimited and has no extension.
        ' Its value must also be below 1 for non-Bool types, or exactly 0 for Bool. A non-Bool
        ' limit of 0 or -1 is therefore deleted, a Bool limit of -1 is kept, and a Bool limit of 0
        ' is deleted.
        If Usage = 0 AndAlso IsUnlimited = False AndAlso IsExtended = False AndAlso ((_limitValue < 1 AndAlso Type <> Base.Enumerators.DataTypeEnum.Bool) OrElse (_limitValue = 0 AndAlso Type = Base.Enumerators.DataTypeEnum.Bool)) Then
            r = New Result

            ' This branch does not call the base save and does not set IsDeleted, unlike Delete
            ' below.
            q = PackageLimitEngine.Delete(Me)

            If q.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"Successfully saved Package Limit {Key}.")

                r.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"Failed to save Package Limit {Key}.")

                r.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                r.AppendChild(q)
            End If
        Else
            ' The Result returned by the base save is reused, and its response is overwritten by
            ' the steps below.
            r = MyBase.Save

            If r.Status = ResponseStatus.Success Then
                If IsDirty OrElse IsNew Then
                    Try
                        ' The timestamp is set before the engine call, so the written row carries
                        ' the new modification time.
                        LastModifiedDateUTC = DateTime.UtcNow
                        q = PackageLimitEngine.Save(Me)

                        If q.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"Successfully saved Package Limit {Key}.")

                            r.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"Failed to save Package Limit {Key}.")

                            r.SetResponse(ResponseStatus.Failure, 6, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                            r.AppendChild(q)
                        End If
                    Catch ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"The exception {ex.Message} occurred while attempting to save the Package Limit.")

                        r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        r.AdvancedErrors = $"The following exception occurred while attempting to save the Package Limit: {ex.StackTrace}."
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", $"No data has changed for Package Limit {Key}. A save is not required.")

                    ' Nothing changed, so no write is made. Success is reported with the same code
                    ' as a real save.
                    r.SetResponse(ResponseStatus.Success, 4, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")
                End If
            End If
        End If

        Return (r)
    End Function

#End Region

#Region "Friend Functions"

    ''' <summary>
    ''' Shadows the base Delete rather than overriding it. A call made through a Limit reference
    ''' runs only the base version.
    ''' </summary>
    Friend Shadows Function Delete() As Result
        Dim r As Result = Nothing
        Dim q As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", $"Attempting to delete the Package Limit {Key}.")

        ' The stored row is removed only if the base delete succeeds. Otherwise the base Result is
        ' returned as it is.
        r = MyBase.Delete()

        If r.Status = ResponseStatus.Success Then
            Try
                q = PackageLimitEngine.Delete(Me)

                If q.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", $"Successfully deleted Package Limit {Key}.")

                    r.SetResponse(ResponseStatus.Success, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageSuccess")

                    ' IsDeleted is set only after the engine confirms the delete. On failure the
                    ' object stays marked as not deleted.
                    IsDeleted = True
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", $"Failed to delete Package Limit {Key}.")

                    r.SetResponse(ResponseStatus.Failure, 7, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "PackageError")
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", $"The exception {ex.Message} occurred while attempting to delete the Package Limit.")

                r.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                r.AdvancedErrors = $"The following exception occurred while attempting to delete the Package Limit: {ex.StackTrace}."
            End Try
        End If

        Return (r)
    End Function

#End Region

#Region "Private Functions"

#End Region

End Class
