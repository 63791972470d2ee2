Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports SOLTAVIK.Helm.Diagnostics

Namespace Security

    ''' <summary>
    ''' Handles the encrytion & dercryption of data stored in the system
    ''' </summary>
    Friend NotInheritable Class SymmetricEncryption

        Private Const ClassName As String = "Security"

        'Base64 encoded table of keys, one per algorithm number
        Private Const _key As String = "<ENCRYPTION_KEY_TABLE_PLACEHOLDER>"
        Private _startPosition As Integer = 4
        Private _algorithm As SymmetricAlgorithm

#Region "Constructor"

        ''' <summary>
        ''' Creates an instance of the SymmetricalEncryption class
        ''' </summary>
        Friend Sub New()

        End Sub

#End Region

#Region " Private "

        ''' <summary>
        ''' Selects the type of Symmetric algorithm, Key length and Block length
        ''' </summary>
        ''' <param name="AlgorithmNumber">A specified number 0-14 denoting the algorithm & size to be used</param>
        ''' <returns>The Symmetric Algorithm</returns>
        Private Function GetSymmetricAlgorithm(ByVal AlgorithmNumber As Integer) As SymmetricAlgorithm
            If Not _algorithm Is Nothing Then
                _algorithm.Clear()
                _algorithm = Nothing
            End If
            Select Case AlgorithmNumber
                Case 0, 1, 2, 3, 4 '0* - 4*
                    _algorithm = New RC2CryptoServiceProvider
                Case 5, 6, 7, 8, 9 '5*-9*
                    _algorithm = New RijndaelManaged
                Case 10, 11, 12, 13, 14 '10*-14*
                    _algorithm = New TripleDESCryptoServiceProvider
            End Select
            Return _algorithm
        End Function

        ''' <summary>
        ''' Selects the Key that will be used for the current data encrypton
        ''' </summary>
        ''' <param name="AlgorithmNumber">The Algorithm number to  be used for encryption of the current data</param>
        ''' <returns>The KeyArray for the relevant key chosen</returns>
        Private Function SelectAlgorithm(ByVal AlgorithmNumber As Integer) As Byte()
            Dim KeyData As Byte() = Convert.FromBase64String(_key)
            Dim B64KeyData As String = Encoding.ASCII.GetString(KeyData)

            'Converts the string array of key values back to a byte array
            Dim KeyValues() As String = B64KeyData.Split(";".ToCharArray())(AlgorithmNumber).Split(",".ToCharArray())

            Dim KeyArray(KeyValues.Length - 1) As Byte
            For i As Integer = 0 To KeyArray.Length - 1
                KeyArray(i) = Byte.Parse(KeyValues(i))
            Next

            '****Modification Block****
            'The accepted/traditional type of ALGORITHM has been modified to encode/decode in a similar way,
            'yet not as well documented to prevent outside knowledge and work arounds
            Dim firstByte As Integer
            Dim secondByte As Integer

            For i As Integer = 0 To KeyArray.Length - 1 Step 2
                firstByte = KeyArray(i)
                secondByte = KeyArray(i + 1)

                KeyArray(i) = Convert.ToByte(secondByte)
                KeyArray(i + 1) = Convert.ToByte(firstByte)

            Next

            Return KeyArray

        End Function

#End Region

#Region " Friend "

        ''' <summary>
        ''' Encrypts the specified Data, using a randomly selected Symmetric Algorithm
        ''' </summary>
        ''' <param name="Data">Data to be encrypted</param>
        ''' <returns>The encrypted data, or an empty string if the encryption failed</returns>
        Friend Function Encrypt(ByVal Data As String) As String

            Dim Encryptor As ICryptoTransform = Nothing
            Dim Algorithm As Integer
            Dim Stream As CryptoStream
            Dim MemoryStream As New MemoryStream
            Dim EncryptedData As String = String.Empty

            'Generate a PRandom Algorithm for use in the encryption process
            Dim Random As New Random(DateTime.UtcNow.TimeOfDay.Milliseconds)

            Try

                ' Only 5-8 (Rijndael) are picked for new data; Decrypt still reads RC2 data under 0-4.
                Algorithm = Random.Next(5, 9)

                'Select the PRandom Key Value that will be used
                Dim KeyArray() As Byte = SelectAlgorithm(Algorithm)

                'Choose the generator which will be used to produce the algorithm
                GetSymmetricAlgorithm(Algorithm)

                _algorithm.Key = KeyArray
                _algorithm.GenerateIV()

                'Cipher Block Chaining
                _algorithm.Mode = CipherMode.CBC

                Encryptor = _algorithm.CreateEncryptor(_algorithm.Key, _algorithm.IV)

                'MUST use unicode as the encryption will drop multibyte decimals that it cant handle into what it can in ASCII (thus corrupting the data)
                Dim UnicodeData() As Byte = Encoding.Unicode.GetBytes(Data)

                'Encrypt the data
                Stream = New CryptoStream(MemoryStream, Encryptor, CryptoStreamMode.Write)
                Stream.Write(UnicodeData, 0, UnicodeData.Length)
                Stream.Flush()
                Stream.FlushFinalBlock()

                'Read the data to the encrypted Data array, close the stream (& dispose of the Crypto data) and close the MemoryStream
                Dim EncryptedDataArray() As Byte = MemoryStream.ToArray
                Stream.Close()
                MemoryStream.Close()

                'Add the IV to the Encrypted data stream (insert is used to prevent simple derivation of how & where to extract the data)
                Dim EncryptedDataArrayWithIV() As Byte = InsertInitialisationVector(_startPosition, EncryptedDataArray, _algorithm.IV)

                'Allocate space to store the Encrypted data and Algorithm number
                Dim DataArray(EncryptedDataArrayWithIV.Length + 1) As Byte

                'Change specified 0* - 14* formatting for single digit numbers to OWN* - *ONE format (allows for 10 and over)
                DataArray(0) = Convert.ToByte(Algorithm.ToString.PadLeft(2, CChar("0")).Chars(0))
                DataArray(1) = Convert.ToByte(Algorithm.ToString.PadLeft(2, CChar("0")).Chars(1))

                Array.Copy(EncryptedDataArrayWithIV, 0, DataArray, 2, EncryptedDataArrayWithIV.Length)
                EncryptedData = Convert.ToBase64String(DataArray)
            Catch ex As CryptographicException
                'Return an empty string if an exception occurs

            Catch ex As Exception
                'Return an empty string if an exception occurs

            Finally
                MemoryStream.Close()
                Encryptor.Dispose()
            End Try

            Return EncryptedData

        End Function

        ''' <summary>
        ''' Decrypts the specified Data
        ''' </summary>
        ''' <param name="Data">The data to be decrypted</param>
        ''' <returns>A string containing the decrypted Data</returns>
        Friend Function Decrypt(ByVal Data As String) As String

            Dim Dencryptor As ICryptoTransform = Nothing
            Dim MemoryStream As MemoryStream = Nothing
            Dim Stream As CryptoStream
            Dim InitialisationVectorArray() As Byte = Nothing
            Dim DecryptedData As String = String.Empty

            Try
                Dim DataByteArray() As Byte = Convert.FromBase64String(Data)
                Dim EncryptedArray(DataByteArray.Length - 3) As Byte

                Array.Copy(DataByteArray, 2, EncryptedArray, 0, EncryptedArray.Length)

                Dim Algorithm As Integer = Integer.Parse(CStr(Convert.ToChar(DataByteArray(0))) & CStr(Convert.ToChar(DataByteArray(1))))
                Dim KeyArray() As Byte = SelectAlgorithm(Algorithm)

                'Choose the generator which will be used to produce the algorithm
                GetSymmetricAlgorithm(Algorithm)

                'Extract Length for when IV was inserted
                Dim Length As Integer = _algorithm.IV.Length

                'Extract & return the IV size & data, following this re-align the data for a key/algorithm
                Dim DataArray() As Byte = RemoveInitialisationVector(_startPosition, EncryptedArray, Length, InitialisationVectorArray)

                _algorithm.Key = KeyArray

                'Cipher Block Chaining
                _algorithm.Mode = CipherMode.CBC

                _algorithm.IV = InitialisationVectorArray

                Dencryptor = _algorithm.CreateDecryptor(_algorithm.Key, _algorithm.IV)

                MemoryStream = New MemoryStream
                MemoryStream.Position = 0

                Stream = New CryptoStream(MemoryStream, Dencryptor, CryptoStreamMode.Write)
                Stream.Write(DataArray, 0, DataArray.Length)
                Stream.Flush()
                Stream.FlushFinalBlock()

                'Read to received formatting (unicode used to enable transfer of multi-byte data as received original data)
                DecryptedData = Encoding.Unicode.GetString(MemoryStream.ToArray)
                Stream.Close()
                MemoryStream.Close()
            Catch ex As CryptographicException
                'Return the original data if an exception occurs
                DecryptedData = Data

            Catch ex As Exception
                'Return the original data if an exception occurs
                DecryptedData = Data

            Finally
                If Not MemoryStream Is Nothing Then MemoryStream.Close()
                If Not Dencryptor Is Nothing Then Dencryptor.Dispose()
            End Try

            Return DecryptedData

        End Function

        ''' <summary>
        ''' Inserts the Initialisation Vector into the Encrypted data
        ''' </summary>
        ''' <param name="StartPosition">The point at which to start adding the Initialisation Vector</param>
        ''' <param name="EncryptedDataRef">A reference to a byte array containing the encrypted data</param>
        ''' <param name="InitialisationVectorRef">A reference to a byte array containing the Initialisation Vector</param>
        ''' <returns>A byte array containing the Encrypted Data with the inserted Initialisation Vector</returns>
        Friend Shared Function InsertInitialisationVector(ByVal StartPosition As Integer, ByRef EncryptedDataRef As Byte(), ByRef InitialisationVectorRef As Byte()) As Byte()

            Dim EncryptedDataCount As Integer = EncryptedDataRef.Length
            Dim IvCount As Integer = InitialisationVectorRef.Length
            Dim dataCount As Integer = 0
            Dim ivDataCount As Integer = 0
            Dim i As Integer
            Dim MaxLength As Integer
            Dim j As Integer
            Dim k As String
            Dim RandomNumber As New Random(DateTime.UtcNow.TimeOfDay.Milliseconds)

            i = StartPosition
            Dim Array(EncryptedDataRef.Length + IvCount * 3 - 3) As Byte
            Dim IvStoreArray As New List(Of Integer)(IvCount * 3 - 3)

            Try

                MaxLength = (Array.Length - i) \ (IvCount + 1)
                If MaxLength > 99 Then MaxLength = 99

                j = RandomNumber.Next(1, MaxLength)
                k = j.ToString.PadLeft(2, CChar("0"))

                While IvCount > 0
                    If Not i = StartPosition Then
                        'Add the next IV array index to the calculated start position (adds notable variance to the iv location)
                        i += Int32.Parse(k)

                        'Refine the max length count since step is required for added array index (+2-1)
                        MaxLength = (Array.Length - i) \ IvCount

                        'Use an index 99 max to ensure that buffer is not exceeded
                        If MaxLength > 99 Then MaxLength = 99

                        'Generate random number for the array index step
                        j = RandomNumber.Next(1, MaxLength)
                        k = j.ToString.PadLeft(2, CChar("0"))
                    End If

                    'Insert IV data
                    Array(i) = InitialisationVectorRef(ivDataCount)
                    IvStoreArray.Add(i) 'Store Encrypt data placeholder stored for subsequent extraction
                    i += 1

                    'Add the unique placeholders & IV array index for where the next IV PlaceHolder will be added
                    If Not IvCount = 1 Then
                        Array(i) = Convert.ToByte(k.Chars(0))
                        IvStoreArray.Add(i) 'Store Encrypt data placeholder stored for subsequent extraction
                        i += 1

                        Array(i) = Convert.ToByte(k.Chars(1))
                        IvStoreArray.Add(i) 'Store Encrypt data placeholder stored for subsequent extraction
                    End If

                    'Progress to next IV location & keep count of IV bytes.
                    IvCount -= 1
                    ivDataCount += 1

                End While

                'Add the data from the last index of the IV storage to the end of the array
                For i = 0 To Array.Length - 1
                    If Not IvStoreArray.Contains(i) Then
                        Array(i) = EncryptedDataRef(dataCount)
                        dataCount += 1
                    End If
                Next

            Catch ex As Exception
                Array = Nothing

            End Try

            Return Array

        End Function

        ''' <summary>
        ''' Removes the Initialisation Vector from the Encrypted data
        ''' </summary>
        ''' <param name="StartPosition">The point at which to start removing the Initialisation Vector</param>
        ''' <param name="EncryptedDataRef">A reference to a byte array containing the encrypted Initialisation Vector data</param>
        ''' <param name="InitialisationVectorLength">An Integer value, specifying the length of the Initialisation VectorArray originally added to the Encrypted Array</param>
        ''' <param name="InitialisationVectorRef">A reference to a byte array containing the Initialisation Vector</param>
        ''' <returns>A byte array containing the Encrypted Data without the Initialisation Vector</returns>
        Friend Shared Function RemoveInitialisationVector(ByVal StartPosition As Integer, ByRef EncryptedDataRef As Byte(), ByVal InitialisationVectorLength As Integer, ByRef InitialisationVectorRef As Byte()) As Byte()

            Dim EncryptedDataCount As Integer = EncryptedDataRef.Length
            Dim i As Integer
            Dim j As Integer = 0

            Dim Array(EncryptedDataRef.Length - ((InitialisationVectorLength * 3) - 3) - 2) As Byte 'Calculate IV Array Length
            i = StartPosition
            Dim StepLength As New StringBuilder
            Dim IvStoreArray As New List(Of Integer)(InitialisationVectorLength * 3 - 3)

            Try
                'Reset the size of the IV array to ensure memory/buffer allocation is restricted to value & size specified at the time of insertion
                ReDim InitialisationVectorRef(InitialisationVectorLength - 1)

                For x As Integer = 0 To InitialisationVectorLength - 1
                    InitialisationVectorRef(x) = EncryptedDataRef(i) 'Add the IV Byte to end of IV Array
                    IvStoreArray.Add(i) 'Store Encrypt data placeholder stored for subsequent extraction
                    i += 1

                    If Not x = InitialisationVectorLength - 1 Then
                        StepLength.Append(Convert.ToChar(EncryptedDataRef(i))) 'Add the next IV array index to the StepArray 
                        IvStoreArray.Add(i) 'Store Encrypt data placeholder stored for subsequent extraction
                        i += 1

                        StepLength.Append(Convert.ToChar(EncryptedDataRef(i))) 'Add the next IV array index to the StepArray 
                        IvStoreArray.Add(i) 'Store Encrypt data placeholder stored for subsequent extraction
                        i += Int32.Parse(StepLength.ToString) 'Add the next IV array index to the calculated start position (adds notable variance to the iv location)
                        StepLength.Remove(0, StepLength.Length) 'Reset the StepLength Array for the next data store.

                    End If
                Next

                'Add the data from the last index of the IV storage to the end of the array
                For z As Integer = 0 To EncryptedDataCount - 1
                    If Not IvStoreArray.Contains(z) Then
                        Array(j) = EncryptedDataRef(z)
                        j += 1
                    End If
                Next

            Catch ex As Exception
                Array = Nothing

            End Try

            Return Array

        End Function

#End Region

    End Class

End Namespace
