' Carries a result code, a description and a data string, and serializes itself to XML for API
' replies. HelmServiceAPI fills these values and hands the object to HelmSerializer, while
' ResultsXML lets the object produce its own XML through PikeySerialize.
Option Explicit On

Imports SOLTAVIK.Helm.Response

Public Class BasicResult : Implements IResultsBase


#Region " Private Fields "

    Private _ResultsCode As String
    Private _ResultsDescription As String
    Private _ResultData As String

#End Region


#Region " Constructors "

    ''' <summary>
    ''' All three strings start empty, so the getters return an empty string rather than Nothing
    ''' until they are set.
    ''' </summary>
    Public Sub New()
        _ResultsCode = ""
        _ResultsDescription = ""
        _ResultData = ""
    End Sub

#End Region


#Region " Public Methods "

    Public Property ResultCode() As String Implements IResultsBase.ResultCode
        Get
            Return _ResultsCode
        End Get
        Set(ByVal Value As String)
            _ResultsCode = Value
        End Set
    End Property


    Public Property ResultDescription() As String Implements IResultsBase.ResultDescription
        Get
            Return _ResultsDescription
        End Get
        Set(ByVal Value As String)
            _ResultsDescription = Value
        End Set
    End Property


    ''' <summary>
    ''' ResultData is not part of IResultsBase, so code holding only the interface cannot reach it.
    ''' </summary>
    Public Property ResultData() As String
        Get
            Return _ResultData
        End Get
        Set(ByVal Value As String)
            _ResultData = Value
        End Set
    End Property


    ''' <summary>
    ''' The XML comes back through the ByRef string. The Result returned by PikeySerialize is not
    ''' passed on to the caller.
    ''' </summary>
    Public Function ResultsXML() As String Implements IResultsBase.ResultsXML
        Dim strRtn As String

        strRtn = ""

        Dim objResult As Result

        objResult = New Result()

        objResult = HelmSerializer.PikeySerialize(Me, strRtn)

        Return strRtn
    End Function

#End Region

End Class
