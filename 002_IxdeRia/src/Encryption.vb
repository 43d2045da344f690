Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Friend NotInheritable Class Encryption
Private Shared passPhrase As [String] = "PassPhrasePlaceholder"
Private Shared saltValue As String = "SaltPlaceholder"
Private Shared hashAlgorithm As String = "MD5"
Private Shared passwordIterations As Integer = 5
' must be 16 bytes
Private Shared initVector As String = "IVPlaceholder000"
Private Shared keySize As Integer = 256

Private Sub New()
End Sub

Public Shared Function Encrypt(plaintext As [String]) As [String]
	' Convert strings defining encryption key characteristics into byte
	' arrays. Let us assume that strings only contain ASCII codes.
	' If strings include Unicode characters, use Unicode, UTF7, or UTF8
	' encoding.
	Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)

	Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

	' Convert our plaintext into a byte array.
	' Let us assume that plaintext contains UTF8-encoded characters.
	Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plaintext)

	' First, we must create a password, from which the key will be derived.
	' This password will be generated from the specified passphrase and
	' salt value. The password will be created using SHA1.
	' Password creation can be done in several iterations.
	Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations, HashAlgorithmName.SHA1)

	' Use the password to generate pseudo-random bytes for the encryption
	' key. Specify the size of the key in bytes (instead of bits).
	Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

	' Create uninitialized Aes encryption object.
	Dim symmetricKey As Aes = Aes.Create()

	' It is reasonable to set encryption mode to Cipher Block Chaining
	' (CBC). Use default options for other symmetric key parameters.
	symmetricKey.Mode = CipherMode.CBC

	' Generate encryptor from the existing key bytes and initialization
	' vector. Key size will be defined based on the number of the key
	' bytes.
	Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

	' Define memory stream which will be used to hold encrypted data.
	Dim memoryStream As New MemoryStream()

	' Define cryptographic stream which writes into the memory stream.
	Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)

	' Start encrypting.
	cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

	' Finish encrypting.
	cryptoStream.FlushFinalBlock()

	' Convert our encrypted data from a memory stream into a byte array.
	Dim cipherTextBytes As Byte() = New Byte(-1) {}
	Try
		cipherTextBytes = memoryStream.ToArray()
	Catch
	End Try
	' Release any resources held by the MemoryStream and CryptoStream
	Try
		memoryStream.Close()
	Catch
	End Try
	Try
		memoryStream.Dispose()
	Catch
	End Try
	Try
		cryptoStream.Close()
	Catch
	End Try
	Try
		cryptoStream.Dispose()
	Catch
	End Try
	' Convert encrypted data into a base64-encoded string.
	Dim cipherText As [String] = String.Empty
	If cipherTextBytes IsNot New Object(-1) {} Then
		cipherText = Convert.ToBase64String(cipherTextBytes)
	End If
	' Return encrypted string.
	Return cipherText
End Function

Public Shared Function Decrypt(cipherText As [String]) As [String]
	' Convert strings defining encryption key characteristics into byte
	' arrays. Let us assume that strings only contain ASCII codes.
	' If strings include Unicode characters, use Unicode, UTF7, or UTF8
	' encoding.
	Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)

	Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)

	' Convert our ciphertext into a byte array.
	Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)

	' First, we must create a password, from which the key will be 
	' derived. This password will be generated from the specified 
	' passphrase and salt value. The password will be created using
	' SHA1. Password creation can be done in
	' several iterations.
	Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations, HashAlgorithmName.SHA1)

	' Use the password to generate pseudo-random bytes for the encryption
	' key. Specify the size of the key in bytes (instead of bits).
	Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)

	' Create uninitialized Aes encryption object.
	Dim symmetricKey As Aes = Aes.Create()

	' It is reasonable to set encryption mode to Cipher Block Chaining
	' (CBC). Use default options for other symmetric key parameters.
	symmetricKey.Mode = CipherMode.CBC

	' Generate decryptor from the existing key bytes and initialization 
	' vector. Key size will be defined based on the number of the key 
	' bytes.
	Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

	' Define memory stream which will be used to hold encrypted data.
	Dim memoryStream As New MemoryStream(cipherTextBytes)

	' Define cryptographic stream which reads from the memory stream.
	Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

	' Since at this point we don't know what the size of decrypted data
	' will be, allocate the buffer long enough to hold ciphertext;
	' plaintext is never longer than ciphertext.
	Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}

	' Start decrypting. Read until the stream ends, as one read may return only part of it.
	Dim decryptedByteCount As Integer = 0
	Dim readByteCount As Integer = 0
	Dim readError As Exception = Nothing
	Try
		Do
			readByteCount = cryptoStream.Read(plainTextBytes, decryptedByteCount, plainTextBytes.Length - decryptedByteCount)
			decryptedByteCount += readByteCount
		Loop While readByteCount > 0
	Catch ex As Exception
		' A corrupted or wrongly keyed ciphertext is reported once the streams are released.
		readError = ex
	End Try
	' Release any resources held by the MemoryStream and CryptoStream
	Try
		memoryStream.Close()
	Catch
	End Try
	Try
		memoryStream.Dispose()
	Catch
	End Try
	Try
		cryptoStream.Close()
	Catch
	End Try
	Try
		cryptoStream.Dispose()
	Catch
	End Try
	If readError IsNot Nothing Then
		Throw readError
	End If
	' Convert decrypted data into a string. 
	' Let us assume that the original plaintext string was UTF8-encoded.
	Dim plainText As [String] = String.Empty
	If decryptedByteCount <> 0 Then
		plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
	End If
	' Return decrypted string.
	Return plainText
End Function
End Class
