Imports System.Security.Cryptography
Imports System.Text
Imports SOLTAVIK.Helm.Diagnostics
Imports CLS = SOLTAVIK.Helm.Core

Namespace Security

	''' <summary>
	''' Summary description for CardEncryption.
	''' </summary>
	Friend NotInheritable Class CardEncryption
		Private Const CLASS_NAME As String = "CardEncryption"

#Region " Private member variables "
		Shared _startPosition As Integer = 7
#End Region

#Region " Constructors "
#End Region

#Region " Accessor/Mutator Methods "
		''' <summary>
		'''   Returns the current system passphrase.
		''' </summary>
		''' <value>
		'''   Returns the current system passphrase.
		''' </value>
		Friend Shared ReadOnly Property Passphrase() As String
			Get
				Dim asy As AsymmetricEncryption
				Dim result As String = String.Empty

				asy = Nothing

				' we cannot use the Encryption class based methods because
				' they reference this class's Passphrase property which would
				' result in an endless loop of property calls.  This doesn't
				'' result in a huge security risk as none of the keys are
				'' stored in string variables, all work is done with byte()
				'' variables.
				result = SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "Passphrase", "")
				If result.Length <> 0 Then
					asy = New AsymmetricEncryption
					result = asy.Decrypt(result, SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "PrivateKey"), AsymmetricEncryption.AsymmetricAlgorithmOption.RSA)
				End If

				Return result
			End Get
		End Property

		''' <summary>
		'''   Sets the system passphrase only if a passphrase
		'''   doesn't already exist.
		''' </summary>
		''' <param name="Phrase">
		'''   String value containing the new system passphrase for
		'''   this server.
		''' </param>
		Friend Shared Sub SetPassphrase(ByVal Phrase As String)
			' we cannot use the Encryption class based methods because
			' they reference this class's Passphrase property which would
			' result in an endless loop of property calls.  This doesn't
			'' result in a huge security risk as none of the keys are
			'' stored in string variables, all work is done with byte()
			'' variables.
			If Phrase.Length <> 0 AndAlso _
			String.Compare(Passphrase, Phrase, False, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
				Dim asy As AsymmetricEncryption = New AsymmetricEncryption

				SOLTAVIK.Registry.RegistryEditor.WriteEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "Passphrase", asy.Encrypt(Phrase, SOLTAVIK.Registry.RegistryEditor.ReadEntry("SOFTWARE\FenreNex\Helm4\SystemSettings", "PublicKey"), AsymmetricEncryption.AsymmetricAlgorithmOption.RSA))
			End If
		End Sub
#End Region

#Region " Private Methods "
		''' -----------------------------------------------------------------------------
		''' <summary>
		'''   Generates an encryption key and a symmetric algorith object.
		''' </summary>
		''' <param name="AlgorithmNumber">
		'''   The number representing the encryption algorithm to use.
		''' </param>
		''' <returns>
		'''   A SymmetricAlgorithm object representing the symmetric
		'''   algorithm created.
		''' </returns>
		''' -----------------------------------------------------------------------------
		Private Shared Function GetSymmetricAlgorithm( _
		 ByVal AlgorithmNumber As Integer _
		) As SymmetricAlgorithm

			Dim sym As SymmetricAlgorithm = Nothing

			' use the selected algorithm object
			Select Case AlgorithmNumber
				Case 0, 1, 2, 3, 4
					' Select RC2
					sym = New RC2CryptoServiceProvider
				Case 5, 6, 7, 8, 9
					' Select AES - doesn't have to be an AES encryption
					' algorithm as AES is a Rijndael algorithm that can only
					' process a 16-byte block size.
					sym = New RijndaelManaged
				Case 10, 11, 12, 13, 14
					' Select TripleDES
					sym = New TripleDESCryptoServiceProvider
				Case Else
			End Select

			Return sym
		End Function
#End Region

#Region " Shared Methods "
		Friend Shared Function Encrypt(ByVal [Data] As String) As String
			Const CALLER_NAME As String = "Encrypt"

			Dim sym As SymmetricAlgorithm = Nothing
			Dim algorithm As Integer = 0
			Dim IV() As Byte
			Dim sym_enc As ICryptoTransform = Nothing
			Dim encryptedData() As Byte
			Dim ret As String = String.Empty
			Dim writer As CryptoStream = Nothing
			Dim ms As New System.IO.MemoryStream
			Dim der As DeriveBytes = Nothing

			Try
				' generate a random integer ranging from 5 to 13 to select an
				' algorithm
				algorithm = New Random(DateTime.UtcNow.TimeOfDay.Milliseconds).Next(5, 14)
				sym = GetSymmetricAlgorithm(algorithm)

				' generate random initialisation vector
				sym.GenerateIV()

				' rfc2898 defined static function to create the pseudo-random bytes
				' NOTE:: replaced PasswordDeriveBytes() with Rfc2898DeriveBytes()
				' for FIPS compliance
				der = New Rfc2898DeriveBytes(Passphrase, sym.IV)

				' generate a random key
				sym.Key = der.GetBytes(sym.Key.Length)
				sym.Mode = CipherMode.CBC

				' create an encryptor
				sym_enc = sym.CreateEncryptor(sym.Key, sym.IV)

				Dim toEncrypt As Byte() = System.Text.Encoding.Unicode.GetBytes([Data])

				' create the crypto stream
				writer = New CryptoStream(ms, sym_enc, CryptoStreamMode.Write)
				writer.Write(toEncrypt, 0, toEncrypt.Length)
				writer.Flush()
				writer.FlushFinalBlock()
				writer.Close()

				' write cipher text to array
				encryptedData = ms.ToArray

				' ADD: Encrypted Data
				' INSERT: Initialisation Vector into Encrypted Data
				encryptedData = SymmetricEncryption.InsertInitialisationVector(_startPosition, encryptedData, sym.IV)

				' create a new array to hold the algorithm number, the
				' initialisation vector, and the encrypted data
				Dim preEncryption(encryptedData.Length + 1) As Byte

				' add the algorithm number as the first two bytes followed
				' by the encrypted data
				preEncryption(0) = Convert.ToByte(algorithm.ToString.PadLeft(2, "0"c).Chars(0))
				preEncryption(1) = Convert.ToByte(algorithm.ToString.PadLeft(2, "0"c).Chars(1))
				Array.Copy(encryptedData, 0, preEncryption, 2, encryptedData.Length)

				ret = System.Convert.ToBase64String(preEncryption)
			Catch exeCrypto As CryptographicException
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, CALLER_NAME, _
				 String.Format("The following exception occurred while attempting Encryption: {0}.", exeCrypto.Message))
			Catch exe As Exception
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, CALLER_NAME, _
				 String.Format("The following exception occurred while attempting Encryption: {0}.", exe.Message))
			Finally
				If Not sym Is Nothing Then
					sym.Clear()
				End If
				If Not sym_enc Is Nothing Then
					sym_enc.Dispose()
				End If
				If Not writer Is Nothing Then
					writer.Dispose()
				End If
				If Not ms Is Nothing Then
					ms.Close()
					ms.Dispose()
				End If
			End Try

			Return ret
		End Function

		Friend Shared Function Decrypt(ByVal [Data] As String) As String
			Const CALLER_NAME As String = "Decrypt"

			Dim sym As SymmetricAlgorithm = Nothing
			Dim algorithm As Integer = 0
			Dim sym_dec As ICryptoTransform
			Dim ret As String = String.Empty
			Dim reader As CryptoStream = Nothing
			Dim ms As System.IO.MemoryStream = Nothing
			Dim preEncryptionData() As Byte
			Dim encryptedData As Byte() = Nothing
			Dim decryptedData As Byte() = Nothing
			Dim IV() As Byte = Nothing
			Dim der As Rfc2898DeriveBytes = Nothing

			sym_dec = Nothing
			ms = Nothing
			reader = Nothing

			Try
				' convert the base64 encoded array into a byte array
				preEncryptionData = System.Convert.FromBase64String([Data])

				' create a new array to hold the data from the database's 'data'
				' column from the 2nd byte to the last byte so that we can
				' manipulate the array to insert it into the temp stream
				encryptedData = New Byte(preEncryptionData.Length - 3) {}
				Array.Copy(preEncryptionData, 2, encryptedData, 0, encryptedData.Length)

				' get the random integer that was assigned to the algorithm
				algorithm = Integer.Parse(System.Convert.ToChar(preEncryptionData(0)) & System.Convert.ToChar(preEncryptionData(1)))

				' get the algorithm used for the encryption
				sym = GetSymmetricAlgorithm(algorithm)

				' read the initialisation vector from the database's 'data' column
				decryptedData = SymmetricEncryption.RemoveInitialisationVector(_startPosition, _
				 encryptedData, sym.IV.Length, IV)

				' assign the initialisation vector to the algorithm object
				sym.IV = IV

				' rfc2898 defined static function to create the pseudo-random bytes
				' NOTE:: replaced PasswordDeriveBytes() with Rfc2898DeriveBytes()
				' for FIPS compliance
				der = New Rfc2898DeriveBytes(Passphrase, sym.IV)

				' generate a random key
				sym.Key = der.GetBytes(sym.Key.Length)
				sym.Mode = CipherMode.CBC

				' create a decryptor
				sym_dec = sym.CreateDecryptor(sym.Key, sym.IV)

				' create a memory stream
				ms = New System.IO.MemoryStream

				' go to 1st char/first position in stream
				ms.Position = 0

				reader = New CryptoStream(ms, sym_dec, CryptoStreamMode.Write)

				reader.Write(decryptedData, 0, decryptedData.Length)
				reader.Flush()
				reader.FlushFinalBlock()
				reader.Close()
				reader.Dispose()

				' write plain text to string
				Return Encoding.Unicode.GetString(ms.ToArray)
			Catch exeCrypto As CryptographicException
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, CALLER_NAME, _
				 String.Format("The following exception occurred while attempting Decryption: {0}.", exeCrypto.Message))
				Return [Data]
			Catch exe As Exception
				Log.Debug("SOLTAVIK.Helm.Core.dll", CLASS_NAME, CALLER_NAME, _
				 String.Format("The following exception occurred while attempting Decryption: {0}.", exe.Message))
				Return [Data]
			Finally
				If Not sym Is Nothing Then
					sym.Clear()
				End If
				If Not ms Is Nothing Then
					ms.Close()
				End If
				If Not sym_dec Is Nothing Then
					sym_dec.Dispose()
				End If
			End Try

			Return ret
		End Function
#End Region

	End Class

End Namespace
