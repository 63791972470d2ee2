' Builds and caches one connection string for the billing database, shared by the whole process.
' GetInstance hands out a single shared instance, created on first use. GetConnStr reads the
' connection settings from the registry, decrypts the username and password with RSA using a
' private key read from the same location, and assembles either a SQL-login or an
' integrated-security string. The result is kept in a shared field, so later calls skip the
' registry. An empty string is returned while no string could be built.
Imports System.Globalization
Imports SOLTAVIK.Helm.Diagnostics
Imports SOLTAVIK.Helm.Security
Imports SOLTAVIK.Registry

Namespace Billing.Data
	''' <summary>
	'''   This class is responsible for the billing database connection credentials.
	''' </summary>
	Friend NotInheritable Class BillingData
		''' <summary>
		''' Shared instance returned by GetInstance; it stays Nothing until the first call creates
		''' it.
		''' </summary>
		Private Shared _billingData As BillingData
#Region "Declarations"

		Private Const ClassName As String = "BillingData"
		''' <summary>
		''' Shared cache of the built string. Empty means it has not been built yet, and any
		''' instance that builds it makes it visible to all others.
		''' </summary>
		Private Shared _connectionString As String = String.Empty

#End Region

		''' <summary>
		'''   Creates a new <see cref="BillingData" /> object instance.
		''' </summary>
		Friend Sub New()
			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "Constructor",
			 "Creating a new object instance.")
		End Sub

		''' <summary>
		'''   Gets the singleton instance of the <see cref="BillingData" /> object.
		''' </summary>
		''' <returns>The singleton instance of the <see cref="BillingData" /> object.</returns>
		Friend Shared Function GetInstance() As BillingData
			If _billingData Is Nothing Then
				_billingData = New BillingData()
			End If

			Return _billingData
		End Function


		''' <summary>
		'''   Gets the database connection credential information that is dependent upon the instantiation of the
		'''   <see cref="AsymmetricEncryption" /> object.
		''' </summary>
		''' <returns>The database connection credentials.</returns>
		Friend Function GetConnStr() As String
			Dim dbconnectionType As String
			Dim dbname As String
			Dim dbPassword As String
			Dim dbPort As String
			Dim dbServer As String
			Dim dbUsername As String
			Dim failoverServer As String
			Dim failoverPartner As String
			Dim privateKey As String
			Dim ex As Exception

			Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr",
					  "Attempting to retrieve the database connection credentials.")

			' Only an empty cache triggers a rebuild. A failed or unsupported attempt leaves it
			' empty, so the next call tries the registry again.
			If _connectionString.Length <= 0 Then
				Dim crypt As New AsymmetricEncryption()

				Try
					'Retrieve the connection data
					privateKey = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "PrivateKey")
					dbconnectionType =
						RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBConnectionType")
					dbUsername = crypt.Decrypt(
						RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBUsername"),
						privateKey, AsymmetricEncryption.AsymmetricAlgorithmOption.RSA)
					dbPassword = crypt.Decrypt(
						RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBPassword"),
						privateKey, AsymmetricEncryption.AsymmetricAlgorithmOption.RSA)
					dbServer = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBServer")
					failoverServer =
						RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "FailoverServer")
					dbname = RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBName")
					' The port is prefixed with a comma so it can be appended directly to the
					' server name, giving for example "server,1500". "1433" is passed to ReadEntry
					' as the fallback value.
					dbPort = ","
					dbPort = dbPort &
							 RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "DBServerPort", "1433")

					' Both branches end with ";", so the Data Source segment is always terminated
					' whether or not a failover partner is present.
					If failoverServer.Length = 0 OrElse failoverServer.ToUpper() = "<NONE>" Then
						failoverPartner = ";"
					Else
						failoverPartner = String.Format(";Failover Partner={0};", failoverServer)
					End If

					' The comparison ignores case. With port 1433, dbPort is ",1433" and becomes
					' "", so Data Source is just the server name.
					If String.Compare(dbPort, ",1433", True, CultureInfo.InvariantCulture) = 0 Then
						dbPort = ""
					End If

					' The type is uppercased, so "sql" or "Trusted" also match. Any other value
					' only logs and leaves the cache empty.
					Select Case dbconnectionType.ToUpper()
						Case "SQL"
							_connectionString =
								String.Format(
								"User ID={0};Password={1};Persist Security Info=True;Initial Catalog={2};Data Source={3}{4}{5}",
								dbUsername, dbPassword, dbname, dbServer, dbPort,
								failoverPartner)
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr",
									  "Successfully retrieved database connection credentials.")

						Case "TRUSTED"
							_connectionString =
								String.Format(
								"Integrated Security=SSPI;Persist Security Info=True;Initial Catalog={0};Data Source={1}{2}{3}",
								dbname, dbServer, dbPort, failoverPartner)
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr",
									  "Successfully retrieved database connection credentials.")

						Case Else
							Log.Debug("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr",
									  "An unsupported connection mechanism has been specified. Only SQL and Trusted connections are supported.")
					End Select
				Catch ex
					' The exception is logged and not rethrown, so the caller gets the still-empty
					' string.
					Log.Error("SOLTAVIK.Helm.Core.dll", ClassName, "GetConnStr",
							  String.Format(
								  "The exception {0} occurred while attempting to retrieve the database connection credentials.",
								  ex.Message))
				End Try

			End If

			Return _connectionString
		End Function
	End Class
End Namespace
