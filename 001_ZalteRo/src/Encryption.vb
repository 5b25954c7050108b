Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Password-based encryption: the file holds a 16-byte salt, the 16-byte IV, then the AES-256
''' (CBC, PKCS7) cipher text; the key is derived with PBKDF2 (SHA-1, 10000 rounds).
''' </summary>
Public NotInheritable Class Encryption
	Public Const Iterations As Integer = 10000

	Public Shared Async Function EncryptToFileAsync(source As Stream, path As String, password As String) As Task
		Dim salt(15) As Byte
		Using rng = RandomNumberGenerator.Create()
			rng.GetBytes(salt)
		End Using
		Using key As New Rfc2898DeriveBytes(password, salt, Iterations), aes As Aes = Aes.Create()
			aes.Key = key.GetBytes(32)
			aes.GenerateIV()
			Using output As New FileStream(path, FileMode.Create, FileAccess.Write)
				Await output.WriteAsync(salt, 0, salt.Length).ConfigureAwait(False)
				Await output.WriteAsync(aes.IV, 0, aes.IV.Length).ConfigureAwait(False)
				Using crypto As New CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write)
					Await source.CopyToAsync(crypto).ConfigureAwait(False)
				End Using
			End Using
		End Using
	End Function
End Class
