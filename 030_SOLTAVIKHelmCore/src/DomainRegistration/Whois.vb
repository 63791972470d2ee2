Option Explicit On
Option Strict On

Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Response
Imports System.Text
Imports System.Net.Sockets
Imports System.IO


Namespace DomainRegistration
    ''' <summary>
    ''' Sends one WHOIS query over TCP and keeps the reply in Response. WhoisServer, WhoisPort and
    ''' DomainName must be set before Query is called.
    ''' </summary>
    Public Class Whois
        Private Const CLASS_NAME As String = "Whois"

        'Declare the member variables to represent the object attributes 
        Private _WhoisServer As String
        ''' <summary>
        ''' 43 is the standard WHOIS port. Only the parameterless constructor keeps it, because the
        ''' other constructor overwrites it.
        ''' </summary>
        Private _WhoisPort As Integer = 43
        Private _DomainName As String
        Private _Response As String = ""

#Region "  Constructors "

        Public Sub New()

            Log.Debug(CoreAssemblyName, CLASS_NAME, "New", "Creating a new object instance.")

        End Sub

        Public Sub New(ByVal WhoisServer As String, ByVal WhoisPort As Integer, ByVal DomainName As String)

            Log.Debug(CoreAssemblyName, CLASS_NAME, "New", "Creating a new object instance.")

            'legal type so there is no need to cast
            _WhoisServer = WhoisServer
            _WhoisPort = WhoisPort
            _DomainName = DomainName
        End Sub

#End Region

#Region "  Public Properties "

        Public ReadOnly Property Response() As String
            Get
                Return _Response
            End Get
        End Property

        Public Property WhoisServer() As String
            Get
                Return _WhoisServer
            End Get
            Set(ByVal value As String)
                _WhoisServer = value
            End Set
        End Property

        Public Property WhoisPort() As Integer
            Get
                Return _WhoisPort
            End Get
            Set(ByVal value As Integer)
                _WhoisPort = value
            End Set
        End Property

        Public Property DomainName() As String
            Get
                Return _DomainName
            End Get
            Set(ByVal value As String)
                _DomainName = value
            End Set
        End Property
#End Region

#Region "  Public Methods "

        ''' <summary>
        ''' This method is to Query the Whois Server to get the information about the Domain
        ''' </summary>
        ''' <returns>Returns result object containing the Response from the Whois Server</returns>
        ''' <remarks>It connects to the Whois Server with TCPClient and receives the information about the Domain Name
        ''' This data is stored in the Response property of the class.
        ''' </remarks>
        Public Function Query() As Result
            Dim eol As String = Convert.ToChar(13) & Convert.ToChar(10)
            Dim seperator As String = Convert.ToString(Convert.ToChar(10))
            Dim _Results As Result = New Result
            Dim client As TcpClient = Nothing

            Try
                'Open the TCP Connection and read the bytes from the specified server.
                client = New TcpClient(_WhoisServer, _WhoisPort)
                ' The query is the domain name followed by CR LF. Encoding.ASCII turns any
                ' non-ASCII character into '?', so names must already be in ASCII form.
                Dim eventMsg As Byte() = System.Text.Encoding.ASCII.GetBytes(_DomainName & eol)
                Dim response As String

                client.GetStream().Write(eventMsg, 0, eventMsg.Length)
                Dim cRead As New StreamReader(client.GetStream(), System.Text.Encoding.ASCII)

                ' ReadToEnd returns only when the server closes the connection, which WHOIS
                ' servers do after sending their reply.
                response = cRead.ReadToEnd()

                client.Close()

                'replace the record seperator with eol
                _Response = response.Replace(seperator, eol)

                Log.Debug(CoreAssemblyName, CLASS_NAME, "Query", "Successfully Processed Whois Query.")
                _Results.SetResponse(ResponseStatus.Success, 1, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "DomainRegistrationSuccess", "")
            Catch e As Exception
                ' On failure _Response keeps whatever it held before (empty for a fresh object),
                ' so read Response only after a Success result.
                Log.[Error](CoreAssemblyName, CLASS_NAME, "Query", [String].Format("The exception {0} occurred while attempting to Query a whois server.", e.Message))
                _Results.SetResponse(ResponseStatus.Failure, 3, "A3FBE815-F55C-4203-8CAE-F64B666EDC4E", "Generic", [String].Format("message={0}", e.Message))
                _Results.AdvancedErrors = [String].Format("The following exception occurred while attempting to  Query a whois server: {0}.", e.StackTrace)
            Finally
                If client IsNot Nothing Then client.Close()
            End Try

            Return _Results

        End Function
#End Region

    End Class
End Namespace
