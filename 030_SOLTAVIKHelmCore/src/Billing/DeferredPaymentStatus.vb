' Models one deferred payment status record, with its type link, description, payment flags and
' sort order, and tracks whether it has changed since load. Property setters mark the object
' dirty, and Save uses that dirty flag, or the new flag set at construction, to decide whether
' anything must be written. Save and Delete both run the base class step first, then check a named
' permission, and then hand the object to the DeferredPaymentStatusEngine singleton. The outcome
' comes back as a Result whose response code tells the caller which branch was taken. The id, as
' text, is the object's Key, which is how the collection finds items by id.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security

Namespace Billing

#Region " Deferred Payment Status "

    ''' <summary>
    ''' Represents a Deferred Payment Status used within the Deferred Payment model.
    ''' </summary>
    Public NotInheritable Class DeferredPaymentStatus
        Inherits HelmDataObject

#Region " Inner Class Implementation "

        ''' <summary>
        ''' Passed to every Log call as the class name, so log lines from this type can be filtered
        ''' together.
        ''' </summary>
        Private Const ClassName As String = "DeferredPaymentStatus"

#Region " Private Properties "

        Private _DeferredPaymentStatusId As Integer
        Private _DeferredPaymentTypeId As Integer
        Private _StatusDescription As String
        Private _TriggersPayment As Boolean
        Private _PaymentFailed As Boolean
        Private _InitialStatus As Boolean
        Private _orderNum As Integer

#End Region

#Region " Construction "

        ''' <summary>
        ''' Initializes a new instance of the DeferredPaymentStatus class.
        ''' </summary>
        ''' <param name="DeferredPaymentStatusId">The numeric unique identifier for the Deferred Payment Status.</param>
        ''' <param name="DeferredPaymentTypeId">The Deferred Payment Type for which the status applies to.</param>
        ''' <param name="TriggersPayment">Indicates if this status triggers an online payment.</param>
        ''' <param name="PaymentFailed">If the status will be labeled as failed payments.</param>
        ''' <param name="InitialStatus">If the status will be the initial status.</param>
        ''' <param name="StatusDescription">The status description.</param>
        ''' <param name="OrderNum">The order number.</param>
        ''' <param name="CreationDate">The creation date.</param>
        ''' <param name="LastModifiedDate">The last modified date.</param>
        Friend Sub New(ByVal DeferredPaymentStatusId As Integer, ByVal DeferredPaymentTypeId As Integer, ByVal StatusDescription As String, ByVal TriggersPayment As Boolean, ByVal PaymentFailed As Boolean, ByVal InitialStatus As Boolean, ByVal OrderNum As Integer, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            ' The base class receives the creation and last modified dates, so this type holds no
            ' date fields of its own.
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

            _DeferredPaymentStatusId = DeferredPaymentStatusId
            _DeferredPaymentTypeId = DeferredPaymentTypeId
            _StatusDescription = StatusDescription
            _TriggersPayment = TriggersPayment
            _PaymentFailed = PaymentFailed
            _InitialStatus = InitialStatus
            _orderNum = OrderNum

            ' An id of -1 marks a record not yet in the database. For example, id -1 gives IsNew
            ' True and id 42 gives IsNew False; Save treats a new object as needing a write even
            ' when it is not dirty.
            Me.IsNew = (_DeferredPaymentStatusId = -1)
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Gets the Deferred Payment Status Id.
        ''' </summary>
        Public ReadOnly Property DeferredPaymentStatusId() As Integer
            Get
                Return _DeferredPaymentStatusId
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the Deferred Payment Type Id.
        ''' </summary>
        Public Property DeferredPaymentTypeId() As Integer
            Get
                Return _DeferredPaymentTypeId
            End Get
            Set(ByVal Value As Integer)
                ' The value is compared first so that assigning the same type id again leaves
                ' IsDirty unchanged and does not force a database write.
                If Value <> _DeferredPaymentTypeId Then
                    _DeferredPaymentTypeId = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the status description.
        ''' </summary>
        Public Property StatusDescription() As String
            Get
                Return _StatusDescription
            End Get
            Set(ByVal Value As String)
                ' Same guard as the other setters: only a different description marks the object
                ' dirty.
                If Value <> _StatusDescription Then
                    _StatusDescription = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets if this status triggers an online payment.
        ''' </summary>
        Public Property TriggersPayment() As Boolean
            Get
                Return _TriggersPayment
            End Get
            Set(ByVal Value As Boolean)
                ' Marks the object dirty only on a real change of the flag.
                If Value <> _TriggersPayment Then
                    _TriggersPayment = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets if this status is considered a payment failure.
        ''' </summary>
        Public Property PaymentFailed() As Boolean
            Get
                Return _PaymentFailed
            End Get
            Set(ByVal Value As Boolean)
                ' Marks the object dirty only when the failure flag actually changes.
                If Value <> _PaymentFailed Then
                    _PaymentFailed = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets if this status is the item's initial status.
        ''' </summary>
        Public Property InitialStatus() As Boolean
            Get
                Return _InitialStatus
            End Get
            Set(ByVal Value As Boolean)
                ' Marks the object dirty only when the initial status flag actually changes.
                If Value <> _InitialStatus Then
                    _InitialStatus = Value
                    Me.IsDirty = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the order number.
        ''' </summary>
        Public Property OrderNum() As Integer
            Get
                Return _orderNum
            End Get
            Set(value As Integer)
                ' Unlike the other setters, this one does no comparison, so any assignment, even
                ' of the current value, sets IsDirty and makes the next Save write the record.
                _orderNum = Value
                Me.IsDirty = True
            End Set
        End Property

#End Region

#Region " Public Methods "

        Public Overrides ReadOnly Property Key() As String
            Get
                ' Returns the id as text, so a new object's Key is "-1" until Save replaces the
                ' id.
                Return _DeferredPaymentStatusId.ToString
            End Get
        End Property

        ''' <summary>
        ''' Saves the Deferred Payment Status database record.
        ''' </summary>
        Public Shadows Function Save() As Result
            Dim IsDirtyTemp As Boolean
            Dim ResultRef As Result = Nothing

            ' Takes a copy of the dirty flag before the base Save runs.
            IsDirtyTemp = Me.IsDirty
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Deferred Payment Status Id {0}.", _DeferredPaymentStatusId))
            ' The base class step runs first. If it does not report success, none of the branches
            ' below run and its Result is returned unchanged.
            ResultRef = MyBase.Save()

            If ResultRef.Status = ResponseStatus.Success Then
                ' A write happens only if something changed or the record has never been stored.
                ' Otherwise the method skips straight to the no-change success response.
                If Me.IsDirty OrElse Me.IsNew Then
                    ' The permission is checked before any data is touched. Without it, the save
                    ' is refused with a security error, not an exception.
                    If PermissionEngine.GetInstance.CheckPermission("UpdateDeferredPayment") Then
                        Try
                            ' The timestamp is set before the engine call so the stored row
                            ' carries it. It stays on the object even if the engine save fails.
                            Me.LastModifiedDateUTC = Date.UtcNow
                            ResultRef = DeferredPaymentStatusEngine.GetInstance.Save(Me)

                            If ResultRef.Status = ResponseStatus.Success Then
                                ResultRef.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentStatusSuccess")
                                ' Only on engine success does the integer carried by the Result
                                ' become the id. A record built with -1 thus picks up the returned
                                ' value, and later Key lookups use it.
                                _DeferredPaymentStatusId = ResultRef.GetInteger
                            End If
                        Catch Ex As Exception
                            ' An exception from the engine, or from the lines after it, becomes an
                            ' error Result with code 4 instead of propagating to the caller.
                            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Deferred Payment Status.", Ex.Message))
                            ResultRef.SetResponse(ResponseStatus.Error, 4, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentStatusError")
                            ' The stack trace goes into AdvancedErrors, and only the message goes
                            ' to the log.
                            ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Deferred Payment Status: {0}.", Ex.StackTrace)
                        End Try
                    Else
                        ' The casts require the thread's principal to be a UserPrincipal whose
                        ' Identity is a UserIdentity. This line is outside the Try, so a failed
                        ' cast leaves Save by exception.
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The Account Id: {0} has insufficient permissions to save a Deferred Payment Status.", CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                        ResultRef.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                    End If
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Deferred Payment Status Id {0}. A save is not required.", _DeferredPaymentStatusId))
                    ' Reports success with code 1 even though nothing was written, and adds the
                    ' TriggersPayment value as an extra argument.
                    ResultRef.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentStatusSuccess", String.Format("TriggersPayment={0}", _TriggersPayment))
                End If
            End If

            Return ResultRef
        End Function

        ''' <summary>
        ''' Deletes a Deferred Payment Status database record.
        ''' </summary>
        Public Overrides Function Delete() As Result
            Dim ResultRef As Result = Nothing
            Dim DeleteResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Deferred Payment Status Id: {0}.", _DeferredPaymentStatusId))
            ' As with Save, a failing base Delete returns its Result unchanged and skips the
            ' permission check and the engine call.
            ResultRef = MyBase.Delete()
            If ResultRef.Status = ResponseStatus.Success Then
                ' The delete uses its own permission name, separate from the one Save checks.
                If PermissionEngine.GetInstance.CheckPermission("DeleteDeferredPayment") Then
                    Try
                        ' The engine's Result is kept in a separate variable, so ResultRef from
                        ' the base step is the object that gets the final response set on it.
                        DeleteResult = DeferredPaymentStatusEngine.GetInstance.Delete(Me)
                        If DeleteResult.Status = ResponseStatus.Success Then
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Deferred Payment Status Id: {0}.", _DeferredPaymentStatusId))
                            ' Code 2 marks a successful delete, which distinguishes it from Save's
                            ' code 1 under the same success key.
                            ResultRef.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentStatusSuccess", String.Format("TriggersPayment={0}", _TriggersPayment))
                            ' IsDeleted is set only after the engine reports success. A failed or
                            ' thrown delete leaves the flag as it was.
                            Me.IsDeleted = True
                        Else
                            ' Code 70 means the engine returned a non-success Result without
                            ' throwing.
                            ResultRef.SetResponse(ResponseStatus.Error, 70, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentStatusError", String.Format("TriggersPayment={0}", _TriggersPayment))
                        End If
                    Catch Ex As Exception
                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The exception {0} occurred while attempting to delete the Deferred Payment Status.", Ex.Message))
                        ' Code 5 means an exception was thrown during the delete. The stack trace
                        ' is stored on the next line, as in Save.
                        ResultRef.SetResponse(ResponseStatus.Error, 5, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingDeferredPaymentStatusError", String.Format("TriggersPayment={0}", _TriggersPayment))
                        ResultRef.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the Deferred Payment Status: {0}.", Ex.StackTrace)
                    End Try
                Else
                    ' Uses the same principal cast as Save, also outside the Try, so the same
                    ' requirement on the thread's principal applies.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("The Account Id: {0} has insufficient permissions to delete a Deferred Payment Status.", CType(CType(System.Threading.Thread.CurrentPrincipal, UserPrincipal).Identity, UserIdentity).CurrentLogin.AccountId))
                    ResultRef.SetResponse(ResponseStatus.Error, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
                End If
            End If

            ' The caller always receives a Result. Its status and code identify whether the base
            ' step, the permission check, the engine or an exception decided the outcome.
            Return ResultRef
        End Function

#End Region

#End Region

    End Class

#End Region

End Namespace
