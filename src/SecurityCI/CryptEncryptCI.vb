Imports System.Security.Cryptography

Namespace SecurityCI

    ''' <summary>
    ''' Protects the values the program stores in its settings (settings file, preferences,
    ''' cookies). The names are inverted: CryptString encrypts and EnCryptString decrypts.
    ''' AES-256-CBC with a random IV per value and an HMAC-SHA256 over IV and cipher text; the keys
    ''' are derived once from a fixed phrase, so values stay readable across restarts. The result
    ''' is Base64 text. An empty or missing value stays an empty string both ways.
    ''' </summary>
    Public Module CryptEncryptCI

        Private Const KeyPhrase As String = "ArchivePortal.StoredSettings.v1"
        Private ReadOnly KeySalt As Byte() = System.Text.Encoding.UTF8.GetBytes("archive-settings-salt")
        Private Const KeyIterations As Integer = 10000
        Private Const IvLength As Integer = 16
        Private Const MacLength As Integer = 32

        Private _encryptionKey As Byte()
        Private _macKey As Byte()
        Private ReadOnly _keyLock As New Object

        ''' <summary>
        ''' Encrypts plain text. Nothing and "" give "".
        ''' </summary>
        Public Function CryptString(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            EnsureKeys()

            Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes(value)
            Using alg As Aes = Aes.Create()
                alg.Mode = CipherMode.CBC
                alg.Padding = PaddingMode.PKCS7
                alg.Key = _encryptionKey
                alg.GenerateIV()
                Dim cipher As Byte()
                Using enc As ICryptoTransform = alg.CreateEncryptor()
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
                End Using

                Dim data(IvLength + cipher.Length + MacLength - 1) As Byte
                Buffer.BlockCopy(alg.IV, 0, data, 0, IvLength)
                Buffer.BlockCopy(cipher, 0, data, IvLength, cipher.Length)
                Dim mac As Byte() = ComputeMac(data, IvLength + cipher.Length)
                Buffer.BlockCopy(mac, 0, data, IvLength + cipher.Length, MacLength)
                Return Convert.ToBase64String(data)
            End Using
        End Function

        ''' <summary>
        ''' Decrypts what CryptString gave. Nothing and "" give "". Text that is not such a value
        ''' (not Base64, too short, or altered) throws a CryptographicException or FormatException.
        ''' </summary>
        Public Function EnCryptString(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            EnsureKeys()

            Dim data As Byte() = Convert.FromBase64String(value)
            If data.Length < IvLength + 16 + MacLength Then
                Throw New CryptographicException("The value is not an encrypted setting.")
            End If
            Dim cipherLength As Integer = data.Length - IvLength - MacLength
            Dim expected As Byte() = ComputeMac(data, IvLength + cipherLength)
            Dim diff As Integer = 0
            For i As Integer = 0 To MacLength - 1
                diff = diff Or (expected(i) Xor data(IvLength + cipherLength + i))
            Next
            If diff <> 0 Then
                Throw New CryptographicException("The encrypted setting has been altered or was made with another key.")
            End If

            Dim iv(IvLength - 1) As Byte
            Buffer.BlockCopy(data, 0, iv, 0, IvLength)
            Using alg As Aes = Aes.Create()
                alg.Mode = CipherMode.CBC
                alg.Padding = PaddingMode.PKCS7
                alg.Key = _encryptionKey
                alg.IV = iv
                Using dec As ICryptoTransform = alg.CreateDecryptor()
                    Dim plain As Byte() = dec.TransformFinalBlock(data, IvLength, cipherLength)
                    Return System.Text.Encoding.UTF8.GetString(plain)
                End Using
            End Using
        End Function

        Private Function ComputeMac(data As Byte(), count As Integer) As Byte()
            Using hmac As New HMACSHA256(_macKey)
                Return hmac.ComputeHash(data, 0, count)
            End Using
        End Function

        Private Sub EnsureKeys()
            If _macKey IsNot Nothing Then Return
            SyncLock _keyLock
                If _macKey IsNot Nothing Then Return
                Using kdf As New Rfc2898DeriveBytes(KeyPhrase, KeySalt, KeyIterations)
                    _encryptionKey = kdf.GetBytes(32)
                    _macKey = kdf.GetBytes(32)
                End Using
            End SyncLock
        End Sub

    End Module

End Namespace
