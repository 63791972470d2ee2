' Stand-in for Helm's diagnostics assembly (SOLTAVIK.Helm.Diagnostics): the log every class of the core
' writes to. Lines go to System.Diagnostics.Trace, so the host program's trace listeners receive them.
Imports System.Globalization

Namespace SOLTAVIK.Helm.Diagnostics

    ''' <summary>The kinds of log a server keeps.</summary>
    Public Enum LogTypeEnum As Byte
        [Error] = 0
        Summary = 1
        Transactions = 2
    End Enum

    ''' <summary>Where a server's log comes from.</summary>
    Public Enum LogSourceEnum As Byte
        Server = 0
    End Enum

    ''' <summary>
    ''' Writes one line per call: UTC time, level, assembly, class, method and message.
    ''' </summary>
    Public NotInheritable Class Log

        ''' <summary>The assembly name the core logs under.</summary>
        Public Const SOLTAVIK_HELM_CORE As String = "SOLTAVIK.Helm.Core.dll"

        Private Sub New()
        End Sub

        Public Shared Sub Debug(ByVal AssemblyName As String, ByVal ClassName As String, ByVal MethodName As String, ByVal Message As String)
            WriteLine("DEBUG", AssemblyName, ClassName, MethodName, Message)
        End Sub

        Public Shared Sub [Error](ByVal AssemblyName As String, ByVal ClassName As String, ByVal MethodName As String, ByVal Message As String)
            WriteLine("ERROR", AssemblyName, ClassName, MethodName, Message)
        End Sub

        Public Shared Sub Write(ByVal AssemblyName As String, ByVal ClassName As String, ByVal MethodName As String, ByVal Message As String)
            WriteLine("INFO", AssemblyName, ClassName, MethodName, Message)
        End Sub

        ''' <summary>Two spaces for each level, to indent nested steps in a message.</summary>
        Public Shared Function GetIndent(ByVal Level As Integer) As String
            Return New String(" "c, Math.Max(0, Level) * 2)
        End Function

        Private Shared Sub WriteLine(ByVal Level As String, ByVal AssemblyName As String, ByVal ClassName As String, ByVal MethodName As String, ByVal Message As String)
            System.Diagnostics.Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:u} {1} {2} {3}.{4}: {5}", DateTime.UtcNow, Level, AssemblyName, ClassName, MethodName, Message))
        End Sub

    End Class

End Namespace
