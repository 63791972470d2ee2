Option Explicit On 
Option Strict On
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Core.DomainRegistration.Enumerators
Imports SOLTAVIK.Helm.RegistrarBase

Namespace DomainRegistration

    ''' <summary>
    ''' This class represents the Data provided when Notification request is generated
    ''' </summary>
    Public Class DomainRegistrationNotificationData
        Inherits HelmObjectBase

#Region "  Private Data Attributes "
        Private Const ClassName As String = "DomainRegistrationNotificationData"

        ''' <summary>
        ''' Both references come from the constructor and are never reassigned. Either may be
        ''' Nothing, and each getter below then returns a default instead of dereferencing it.
        ''' </summary>
        Private _DomainRegistrationObj As DomainRegistration = Nothing
        Private _RegistrarResult As RegistrarRequestResult = Nothing
#End Region

#Region "  Constructors "

        ''' <summary>
        ''' Constructor to create Notification Data
        ''' </summary>
        ''' <param name="DomainRegistrationObj" type = "DomainRegistration">Domain Registration object</param>
        ''' <param name="RegistrarResult" type = "RegistrarRequestResult">Registrar Result object</param>
        Friend Sub New(ByVal DomainregistrationObj As DomainRegistration, ByVal RegistrarResult As RegistrarRequestResult)

            Log.Debug(CoreAssemblyName, ClassName, "Constructor", "Creating a new object instance.")
            _DomainRegistrationObj = DomainregistrationObj
            _RegistrarResult = RegistrarResult
        End Sub

#End Region

#Region "  Public Properties "
        ''' <summary>
        ''' Gets Domain Registration Key
        ''' </summary>
        ''' <value> if DomainRegistration Object found return DomainRegistration Id, otherwise return Emty</value>
        Public Overrides ReadOnly Property Key() As String
            Get
                ' The key is the registration id as text (id 42 gives "42"), or "" when there is
                ' no registration object.
                If (Not _DomainRegistrationObj Is Nothing) Then
                    Return _DomainRegistrationObj.DomainRegistrationId.ToString()
                Else
                    Return ""
                End If

            End Get
        End Property

        ''' <summary>
        ''' Gets the DomainRegistration Id
        ''' </summary>
        ''' <value> integer</value>
        Public ReadOnly Property DomainRegistrationId As Integer
            Get
                If Not _DomainRegistrationObj Is Nothing Then
                    Return _DomainRegistrationObj.DomainRegistrationId
                End If

                ' -1 stands for "no registration" here, and Key returns "" in the same case.
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Gets DomainRegistration Status
        ''' </summary>
        ''' <value>DomainRegistrationStatusEnum</value>
        Public ReadOnly Property Status As DomainRegistrationStatusEnum
            Get
                ' With no registration object the getter reaches End Get without a Return, so
                ' Visual Basic returns the enum's default value (0) rather than raising an error.
                If Not _DomainRegistrationObj Is Nothing Then
                    Return _DomainRegistrationObj.Status
                End If
            End Get
        End Property

        ''' <summary>
        ''' gets the Domain Registration autorenewal property
        ''' </summary>
        ''' <value> Boolean </value>
        Public ReadOnly Property IsAutoRenewed As Boolean
            Get
                If Not _DomainRegistrationObj Is Nothing Then
                    Return _DomainRegistrationObj.IsAutoRenewed
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets the DomainRegistration Name
        ''' </summary>
        ''' <value>string</value> 
        Public ReadOnly Property DomainName As String
            Get
                If Not _DomainRegistrationObj Is Nothing Then
                    Return _DomainRegistrationObj.DomainName
                End If

                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Gets the DomainRegistration Extension
        ''' </summary>
        ''' <value>string</value> 
        Public ReadOnly Property Extension As String
            Get
                Dim extensionName As String = String.Empty
                If Not _DomainRegistrationObj Is Nothing Then
                    extensionName = _DomainRegistrationObj.ExtensionName
                End If

                Return extensionName

            End Get
        End Property

        ''' <summary>
        ''' Gets the DomainRegistration Registration date
        ''' </summary>
        ''' <value>DateTime</value> 
        Public ReadOnly Property RegistrationDate As Date
            Get
                If Not _DomainRegistrationObj Is Nothing Then
                    Return _DomainRegistrationObj.RegistrationDate.Value
                End If

                ' Nothing for a Date is Date.MinValue, so callers must test for that value rather
                ' than for Nothing.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        '''Gets the DomainRegistration Expiry Date
        ''' </summary>
        ''' <value>DateTime</value> 
        Public ReadOnly Property ExpiryDate As Date
            Get
                If Not _DomainRegistrationObj Is Nothing Then
                    Return _DomainRegistrationObj.ExpiryDate.Value
                End If

                ' As with RegistrationDate, a missing registration gives Date.MinValue.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Gets the Registrar Result
        ''' </summary>
        ''' <value> RequestResult</value> 
        Public ReadOnly Property RegistrarResult As RegistrarRequestResult.RequestResult
            Get
                ' As with Status, a missing registrar result yields the enum's default value (0).
                If Not _RegistrarResult Is Nothing Then
                    Return _RegistrarResult.Result
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gets the Registrar Message 
        ''' </summary>
        ''' <value> string</value> 
        Public ReadOnly Property RegistrarMessage As String
            Get
                If Not _RegistrarResult Is Nothing Then
                    Return _RegistrarResult.Message
                End If

                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Gets the Registrar Other data 
        ''' </summary>
        ''' <value> string</value> 
        Public ReadOnly Property RegistrarOtherData As String
            Get
                If Not _RegistrarResult Is Nothing Then
                    Return _RegistrarResult.OtherData
                End If

                Return ""

            End Get
        End Property
#End Region
    End Class
End Namespace
