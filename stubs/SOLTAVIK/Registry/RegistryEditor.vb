' Stand-in for Helm's registry helper (SOLTAVIK.Registry): values under HKEY_LOCAL_MACHINE, read and
' written through Microsoft.Win32.Registry (file-backed under Mono).
Imports System.Globalization
Imports Microsoft.Win32

Namespace SOLTAVIK.Registry

    Public NotInheritable Class RegistryEditor

        Private Sub New()
        End Sub

        ''' <summary>The value Name under HKEY_LOCAL_MACHINE\SubKey as text, or DefaultValue where the key or
        ''' value is missing.</summary>
        Public Shared Function ReadEntry(ByVal SubKey As String, ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
            Using key As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SubKey)
                If key Is Nothing Then Return DefaultValue
                Dim value As Object = key.GetValue(Name)
                If value Is Nothing Then Return DefaultValue
                Return Convert.ToString(value, CultureInfo.InvariantCulture)
            End Using
        End Function

        ''' <summary>Writes Value as the text value Name under HKEY_LOCAL_MACHINE\SubKey, making the key.</summary>
        Public Shared Sub WriteEntry(ByVal SubKey As String, ByVal Name As String, ByVal Value As String)
            Using key As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SubKey)
                key.SetValue(Name, Value)
            End Using
        End Sub

    End Class

End Namespace
