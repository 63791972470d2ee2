' Declares a value type carrying five string settings: port, version, internal and external IP
' address, and local access password. Each is a plain property over a private field that starts as
' Nothing. Being a Structure, assigning it copies every field, so setting a property on a copy,
' such as one returned from a property or collection, leaves the original unchanged.
Option Explicit On
Option Strict On

Namespace Configuration

    ''' <summary>
    ''' Data structure for simple manipulating configuration setting's value
    ''' </summary>
    Public Structure ConfigurationSettings
        Public Property Port() As String
            Get
                Return _port
            End Get
            Set(ByVal value As String)
                _port = value
            End Set
        End Property

        Public Property Version() As String
            Get
                Return _version
            End Get
            Set(ByVal value As String)
                _version = value
            End Set
        End Property

        Public Property InternalIpAddress() As String
            Get
                Return _internalIpAddress
            End Get
            Set(ByVal value As String)
                _internalIpAddress = value
            End Set
        End Property

        Public Property ExternalIpAddress() As String
            Get
                Return _externalIpAddress
            End Get
            Set(ByVal value As String)
                _externalIpAddress = value
            End Set
        End Property

        ''' <summary>
        ''' Backed by _accessPassword rather than a field named after the property.
        ''' </summary>
        Public Property LocalAccessPassword() As String
            Get
                Return _accessPassword
            End Get
            Set(ByVal value As String)
                _accessPassword = value
            End Set
        End Property

        ''' <summary>
        ''' Setters do no validation; any string, including Nothing, is stored exactly as given.
        ''' </summary>
        Private _port As String
        Private _version As String
        Private _internalIpAddress As String
        Private _externalIpAddress As String
        Private _accessPassword As String

    End Structure

End Namespace
