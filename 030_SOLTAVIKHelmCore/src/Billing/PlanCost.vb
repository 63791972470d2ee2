' Represents one price option for a plan: a setup fee, a recurring fee with its repeat period and
' unit, and an optional availability window stored as UTC ticks. Setters change a field and mark
' the object dirty only when the value differs and the login holds "UpdatePlanFee". Otherwise the
' assignment is ignored without error. Save and Delete first defer to the base class, then check
' permission, then call PlanCostEngine. A successful Save also copies the recurrence and recurring
' fee onto each linked recurring transaction and saves it, while Delete is refused if the cost has
' orders.
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.Enumerators
Imports SOLTAVIK.Helm.Response.ResponseStatus
Imports SOLTAVIK.Helm.Core.SystemSetting

Namespace Billing
    Public Class PlanCost : Inherits HelmDataObject

        'Properties
        Private Const ClassName As String = "PlanCost"
        ''' <summary>
        ''' Holds the default new id until Save stores the id returned by the engine.
        ''' </summary>
        Private _planCostId As Integer
        Private _planId As Integer
        Private _recurrence As Integer
        Private _recurrenceType As CostIntervalTypeEnum
        Private _setupFee As Decimal
        Private _recurringFee As Decimal
        Private _isAvailable As Boolean
        ''' <summary>
        ''' Holds the ticks of a UTC DateTime, or Structures.VoidValue.VoidInteger when no start
        ''' date is set. The end date follows the same convention.
        ''' </summary>
        Private _availableStartDate As Long
        Private _availableEndDate As Long
        Private _extraFeatureCosts As ExtraFeatureCostCollection = Nothing
        'PlanEngine Parent Plan
        Private _parentPlan As Plan = Nothing
        ' Plan Cost recurring transaction collection
        Private _recurringTransactions As PlanRecurringTransactionCollection = Nothing

#Region " Constructors "

#Region " New "

        ''' <summary>
        ''' Takes every stored field and passes the creation and modification times to the base.
        ''' Fees and dates are not validated here.
        ''' </summary>
        Friend Sub New(ByVal PlanCostId As Integer, ByVal PlanId As Integer, ByVal Recurrence As Integer, ByVal RecurrenceType As CostIntervalTypeEnum, ByVal SetupFee As Decimal, ByVal RecurringFee As Decimal, ByVal IsAvailable As Boolean, ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _planCostId = PlanCostId
            _planId = PlanId
            _recurrence = Recurrence
            _recurrenceType = RecurrenceType
            _setupFee = SetupFee
            _recurringFee = RecurringFee
            _isAvailable = IsAvailable
            _availableStartDate = AvailableStartDate
            _availableEndDate = AvailableEndDate

            ' IsNew depends only on the id. An object built with the default new id counts as
            ' unsaved, so Save writes it even when nothing is dirty.
            Me.IsNew = (PlanCostId = PLANCOST_DEFAULT_NEW_PLANCOSTID)
        End Sub

#End Region

#End Region

#Region " Public Properties "

#Region " Get "

        ''' <summary>
        ''' The unique identifier for the Plan Cost.
        ''' </summary>
        Public ReadOnly Property PlanCostId() As Integer
            Get
                Return _planCostId
            End Get
        End Property

        ''' <summary>
        ''' The unique identifier for the Plan.
        ''' </summary>
        Public ReadOnly Property PlanId() As Integer
            Get
                Return _planId
            End Get
        End Property
        ''' <summary>
        ''' Exposes the raw stored value, including the unset marker, whereas AvailableStartDate
        ''' maps that marker to Nothing.
        ''' </summary>
        Public ReadOnly Property AvailableStartDateTicks() As Long
            Get
                Return _availableStartDate
            End Get
        End Property
        Public ReadOnly Property AvailableEndDateTicks() As Long
            Get
                Return _availableEndDate
            End Get
        End Property
        '''<Summary>
        ''' Plan Engine (GetPlan)
        '''</Summary>
        Public ReadOnly Property ParentPlan() As Plan
            Get
                If _parentPlan Is Nothing Then
                    PlanEngine.GetPlan((_planId), _parentPlan)
                End If
                Return _parentPlan
            End Get
        End Property
        ''' <summary>
        ''' Returns a populated collection of recurring transactions associated with this object.
        ''' </summary>
        Friend ReadOnly Property RecurringTransactions() As PlanRecurringTransactionCollection
            Get
                ' Loaded from PlanCostEngine by this cost's id on first read, then reused, with
                ' Clean called on later reads instead of a reload.
                If _recurringTransactions Is Nothing Then
                    _recurringTransactions = New PlanRecurringTransactionCollection
                    PlanCostEngine.GetRecurringTransactions(_planCostId, _recurringTransactions)
                Else
                    _recurringTransactions.Clean()
                End If
                Return _recurringTransactions
            End Get
        End Property
        Public ReadOnly Property IsInUse() As Boolean
            Get
                ' Not cached: each read asks PlanCostEngine whether orders reference this cost.
                ' Delete relies on this answer.
                Return PlanCostEngine.HasOrders(_planCostId)
            End Get
        End Property

#End Region

#Region " Get and Set "

        ''' <summary>
        ''' The period over which the cost is repeated.
        ''' </summary>
        Public Property Recurrence() As Integer
            Get
                Return _recurrence
            End Get
            Set(ByVal Value As Integer)
                ' The inequality test runs first, so assigning the current value skips the
                ' permission check. An unpermitted change is silently dropped and IsDirty is left
                ' as it was.
                If _recurrence <> Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    _recurrence = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The unit used to define the length of the recurring period.
        ''' </summary>
        Public Property RecurrenceType() As CostIntervalTypeEnum
            Get
                Return _recurrenceType
            End Get
            Set(ByVal Value As CostIntervalTypeEnum)
                If _recurrenceType <> Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    _recurrenceType = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The non-recurring charge applied to the Plan Cost.
        ''' </summary>
        Public Property SetupFee() As Decimal
            Get
                Return _setupFee
            End Get
            Set(ByVal Value As Decimal)
                If _setupFee <> Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    _setupFee = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The recurring charge to be applied to the Plan Cost.
        ''' </summary>
        Public Property RecurringFee() As Decimal
            Get
                Return _recurringFee
            End Get
            Set(ByVal Value As Decimal)
                If _recurringFee <> Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    _recurringFee = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indicates if the Plan Cost is currently available.
        ''' </summary>
        Public Property IsAvailable() As Boolean
            Get
                Return _isAvailable
            End Get
            Set(ByVal Value As Boolean)
                If _isAvailable <> Value AndAlso PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    _isAvailable = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Start Date and Time from which the Plan Cost is available. A value of -777745684 indicates the Start Date was not Set.
        ''' </summary>
        Public Property AvailableStartDate() As Nullable(Of DateTime)
            Get
                ' Returns Nothing when the unset marker is stored. Otherwise the ticks are rebuilt
                ' as a UTC DateTime whatever Kind was assigned, so a local 10:00 set earlier reads
                ' back as 10:00 UTC.
                Dim StartDate As New Nullable(Of DateTime)
                If _availableStartDate <> Structures.VoidValue.VoidInteger Then
                    StartDate = New DateTime(_availableStartDate, DateTimeKind.Utc)
                End If
                Return StartDate
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                ' Here permission is checked before any comparison. A value stores its ticks and
                ' Nothing stores the unset marker, and either marks the object dirty only if the
                ' stored number actually changes.
                If PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    If Value.HasValue AndAlso Value.Value.Ticks <> _availableStartDate Then
                        _availableStartDate = Value.Value.Ticks
                        Me.IsDirty = True
                    ElseIf Not Value.HasValue AndAlso _availableStartDate <> Structures.VoidValue.VoidInteger Then
                        _availableStartDate = Structures.VoidValue.VoidInteger
                        Me.IsDirty = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' The End Date and Time until which the Plan Cost is available. A value of -777745684 indicates the End Date was not Set.
        ''' </summary>
        Public Property AvailableEndDate() As Nullable(Of DateTime)
            Get
                Dim EndDate As New Nullable(Of DateTime)
                If _availableEndDate <> Structures.VoidValue.VoidInteger Then
                    EndDate = New DateTime(_availableEndDate, DateTimeKind.Utc)
                End If
                Return EndDate
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                If PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    If Value.HasValue AndAlso Value.Value.Ticks <> _availableEndDate Then
                        _availableEndDate = Value.Value.Ticks
                        Me.IsDirty = True
                    ElseIf Not Value.HasValue AndAlso _availableEndDate <> Structures.VoidValue.VoidInteger Then
                        _availableEndDate = Structures.VoidValue.VoidInteger
                        Me.IsDirty = True
                    End If
                End If
            End Set
        End Property
#End Region

#End Region

#Region " Key "

        Public Overrides ReadOnly Property Key() As String
            Get
                ' Combines both ids, for example plan cost 12 on plan 3 gives "12|3".
                Return String.Concat(_planCostId, "|", _planId)
            End Get
        End Property

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Save the Plan Cost.
        ''' </summary>
        Public Overrides Function Save() As Result
            Dim SaveResult As Result = Nothing
            Dim TempResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save the Plan Cost {0}.", Key))

            ' The base Save runs first; if it fails, its Result is returned untouched and nothing
            ' else is attempted.
            SaveResult = MyBase.Save()
            If SaveResult.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance.CheckPermission("UpdatePlanFee") Then
                    ' A clean cost that is already stored skips the engine and reports success
                    ' code 3.
                    If Me.IsDirty OrElse Me.IsNew Then
                        Try
                            ' The modification time is stamped before PlanCostEngine.Save so the
                            ' written record carries it.
                            Me.LastModifiedDateUTC = Date.UtcNow
                            TempResult = PlanCostEngine.Save(Me)
                            If TempResult.Status = ResponseStatus.Success Then
                                ' The engine returns the stored id. For a new cost this replaces
                                ' the default id, and the RecurringTransactions lookup below uses
                                ' it.
                                _planCostId = TempResult.GetInteger
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Plan Cost Id {0}.", _planCostId))
                                SaveResult.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingSuccess")

                                Dim PlanTransaction As PlanRecurringTransaction

                                ' Only Recurrence, the converted RecurrenceType and RecurringFee
                                ' are copied; the setup fee is not. Each transaction is saved in
                                ' turn. A failure marks the whole save as failed and is nested as
                                ' a child, while the loop continues with the rest.
                                For Each PlanTransaction In RecurringTransactions
                                    PlanTransaction.Recurrence = Recurrence
                                    PlanTransaction.RecurrenceType = RecurringTransaction.ConvertToTransactionInterval(RecurrenceType)
                                    PlanTransaction.RecurringFee = RecurringFee

                                    TempResult = PlanTransaction.Save()
                                    If TempResult.Status = ResponseStatus.Failure Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to update Plan Recurring Transaction Id {0} for Plan Cost Id {1}.", PlanTransaction.RecurringTransactionId, _planCostId))
                                        SaveResult.Status = ResponseStatus.Failure
                                        SaveResult.AppendChild(TempResult)
                                    End If
                                Next
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Plan Cost Id {0}.", _planCostId))
                                SaveResult.SetResponse(ResponseStatus.Failure, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError")
                                SaveResult.AppendChild(TempResult)
                            End If
                        Catch exception As Exception
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Plan Cost.", exception.Message))
                            ' Unlike CreatePlanCost, the same Result is reused, so failures
                            ' already appended by the loop stay attached.
                            SaveResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                            SaveResult.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Plan Cost: {0}.", exception.StackTrace)
                        End Try
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Plan Cost Id {0}. A save is not required.", _planCostId))
                        SaveResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Plan Cost.", CurrentLogin.AccountId))
                    SaveResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return SaveResult
        End Function

        ''' <summary>
        '''  Delete the Plan Cost.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim DeleteResult As Result = Nothing
            Dim TempResult As Result = Nothing
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Plan Cost {0}.", Key))

            ' The base Delete gates everything else. After it, the "DeletePlanFee" permission is
            ' required, not the "UpdatePlanFee" that Save uses.
            DeleteResult = MyBase.Delete()
            If DeleteResult.Status = ResponseStatus.Success Then
                If PermissionEngine.GetInstance.CheckPermission("DeletePlanFee") Then
                    Try
                        ' A cost referenced by orders is refused with code 8 before the engine is
                        ' called.
                        If Me.IsInUse Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Unable to delete Plan Cost Id {0} as the Plan Cost is in use.", _planCostId))
                            DeleteResult.SetResponse(ResponseStatus.Failure, 8, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError")
                        Else
                            TempResult = PlanCostEngine.Delete(Me)
                            If TempResult.Status = ResponseStatus.Success Then
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Plan Cost Id {0}.", _planCostId))
                                DeleteResult.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingSuccess")
                                ' IsDeleted is set only after the engine reports success.
                                Me.IsDeleted = True
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Plan Cost Id {0}.", _planCostId))
                                DeleteResult.SetResponse(ResponseStatus.Failure, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "PlanBillingError")
                                DeleteResult.AppendChild(TempResult)
                            End If
                        End If
                    Catch exception As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Plan Cost.", exception.Message))
                        DeleteResult.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        DeleteResult.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Plan Cost: {0}.", exception.StackTrace)
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Plan Cost.", CurrentLogin.AccountId))
                    DeleteResult.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return DeleteResult
        End Function

#End Region

    End Class

End Namespace
