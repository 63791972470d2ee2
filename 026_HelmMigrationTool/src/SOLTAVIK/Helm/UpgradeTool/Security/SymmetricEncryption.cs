/*
 * Encrypts and decrypts strings with a key picked by number from a built-in list and one of three
 * .NET symmetric ciphers, producing a self-describing Base64 blob. Encrypt picks a number and
 * SelectAlgorithm decodes that key. GetSymmetricAlgorithm stores the matching cipher in the shared
 * _algorithm field, the UTF-16 text is CBC-encrypted, InsertInitialisationVector scatters the IV
 * through the ciphertext, and two ASCII digits naming the number are prefixed. Decrypt reverses
 * this: it reads the digits, rebuilds the same key and cipher, and RemoveInitialisationVector
 * walks the same layout to recover the IV and ciphertext. Both public methods return an empty
 * string on any failure instead of throwing.
 */
using System;
using System.Security.Cryptography;
using System.Collections;
using System.Text;
using System.IO;

namespace SOLTAVIK.Helm.UpgradeTool.Security
{
	/// <summary>
	/// Summary description for SymmetricEncryption.
	/// </summary>
	///<Summary>This class encrypts and decrypts data using three symmetric encryption 
	///algorithms i.e. TripleDESCryptoServicesProvider, RC2CryptoServicesProvider 
	///and RijndaelManaged.</Summary>
	internal sealed class SymmetricEncryption
	{
        private const string ClassName = "Security";
		//Predefined list of keys.
		private const string _key = "PLACEHOLDER_BASE64_KEY_LIST";
		/// <summary>
		/// Set by GetSymmetricAlgorithm and then configured and used by Encrypt or Decrypt; every
		/// call replaces it, so calls on one instance share and overwrite this state.
		/// </summary>
		private SymmetricAlgorithm _algorithm;
		/// <summary>
		/// Index where the first IV byte is placed; InsertInitialisationVector and
		/// RemoveInitialisationVector both start their walk here and must agree on it, and the
		/// slots before it always hold ciphertext.
		/// </summary>
		private int _startPosition=4;

		/// <summary>
		/// Creates instance of SymmetricEncryption.
		/// </summary>
		internal SymmetricEncryption()
		{

		}

		/// <summary>
		/// This method returns the SymmetricAlgorithm object.
		/// </summary>
		/// <param name="AlgorithmNumber">Contains the Algorithm number.</param>
		/// <returns>SymmetricAlgorithm.</returns>
		///<Summary> This method uses the Algorithm number to determine the SymmetricAlgorithm
		///to be used and returns the same.</Summary>
		private SymmetricAlgorithm GetSymmetricAlgorithm(int AlgorithmNumber)
		{
			// Numbers 0–4 give RC2, 5–9 Rijndael and 10–14 TripleDES; any other number leaves
			// _algorithm as it was, which in Decrypt is the TripleDES instance created up front.
			// Callers read the field rather than the return value.
			switch(AlgorithmNumber)
			{
				case 0:
				case 1:
				case 2:
				case 3:
				case 4:
					_algorithm=new RC2CryptoServiceProvider();
					break;
				case 5:
				case 6:
				case 7:
				case 8:
				case 9:					
					_algorithm=new RijndaelManaged();
					break;
				case 10:
				case 11:
				case 12:
				case 13:
				case 14:
					_algorithm=new TripleDESCryptoServiceProvider();
					break;
			}
			return _algorithm;
		}

		/// <summary>
		/// This method determines and returns the key to be used.
		/// </summary>
		/// <param name="AlgorithmNumber">Contains the Algorithm number.</param>
		/// <returns>Key <see cref="byte"/>.</returns>
		private byte[] SelectAlgorithm(int AlgorithmNumber)
		{
			byte[] ByteKey=null;
			byte[] bCategory=null;	
			string categories=null;
			string[] category=null;		
			int index=0;
			int tempvalue=0;
			int tempvalue1=0;

			bCategory=Convert.FromBase64String(_key);
			categories=System.Text.ASCIIEncoding.ASCII.GetString(bCategory);
			// Decodes the whole list on every call; with the number 3 the fourth entry is split at
			// commas, and a piece that is not a decimal value from 0 to 255 makes byte.Parse throw
			// into the caller's catch.
			category=categories.Split(";".ToCharArray())[AlgorithmNumber].Split(",".ToCharArray());

			ByteKey=new byte[category.Length];

			//Populate the byte array with the key to be used
			for(index=0;index<ByteKey.Length;index++)
			{
				ByteKey[index]=byte.Parse(category[index]);
			}
			//Convert reverse the order of occurence in the byte array to make the
			//key more secure
			for(index=0;index<ByteKey.Length;index+=2)
			{
				// Swaps each adjacent pair, so parsed values 10,20,30,40 become key bytes
				// 20,10,40,30; an odd count makes index+1 run past the end and throw. The
				// resulting length must also be a key size the chosen cipher accepts.
				tempvalue=ByteKey[index];
				tempvalue1=ByteKey[index+1];
				ByteKey[index]=Convert.ToByte(tempvalue1);
				ByteKey[index+1]=Convert.ToByte(tempvalue);
			}
			return ByteKey;
		}

		/// <summary>
		/// This method encrypts the passed data.
		/// </summary>
		/// <param name="Data">Contains the data to be encypted.</param>
		/// <returns>Encypted Data.<see cref="string"/></returns>
		///<Summary>This method uses the SymmetricAlgorithm encryption technique to encrypt the data
		/// accepted into a string value and returns the same.</Summary>
		internal string Encrypt(string Data)
		{
			ICryptoTransform _encryptor=null;
			MemoryStream _memoryStream=new MemoryStream();
			CryptoStream _cryptoStream=null;
			byte[] _plainText=null;
			byte[] _cipherText=null;
			byte[] _encrypted=null;
			byte[] _arrayAlgorithmNo=null;
			string _encryptedString=string.Empty;
			// Seeded with the millisecond component (0–999) of the current UTC time.
			Random random=new Random(DateTime.UtcNow.TimeOfDay.Milliseconds);
			int algorithmInUse=0;
			byte[] byteKey=null;
			byte[] IV;
			try
			{
				// Next(0,9) excludes its upper bound, so Encrypt only picks 0–8: RC2 for 0–4 and
				// Rijndael for 5–8.
				algorithmInUse=random.Next(0,9);    //Select one of the algorithms
				byteKey=SelectAlgorithm(algorithmInUse);  //Select the key to be used
				// Must run after SelectAlgorithm and before the key is set, because it replaces
				// _algorithm with a fresh instance that the following lines configure.
				GetSymmetricAlgorithm(algorithmInUse);
				_algorithm.Key=byteKey;           //Assign the key 
				_algorithm.GenerateIV();          //Generate the IV dynamically
				_algorithm.Mode=CipherMode.CBC;
				_encryptor=_algorithm.CreateEncryptor(_algorithm.Key,_algorithm.IV);
				// UTF-16 little-endian bytes, matching the Encoding.Unicode decoding in Decrypt.
				_plainText=System.Text.UnicodeEncoding.Unicode.GetBytes(Data);
				_cryptoStream=new CryptoStream(_memoryStream,_encryptor,CryptoStreamMode.Write);
				_cryptoStream.Write(_plainText,0,_plainText.Length);
				_cryptoStream.Flush();
				// Writes the padded final block; without it the memory stream would hold
				// incomplete ciphertext.
				_cryptoStream.FlushFinalBlock();			
				_cipherText=_memoryStream.ToArray();
				_cryptoStream.Close();
				_memoryStream.Close();
				IV=_algorithm.IV;

				//Insert the Initialization Vector at random position in the encypted array. This will make
				//the code secure as it will not provide any idea regarding the occurence of IV  
				_encrypted=InsertInitialisationVector(ref _cipherText,ref IV);	
				_algorithm.IV=IV;
						
				// Embed the algorithm number used in the first two bytes of the encypted data. 2 bytes are
				//Embedded to accomodate any two digit number in case we need to increase the number of algorithm
				//in future.
				_arrayAlgorithmNo=new byte[_encrypted.Length+2];
				// Writes the number as two ASCII digit bytes, e.g. 7 becomes "07", stored as 48
				// and 55. If InsertInitialisationVector returned null, the Length read above has
				// already thrown into the catch, leaving the result empty.
				_arrayAlgorithmNo[0]=Convert.ToByte(algorithmInUse.ToString().PadLeft(2,'0')[0]);
				_arrayAlgorithmNo[1]=Convert.ToByte(algorithmInUse.ToString().PadLeft(2,'0')[1]);
				Array.Copy(_encrypted,0,_arrayAlgorithmNo,2,_encrypted.Length);
				
				_encryptedString=Convert.ToBase64String(_arrayAlgorithmNo);				
			}
			catch(CryptographicException )
			{
				//In case of any errors in the cryptographic operation, _encryptedString is initialized 
				//with string.empty and later some actions can be performed in the calling method.
			}
			catch(Exception )
			{
				//In case of any errors in the cryptographic operation, _encryptedString is initialized 
				//with string.empty and later some actions can be performed in the calling method.
			}
			finally
			{
				// Closing an already closed MemoryStream has no effect, so this covers both the
				// success and the failure path.
				_memoryStream.Close();
				if(_encryptor!=null)
				{
					_encryptor.Dispose();
				}
			}
			return _encryptedString;
		}

		/// <summary>
		/// This method decrypts the passed data.
		/// </summary>
		/// <param name="Data">Contains the data to be Decrypted.</param>
		/// <returns>Decrypted Data.<see cref="string"/></returns>
		///<Summary>This method  decrypts the data using the SymmetricAlgorithm encryption technique and 
		///returns the same.</Summary>
		internal string Decrypt(string Data)
		{
			ICryptoTransform _decryptor=null;
			MemoryStream _memoryStream=null;
			CryptoStream _cryptoStream=null;
			byte[] _data=null;
			byte[] _encrypted=null;
			byte[] _IV=null;
			byte[] _plainText=null;
			string _deCryptedString=string.Empty;
			byte[] initialArray=null;
			int AlgorithmUsed=0;
			// Kept if the prefix names a number outside 0–14, since GetSymmetricAlgorithm then
			// leaves the field unchanged.
			_algorithm=new TripleDESCryptoServiceProvider();
			try
			{
				// Remove 2 bytes used to embed the Algorithm used. Convert the string into byte array for 
				//decryption.
				initialArray=Convert.FromBase64String(Data);
				// length − 3 + 1 is length − 2, everything after the digit bytes; input shorter
				// than two bytes gives a negative size and throws into the catch.
				_encrypted=new byte[initialArray.Length-3+1];
				Array.Copy(initialArray,2,_encrypted,0,_encrypted.Length);			
				// The two bytes are joined as characters, so 48 and 55 give "07" and the number 7;
				// non-digit bytes make Parse throw.
				AlgorithmUsed=Int32.Parse(Convert.ToChar(initialArray[0])+Convert.ToChar(initialArray[1]).ToString());
				_data=SelectAlgorithm(AlgorithmUsed);	   //Find the Key
				// Must precede the IV removal: the IV length passed below comes from this fresh
				// instance's default block size (8 bytes for RC2 and TripleDES, 16 for Rijndael),
				// the same length GenerateIV produced in Encrypt.
				GetSymmetricAlgorithm(AlgorithmUsed);
							
				//Remove the IV and get the data in the format in which it was actually encrypted.
				//This can later be decrypted as the key and IV are a part of symmetric algo 
				//and is in sync with data.	
				_plainText=RemoveInitialisationVector(ref _encrypted,_algorithm.IV.Length,ref _IV);
				_algorithm.Key=_data;
				_algorithm.Mode=CipherMode.CBC;
				_algorithm.IV=_IV;
				_decryptor=_algorithm.CreateDecryptor(_algorithm.Key,_algorithm.IV);
				_memoryStream=new MemoryStream();
				_memoryStream.Position=0;
				_cryptoStream=new CryptoStream(_memoryStream,_decryptor,CryptoStreamMode.Write);
				_cryptoStream.Write(_plainText,0,_plainText.Length);
				_cryptoStream.Flush();
				// A wrong key or damaged data typically surfaces here as a padding
				// CryptographicException, giving an empty result.
				_cryptoStream.FlushFinalBlock();
				_deCryptedString=System.Text.Encoding.Unicode.GetString(_memoryStream.ToArray());
				
				_cryptoStream.Close();
				_memoryStream.Close();
			}
			catch(CryptographicException )
			{
				//In case of any errors in the cryptographic operation, _deCryptedString is initialized 
				//with string.empty and later some actions can be performed in the calling method.
			}
			catch(Exception )
			{
				//In case of any errors in the Decryption, _deCryptedString is initialized 
				//with string.empty and later some actions can be performed in the calling method.
			}
			finally
			{
				if(_memoryStream!=null)
				{
					_memoryStream.Close();
				}
				if(_decryptor!=null)
				{
					_decryptor.Dispose();
				}
			}
			return _deCryptedString;
		}

		/// <summary>
		/// This method inserts the Initialization Vector into the encrypted data.
		/// </summary>
		/// <param name="EncryptedDataRef">Encrypted Data.<see cref="byte"/></param>
		/// <param name="InitialisationVectorRef">IV.<see cref="byte"/></param>
		/// <returns>Encrypted Data array.<see cref="byte"/></returns>
		///<Summary>This method inserts the IV at a random position in the encrypted data so that no
		/// idea is provided to the user regarding the occurence of the IV.</Summary>
		private byte[] InsertInitialisationVector(ref byte[] EncryptedDataRef, ref byte[] InitialisationVectorRef)
		{
			//Get the length of initialization vector in the physical length of an array.
			int initialisationVectoryLength=InitialisationVectorRef.Length;	
			string randomPosition=null;

			Random random=new Random(DateTime.UtcNow.TimeOfDay.Milliseconds);

			//Establish the starting position of insertion of IV.
			int startPosition=_startPosition;	
			// Room for the ciphertext, one slot per IV byte and two digit slots after every IV
			// byte but the last: cipher + n + 2(n−1). With 16 cipher bytes and an 8-byte IV that
			// is 38.
			byte[] newByteArray=new byte[EncryptedDataRef.Length+(initialisationVectoryLength*3-3)+1];
			int traverseIVArray=0;
			int maxValue=0;					
			ArrayList positions=new ArrayList((initialisationVectoryLength*3-3));
			int traverseEncryptedArray=0;
			try
			{
				// Bounds the first gap so n+1 gaps still fit; for the 38-byte example (38−4)/9 =
				// 3, and Next(1,3) excludes 3, giving 1 or 2. If maxValue drops below 1, Next
				// throws and the catch returns null.
				maxValue=(newByteArray.Length-startPosition)/(initialisationVectoryLength+1);
				// Make sure that each random number generated lies within a two digit range.
				if(maxValue>99)
				{
					maxValue=99;
				}
				//Generate a random number in string format with a minimum length of two bytes.
				randomPosition=random.Next(1,maxValue).ToString().PadLeft(2,'0');

				//Loop through the length of IV
				while(initialisationVectoryLength>0)
				{	
					//check if the IV has been inserted atleast once
					if(startPosition!=_startPosition)
					{
						// Each later IV byte lands randomPosition bytes after the previous second
						// digit slot, since startPosition was not advanced past it; digits at 5
						// and 6 with gap 02 put the next IV byte at 8. The new bound divides the
						// remaining room by the IV bytes left.
						startPosition+=Int32.Parse(randomPosition);
						maxValue=(newByteArray.Length-startPosition)/initialisationVectoryLength;
						// Make sure that each random number generated lies within a two digit range.
						if(maxValue>99)
						{
							maxValue=99;
						}
						//Generate a random number in string format with a minimum length of two bytes.
						randomPosition=random.Next(1,maxValue).ToString().PadLeft(2,'0');
					}							

					//First byte location will contain one byte of IV.
					newByteArray[startPosition]=InitialisationVectorRef[traverseIVArray];
					// Every used slot is recorded so the fill loop skips it.
					positions.Add(startPosition);
					startPosition++;
				
					//Second and third byte location will contain two bytes of random number.
					if(initialisationVectoryLength!=1)
					{
						// The gap is stored as two ASCII digit characters, e.g. "02" as 48 and 50,
						// which RemoveInitialisationVector reads back to find the next IV byte.
						// The last IV byte gets no digits, so the gap drawn for it is never
						// written.
						newByteArray[startPosition]=Convert.ToByte(randomPosition[0]);
						positions.Add(startPosition);
						startPosition++;
						newByteArray[startPosition]=Convert.ToByte(randomPosition[1]);
						positions.Add(startPosition);

					}
					//Decrement the IV length by one which determines the length of loop.
					initialisationVectoryLength--;
					traverseIVArray++;
				}
				// After inserting all the IV, populate the remaining array locations with the encrypted data.
				for(traverseIVArray=0;traverseIVArray<newByteArray.Length;traverseIVArray++)
				{
					// The unrecorded slots number exactly the ciphertext length and take its bytes
					// in order. Contains compares the boxed ints by value.
					if(positions.Contains(traverseIVArray)==false)
					{
						newByteArray[traverseIVArray]=EncryptedDataRef[traverseEncryptedArray];
						traverseEncryptedArray++;
					}
				}
			}
			catch(Exception )
			{
				// Any failure, such as an index past the array end, yields null for Encrypt to
				// handle.
				newByteArray=null;
			}
			return newByteArray;
		}

        /// <summary>
        /// This method removes the Initialization Vector and returns the encrypted data for decryption.
        /// </summary>
        /// <param name="EncryptedDataRef">Encrypted Data.<see cref="byte"/></param>
        /// <param name="InitialisationVectorLength">IV length.</param>
        /// <param name="InitialisationVectorRef">IV.<see cref="byte"/></param>
        /// <returns>Encrypted Data array.<see cref="byte"/></returns>
        ///<Summary>This method removes the IV from the encrypted data and returns the encrypted
        /// data so that it is able to decrypt normally.</Summary>
        private byte[] RemoveInitialisationVector(ref byte[] EncryptedDataRef, int InitialisationVectorLength, ref byte[] InitialisationVectorRef)
        {
            //Get the length of the encrypted array
            int encryptedDataLength = EncryptedDataRef.Length;
            //Remove the length of the IV multiplied by three and any other positions encrypted data occured.
            //The IV is represented by three bytes in the array i.e. one character of IV is represented by
            //three bytes. However the last has only one byte for IV as it doesnt have any random data following
            //it.
            byte[] cipherText = new Byte[EncryptedDataRef.Length - (InitialisationVectorLength * 3 - 3) - 2 + 1];

            //Indicates the starting position of the IV.
            int startPosition = _startPosition;
            StringBuilder temp = new StringBuilder();
            ArrayList positions = new ArrayList(InitialisationVectorLength * 3 - 3);
            int traverse = 0;
            int traverseCipherText = 0;
            // The last IV byte is read without digit slots, mirroring the insert layout.
            int limit = InitialisationVectorLength - 1;
            try
            {
                // Replaces the caller's array through ref; Decrypt passes null and receives the IV
                // here.
                InitialisationVectorRef = new byte[InitialisationVectorLength];
                for (traverse = 0; traverse <= limit; traverse++)
                {
                    InitialisationVectorRef[traverse] = EncryptedDataRef[startPosition];
                    positions.Add(startPosition);
                    startPosition++;
                    if (traverse != limit)
                    {
                        temp.Append(Convert.ToChar(EncryptedDataRef[startPosition]));
                        positions.Add(startPosition);
                        startPosition++;
                        temp.Append(Convert.ToChar(EncryptedDataRef[startPosition]));
                        positions.Add(startPosition);
                        // Jumps from the second digit slot by the stored gap to exactly where
                        // InsertInitialisationVector put the next IV byte; non-digit bytes make
                        // Parse throw and the method return null.
                        startPosition += Int32.Parse(temp.ToString());
                        temp.Remove(0, temp.Length);
                    }
                }

                // Copies every unrecorded slot in order, restoring the ciphertext; the output
                // length (input − 3n + 2) matches this count only when n equals the IV length used
                // at insertion.
                for (traverse = 0; traverse < encryptedDataLength; traverse++)
                {
                    if (positions.Contains(traverse) == false)
                    {
                        cipherText[traverseCipherText] = EncryptedDataRef[traverse];
                        traverseCipherText++;
                    }
                }
            }
            catch (Exception)
            {
                // On null, Decrypt's Write throws and its catch yields an empty string.
                cipherText = null;
            }

            return cipherText;
        }
	}
}
