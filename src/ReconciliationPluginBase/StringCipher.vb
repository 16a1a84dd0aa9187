Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.ReconciliationPluginBase
	''' <summary>
	''' AES with a key derived from a passphrase. The stored text is Base64 of salt, IV and cipher
	''' text: 108 characters for a 36-character password, so it fits nvarchar(128).
	''' </summary>
	Friend NotInheritable Class StringCipher
		''' <summary>
		''' The salt fills the first 16 bytes of the stored data, ahead of the IV.
		''' </summary>
		Private Const SaltSize As Integer = 16

		Public Shared Function Password() As String
			Return "Recon_GiftEventsVersion.PluginPassword"
		End Function

		''' <summary>
		''' A new random salt on each call gives a new key, and Aes.Create makes a random IV, so the
		''' same text encrypts differently every time.
		''' </summary>
		Public Shared Function Encrypt(ByVal plainText As String, ByVal passPhrase As String) As String
			Dim salt(SaltSize - 1) As Byte
			Using random = RandomNumberGenerator.Create()
				random.GetBytes(salt)
			End Using
			Using cipher = CreateAes(passPhrase, salt)
				Dim plain = Encoding.UTF8.GetBytes(plainText)
				' CBC with PKCS7 padding by default pads the text up to whole 16-byte blocks: a
				' 36-byte password becomes 48 bytes of cipher text.
				Dim encrypted = cipher.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
				Return Convert.ToBase64String(salt.Concat(cipher.IV).Concat(encrypted).ToArray())
			End Using
		End Function

		''' <summary>
		''' Reverses Encrypt. The salt rebuilds the key, the next 16 bytes are the IV, and the rest
		''' is the cipher text. A wrong passphrase or altered text usually makes TransformFinalBlock
		''' throw on bad padding.
		''' </summary>
		Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String) As String
			Dim data = Convert.FromBase64String(cipherText)
			Using cipher = CreateAes(passPhrase, data.Take(SaltSize).ToArray())
				cipher.IV = data.Skip(SaltSize).Take(cipher.IV.Length).ToArray()
				Dim start = SaltSize + cipher.IV.Length
				Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, start, data.Length - start))
			End Using
		End Function

		Private Shared Function CreateAes(ByVal passPhrase As String, ByVal salt As Byte()) As Aes
			Dim cipher = Aes.Create()
			' PBKDF2 with this constructor's default HMAC-SHA1 and 1000 iterations. Thirty-two
			' bytes make it AES-256. Changing the count, size or hash makes stored values
			' undecryptable.
			Using key = New Rfc2898DeriveBytes(passPhrase, salt, 1000)
				cipher.Key = key.GetBytes(32)
			End Using
			Return cipher
		End Function
	End Class
End Namespace
