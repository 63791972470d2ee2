' Holds one cost item of an extra feature: its id, the owning feature id, recurrence count and
' interval, setup and recurring fees, an availability flag and an availability window stored as
' ticks. Edits go through property setters that apply a value only when it differs and the current
' login has UpdateExtraFeatureFee, marking the object dirty; without the permission the assignment
' is dropped silently. Save and Delete first run the base HelmDataObject logic, then check their
' own permission and call the cost engine. A successful save also copies the cost's recurrence,
' interval and recurring fee onto each of its recurring transactions and saves them.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Core.Enumerators

Namespace Billing

    Public Class ExtraFeatureCost
        Inherits HelmDataObject

#Region "Constants"
        Private Const ClassName As String = "ExtraFeatureCost"
#End Region

#Region "Variable Declaration"

        ''' <summary>
        ''' -1 marks a cost not yet stored; Save replaces it with the id the engine returns.
        ''' </summary>
        Private _extraFeatureCostId As Integer
        Private _extraFeatureId As Integer
        Private _recurrence As Integer
        Private _recurrenceType As CostIntervalTypeEnum
        Private _setupFee As Decimal
        Private _recurringFee As Decimal
        Private _isAvailable As Boolean
        ''' <summary>
        ''' Both window bounds are stored as ticks, with Date.MaxValue.Ticks meaning no bound; the
        ''' Nullable date properties below translate between the two forms.
        ''' </summary>
        Private _availableStartDate As Long
        Private _availableEndDate As Long
        ''' <summary>
        ''' Lazily loaded caches; Nothing means not fetched yet.
        ''' </summary>
        Private _parentExtraFeature As ExtraFeature = Nothing
        Private _recurringTransactions As ExtraFeatureRecurringTransactionCollection = Nothing

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Used for loaded rows and for new, unsaved items alike; the creation and modification
        ''' dates are handed to the base class.
        ''' </summary>
        Friend Sub New(ByVal ExtraFeatureCostId As Integer, ByVal ExtraFeatureId As Integer, _
            ByVal Recurrence As Integer, ByVal RecurrenceType As CostIntervalTypeEnum, _
            ByVal SetupFee As Decimal, ByVal RecurringFee As Decimal, ByVal IsAvailable As Boolean, _
            ByVal AvailableStartDate As Long, ByVal AvailableEndDate As Long, _
            ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _extraFeatureCostId = ExtraFeatureCostId
            _extraFeatureId = ExtraFeatureId
            _recurrence = Recurrence
            _recurrenceType = RecurrenceType
            _setupFee = SetupFee
            _recurringFee = RecurringFee
            _isAvailable = IsAvailable
            _availableStartDate = AvailableStartDate
            _availableEndDate = AvailableEndDate

            ' An id of -1 makes IsNew true, which lets Save write the object even when no setter
            ' has marked it dirty.
            Me.IsNew = (_extraFeatureCostId = -1)
        End Sub

#End Region

#Region "Public Properties"

        Public ReadOnly Property ExtraFeatureCostId() As Integer
            Get
                Return _extraFeatureCostId
            End Get
        End Property

        Public ReadOnly Property ExtraFeatureId() As Integer
            Get
                Return _extraFeatureId
            End Get
        End Property

        ''' <summary>
        ''' All five simple setters follow one pattern. The comparison runs first, so an unchanged
        ''' value skips the permission lookup and leaves IsDirty alone. A changed value without
        ''' permission is ignored and no error is raised.
        ''' </summary>
        Public Property Recurrence() As Integer
            Get
                Return _recurrence
            End Get
            Set(ByVal value As Integer)
                'Only update the value if the value has changed and the user has permission to change it.
                If _recurrence <> value AndAlso _
                    PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    _recurrence = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property RecurrenceType() As CostIntervalTypeEnum
            Get
                Return _recurrenceType
            End Get
            Set(ByVal value As CostIntervalTypeEnum)
                'Only update the value if the value hass changed and the user has permission to change it.
                If _recurrenceType <> value AndAlso _
                    PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    _recurrenceType = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property SetupFee() As Decimal
            Get
                Return _setupFee
            End Get
            Set(ByVal value As Decimal)
                'Only update the value if the value has changed and the user has permission to change it.
                If _setupFee <> value AndAlso _
                    PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    _setupFee = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property RecurringFee() As Decimal
            Get
                Return _recurringFee
            End Get
            Set(ByVal value As Decimal)
                'Only update the value if the value has changed and the user has permission to change it.
                If _recurringFee <> value AndAlso _
                    PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then

                    _recurringFee = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property IsAvailable() As Boolean
            Get
                Return _isAvailable
            End Get
            Set(ByVal value As Boolean)
                'Only update the value if the value is different and the user has permission to change it.
                If _isAvailable <> value AndAlso _
                    PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    _isAvailable = value
                    IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored ticks unchanged, including the Date.MaxValue.Ticks sentinel that the
        ''' Nullable properties turn into Nothing.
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

        ''' <summary>
        ''' Converts the stored ticks to a date, returning Nothing when the field holds the
        ''' Date.MaxValue.Ticks sentinel. Because of that sentinel, a start date set to
        ''' Date.MaxValue reads back as Nothing.
        ''' </summary>
        Public Property AvailableStartDate() As Nullable(Of Date)
            Get
                Dim objResults As Nullable(Of Date) = Nothing
                Dim dateResults As Date

                If _availableStartDate <> Date.MaxValue.Ticks Then
                    dateResults = New Date(_availableStartDate)
                    objResults = dateResults
                End If

                Return objResults
            End Get

            Set(ByVal value As Nullable(Of Date))

                ' The permission is checked before either branch, so without it neither setting
                ' nor clearing has any effect. Passing the already-stored date, or Nothing when
                ' the bound is already cleared, changes nothing and leaves IsDirty as it was.
                If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    If value.HasValue AndAlso value.Value.Ticks <> _availableStartDate Then
                        'Only update the property if it has changed.
                        _availableStartDate = value.Value.Ticks
                        IsDirty = True
                    ElseIf Not value.HasValue AndAlso _availableStartDate <> Date.MaxValue.Ticks Then
                        'Clear the property if a null value is passed in.
                        _availableStartDate = Date.MaxValue.Ticks
                        IsDirty = True
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Mirrors AvailableStartDate for the end of the window, using the same sentinel and the
        ''' same permission and change rules.
        ''' </summary>
        Public Property AvailableEndDate() As Nullable(Of Date)
            Get
                Dim objResults As Nullable(Of Date) = Nothing
                Dim dateResults As Date

                If _availableEndDate <> Date.MaxValue.Ticks Then
                    dateResults = New Date(_availableEndDate)
                    objResults = dateResults
                End If

                Return objResults
            End Get

            Set(ByVal value As Nullable(Of Date))
                If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then
                    If value.HasValue AndAlso value.Value.Ticks <> _availableEndDate Then
                        'Only update the property if it has changed.
                        _availableEndDate = value.Value.Ticks
                        IsDirty = True
                    ElseIf Not value.HasValue AndAlso _availableEndDate <> Date.MaxValue.Ticks Then
                        'Clear the property if a null value is passed in.
                        _availableEndDate = Date.MaxValue.Ticks
                        IsDirty = True
                    End If
                End If
            End Set
        End Property

#End Region

#Region "Friend Properties"

        ''' <summary>
        ''' Loaded once through the engine's out parameter and then kept; it is never refreshed.
        ''' </summary>
        Public ReadOnly Property ParentExtraFeature() As ExtraFeature
            Get
                If _parentExtraFeature Is Nothing Then
                    'Get the parent Extra Feature.
                    ExtraFeatureEngine.GetExtraFeature(_extraFeatureId, _parentExtraFeature)
                End If
                Return _parentExtraFeature
            End Get
        End Property

        ''' <summary>
        ''' The first load uses whatever cost id the object holds at that moment; in Save that
        ''' happens after the engine's new id has been assigned. Later accesses reuse the instance
        ''' and call Clean on it.
        ''' </summary>
        Friend ReadOnly Property RecurringTransactions() As ExtraFeatureRecurringTransactionCollection
            Get
                If _recurringTransactions Is Nothing Then
                    _recurringTransactions = New ExtraFeatureRecurringTransactionCollection()
                    'Get the recurring transactions for the specified recurring transaction instance.
                    ExtraFeatureCostEngine.GetInstance.GetRecurringTransactions(_extraFeatureCostId, _recurringTransactions)
                Else
                    'Clean the Extra Feature Recurring Transaction so that it only displays the most recent items
                    _recurringTransactions.Clean()
                End If
                Return _recurringTransactions
            End Get
        End Property

#End Region

#Region "Overrides Properties"

        ''' <summary>
        ''' Joins cost id and feature id with a pipe. For example, cost 17 of feature 42 gives
        ''' "17|42", and an unsaved cost of that feature gives "-1|42". Used in the Save and Delete
        ''' log messages.
        ''' </summary>
        Public Overrides ReadOnly Property Key() As String
            Get
                Return String.Concat(_extraFeatureCostId, "|", _extraFeatureId)
            End Get
        End Property

#End Region

#Region "Override Methods"

        ''' <summary>
        ''' Runs the base save first and continues only when it succeeds, then requires
        ''' UpdateExtraFeatureFee. The engine is called only when the object is dirty or new;
        ''' otherwise success code 3 is reported without a write. The Result returned is the one the
        ''' base Save produced, with its response overwritten here.
        ''' </summary>
        Public Overrides Function Save() As Result
            Dim objResults As Result = Nothing
            Dim objSaveResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                "Attempting to save the Extra Feature Cost {0}.", _
                Me.Key))

            objResults = MyBase.Save

            If objResults.Status = ResponseStatus.Success Then

                'Only do further saves if the user has permission to change the information.
                If PermissionEngine.GetInstance.CheckPermission("UpdateExtraFeatureFee") Then

                    If IsDirty OrElse IsNew Then
                        Try
                            'Set the Last Modified Date
                            Me.LastModifiedDateUTC = Date.UtcNow()

                            ' The modification time is stamped just before the engine call, so it
                            ' is already set on the object whatever the engine's outcome.
                            objSaveResult = ExtraFeatureCostEngine.GetInstance.Save(Me)

                            If objSaveResult.Status = ResponseStatus.Success Then
                                ' The engine's Result carries the cost id; for a new cost this
                                ' replaces -1, and the RecurringTransactions load below uses this
                                ' id.
                                _extraFeatureCostId = objSaveResult.GetInteger

                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Successfully saved Extra Feature Cost Id {0}.", _
                                    _extraFeatureCostId))

                                objResults.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "ExtraFeatureBillingSuccess")

                                'Update all the uncommitted Recurring Transactions with new Recurrence and Interval
                                Dim objNextRecuringTransaction As ExtraFeatureRecurringTransaction

                                ' Each transaction in the collection gets the cost's current
                                ' recurrence, its interval converted to the transaction interval
                                ' type, and the recurring fee, and is then saved on its own. A
                                ' failing transaction sets the overall status to Error and appends
                                ' its Result but does not stop the loop, so the rest are still
                                ' saved. Only the status changes; the success response set above
                                ' stays in place.
                                For Each objNextRecuringTransaction In RecurringTransactions
                                    objNextRecuringTransaction.Recurrence = Recurrence
                                    objNextRecuringTransaction.RecurrenceType = RecurringTransaction.ConvertToTransactionInterval(RecurrenceType)
                                    objNextRecuringTransaction.RecurringFee = RecurringFee

                                    objSaveResult = objNextRecuringTransaction.Save

                                    If objSaveResult.Status = ResponseStatus.Error Then
                                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                        String.Format( _
                                        "Failed to update Extra Feature Recurring Transaction Id {0} for Extra Feature Cost Id {1}.", _
                                        objNextRecuringTransaction.RecurringTransactionId, _extraFeatureCostId))
                                        objResults.Status = ResponseStatus.Error
                                        objResults.AppendChild(objSaveResult)
                                    End If
                                Next
                            Else
                                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                                    String.Format("Failed to save Extra Feature Cost Id {0}.", _
                                    _extraFeatureCostId))
                                objResults.SetResponse(ResponseStatus.Error, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "ExtraFeatureBillingError")
                                objResults.AppendChild(objSaveResult)
                            End If

                        Catch ex As Exception

                            ' Exceptions from the engine, the collection load or any transaction
                            ' save all land here, including after the cost itself was already
                            ' stored.
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", _
                            String.Format("The exception {0} occurred while attempting to save the Extra Feature Cost.", ex.Message))

                            objResults.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                            objResults.AdvancedErrors = "The following exception occurred while attempting to save the Extra Feature Cost: " & ex.StackTrace & "."
                        End Try


                    Else
                        ' Reached for a stored cost whose setters made no change or were refused
                        ' for lack of permission.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                        "No data has changed for Extra Feature Cost Id {0}. A save is not required.", _extraFeatureCostId))
                        objResults.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    End If
                Else
                    ' By this point the base save has already run and succeeded, even though the
                    ' security error is what gets returned.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format( _
                    "The Account Id: {0} has insufficient permissions to save an Extra Feature Cost.", SystemSetting.CurrentLogin.AccountId))

                    objResults.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return objResults
        End Function

        ''' <summary>
        ''' Same layering as Save: the base Delete must succeed, then DeleteExtraFeatureFee is
        ''' required, then the engine deletes. IsDeleted is set only when the engine reports
        ''' success. On an engine failure the engine's Result is nested under error code 4.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim objResults As Result = Nothing
            Dim objDeleteResults As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                String.Format("Attempting to delete the Extra Feature Cost {0}.", _
                Me.Key))

            objResults = MyBase.Delete()

            If objResults.Status = ResponseStatus.Success Then
                'Check the Account has permission to delete an Extra Feature Cost
                If PermissionEngine.GetInstance().CheckPermission("DeleteExtraFeatureFee") Then
                    Try
                        'Attempt to delete the Extra Feature Cost
                        objDeleteResults = ExtraFeatureCostEngine.GetInstance().Delete(Me)

                        If objDeleteResults.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Successfully deleted Extra Feature Cost Id {0}.", _
                                _extraFeatureCostId))

                            objResults.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                "ExtraFeatureBillingSuccess")
                            Me.IsDeleted = True

                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                                String.Format("Failed to delete Extra Feature Cost Id {0}.", _
                                _extraFeatureCostId))

                            objResults.SetResponse(ResponseStatus.Error, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                "ExtraFeatureBillingError")

                            objResults.AppendChild(objDeleteResults)
                        End If
                    Catch ex As Exception
                        ' An exception leaves IsDeleted unchanged and becomes the generic error
                        ' code 1, with the stack trace in AdvancedErrors.
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                        String.Format("The exception {0} occurred while attempting to delete the Extra Feature Cost.", ex.Message))

                        objResults.SetResponse(ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        objResults.AdvancedErrors = "The following exception occurred while attempting to delete the Extra Feature Cost: " & ex.StackTrace & "."
                    End Try
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", _
                    String.Format("The Account Id: {0} has insufficient permissions to delete an Extra Feature Cost.", _
                    SystemSetting.CurrentLogin.AccountId))

                    objResults.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            Return objResults
        End Function

#End Region

    End Class

End Namespace
