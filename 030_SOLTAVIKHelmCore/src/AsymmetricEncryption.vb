Imports System.Text
Imports System.Security.Cryptography

Friend NotInheritable Class AsymmetricEncryption

   Public Enum AsymmetricAlgorithmOption As Byte
      RSA = &H0
   End Enum

   ''' <summary>
   ''' Returns False on any exception instead of throwing. PublicKey is assigned before
   ''' PrivateKey, so a failure between the two can leave PublicKey set while False is returned.
   ''' </summary>
   Friend Shared Function GenerateKeyPairs(ByRef PublicKey As String, ByRef PrivateKey As String) As Boolean

      Dim bRet As Boolean = False
      Try

         Dim PrivateKeyByteArray() As Byte
         Dim PublicKeyByteArray() As Byte

         ' Create public and private key pairs that will be stored in the machine key container
         Dim cspParameters As New CspParameters()
         cspParameters.Flags = CspProviderFlags.UseMachineKeyStore

         Dim cryptoServiceProvider As New RSACryptoServiceProvider(cspParameters)

         ' Get the XML string representation (W3C format) of the public key - omit private key information
         PublicKeyByteArray = UnicodeEncoding.Unicode.GetBytes(cryptoServiceProvider.ToXmlString(False))

         ' Keys are stored as the XML text, encoded as UTF-16 and then as Base64. Encrypt and
         ' Decrypt undo exactly these two steps, so the encodings must change together.
         PublicKey = Convert.ToBase64String(PublicKeyByteArray)

         ' Get the XML string representation (W3C format) of the public and private key pair
         PrivateKeyByteArray = UnicodeEncoding.Unicode.GetBytes(cryptoServiceProvider.ToXmlString(True))

         PrivateKey = Convert.ToBase64String(PrivateKeyByteArray)

         bRet = True

      Catch ex As CryptographicException


      Catch ex As Exception


      End Try

      Return bRet

   End Function

   Friend Function Encrypt(ByVal Data As String, ByVal PublicKey As String, ByVal EncryptionMethod As AsymmetricAlgorithmOption) As String

      Dim sRet As String = String.Empty

      Dim PublicKeyByteArray() As Byte = Convert.FromBase64String(PublicKey)
      Dim PublicKeyString As String = UnicodeEncoding.Unicode.GetString(PublicKeyByteArray)

      ' Any option other than RSA leaves the result as String.Empty.
      Select Case EncryptionMethod

         Case AsymmetricAlgorithmOption.RSA

            sRet = EncryptRSA(Data, PublicKeyString)

      End Select


      Return sRet

   End Function


   Friend Function Decrypt(ByVal Data As String, ByVal PrivateKey As String, ByVal EncryptionMethod As AsymmetricAlgorithmOption) As String

      Dim sRet As String = String.Empty

      Dim PrivateKeyByteArray() As Byte = Convert.FromBase64String(PrivateKey)
      Dim PrivateKeyString As String = UnicodeEncoding.Unicode.GetString(PrivateKeyByteArray)

      Select Case EncryptionMethod

         Case AsymmetricAlgorithmOption.RSA

            sRet = DecryptRSA(Data, PrivateKeyString)

      End Select


      Return sRet

   End Function

   Private Function EncryptRSA(ByVal Data As String, ByVal PublicKey As String) As String

      Dim cryptoServiceProvider As New RSACryptoServiceProvider()
      Dim bData() As Byte
      Dim SRet As String
      Try

         ' Import the public key
         cryptoServiceProvider.FromXmlString(PublicKey)

         ' Encrypt Data and return in base64 encoded format
         bData = cryptoServiceProvider.Encrypt(UnicodeEncoding.Unicode.GetBytes(Data), False)

         SRet = Convert.ToBase64String(bData)

      Catch ex As CryptographicException
         ' Only CryptographicException is wrapped here. Other exceptions, and all exceptions
         ' from DecryptRSA, reach the caller unchanged.
         Throw New Exception("Failed To Encrypt Data: ", ex)

      End Try

      Return SRet

   End Function

   Private Function DecryptRSA(ByVal EncryptedData As String, ByVal PrivateKey As String) As String

      Dim cryptoServiceProvider As New RSACryptoServiceProvider()
      Dim bData() As Byte

      ' Import the private key
      cryptoServiceProvider.FromXmlString(PrivateKey)

      ' Decrypt the base64 encoded EncryptedData
      bData = cryptoServiceProvider.Decrypt(Convert.FromBase64String(EncryptedData), False)

      ' Return the unencrypted data
      Return UnicodeEncoding.Unicode.GetString(bData)

   End Function

End Class
