Imports System.Text.RegularExpressions

Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Language
Imports SOLTAVIK.Language.LanguageTranslationEngine

''' <summary>
''' The InternetProtocolAddress class.
''' </summary>
Public NotInheritable Class InternetProtocolAddress

    Inherits HelmDataObject

#Region " Class Member Declarations "
    ''' <summary>
    ''' Every address setter below applies one rule. A differing value is taken only when
    ''' UpdateIpAddress is granted. It must contain a dotted quad with octets 0 to 255, or equal
    ''' the literal "!$%NULL%$!". Taking it marks the object dirty. An empty string fails the
    ''' pattern, so a field cannot be blanked through its setter.
    ''' </summary>
    Private Const ClassName As String = "InternetProtocolAddress"

    Friend Const IPADDRESS_REGULAREXPRESSION As String = "^(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"
    Friend Const SUBNETMASK_REGULAREXPRESSION As String = "^(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)$"

    Private _ipAddress As String
    Private _serverId As Integer
    Private _subnetMask As String = "255.255.255.0"
    Private _natAddress As String = ""
    Private _dnsAddress1 As String = ""
    Private _dnsAddress2 As String = ""
    Private _gatewayAddress As String = ""
    Private _staticIpAddress As Boolean

    'New objects that may need created.
    Private _onlineServiceService As OnlineServiceService = Nothing
    Private _services As ServiceCollection = Nothing
    Private _server As Server = Nothing
#End Region

#Region " Class Properties "

    ''' <summary>
    ''' Access the services that use this Internet Protocol Address.  This returns a collection object.  If 
    ''' the collection needs to be loaded, the Services will be queried.
    ''' </summary>
    Public ReadOnly Property Services() As ServiceCollection
        Get
            ' The collection is loaded once, for the address held at that moment. Later reads
            ' call Clean instead of querying again, so changing Ip after the first read leaves
            ' this collection tied to the old address.
            If _services Is Nothing Then
                _services = New ServiceCollection
                ServiceEngine.GetServices(_ipAddress, _services)
            Else
                _services.Clean()
            End If
            Return _services
        End Get
    End Property

    ''' <summary>
    ''' Access the Internet Protocol Address.
    ''' </summary>
    Public Property Ip() As String
        Get
            Return _ipAddress
        End Get
        Set(ByVal Value As String)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then we will test the specified value.
            If String.Compare(Value, _ipAddress, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                'If the value is a valid IP Address then proceed.
                If Regex.IsMatch(Value, IPADDRESS_REGULAREXPRESSION) OrElse String.Compare(Value, "!$%NULL%$!") = 0 Then

                    'The new value is valid so set it and mark this record as dirty (changed).
                    _ipAddress = Value
                    ' Reached only for a value that differs by a case-sensitive compare, and
                    ' only when UpdateIpAddress is granted. Without the permission the change
                    ' is dropped silently. Because permission is checked before format, a
                    ' malformed value then raises no FormatException either. A Nothing value
                    ' passes the compare, unless the field is also Nothing, and then
                    ' Regex.IsMatch throws ArgumentNullException.
                    IsDirty = True
                Else

                    'The format of the Value is incorrect so throw an exception.
                    Throw New FormatException("IP Address Format Is Invalid")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Access the Server Id.
    ''' </summary>
    Public ReadOnly Property ServerId() As Integer
        Get
            Return _serverId
        End Get
    End Property

    ''' <summary>
    ''' Access the Subnet Mask.
    ''' </summary>
    Public Property SubnetMask() As String
        Get
            Return _subnetMask
        End Get
        Set(ByVal Value As String)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then we will test the specified value.
            If String.Compare(Value, _subnetMask, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                'If the value is a valid Subnet Mask then proceed.
                If Regex.IsMatch(Value, SUBNETMASK_REGULAREXPRESSION) OrElse String.Compare(Value, "!$%NULL%$!") = 0 Then

                    'The new value is valid so set it and mark this record as dirty (changed).
                    _subnetMask = Value
                    IsDirty = True
                Else

                    'The format of the Value is incorrect so throw an exception.
                    Throw New FormatException("Subnet Mask Format Is Invalid")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Access the NAT address.  This is the same as the IP address unless this server complex has a dedicated NAT device.
    ''' </summary>
    Public Property NatAddress() As String
        Get
            ' An empty stored NAT address reads back as the IP address. The setter compares
            ' against the stored field, not this fallback. Assigning the IP value therefore
            ' still stores it and marks the object dirty.
            If _natAddress.Length = 0 Then
                Return _ipAddress
            Else
                Return _natAddress
            End If
        End Get
        Set(ByVal Value As String)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then we will test the specified value.
            If String.Compare(Value, _natAddress, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                'If the value is a valid Nat Address then proceed.
                If Regex.IsMatch(Value, IPADDRESS_REGULAREXPRESSION) OrElse String.Compare(Value, "!$%NULL%$!") = 0 Then

                    'The new value is valid so set it and mark this record as dirty (changed).
                    _natAddress = Value
                    IsDirty = True
                Else

                    'The format of the Value is incorrect so throw an exception.
                    Throw New FormatException("NAT Address Format Is Invalid")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Access DNS Address1
    ''' </summary>
    Public Property DnsAddress1() As String
        Get
            Return _dnsAddress1
        End Get
        Set(ByVal Value As String)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then we will test the specified value.
            If String.Compare(Value, _dnsAddress1, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                'If the value is a valid DNS Address1 then proceed.
                If Regex.IsMatch(Value, IPADDRESS_REGULAREXPRESSION) OrElse String.Compare(Value, "!$%NULL%$!") = 0 Then

                    'The new value is valid so set it and mark this record as dirty (changed).
                    _dnsAddress1 = Value
                    IsDirty = True
                Else

                    'The format of the Value is incorrect so throw an exception.
                    Throw New FormatException("DNS Address 1 Format Is Invalid")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Access DNS Address2
    ''' </summary>
    Public Property DnsAddress2() As String
        Get
            Return _dnsAddress2
        End Get
        Set(ByVal Value As String)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then we will test the specified value.
            If String.Compare(Value, _dnsAddress2, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                'If the value is a valid DNS Address2 then proceed.
                If Regex.IsMatch(Value, IPADDRESS_REGULAREXPRESSION) OrElse String.Compare(Value, "!$%NULL%$!") = 0 Then

                    'The new value is valid so set it and mark this record as dirty (changed).
                    _dnsAddress2 = Value
                    IsDirty = True
                Else

                    'The format of the Value is incorrect so throw an exception.
                    Throw New FormatException("DNS Address 2 Format Is Invalid")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Access Gateway Address
    ''' </summary>
    Public Property GatewayAddress() As String
        Get
            Return _gatewayAddress
        End Get
        Set(ByVal Value As String)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then we will test the specified value.
            If String.Compare(Value, _gatewayAddress, False) <> 0 AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                'If the value is a valid Gateway Address then proceed.
                If Regex.IsMatch(Value, IPADDRESS_REGULAREXPRESSION) OrElse String.Compare(Value, "!$%NULL%$!") = 0 Then

                    'The new value is valid so set it and mark this record as dirty (changed).
                    _gatewayAddress = Value
                    IsDirty = True
                Else

                    'The format of the Value is incorrect so throw an exception.
                    Throw New FormatException("Gateway Address Format Is Invalid")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Determine whether or not this IP Address is dedicated only to one server.
    ''' </summary>
    Public Property IsDedicated() As Boolean
        Get
            Return _staticIpAddress
        End Get
        Set(ByVal Value As Boolean)
            'If the value is different than the current value and the Account has permission to update the IP Address
            'then perform the update.
            If Value <> _staticIpAddress AndAlso PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then
                ' No format check applies here, but the same permission gate does, and a
                ' refused change is dropped silently.
                _staticIpAddress = Value
                IsDirty = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Determine if this IP Address has been assigned to any Services.
    ''' </summary>
    Public ReadOnly Property IsAssigned() As Boolean
        Get

            'Check if this is the server's IP Address or if this is an OnlineService's IP Address.
            If (ServerId <> Structures.VoidValue.VoidInteger AndAlso ParentServer.CommunicationIp = _ipAddress) _
                OrElse Not ParentService Is Nothing Then

                ' Reached in two cases: the parent server's CommunicationIp equals this
                ' address, or an OnlineServiceService is linked to it. When ServerId is
                ' -777745684 the AndAlso short-circuits, so ParentServer is not loaded for
                ' that test.
                Return True

            ElseIf OnlineServiceServiceEngine.GetServicesCount(_ipAddress) = 0 Then

                'Verify that there are no services linked to this internet protocol address.
                'If there are then return true.
                Return False

            Else

                ' Any nonzero count means assigned. The count is queried only when both checks
                ' above fail.
                Return True

            End If

        End Get
    End Property

    ''' <summary>
    ''' Obtains the associated parent Server for this Internet Protocol Address.
    ''' </summary>
    Public ReadOnly Property ParentServer() As Server
        Get

            'If the Server object has not been loaded yet then fetch the 
            'information from the data store.
            If _server Is Nothing Then

                ' The server is cached after the first load. SetServerId does not reset
                ' _server, so after an id change this still returns the server loaded for the
                ' earlier id.
                ServerEngine.GetServer(_serverId, _server)
            End If

            'Return the latest available data for this Server object.
            Return _server
        End Get
    End Property

    ''' <summary>
    ''' Get the assigned OnlineServiceService object.
    ''' </summary>
    Public ReadOnly Property ParentService() As OnlineServiceService
        Get
            ' The lookup runs again on every read for as long as the field stays Nothing,
            ' which IsAssigned relies on for each call.
            If _onlineServiceService Is Nothing Then

                'Get the information that we need
                InternetProtocolAddressEngine.GetOnlineServiceService(_ipAddress, _onlineServiceService)
            End If

            'Return the online service data.
            Return _onlineServiceService
        End Get
    End Property

    ''' <summary>
    ''' This property returns the databse key for this object.
    ''' </summary>
    Public Overrides ReadOnly Property Key() As String
        Get
            ' The key is the address itself, so a successful Ip change also changes Key.
            Return _ipAddress
        End Get
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Creates a new instance of an the InternetProtocolAddress object.
    ''' </summary>
    Friend Sub New(ByVal IpAddress As String, ByVal ServerId As Integer, ByVal SubnetMask As String, _
        ByVal NatAddress As String, ByVal DnsAddress1 As String, ByVal DnsAddress2 As String, _
        ByVal GatewayAddress As String, ByVal DedicatedIpAddress As Boolean, ByVal CreationDate As DateTime, ByVal LastModifiedDate As DateTime)

        MyBase.New(CreationDate, LastModifiedDate)

        'Initialize the Internet Protocol Address.
        _ipAddress = IpAddress
        _serverId = ServerId
        _subnetMask = SubnetMask
        _natAddress = NatAddress
        _dnsAddress1 = DnsAddress1
        _dnsAddress2 = DnsAddress2
        _gatewayAddress = GatewayAddress
        _staticIpAddress = DedicatedIpAddress

    End Sub

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Set the Server Id for this Internet Protocol Address.
    ''' </summary>
    Friend Sub SetServerId(ByVal ServerId As Integer)

        Const METHOD As String = "SetServerId"

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Setting the Server Id to {0} for IP Address {1}.", ServerId, Ip))

        ' This Friend method checks no permission and marks the object dirty even when the id
        ' is unchanged. It does not clear the cached server.
        _serverId = ServerId
        IsDirty = True

    End Sub

    ''' <summary>
    ''' Enable calling code to determine if the address specified appears to be a valid ip4 address.
    ''' </summary>
    ''' <param name="IpAddress"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The first thing is to use a regular expression to find numbers followed by a period.
    ''' ^([0-9]{1,3}\.){3}$
    ''' Or you can create a quantifier out of the octet subexpression, like this:
    ''' ^([0-9]{1,3}\.){3}$ 
    ''' The {1,3} means "match the preceding sub-expression from 1 to 3 times".
    ''' The result is that the first octet is guaranteed to be numeric and be from 1 to 3 digits 
    ''' in length. Then there must be a period, and the octet-period combination is repeated 
    ''' exactly 3 times with the ^ and $ delimiters matching just the beginning and the end of the 
    ''' string.  The idea is just the remove the goofiest invalid addresses.
    ''' Finally I'm going to use VB.NET string functions to split the address in 4 eliminating the 
    ''' periods, and I'll check for sensible values.
    ''' 
    ''' Changed from the simple regular expression to a more complicated one
    ''' that will leverage the numerator again.  This way we can do all the checking in one step.
    ''' </remarks>
    Public Shared Function IsValid(ByVal IpAddress As String) As Boolean

        Const METHOD As String = "IsValid"

        Dim isSuccess As Boolean = True
        Dim ipSplit() As String
        Dim ipEndIndex As Integer

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Attempting to validate the IP Address {0}.", IpAddress))

        Try

            'Make sure that it is even in the ip format by doing a regular
            'expression search.
            'The regular expression (source: http://regexlib.com)
            '\\b(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\\b
            '\b(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\. : Blocks of numbers between 0 and 255 followed by a .
            '    (25[0-5]       numbers between 250 and 255 are accepted
            '    |2[0-4][0-9]    or 200 - 249
            '    |[01]?[0-9][0-9]?) or 0 - 199
            '(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\. : Second block ... etc.
            '\b at end of pattern : number does not end until a nonalphanumeric character appears.
            'The constant uses ^ and $ in place of the two \b, so the whole value must be the four blocks.
            Dim isMatch As Boolean = Regex.IsMatch(IpAddress, _
                IPADDRESS_REGULAREXPRESSION)

            'If this is a valid format then split it and see
            'if each number is between 0 and 255.
            If isMatch Then

                'Split the ipaddress using the .
                ipSplit = IpAddress.Split(".".ToCharArray)
                ipEndIndex = ipSplit.Length - 1

                'Loop through each element of the ip and make sure
                'that it is valid.
                Dim i As Integer
                For i = 0 To ipEndIndex

                    'If any number is not between 0 and 255
                    'then this is not a valid ip.
                    isMatch = _
                        Integer.Parse(ipSplit(i)) < 0 OrElse _
                        Integer.Parse(ipSplit(i)) > 255

                    'If it is not a match then exit this for loop.
                    If isMatch Then
                        isSuccess = False
                        Exit For
                    End If

                Next

            Else
                isSuccess = False
            End If

        Catch expIpValidation As Exception

            Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("The exception {0} occurred while attempting to validate an IP Address.", expIpValidation.Message))
            ' Every exception ends here as False and an error log entry, including
            ' ArgumentNullException from Regex.IsMatch when IpAddress is Nothing.
            isSuccess = False

        End Try

        Return isSuccess

    End Function

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Save this object.
    ''' </summary>
    ''' <remarks>This method will raise events: 
    ''' InternetProtocolAddressSuccess - upon the successful saving of the Internet Protocol Address; or
    ''' InternetProtocolAddressError - upon the unsuccessful saving of the Internet Protocol Address; or
    ''' Generic - if an exception occurs
    ''' </remarks>
    Public Overrides Function Save() As Result
        Const METHOD As String = "Save"
        Dim response As Result = Nothing
        Dim internalResponse As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Attempting to save the IP Address {0}.", _ipAddress))

        'Call the base class function to validate references and extended properties
        response = MyBase.Save()

        ' A failure from the base Save is returned unchanged, and neither the permission check
        ' nor the dirty check is reached.
        If response.Status = ResponseStatus.Success Then

            'Verify we are allowed to save an IP Address.
            If PermissionEngine.GetInstance().CheckPermission("UpdateIpAddress") Then

                ' A new object is always saved. An existing unchanged object returns success
                ' without calling InternetProtocolAddressEngine.Save.
                If IsDirty OrElse IsNew Then
                    Try

                        ' The timestamp is set before the engine call so the saved record
                        ' carries it. It stays changed on this object even if the save fails
                        ' or throws.
                        LastModifiedDateUTC = System.DateTime.UtcNow
                        internalResponse = InternetProtocolAddressEngine.Save(Me)

                        'Test for success.
                        If internalResponse.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Successfully saved IP Address {0}.", _ipAddress))

                            'Set the response.
                            response.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressSuccess", String.Format("ipaddress={0}", _ipAddress))

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Failed to save IP Address {0}.", _ipAddress))

                            'Set the error response
                            response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressError", String.Format("ipaddress={0}", _ipAddress))
                            ' The engine's own result is attached as a child so its detail
                            ' reaches the caller with the error.
                            response.AppendChild(internalResponse)

                        End If

                    Catch expSaving As System.Exception

                        Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("The exception {0} occurred while attempting to save the IP Address.", expSaving.Message))

                        'Set the error response
                        response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                        ' The exception message goes to the log, while the stack trace goes
                        ' into AdvancedErrors on the result.
                        response.AdvancedErrors = String.Format("The following exception occurred while attempting to save the IP Address: {0}.", expSaving.StackTrace)

                    End Try
                Else

                    Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("No data has changed for IP Address {0}. A save is not required.", _ipAddress))

                    'Set the response.
                    response.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressSuccess", String.Format("ipaddress={0}", _ipAddress))

                End If
            Else

                ' Unlike Delete, a refused permission yields the same Success status and
                ' message as a real save.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("The Account Id: {0} has insufficient permissions to save an IP Address.", SystemSetting.CurrentLogin.AccountId))

                'In the future versions of Helm we will want to raise a permission error but for now just pass success.
                response.SetResponse(ResponseStatus.Success, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressSuccess", String.Format("ipaddress={0}", _ipAddress))

            End If
        End If

        Return response

    End Function

    ''' <summary>
    ''' Delete this object.
    ''' </summary>
    ''' <remarks>This method will raise events: 
    ''' InternetProtocolAddressSuccess - upon the successful deletion of an Internet Protocol Address; or
    ''' InternetProtocolAddressError - upon the unsuccessful deletion of an Internet Protocol Address or if it is still assigned; or
    ''' Generic - if an exception occurs; or
    ''' SecurityError - if the Account does not have permissions to delete an Internet Protocol Address record.
    ''' </remarks>
    Public Overrides Function Delete() As Result
        ' Result codes used here: 2 for in use and for success, 3 for a failed engine delete,
        ' and 1 for Generic and SecurityError.
        Const METHOD As String = "Delete"
        Dim response As Result = Nothing
        Dim internalResponse As Result = Nothing

        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, "Attempting Internet Protocol Address deletion.")

        'Call the base class function to validate references and extended properties
        response = MyBase.Delete()

        ' A failure from the base Delete is returned unchanged, before any permission or usage
        ' check.
        If response.Status = ResponseStatus.Success Then

            'Verify we are allowed to delete an IP Address.
            If PermissionEngine.GetInstance().CheckPermission("DeleteIpAddress") Then

                ' IsAssigned is evaluated inside the Try. A failure while loading the parent
                ' server, the service or the count therefore becomes a Generic failure instead
                ' of propagating.
                Try

                    'Test if this IP Address has been assigned to a service.
                    If IsAssigned Then

                        Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("The Internet Protocol Address {0} is in use.", Ip))

                        'This item is still referred to so raise an error.  
                        response.SetResponse(ResponseStatus.Failure, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressError", String.Format("ipaddress={0}", Ip))

                    Else

                        internalResponse = InternetProtocolAddressEngine.Delete(Me)

                        'Test for success.
                        If internalResponse.Status = ResponseStatus.Success Then

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Successfully deleted Internet Protocol Address {0}.", Ip))

                            'Set the response.
                            response.SetResponse(ResponseStatus.Success, 2, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressSuccess", String.Format("ipaddress={0}", Ip))

                            'Mark this object as deleted.
                            IsDeleted = True

                        Else

                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("Failed to delete Internet Protocol Address {0}.", Ip))

                            'Set the error response
                            response.SetResponse(ResponseStatus.Failure, 3, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "InternetProtocolAddressError", String.Format("ipaddress={0}", Ip))
                            response.AppendChild(internalResponse)

                        End If

                    End If

                Catch expSaving As System.Exception

                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("The exception {0} occurred while attempting to delete an Internet Protocol Address.", expSaving.Message))

                    'Set the error response
                    response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "Generic")
                    response.AdvancedErrors = String.Format("The following exception occurred while attempting to delete an Internet Protocol Address: {0}.", expSaving.StackTrace)

                End Try

            Else

                ' Delete checks its own DeleteIpAddress permission and, unlike Save, reports a
                ' refusal as a Failure.
                Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, METHOD, System.String.Format("The Account Id: {0} has insufficient permissions to delete an Internet Protocol Address.", SystemSetting.CurrentLogin.AccountId))

                'User does not have permission to modify this resource, return an error.
                response.SetResponse(ResponseStatus.Failure, 1, "7FE9F38C-CFA9-40DF-BD05-E96A8EDCCF70", "SecurityError")

            End If
        End If

        'Return the appropriate response.
        Return response

    End Function

#End Region

End Class
