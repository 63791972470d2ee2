' Stand-in for Helm's report engine (SOLTAVIK.Helm.ReportEngine). A report's body is an XSL stylesheet
' that the engine runs over the account's data from Helm's database; the database can't be had, so the
' stylesheet runs over an empty <report/> document, with the variables set as its parameters.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Namespace SOLTAVIK.Helm.ReportEngine

    Public Class ReportEngine

        ''' <summary>The outcome of a report run: the output, or why there is none.</summary>
        Public Class QueryResult

            Private ReadOnly _success As Boolean
            Private ReadOnly _result As String
            Private ReadOnly _errorText As String

            Public Sub New(ByVal Success As Boolean, ByVal Result As String, ByVal ErrorText As String)
                _success = Success
                _result = Result
                _errorText = ErrorText
            End Sub

            Public ReadOnly Property Success() As Boolean
                Get
                    Return _success
                End Get
            End Property

            Public ReadOnly Property Result() As String
                Get
                    Return _result
                End Get
            End Property

            Public ReadOnly Property ErrorText() As String
                Get
                    Return _errorText
                End Get
            End Property

        End Class

        Private ReadOnly _account As Object
        Private ReadOnly _variables As New Dictionary(Of String, String)

        ''' <summary>An engine for the reports of an account.</summary>
        Public Sub New(ByVal Account As Object)
            _account = Account
        End Sub

        ''' <summary>Sets a parameter of the stylesheets run later; a later value replaces an earlier one.</summary>
        Public Sub SetXsltVar(ByVal Name As String, ByVal Value As String)
            _variables(Name) = Value
        End Sub

        ''' <summary>Runs the stylesheet Xslt; its includes are found in PartsDirectory.</summary>
        Public Function QueryXsltFromData(ByVal Xslt As String, ByVal PartsDirectory As String) As QueryResult
            Try
                Dim transform As New XslCompiledTransform()
                Dim baseUri As String = Path.Combine(PartsDirectory, "report.xslt")
                Using reader As XmlReader = XmlReader.Create(New StringReader(Xslt), New XmlReaderSettings(), baseUri)
                    transform.Load(reader, XsltSettings.Default, New XmlUrlResolver())
                End Using
                Dim arguments As New XsltArgumentList()
                For Each variable As KeyValuePair(Of String, String) In _variables
                    arguments.AddParam(variable.Key, String.Empty, variable.Value)
                Next
                Dim data As New XmlDocument()
                data.LoadXml("<report/>")
                Using output As New StringWriter()
                    transform.Transform(data, arguments, output)
                    Return New QueryResult(True, output.ToString(), String.Empty)
                End Using
            Catch ex As Exception
                Return New QueryResult(False, String.Empty, ex.Message)
            End Try
        End Function

    End Class

End Namespace
