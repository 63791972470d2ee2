' Represents one account's setup of a form-based payment gateway: its display name, instructions,
' enabled and test-mode flags and the addresses allowed to call back, tied by id to a shared
' gateway template. Setters mark the object dirty only when a value really changes, and Save
' writes through AccountFormBasedPaymentGatewayEngine only when the object is dirty or new, and
' only after the base class Save succeeds. Name/value properties for the gateway are created,
' listed and looked up through AccountFormBasedPaymentGatewayPropertyEngine, and the template is
' loaded through FormBasedPaymentGatewayEngine. An id of -1 marks a record not yet stored; Save
' replaces it with the id the engine returns, and that id also forms Key and CallbackURL.
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Net

Namespace Billing
    Public Class AccountFormBasedPaymentGateway
        Inherits HelmDataObject

        Private Const CLASS_NAME As String = "AccountFormBasedPaymentGateway"

        ''' <summary>
        ''' Database id, -1 while the record is unsaved and overwritten in Save with the id the
        ''' engine returns; its text form is the Key that the collection's lookups by id depend on.
        ''' </summary>
        Private _accountFormBasedPaymentGatewayId As Integer
        Private _accountId As Integer
        ''' <summary>
        ''' Id of the shared FormBasedPaymentGateway template that GetTemplate loads.
        ''' </summary>
        Private _formBasedPaymentGatewayId As Integer
        Private _displayName As String
        Private _instructions As String
        Private _enabled As Boolean
        ''' <summary>
        ''' Raw text of the allowed callback addresses, separated by commas or line breaks;
        ''' IPAddresses parses it each time it is called.
        ''' </summary>
        Private _authorisedCallbackIP As String
        ''' <summary>
        ''' Set only through the constructor; no property setter changes it.
        ''' </summary>
        Private _gatewayName As String
        'This boolean used to store the property on/off for test mode.
        Private _testMode As Boolean

        ''' <summary>
        ''' Takes every value from the caller without checking it. Pass -1 as the id for a gateway
        ''' not yet in the database; that sets IsNew, so the next Save writes it even if no setter
        ''' runs. The dates go to the base class.
        ''' </summary>
        Public Sub New(ByVal AccountFormBasedPaymentGatewayId As Integer, ByVal AccountId As Integer, ByVal FormBasedPaymentGatewayId As Integer, ByVal DisplayName As String, ByVal Instructions As String, ByVal Enabled As Boolean, ByVal AuthorisedCallbackIP As String, ByVal GatewayName As String, ByVal TestMode As Boolean, ByVal CreationDate As Date, ByVal LastModifiedDate As Date)
            MyBase.New(CreationDate, LastModifiedDate)
            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, "New", "Creating a new object instance.")
            _accountFormBasedPaymentGatewayId = AccountFormBasedPaymentGatewayId
            _accountId = AccountId
            _formBasedPaymentGatewayId = FormBasedPaymentGatewayId
            _displayName = DisplayName
            _instructions = Instructions
            _enabled = Enabled
            _authorisedCallbackIP = AuthorisedCallbackIP
            _gatewayName = GatewayName
            _testMode = TestMode
            IsNew = (_accountFormBasedPaymentGatewayId = -1)
        End Sub
        Public Property TestMode As Boolean
            Get
                Return _testMode
            End Get
            Set(ByVal value As Boolean)
                ' Comparing first means assigning the current value leaves IsDirty alone, so a
                ' no-op edit does not force a database write in Save.
                If Not (value = _testMode) Then
                    _testMode = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property AccountFormBasedPaymentGatewayId As Integer
            Get
                Return _accountFormBasedPaymentGatewayId
            End Get
        End Property

        Public ReadOnly Property AccountId As Integer
            Get
                Return _accountId
            End Get
        End Property

        Public Property FormBasedPaymentGatewayId As Integer
            Get
                Return _formBasedPaymentGatewayId
            End Get
            Set(ByVal value As Integer)
                If Not (_formBasedPaymentGatewayId = value) Then
                    _formBasedPaymentGatewayId = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(ByVal value As String)
                ' VB's string <> treats Nothing and an empty string as equal, so replacing one
                ' with the other does not mark the object dirty.
                If _displayName <> value Then
                    _displayName = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Instructions As String
            Get
                Return _instructions
            End Get
            Set(ByVal value As String)
                If _instructions <> value Then
                    _instructions = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                If Not (_enabled = value) Then
                    _enabled = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public Property AuthorisedCallbackIP As String
            Get
                Return _authorisedCallbackIP
            End Get
            Set(ByVal value As String)
                If _authorisedCallbackIP <> value Then
                    _authorisedCallbackIP = value
                    IsDirty = True
                End If
            End Set
        End Property

        Public ReadOnly Property CallbackURL As String
            Get
                ' Built from the id on each read: id 42 gives
                ' /Billing/PaymentGatewayCallback/42/callback.aspx. Before the first successful
                ' Save the id is -1, so the path holds -1.
                Return "/Billing/PaymentGatewayCallback/" + AccountFormBasedPaymentGatewayId.ToString() + "/callback.aspx"
            End Get
        End Property

        Public ReadOnly Property GatewayName As String
            Get
                Return _gatewayName
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when every non-blank entry parses. Bad entries are skipped and named
        ''' in ErrorMessage, and a non-empty message passed in by the caller is extended with a
        ''' comma. IPAddressList is always assigned and holds whatever did parse, even when the
        ''' result is False.
        ''' </summary>
        Public Function IPAddresses(ByRef IPAddressList As IPAddress(), ByRef ErrorMessage As String) As Boolean
            Dim iAddrList As List(Of IPAddress)
            Dim bResult As Boolean = True
            iAddrList = New List(Of IPAddress)
            Try
                Dim sArray As String() = AuthorisedCallbackIP.Split(New Char() {","c, ControlChars.Cr, ControlChars.Lf})
                Dim sBadIP As String = String.Empty
                For Each sAddrStr As String In sArray
                    sAddrStr = sAddrStr.Trim
                    If sAddrStr.Length > 0 Then
                        Dim addr As IPAddress = Nothing
                        ' TryParse accepts both IPv4 and IPv6 text.
                        If IPAddress.TryParse(sAddrStr, addr) Then
                            iAddrList.Add(addr)
                        Else
                            If String.IsNullOrEmpty(ErrorMessage) Then
                                ErrorMessage = sAddrStr + " Invalid Format"
                            Else
                                ErrorMessage = ErrorMessage + ", " + sAddrStr + " Invalid Format"
                            End If
                            bResult = False
                        End If
                    End If
                Next
            Catch ex As Exception
                ' A Nothing AuthorisedCallbackIP ends up here, and ex.Message
                ' replaces any message built so far.
                ErrorMessage = ex.Message
                bResult = False
            End Try

            IPAddressList = iAddrList.ToArray()
            Return bResult

        End Function

        Public Overrides ReadOnly Property Key As String
            Get
                ' Matches the string that the collection's Contains(Integer) builds from an id, so
                ' lookups by id rely on this format.
                Return _accountFormBasedPaymentGatewayId.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Adds a name/value property for this gateway through the property engine. On success the
        ''' new property's id is returned through SetInteger. On an engine failure the engine's
        ''' result is attached as a child. An exception becomes a Generic failure with the stack
        ''' trace in AdvancedErrors.
        ''' </summary>
        Public Function CreateProperty(ByVal PropertyName As String, ByVal Value As String) As Result

            Const METHOD_NAME As String = "CreateProperty"

            Dim result As New Result
            Dim dbResult As Result = Nothing

            Dim gatewayProperty As AccountFormBasedPaymentGatewayProperty = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Attempting to create a property for AccountFormBasedPaymentGateway Id {0}.", _accountFormBasedPaymentGatewayId))

            ' The demo check comes before the permission check, so a demo login gets the demo
            ' refusal even when it holds CreatePaymentGatewayProperty.
            If CoreEngine.GetInstance().IsCurrentLoginDemo Then
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, "The current Login is for Demonstration only. An AccountFormBasedPaymentGateway Property cannot be created.")
                result.SetResponse(ResponseStatus.Failure, 5, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
            ElseIf (PermissionEngine.GetInstance().CheckPermission("CreatePaymentGatewayProperty")) Then
                Try
                    ' The engine fills gatewayProperty through its ByRef argument, and the code
                    ' below reads it only when the status is Success.
                    dbResult = AccountFormBasedPaymentGatewayPropertyEngine.GetInstance().Create(_accountFormBasedPaymentGatewayId, PropertyName, Value, gatewayProperty)

                    If dbResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Successfully created AccountFormBasedPaymentGateway Property got Gateway Id {0}.", _accountFormBasedPaymentGatewayId))
                        result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayPropertySuccess")
                        result.SetInteger(gatewayProperty.AccountFormBasedPaymentGatewayPropertyId)
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("Failed to create AccountFormBasedPaymentGateway Property for Gateway Id {0}.", _accountFormBasedPaymentGatewayId))
                        result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayPropertyError")
                        result.AppendChild(dbResult)
                    End If

                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The exception {0} occurred while attempting to create an AccountFormBasedPaymentGatewayProperty.", ex.Message))
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = [String].Format("The following exception occurred while attempting to create an AccountFormBasedPaymentGateway Property: {0}.", ex.StackTrace)
                End Try
            Else
                Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, String.Format("The Account Id: {0} has insufficient permissions to create an AccountFormBasedPaymentGateway Property.", SystemSetting.CurrentLogin.AccountId))
                result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Runs the base Save first and returns its result unchanged if that fails. A dirty or new
        ''' object gets a fresh UTC modified time and is written by the engine; otherwise Success is
        ''' returned without calling the engine. Exceptions are logged and turned into a Generic
        ''' failure.
        ''' </summary>
        Public Overrides Function Save() As Result

            Const METHOD_NAME As String = "Save"

            Dim result As New Result
            Dim dbResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("Attempting to save the AccountFormBasedPaymentGateway '{0}' for DisplayName '{1}'.", _accountFormBasedPaymentGatewayId, _displayName))

            result = MyBase.Save()

            If result.Status = ResponseStatus.Success Then

                ' IsNew forces the write for a record built with id -1, even when no setter has
                ' run.
                If IsDirty OrElse IsNew Then

                    Try

                        ' Set before the engine call so the stored record carries the new time.
                        LastModifiedDateUTC = DateTime.UtcNow

                        dbResult = AccountFormBasedPaymentGatewayEngine.GetInstance().Save(Me)

                        If dbResult.Status = ResponseStatus.Success Then
                            ' For a new record this replaces -1 with the id the engine assigned,
                            ' which also changes Key and CallbackURL.
                            _accountFormBasedPaymentGatewayId = dbResult.GetInteger

                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("Successfully saved AccountFormBasedPaymentGateway '{0}'.", _accountFormBasedPaymentGatewayId))
                            result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewaySuccess", [String].Format("AccountFormBasedPaymentGatewayId={0}", _accountFormBasedPaymentGatewayId))
                        Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("Failed to save AccountFormBasedPaymentGateway '{0}'.", _accountFormBasedPaymentGatewayId))
                            result.SetResponse(ResponseStatus.Failure, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayError", [String].Format("AccountFormBasedPaymentGatewayId={0}", _accountFormBasedPaymentGatewayId))
                            result.AppendChild(dbResult)
                        End If

                    Catch ex As Exception
                        Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("The exception {0} occurred while attempting to save the AccountFormBasedPaymentGateway.", ex.Message))
                        result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        result.AdvancedErrors = [String].Format("The following exception occurred while attempting to save the AccountFormBasedPaymentGateway: {0}.", ex.StackTrace)
                    End Try

                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("No data has changed for AccountFormBasedPaymentGateway '{0}'. A save is not required.", _accountFormBasedPaymentGatewayId))
                    result.SetResponse(ResponseStatus.Success, 1, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewaySuccess", [String].Format("AccountFormBasedPaymentGatewayId={0}", _accountFormBasedPaymentGatewayId))

                End If
            End If

            Return result

        End Function

        ''' <summary>
        ''' Asks the base Delete first and calls the engine only when that succeeds; otherwise the
        ''' base result is returned as it is. Exceptions are logged and turned into a Generic
        ''' failure.
        ''' </summary>
        Public Overrides Function Delete() As Result

            Const METHOD_NAME As String = "Delete"

            Dim result As New Result
            Dim dbResult As Result = Nothing

            Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("Attempting to Delete the FormBasedPaymentGateway for AccountFormBasedPaymentGatewayId '{0}'.", _accountFormBasedPaymentGatewayId))

            result = MyBase.Delete()

            If result.Status = ResponseStatus.Success Then

                Try
                    dbResult = AccountFormBasedPaymentGatewayEngine.GetInstance().Delete(Me)

                    If dbResult.Status = ResponseStatus.Success Then
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("Successfully deleted FormBasedPaymentGateway '{0}'.", _formBasedPaymentGatewayId))
                        result.SetResponse(ResponseStatus.Success, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewaySuccess", [String].Format("FormBasedPaymentGatewayId={0}", _formBasedPaymentGatewayId))
                    Else
                        Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("Failed to delete FormBasedPaymentGateway '{0}'.", _formBasedPaymentGatewayId))
                        result.SetResponse(ResponseStatus.Failure, 2, "ABF77B7D-C6CA-4805-9BFB-4AC8C3129CD4", "BillingAccountFormBasedPaymentGatewayError", [String].Format("FormBasedPaymentGatewayId={0}", _formBasedPaymentGatewayId))
                        result.AppendChild(dbResult)
                    End If

                Catch ex As Exception
                    Log.[Error]("SOLTAVIK.Helm.Core.dll", CLASS_NAME, METHOD_NAME, [String].Format("The exception {0} occurred while attempting to delete the FormBasedPaymentGateway.", ex.Message))
                    result.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    result.AdvancedErrors = [String].Format("The following exception occurred while attempting to delete the FormBasedPaymentGateway: {0}.", ex.StackTrace)
                End Try

            End If

            Return result

        End Function

        ''' <summary>
        ''' Builds a new collection on every call and has the engine fill it, so each call goes to
        ''' the engine again and each returned collection is a separate object.
        ''' </summary>
        Public Function GatewayProperties() As AccountFormBasedPaymentGatewayPropertyCollection
            Dim returnValue As AccountFormBasedPaymentGatewayPropertyCollection
            returnValue = New AccountFormBasedPaymentGatewayPropertyCollection(AccountFormBasedPaymentGatewayId)
            AccountFormBasedPaymentGatewayPropertyEngine.GetInstance().GetAccountFormBasedPaymentGatewayProperties(AccountFormBasedPaymentGatewayId, returnValue)
            Return returnValue
        End Function

        ''' <summary>
        ''' Looks a property up by name in a freshly loaded collection. The result stays Nothing
        ''' unless Contains fills it, so callers must check for Nothing.
        ''' </summary>
        Public Function GatewayProperty(ByVal PropertyName As String) As AccountFormBasedPaymentGatewayProperty
            Dim returnValue As AccountFormBasedPaymentGatewayProperty
            returnValue = Nothing
            GatewayProperties().Contains(PropertyName, returnValue)
            Return returnValue
        End Function

        ''' <summary>
        ''' Loads the template named by _formBasedPaymentGatewayId on each call. It returns Nothing
        ''' unless the engine fills the ByRef argument.
        ''' </summary>
        Public Function GetTemplate() As FormBasedPaymentGateway
            Dim engine As FormBasedPaymentGatewayEngine
            Dim returnValue As FormBasedPaymentGateway

            returnValue = Nothing
            engine = FormBasedPaymentGatewayEngine.GetInstance()
            engine.GetFormBasedPaymentGateway(_formBasedPaymentGatewayId, returnValue)
            Return returnValue
        End Function

    End Class
End Namespace
