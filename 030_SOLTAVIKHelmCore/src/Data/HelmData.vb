' Builds and caches the SQL Server connection string that data access in this library uses.
' GetInstance hands out one shared HelmData object, and GetConnStr assembles the string once from
' values read under a SystemSettings registry key. The username and password are decrypted with
' the key stored beside them. The result is kept in a shared field, so later calls return it
' without reading the registry again. An empty result means the last attempt produced nothing, and
' the next call tries again.
Imports SOLTAVIK.Base
Imports SOLTAVIK.Helm.Response
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Registry
Imports SOLTAVIK.Helm.Diagnostics

Namespace Data

    Friend NotInheritable Class HelmData
        ''' <summary>
        ''' Created on first use by GetInstance and then reused for the life of the process.
        ''' </summary>
        Private Shared _helmData As HelmData
        Private Const ClassName As String = "HelmData"
        ''' <summary>
        ''' Cache shared by all instances; an empty value means no connection string has been built
        ''' yet, and GetConnStr rebuilds it whenever the value is empty.
        ''' </summary>
        Private Shared _connectionString As String = String.Empty

#Region "Constructors"
        Friend Sub New()
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor", "Creating a new object instance.")
        End Sub
#End Region

#Region "Property Accessors"
        ''' <summary>
        ''' Lazily creates the shared instance on the first call; later calls return that same
        ''' object.
        ''' </summary>
        Friend Shared Function GetInstance() As HelmData
            If _helmData Is Nothing Then _helmData = New HelmData
            Return _helmData
        End Function

        ''' <summary>
        ''' Returns the cached string when present. Otherwise it reads and decrypts the settings,
        ''' and fills the cache only when the connection type is SQL or TRUSTED and no exception
        ''' occurs.
        ''' </summary>
        Friend Function GetConnStr() As String
            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr", "Attempting to retrieve the database connection credentials.")

            'If the connection string hasn't been initialized read it from the registry.
            If _connectionString.Length <= 0 Then
                'Read the connection string from the registry
                Dim encrypter As New AsymmetricEncryption
                Try
                    'Read the values from the registry
                    Dim privateKey As String = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "PrivateKey")
                    ' Compared upper-cased below, so "Sql" or "trusted" are accepted as well.
                    Dim connType As String = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBConnectionType")
                    ' The DBUsername and DBPassword registry values are RSA-decrypted with the
                    ' PrivateKey value read just above.
                    Dim username As String = encrypter.Decrypt(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBUsername"), privateKey, AsymmetricEncryption.AsymmetricAlgorithmOption.RSA)
                    Dim pwd As String = encrypter.Decrypt(RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBPassword"), privateKey, AsymmetricEncryption.AsymmetricAlgorithmOption.RSA)
                    Dim server As String = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBServer")
                    Dim failoverServer As String = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "FailoverServer")
                    Dim dbName As String = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBName")
                    ' Prefixed with a comma because SQL Server takes the port as "server,port";
                    ' 1433 is passed as the third argument when the entry is read.
                    Dim port As String = "," & RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBServerPort", "1433")
                    ' Always starts with ";" so the built string ends cleanly. For failover server
                    ' "db02" it becomes ";Failover Partner=db02;". An empty value or "<NONE>" in
                    ' any case gives just ";".
                    Dim failoverPartner As String

                    'Check to see if a failover server has been specified
                    If failoverServer.Length = 0 OrElse failoverServer.ToUpper = "<NONE>" Then
                        'No failover server has been specified
                        failoverPartner = ";"
                    Else
                        'A failover server has been specified
                        failoverPartner = String.Format(";Failover Partner={0};", failoverServer)
                    End If

                    'Check to see if the default server port has been used
                    If String.Compare(port, ",1433", True, System.Globalization.CultureInfo.InvariantCulture) = 0 Then
                        'The default server port has been used so do not specify the server port within the connection string
                        port = ""
                    End If

                    'Build the connection string
                    Select Case connType.ToUpper()
                        ' Example: server "db01", port "1500", catalog "Main" and no failover give
                        ' "...Initial Catalog=Main;Data Source=db01,1500;". With port 1433 the
                        ' comma part is dropped, giving "Data Source=db01;".
                        Case "SQL"
                            _connectionString = String.Format("User ID={0};Password={1};Persist Security Info=True;Initial Catalog={2};Data Source={3}{4}{5}", username, pwd, dbName, server, port, failoverPartner)
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr", "Successfully retrieved database connection credentials.")
                        ' Uses the Windows identity of the running process, so the decrypted
                        ' username and password are ignored here.
                        Case "TRUSTED"
                            _connectionString = String.Format("Integrated Security=SSPI;Persist Security Info=True;Initial Catalog={0};Data Source={1}{2}{3}", dbName, server, port, failoverPartner)
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr", "Successfully retrieved database connection credentials.")
                        ' The cache stays empty, so the caller receives an empty string and the
                        ' next call reads the registry again.
                        Case Else
                            Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr", "An unsupported connection mechanism has been specified. Only SQL and Trusted connections are supported.")
                    End Select
                Catch ex As Exception
                    ' A read or decryption failure is only logged; the cache keeps its previous
                    ' empty value and an empty string is returned.
                    Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr", String.Format("The exception {0} occurred while attempting to retrieve the database connection credentials.", ex.Message))
                End Try
            End If

            Return _connectionString
        End Function
#End Region
    End Class
End Namespace
