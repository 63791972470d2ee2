' Stand-in for Helm's registrar assembly (SOLTAVIK.Helm.RegistrarBase): what the core hands a domain
' registrar plug-in and gets back. The plug-ins (a DLL per registrar, loaded by the core) derive from
' AutoRegistrarBase; none ships here.
Imports System.Collections

Namespace SOLTAVIK.Helm.RegistrarBase

    ''' <summary>A registrar's answer to a request.</summary>
    Public Class RegistrarRequestResult

        Public Enum RequestResult
            Succcess = 0
            Failure = 1
            Processing = 2
        End Enum

        Private _result As RequestResult
        Private _message As String = String.Empty
        Private _otherData As String = String.Empty
        Private _registrationDate As Nullable(Of DateTime)
        Private _expiryDate As Nullable(Of DateTime)

        Public Property Result() As RequestResult
            Get
                Return _result
            End Get
            Set(ByVal value As RequestResult)
                _result = value
            End Set
        End Property

        Public Property Message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property

        Public Property OtherData() As String
            Get
                Return _otherData
            End Get
            Set(ByVal value As String)
                _otherData = value
            End Set
        End Property

        Public Property RegistrationDate() As Nullable(Of DateTime)
            Get
                Return _registrationDate
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                _registrationDate = value
            End Set
        End Property

        Public Property ExpiryDate() As Nullable(Of DateTime)
            Get
                Return _expiryDate
            End Get
            Set(ByVal value As Nullable(Of DateTime))
                _expiryDate = value
            End Set
        End Property

    End Class

    ''' <summary>What a registrar plug-in does; each request takes the registration's properties by
    ''' upper-case name.</summary>
    Public MustInherit Class AutoRegistrarBase

        Public MustOverride Function RegisterDomain(ByVal Parameters As Hashtable) As RegistrarRequestResult

        Public MustOverride Function RenewDomain(ByVal Parameters As Hashtable) As RegistrarRequestResult

        Public MustOverride Function TransferDomain(ByVal Parameters As Hashtable) As RegistrarRequestResult

        Public MustOverride Function UpdateInformation(ByVal Parameters As Hashtable) As RegistrarRequestResult

        Public MustOverride Function CancelDomain(ByVal Parameters As Hashtable) As RegistrarRequestResult

        Public MustOverride Function CheckTransferProgress(ByVal Parameters As Hashtable) As RegistrarRequestResult

        Public MustOverride Function CheckRegistrationProgress(ByVal Parameters As Hashtable) As RegistrarRequestResult

    End Class

End Namespace
