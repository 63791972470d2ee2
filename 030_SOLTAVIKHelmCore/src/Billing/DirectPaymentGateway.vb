' Holds one account's direct payment gateway record (id, owning account, display name, upper-cased
' template GUID and enabled flag) and stores it through DirectPaymentGatewayEngine. The
' DisplayName and Enabled setters raise IsDirty only on a real change. Save writes only when the
' object is dirty or new, and only after the base class Save reports Success. An id of -1 marks an
' unsaved object, and a successful engine save replaces it with the id the engine returns, which
' then also becomes the Key. Gateway properties and the matching template are not cached, so each
' call reloads them from their engines or from the template folder.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.GatewayBase
Imports System
Imports System.Globalization


Namespace Billing

    ''' <summary>
    ''' Represents an customers 3rd party gateway that can be used to perform checkout. That is they meet the complicanece requirements
    ''' to POST data to a payment page and redirect the customer.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DirectPaymentGateway
        Inherits HelmDataObject

        Private Const CLASS_NAME As String = "DirectPaymentGateway"

        Private _directPaymentGatewayId As Integer
        Private _accountId As Integer
        Private _displayName As String
        ''' <summary>
        ''' Stored upper-cased by the constructor.
        ''' </summary>
        Private _gatewayGuid As String
        Private _enabled As Boolean

        Public Sub New(ByVal AccountId As Integer, ByVal DirectPaymentGatewayId As Integer, ByVal DisplayName As String, ByVal GatewayGuid As String, ByVal Enabled As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)
            MyBase.New(CreationDate, LastModifiedDate)

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")

            _directPaymentGatewayId = DirectPaymentGatewayId
            _accountId = AccountId
            _displayName = DisplayName
            ' GatewayGuid must not be Nothing, since ToUpper is called on it here.
            _gatewayGuid = GatewayGuid.ToUpper
            _enabled = Enabled

            ' -1 is the id the collection's Create passes for an unsaved gateway, and any other id
            ' is treated as already stored.
            IsNew = (_directPaymentGatewayId = -1)
        End Sub

        Public ReadOnly Property DirectPaymentGatewayId() As Integer
            Get
                Return _directPaymentGatewayId
            End Get
        End Property

        Public Property DisplayName() As String
            Get
                Return _displayName
            End Get
            Set(ByVal Value As String)
                ' Comparing first keeps IsDirty false when the same name is assigned again, so
                ' Save can skip the write.
                If Value <> _displayName Then
                    _displayName = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property GatewayGuid() As String
            Get
                Return _gatewayGuid.ToUpper()
            End Get
        End Property

        Public Property AccountId() As Integer
            Get
                Return _accountId
            End Get
            Set(ByVal Value As Integer)
                ' Unlike DisplayName and Enabled, this setter does not set IsDirty, so changing
                ' only AccountId leaves Save with nothing to write for an existing gateway.
                _accountId = Value
            End Set
        End Property

        Public Property Enabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal Value As Boolean)
                If Value <> _enabled Then
                    _enabled = Value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property Key() As String
            Get
                ' The id as text, which is what the collection's Contains overloads look up, so an
                ' unsaved gateway has the key "-1" until Save assigns its id.
                Return _directPaymentGatewayId.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Flattens the stored properties into name/value pairs, reloading them through
        ''' GatewayProperties on each call.
        ''' </summary>
        Public Function GetGatewayProperties() As GatewayPropertyCollection
            Dim orderParams As New GatewayPropertyCollection
            Dim [property] As DirectPaymentGatewayProperty

            For Each [property] In GatewayProperties()
                orderParams.Set([property].PropertyName, [property].Value)
            Next

            Return orderParams
        End Function

        Public Overrides Function Save() As Result
            Dim ResultObj As New Result
            Dim SaveResultObj As Result = Nothing
            Dim Manager As DirectPaymentGatewayEngine = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                String.Format("Attempting to save the DirectPaymentGateway '{0}' for Gateway '{1}'.", _
                _directPaymentGatewayId, _displayName))

            ' The base check runs first, and if it does not report Success its result is returned
            ' unchanged and nothing is written.
            ResultObj = MyBase.Save()

            'If the save of modified data was successful
            If ResultObj.Status = Response.ResponseStatus.Success Then

                ' A gateway that is neither changed nor new skips the engine entirely.
                If IsDirty OrElse IsNew Then
                    'Save the changes
                    Try

                        ' The modified time is set before the engine call so the stored record
                        ' carries it.
                        LastModifiedDateUTC = DateTime.UtcNow

                        Manager = DirectPaymentGatewayEngine.GetInstance
                        SaveResultObj = Manager.Save(Me)

                        If SaveResultObj.Status = Response.ResponseStatus.Success Then
                            ' The engine's integer result is taken as the gateway's id; for a new
                            ' object this replaces -1 and so changes Key as well.
                            _directPaymentGatewayId = SaveResultObj.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                String.Format("Successfully saved DirectPaymentGateway '{0}'.", _
                                _directPaymentGatewayId))

                            ResultObj.SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewaySuccess", String.Format("DirectPaymentGatewayId={0}", _directPaymentGatewayId))
                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                                String.Format("Failed to save DirectPaymentGateway '{0}'.", _
                                _directPaymentGatewayId))

                            ResultObj.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", String.Format("DirectPaymentGatewayId={0}", _directPaymentGatewayId))
                            ' The engine's own result is attached as a child so callers can see
                            ' why the write failed.
                            ResultObj.AppendChild(SaveResultObj)
                        End If

                    Catch ex As Exception
                        'Log the error.
                        Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                            String.Format("The exception {0} occurred while attempting to save the DirectPaymentGateway.", ex.Message))

                        ' Exceptions are not rethrown; the message is logged and the stack trace
                        ' goes into AdvancedErrors of an Error result.
                        ResultObj.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                        ResultObj.AdvancedErrors = String.Format("The following exception occurred while attempting to save the DirectPaymentGateway: {0}.", ex.StackTrace)
                    End Try
                Else
                    'No save was required.
                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Save", _
                        String.Format("No data has changed for DirectPaymentGateway '{0}'. A save is not required.", _
                        _directPaymentGatewayId))

                    ' Reports success with a code distinct from the saved case, so callers can
                    ' tell a skipped write from a real one.
                    ResultObj.SetResponse(Response.ResponseStatus.Success, 3, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                End If
            End If
            Return ResultObj
        End Function

        Public Overrides Function [Delete]() As Result
            Dim result As New Result
            Dim deleteResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Attempting to Delete the DirectPaymentGateway for DirectGatewayId '{0}'.", _
                 _directPaymentGatewayId))

            ' Same gate as Save: the engine delete runs only when the base Delete reports Success,
            ' otherwise the base result is returned as is.
            result = MyBase.Delete()

            If result.Status = Response.ResponseStatus.Success Then
                Dim Manager As DirectPaymentGatewayEngine
                Try
                    Manager = DirectPaymentGatewayEngine.GetInstance
                    deleteResult = Manager.Delete(Me)

                    If deleteResult.Status = Response.ResponseStatus.Success Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Successfully deleted DirectPaymentGateway '{0}'.", _directPaymentGatewayId))

                        result.SetResponse(Response.ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", _
                                            "BillingFormBasedPaymentGatewaySuccess", String.Format("DirectPaymentGatewayId={0}", _directPaymentGatewayId))
                    Else

                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("Failed to delete DirectPaymentGateway '{0}'.", _directPaymentGatewayId))

                        result.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingFormBasedPaymentGatewayError", String.Format("DirectPaymentGatewayId={0}", _directPaymentGatewayId))
                        ' The engine's failure result is kept as a child of the returned Error
                        ' result.
                        result.AppendChild(deleteResult)
                    End If

                Catch ex As Exception

                    'log the error
                    Log.Error("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "Delete", String.Format("The exception {0} occurred while attempting to delete the DirectPaymentGateway.", ex.Message))

                    ' As in Save, the exception is logged and turned into an Error result instead
                    ' of being rethrown.
                    result.SetResponse(Response.ResponseStatus.Error, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "Generic")
                    result.AdvancedErrors = String.Format("The following exception occurred while attempting to delete the DirectPaymentGateway: {0}.", ex.StackTrace)
                End Try
            End If

            Return result
        End Function

        Public Function GatewayProperties() As DirectPaymentGatewayPropertyCollection
            ' The collection is bound to this gateway's id, which is -1 for a gateway that has not
            ' been saved yet.
            Dim orderProperties As New DirectPaymentGatewayPropertyCollection(DirectPaymentGatewayId)
            DirectPaymentGatewayPropertyEngine.GetInstance.GetDirectPaymentGatewayProperties(DirectPaymentGatewayId, orderProperties)
            Return orderProperties
        End Function

        Public Function GatewayProperty(ByVal PropertyName As String) As DirectPaymentGatewayProperty
            Dim orderProperty As DirectPaymentGatewayProperty = Nothing
            ' Contains fills orderProperty when the name is found; otherwise it stays Nothing, and
            ' that is what the caller receives.
            GatewayProperties.Contains(PropertyName, orderProperty)
            Return orderProperty
        End Function

        Public Function GatewayTemplate() As DirectPaymentGatewayTemplate

            Dim templateCollection As New DirectPaymentGatewayTemplateCollection()
            Dim template As DirectPaymentGatewayTemplate = Nothing

            ' Loads every template from the PaymentGateways folder under the installation path
            ' read from the registry, then scans them for this gateway's GUID.
            DirectPaymentGatewayTemplateEngine.GetInstance.GetDirectPaymentGatewayTemplates _
                (Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "InstallationPath") + "\PaymentGateways\", templateCollection)
            If templateCollection IsNot Nothing Then
                For Each templ As DirectPaymentGatewayTemplate In templateCollection
                    ' Case-insensitive invariant comparison, so a lower-case template GUID still
                    ' matches the upper-cased GatewayGuid; the first match wins, and Nothing is
                    ' returned if none match.
                    If [String].Compare(templ.PaymentGatewayTemplateGuid, GatewayGuid, True, CultureInfo.InvariantCulture) = 0 Then
                        template = templ
                        Exit For
                    End If
                Next
            End If
            Return template
        End Function

    End Class
End Namespace
