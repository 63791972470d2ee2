' Models one registration period of a domain extension: term length in years, availability and
' renewal flags, an availability window, and registration and renewal fees. Each value setter
' raises the inherited IsDirty flag only when the new value differs. The constructor marks the
' object new when its identifier is -1, and Save checks those two flags before handing the object
' to the DomainRegistrationExtPeriodEngine singleton. Saving, deletion and the Parent lookup all
' go through that engine, and Key exposes the identifier as a string for keyed lookups in the list
' type that holds these objects.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response

Imports SOLTAVIK.Helm.Core.Db

Namespace DomainRegistration
''' <summary>
''' Represents a registration period of a domain extension.
''' </summary>
Public Class DomainRegistrationExtPeriod
    Inherits HelmDataObject

    Private Const CLASS_NAME As String = "DomainRegistrationExtPeriod"


#Region "Public Constructors and Destructors"
    ''' <summary>
    ''' Assigns fields directly rather than through the properties, so building an object from
    ''' stored values leaves IsDirty untouched, and the two timestamps go to the base class.
    ''' RenewalFee comes before RegistrationFee in the parameter list, so callers passing positional
    ''' arguments must keep that order.
    ''' </summary>
    Public Sub New(ByVal DomainRegistrationExtPeriodId As Integer, ByVal DomainRegistrationExtId As Integer, ByVal ParentDomainRegistrationExtPeriodId As Integer, ByVal Years As Integer, ByVal IsAvailable As Boolean, ByVal IsRenewable As Boolean, ByVal AvailableStartDate As Date, ByVal AvailableEndDate As Date, ByVal RenewalFee As Decimal, ByVal RegistrationFee As Decimal, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
        MyBase.New(CreationDate, LastModifiedDate)

        Dim result As New Response.Result()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

        _DomainRegistrationExtPeriodId = DomainRegistrationExtPeriodId
        _DomainRegistrationExtId = DomainRegistrationExtId

        _ParentDomainRegistrationExtPeriodId = ParentDomainRegistrationExtPeriodId
        _Years = Years
        _IsAvailable = IsAvailable
        _IsRenewable = IsRenewable
        _AvailableStartDate = AvailableStartDate
        _AvailableEndDate = AvailableEndDate
        _RegistrationFee = RegistrationFee
        _RenewalFee = RenewalFee

        ' Only the exact value -1 marks the object new; an identifier of 0 or 57 gives IsNew
        ' False, so Save would skip the engine unless a setter later changed a value.
        IsNew = (_DomainRegistrationExtPeriodId = -1)
    End Sub
#End Region

#Region "Get/Set"
    Private _DomainRegistrationExtPeriodId As Integer
    ''' <summary>
    ''' Unlike the value setters below, this setter does not raise IsDirty, so changing the
    ''' identifier alone never makes Save call the engine.
    ''' </summary>
    Public Property DomainRegistrationExtPeriodId As Integer
    Get
        Return _DomainRegistrationExtPeriodId
    End Get
    Set(value As Integer)
        _DomainRegistrationExtPeriodId = value
    End Set
    End Property

    Private _ParentDomainRegistrationExtPeriodId As Integer
    Public Property ParentDomainRegistrationExtPeriodId As Integer
        Get
            Return _ParentDomainRegistrationExtPeriodId
        End Get
        Set(value As Integer)
            _ParentDomainRegistrationExtPeriodId = value
        End Set
    End Property

    Private _parent As Core.DomainRegistration.DomainRegistrationExtPeriod
    Public ReadOnly Property Parent As Core.DomainRegistration.DomainRegistrationExtPeriod
        Get
            ' A parent identifier of zero or below means no parent, and whatever _parent already
            ' holds is returned. Otherwise every read asks the engine again and overwrites _parent
            ' through the ByRef argument.
            If (ParentDomainRegistrationExtPeriodId > 0) Then
                DomainRegistrationExtPeriodEngine.GetInstance().GetDomainRegistrationExtPeriod(ParentDomainRegistrationExtPeriodId, _parent)
            End If

            Return _parent
        End Get
    End Property
    Private _DomainRegistrationExtId As Integer
        ''' <summary>
        ''' Has no setter, so the owning extension can be set only through the constructor.
        ''' </summary>
        Public ReadOnly Property DomainRegistrationExtId() As Integer
        Get
            Return _DomainRegistrationExtId
        End Get
        
    End Property


    Private _Years As Integer
    Public Property Years() As Integer
        Get
            Return _Years
        End Get
        Set(ByVal Value As Integer)
            ' Comparing first keeps IsDirty False when the same value is written back: setting
            ' Years from 2 to 2 changes nothing, while 2 to 3 flags the object for Save. The other
            ' value setters follow the same pattern.
            If (Value <> _Years) Then
                _Years = Value
                IsDirty = True
            End If
        End Set
    End Property

    Private _IsAvailable As Boolean
    Public Property IsAvailable() As Boolean
        Get
            Return _IsAvailable
        End Get
        Set(ByVal value As Boolean)
            If (value <> _IsAvailable) Then
                _IsAvailable = value
                IsDirty = True
            End If
        End Set
    End Property

    Private _IsRenewable As Boolean
    Public Property IsRenewable() As Boolean
        Get
            Return _IsRenewable
        End Get
        Set(ByVal value As Boolean)
            If (value <> _IsRenewable) Then
                _IsRenewable = value
                IsDirty = True
            End If
        End Set
    End Property

    Private _AvailableStartDate As Date
    Public Property AvailableStartDate() As Date
        Get
            Return _AvailableStartDate
        End Get
        Set(ByVal value As Date)
            ' Date.Compare orders by ticks alone, so two dates with equal ticks but a different
            ' Kind count as unchanged and do not raise IsDirty.
            If (Date.Compare(value, _AvailableStartDate) <> 0) Then
                _AvailableStartDate = value
                IsDirty = True
            End If
        End Set
    End Property

    Private _AvailableEndDate As Date
    Public Property AvailableEndDate() As Date
        Get
            Return _AvailableEndDate
        End Get
        Set(ByVal value As Date)
            If (Date.Compare(value, _AvailableEndDate) <> 0) Then
                _AvailableEndDate = value
                IsDirty = True
            End If
        End Set
    End Property

    Private _RegistrationFee As Decimal
    Public Property RegistrationFee() As Decimal
        Get
            Return _RegistrationFee
        End Get
        Set(ByVal Value As Decimal)
            ' Decimal equality is by value, so replacing 10.0 with 10.00 is not a change and
            ' leaves IsDirty as it was.
            If (Value <> _RegistrationFee) Then
                _RegistrationFee = Value
                IsDirty = True
            End If
        End Set
    End Property

    Private _RenewalFee As Decimal
    Public Property RenewalFee() As Decimal
        Get
            Return _RenewalFee
        End Get
        Set(ByVal Value As Decimal)
            If (Value <> _RenewalFee) Then
                _RenewalFee = Value
                IsDirty = True
            End If
        End Set
    End Property

    Private _RegistrarObj As Registrar
    Private _RegistrarTemplateObj As RegistrarTemplate

    Public Overrides ReadOnly Property Key As String
        Get
            ' A new object yields the key "-1" until Save replaces the identifier with the one
            ' returned by the engine.
            Return _DomainRegistrationExtPeriodId.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Reports its outcome in a Result rather than throwing: success when nothing changed or the
    ''' engine saved, a failure wrapping the engine's response, or a generic failure if an exception
    ''' escapes.
    ''' </summary>
    Public Overrides Function Save() As Response.Result
    Dim resp As New Response.Result()
    Dim dsResponse As Response.Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", $"Attempting to save the DomainRegistrationExtPeriod '{_DomainRegistrationExtPeriodId}'.")

        If (IsDirty = True OrElse IsNew = True) Then
            Try
                ' Update the date last modified
                LastModifiedDateUTC = Date.UtcNow

                ' The timestamp is set just before this call so the engine receives the updated
                ' modification time along with the other values.
                dsResponse = DomainRegistrationExtPeriodEngine.GetInstance().Save(Me)

                ' Check whether the save succeeded.
                If (dsResponse.Status = ResponseStatus.Success) Then
                    ' If it succeeded, update the identifier field
                    _DomainRegistrationExtPeriodId = dsResponse.GetInteger

                    ' By this point the identifier has been replaced with the integer from the
                    ' engine's response, so this log entry and Key show the stored id rather than
                    ' -1.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", $"Successfully saved DomainRegistrationExtPeriod '{_DomainRegistrationExtPeriodId}'.")

                    resp.SetResponse(ResponseStatus.Success, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtPeriodSuccess")
                Else
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", $"Failed to save DomainRegistrationExtPeriod '{_DomainRegistrationExtPeriodId}'.")

                    ' Otherwise if it failed, set the status and the error and add the dsResponse as a child node.
                    resp.SetResponse(ResponseStatus.Failure, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtPeriodError")
                    ' Attaching the engine's response keeps its own status and messages available
                    ' to the caller beneath the outer failure.
                    resp.AppendChild(dsResponse)
                End If
            Catch ex As Exception
                Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", $"The exception {ex.Message} occurred while attempting to save the DomainRegistrationExtPeriod.")

                ' Set the failure status and the exception details.
                resp.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
                ' Only the stack trace goes into AdvancedErrors; the exception message appears
                ' only in the log entry above.
                resp.AdvancedErrors = $"The following exception occurred while attempting to save the DomainRegistrationExtPeriod: {ex.StackTrace}."
            End Try
        Else
            ' With neither flag set the engine is never called, and the method still reports
            ' success.
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", $"No data has changed for DomainRegistrationExtPeriod '{_DomainRegistrationExtPeriodId}'. A save is not required.")

            ' If no data changed, then consider the save successful (so we say).
            resp.SetResponse(ResponseStatus.Success, 2, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtPeriodSuccess")
        End If

        Return resp
    End Function

    Public Overrides Function Delete() As Response.Result
    Dim resp As New Response.Result()

        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", $"Attempting to Delete the DomainRegistrationExtPeriod {_DomainRegistrationExtPeriodId}'.")

        Try
            ' The engine's Result replaces the locally created one, so a non-success status from
            ' the engine is returned unchanged, without the message set below.
            resp = DomainRegistrationExtPeriodEngine.GetInstance().Delete(Me)

            If (resp.Status = ResponseStatus.Success) Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", $"Successfully deleted DomainRegistrationExtPeriod '{_DomainRegistrationExtPeriodId}'.")

                ' On success the response is reset with the identifier attached as a detail.
                resp.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationExtSuccess", $"DomainRegistrationExtPeriodId={_DomainRegistrationExtPeriodId}")
            End If
        Catch ex As Exception
            Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", $"The exception {ex.Message} occurred while attempting to delete the DomainRegistrationExtPeriod.")

            ' Set the failure status and the exception details.
            resp.SetResponse(ResponseStatus.Failure, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic")
            ' If the engine call itself threw, resp is still the Result created at the start of
            ' the method, and it is marked failed here.
            resp.AdvancedErrors = $"The following exception occurred while attempting to delete the DomainRegistrationExtPeriod: {ex.StackTrace}."
        End Try

        Return resp
    End Function

#End Region

End Class
End Namespace
