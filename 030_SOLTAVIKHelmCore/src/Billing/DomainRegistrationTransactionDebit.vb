' Models a billing debit tied to one domain registration, adding four registration fields to the
' shared TransactionDebit data and persistence. Setters raise IsDirty only on a real change, and
' Save checks that flag together with IsNew to decide whether to call
' DomainRegistrationTransactionDebitEngine. Complete, Save and Delete each run the base class
' operation first and go on only when it reports success, then record their own outcome on a
' Result through SetResponse. Complete also loads the linked domain registration by
' DomainRegistrationId and AccountId, marks it paid for the stored registration type, and saves
' it.
Option Explicit On
Option Strict On
Option Infer Off

Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.DomainRegistration.Enumerators

Namespace Billing
''' -----------------------------------------------------------------------------
''' Project  : SOLTAVIK.Helm.Core
''' Namespace: SOLTAVIK.Helm.Core.Billing
''' Class    : DomainRegistrationTransactionDebit
''' -----------------------------------------------------------------------------
''' <summary>
''' Represents a Domain Registration debit. The DomainRegistrationTransactionDebit object is
''' the concrete implementation of the TransactionDebit object.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class DomainRegistrationTransactionDebit
    Inherits TransactionDebit

#Region " Class Members Declarations "
    ' These variables hold the Domain Registration details of this debit.
    Private _DomainRegistrationId As Int32
    Private _DomainRegistrationExtId As Int32
    Private _DomainRegistrationExtPeriodId As Int32
    ''' <summary>
    ''' Complete passes this value to the registration's SetAsPaid, so it selects how the linked
    ''' registration is marked paid.
    ''' </summary>
    Private _DomainRegistrationType As DomainRegistrationTypeEnum

    ' This constant holds the name of this class to be used when raising errors or
    ' writing to the trace log
    Private Const ClassName As String = "DomainRegistrationTransactionDebit"
#End Region

#Region " Class Property Declarations "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the DomainRegistrationId
    ''' </summary>
    ''' <value>Integer</value>
    ''' -----------------------------------------------------------------------------
    Public Property DomainRegistrationId() As Int32
        Get
            Return _DomainRegistrationId
        End Get
        Set(ByVal Value As Int32)
            ' Assigning the value already held leaves IsDirty untouched. For example, setting 5
            ' over 5 changes nothing, while changing 5 to 7 raises IsDirty, so a later Save on an
            ' existing debit reaches the engine instead of returning the no-change response.
            If _DomainRegistrationId <> Value Then
                _DomainRegistrationId = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the DomainRegistrationExtId
    ''' </summary>
    ''' <value>Integer</value>
    ''' -----------------------------------------------------------------------------
    Public Property DomainRegistrationExtId() As Int32
        Get
            Return _DomainRegistrationExtId
        End Get
        Set(ByVal Value As Int32)
            If _DomainRegistrationExtId <> Value Then
                _DomainRegistrationExtId = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the DomainRegistrationExtPeriodId
    ''' </summary>
    ''' <value>Integer</value>
    ''' -----------------------------------------------------------------------------
    Public Property DomainRegistrationExtPeriodId() As Int32
        Get
            Return _DomainRegistrationExtPeriodId
        End Get
        Set(ByVal Value As Int32)
            If _DomainRegistrationExtPeriodId <> Value Then
                _DomainRegistrationExtPeriodId = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the DomainRegistrationType
    ''' </summary>
    ''' <value>DomainRegistrationTypeEnum</value>
    ''' -----------------------------------------------------------------------------
    Public Property DomainRegistrationType() As DomainRegistrationTypeEnum
        Get
            Return _DomainRegistrationType
        End Get
        Set(ByVal Value As DomainRegistrationTypeEnum)
            ' The same change-only rule applies here, and because Complete reads this value,
            ' changing it before Complete changes how the registration is marked paid.
            If _DomainRegistrationType <> Value Then
                _DomainRegistrationType = Value
                IsDirty = True
            End If
        End Set
    End Property
#End Region

#Region " Class Method Declarations "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This is the method used to create a DomainRegistrationTransactionDebit object instance.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Sub New( _
      ByVal DebitId As Int32, _
      ByVal InvoiceId As Int32, _
      ByVal DomainRegistrationId As Int32, _
      ByVal DomainRegistrationExtId As Int32, _
      ByVal DomainRegistrationExtPeriodId As Int32, _
      ByVal DomainRegistrationType As DomainRegistrationTypeEnum, _
      ByVal Description As String, _
      ByVal Status As Enumerators.TransactionDebitStatusEnum, _
      ByVal NetAmount As Decimal, _
      ByVal TaxAmount As Decimal, _
      ByVal DiscountAmount As Decimal, _
      ByVal GrossAmount As Decimal, _
      ByVal TaxPercentage As Decimal, _
      ByVal DiscountPercentage As Decimal, _
      ByVal PromotionCode As String, _
      ByVal AccountId As Int32, _
      ByVal Quantity As Int32, _
      ByVal CostId As Int32, _
      ByVal CreationDate As Date, _
      ByVal LastModifiedDate As Date)
        ' The shared debit values go to the base constructor first; only the four registration
        ' fields are kept in this class.
        MyBase.New(DebitId, InvoiceId, Description, Status, NetAmount, TaxAmount, DiscountAmount, _
           GrossAmount, TaxPercentage, DiscountPercentage, PromotionCode, AccountId, Quantity, CostId, _
           CreationDate, LastModifiedDate)
        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")

        ' The fields are written directly rather than through the properties, so these assignments
        ' do not raise IsDirty.
        _DomainRegistrationId = DomainRegistrationId
        _DomainRegistrationExtId = DomainRegistrationExtId
        _DomainRegistrationExtPeriodId = DomainRegistrationExtPeriodId
        _DomainRegistrationType = DomainRegistrationType
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Marks the associated Domain Registration as paid.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Overrides Function Complete() As Result
        Dim Registration As DomainRegistration.DomainRegistration = Nothing
        ' Result starts as a new instance and gets a status only on the paths that reach
        ' Registration.Save; Registration is filled by the engine lookup through its ByRef
        ' argument.
        Dim Result As New Result
        Dim response As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Attempting to mark Domain Registration {0} as complete.", DomainRegistrationId))

        ' Base completion must succeed before the registration is touched, so a debit whose own
        ' completion fails does not mark its registration paid.
        response = MyBase.Complete()
        If response.Status = ResponseStatus.Success Then
            ' The lookup uses both the registration id and the debit's AccountId, and the engine
            ' assigns the found object to Registration.
            response = DomainRegistration.DomainRegistrationEngine.GetInstance.GetDomainRegistration(DomainRegistrationId, AccountId, Registration)

            If response.Status = ResponseStatus.Success Then
                Registration.SetAsPaid(DomainRegistrationType)
                ' The registration is flagged as changed explicitly, so its Save treats it as
                ' modified whatever SetAsPaid altered.
                Registration.IsDirty = True

                response = Registration.Save
                If response.Status = ResponseStatus.Success Then
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Successfully saved Domain Registration as paid,  Transaction Debit Id {0} for Invoice Id {1}.", DebitId, InvoiceId))
                    Result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Complete", String.Format("Failed to save Domain Registration as paid, Transaction Debit Id {0} for Invoice Id {1}.", DebitId, InvoiceId))
                    ' Code 2 separates a failed registration save from success code 1, and the
                    ' registration's own response is attached as a child so callers can see the
                    ' cause.
                    Result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                    Result.AppendChild(response)
                End If
            End If
        End If

        Return Result
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Saves changes to this object to the database.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Save() As Result
        Dim Result As Result = Nothing
        Dim response As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Attempting to save Domain Registration Transaction Debit Id {0}.", Me.DebitId))

        ' The base save runs first and its Result object is reused, so a base failure is returned
        ' as it is and the registration-specific engine is not called.
        Result = MyBase.Save
        If Result.Status = ResponseStatus.Success Then
            ' A new debit is written even when no property changed; an existing one is written
            ' only after IsDirty has been raised.
            If IsDirty OrElse IsNew Then
                Try
                    ' The timestamp is set before the engine call so the stored record carries the
                    ' time of this save.
                    LastModifiedDateUTC = DateTime.UtcNow
                    response = DomainRegistrationTransactionDebitEngine.GetInstance.Save(Me)

                    If response.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Successfully saved Domain Registration Transaction Debit Id {0} for Invoice Id {1}.", Me.DebitId, Me.InvoiceId))
                        Result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("Failed to save Domain Registration Transaction Debit Id {0} for Invoice Id {1}.", Me.DebitId, Me.InvoiceId))
                        ' The engine's response is kept as a child of the failure result, with
                        ' code 2 marking a failed write.
                        Result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                        Result.AppendChild(response)
                    End If
                Catch ex As Exception
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("The exception {0} occurred while attempting to save the Domain Registration Transaction Debit.", ex.Message))
                    ' An engine exception is reported as Generic with code 1, and the stack trace
                    ' goes into AdvancedErrors while only the message is logged.
                    Result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    Result.AdvancedErrors = String.Format("The following exception occurred while attempting to save the Domain Registration Transaction Debit: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Save", String.Format("No data has changed for Domain Registration Transation Debit Id {0}. A save is not required.", Me.DebitId))
                ' Code 3 under Generic marks a successful call that wrote nothing, apart from code
                ' 1 for an actual write.
                Result.SetResponse(ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
            End If
        End If

        Return Result
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' 	Deletes this object from the database.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Delete() As Result
        Dim Result As Result = Nothing
        Dim response As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Attempting to delete the Extra Feature Transaction Debit (Debit Id: {0}, Domain Registration Id: {1}) .", DebitId, _DomainRegistrationId))

        ' Base deletion runs first; the registration-specific engine delete follows only when it
        ' succeeds.
        Result = MyBase.Delete
        If Result.Status = ResponseStatus.Success Then
            response = DomainRegistrationTransactionDebitEngine.GetInstance.Delete(Me)

            If response.Status = ResponseStatus.Success Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Successfully deleted Domain Registration Transaction Debit (Debit Id: {0}, Domain Registration Id: {1}).", DebitId, _DomainRegistrationId))
                Result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionSuccess")

                ' IsDeleted is set only after the engine confirms the delete, so a failed engine
                ' delete does not set it here.
                IsDeleted = True
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Delete", String.Format("Failed to delete Domain Registration Transaction Debit (Debit Id: {0}, Domain Registration Id {1}.", DebitId, _DomainRegistrationId))
                ' The engine's response is attached as a child so the cause of the failed delete
                ' travels with the result.
                Result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingTransactionError")
                Result.AppendChild(response)
            End If
        End If

        Return Result
    End Function
#End Region
End Class
End Namespace
