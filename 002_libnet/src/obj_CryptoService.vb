Imports System
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Class that provide encrypt/decrypt methods using {Aes algorith + random 96 bits nonce +  Authetication Data [aad]}
''' </summary>
Public NotInheritable Class obj_CryptoService
    Implements IDisposable

    ''' <summary>
    ''' To detect redundant calls
    ''' </summary>
    Private _disposed As Boolean = False

    '' Variáveis privadas
    Private _Password As String
    Private _Salt As String
    ''' <summary>
    ''' Holds the 32-byte derived key, or Nothing after a failed derivation. With Nothing, AesGcm
    ''' throws and Encrypt/Decrypt return Nothing with the message.
    ''' </summary>
    Private _CryptoKey As Byte()

#Region "Constructor"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ivPassword"></param>
    ''' <param name="ivSalt"></param>
    Public Sub New(ivPassword As String, ivSalt As String)
        ' The Boolean from UpdateKey is dropped. An empty password or salt leaves no key, which
        ' IsValid reports.
        Call Me.UpdateKey(ivPassword, ivSalt)
    End Sub

#End Region

#Region "Deconstructor"
    Public Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Framework use this method to release the resource when ever it want. You have 
    ''' no idea when this method being called.But whenever it called it should releae 
    ''' all the external resource.And call the Dispose method of the base class
    ''' </summary>
    ''' <param name="disposing"></param>
    Private Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me._disposed Then
            ' Note disposing has been done.
            _disposed = True
        End If
    End Sub

#End Region

#Region "Geters/Seters"
    ''' <summary>
    ''' Setting Password or Salt does not derive a new key; encryption keeps using the key made in
    ''' the constructor.
    ''' </summary>
    Friend Property Password As String
        Get
            Return Me._Password
        End Get
        Set(value As String)
            Me._Password = value
        End Set
    End Property

    Friend Property Salt As String
        Get
            Return Me._Salt
        End Get
        Set(value As String)
            Me._Salt = value
        End Set
    End Property

#End Region

#Region "Methods"
    Public Function IsValid() As Boolean
        Try
            If String.IsNullOrWhiteSpace(Me._Password) Then Exit Try
            If String.IsNullOrWhiteSpace(Me._Salt) Then Exit Try
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Encripta um array de caracteres
    ''' </summary>
    ''' <param name="ivPlainText"></param>
    ''' <param name="iovErrorDescription"></param>
    ''' <returns>String</returns>
    Public Function EncryptData(ivPlainText As String, ByRef iovErrorDescription As String) As String
        ' Cleared first so a non-Nothing description always comes from this call. A Nothing
        ' plaintext makes GetBytes throw and is reported here.
        iovErrorDescription = Nothing
        Try
            ''Convert "Plain/Unencrypted Text>" to Byte array using UTF8 (this support UNICODE)
            Dim plaintextBytes As Byte() = Encoding.UTF8.GetBytes(ivPlainText)

            ''create random nonce
            Dim nonce = New Byte(11) {}
            ' A new random 12-byte nonce per call keeps a nonce from repeating under the same key,
            ' which GCM requires.
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                ''Fill the array with a random value.
                rng.GetBytes(nonce)
            End Using

            ''PlainTextBytes = EncryptedBytes
            Dim ciphertextbytes As Byte() = New Byte(plaintextBytes.Length - 1) {}
            ''AntiTampering Tag
            Dim tag As Byte() = New Byte(15) {}
            ''Authenticated Data
            Dim aad As Byte() = Nothing
            ''Encrypt
            Using oAes = New AesGcm(Me._CryptoKey)
                ''Constructor for Encryption
                oAes.Encrypt(nonce, plaintextBytes, ciphertextbytes, tag, aad)
            End Using

            ''Concat [nonce + tag + cipherText] to create the return array
            Dim returnvalue As Byte() = New Byte((nonce.Length) + (tag.Length) + (ciphertextbytes.Length) - 1) {}
            ' Layout is [12-byte nonce][16-byte tag][ciphertext, same length as the plaintext],
            ' and DecryptData reads exactly this layout. A 5-byte plaintext gives 33 bytes, or 44
            ' Base64 characters. No associated data is used on either side.
            System.Array.Copy(nonce, 0, returnvalue, 0, nonce.Length)
            System.Array.Copy(tag, 0, returnvalue, nonce.Length, tag.Length)
            System.Array.Copy(ciphertextbytes, 0, returnvalue, nonce.Length + tag.Length, ciphertextbytes.Length)

            ''Return Chiper Text Bytes Converted to Base64String
            Return Convert.ToBase64String(returnvalue)

        Catch ex As Exception
            ''Save last error
            iovErrorDescription = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Desencripta um array de caracteres
    ''' </summary>
    ''' <param name="ivCipherText">Chiper Text Bytes Converted to Base64String</param>
    ''' <param name="iovErrorDescription"></param>
    ''' <returns>String</returns>
    Public Function DecryptData(ivCipherText As String, ByRef iovErrorDescription As String) As String
        iovErrorDescription = Nothing
        Try
            ''Convert CipherText to CipherBytes
            Dim cipherbytes As Byte() = Convert.FromBase64String(ivCipherText)

            ''Split cipherBytes -> [nonce + tag + cipherText]
            Dim nonce As Byte() = New Byte(11) {}
            Dim tag As Byte() = New Byte(15) {}
            ' Total length minus the 28 header bytes. Input of exactly 28 bytes decrypts to "";
            ' shorter input throws and returns Nothing with the message.
            Dim ciphertext As Byte() = New Byte(cipherbytes.Length - nonce.Length - tag.Length - 1) {}
            ''Split cipherBytes -> [nonce + tag + cipherText]
            System.Array.Copy(cipherbytes, 0, nonce, 0, nonce.Length)
            System.Array.Copy(cipherbytes, nonce.Length, tag, 0, tag.Length)
            System.Array.Copy(cipherbytes, nonce.Length + tag.Length, ciphertext, 0, ciphertext.Length)

            'Descriptograbdo o texto
            Dim Decrypted As Byte() = New Byte(ciphertext.Length - 1) {}
            ''Authenticated Data
            Dim aad As Byte() = Nothing
            ''Decrypt
            Using oAes = New AesGcm(Me._CryptoKey)
                ''Constructor . void Decrypt(byte[] nonce, byte[] ciphertext, byte[] tag, byte[] plaintext, byte[] associatedData = null);
                oAes.Decrypt(nonce, ciphertext, tag, Decrypted, aad)
            End Using

            ''Return bytes to string
            Return Encoding.UTF8.GetString(Decrypted)

        Catch ex As CryptographicException
            ' A tag mismatch, from a wrong password or salt or from altered bytes, lands here, and
            ' no plaintext is returned.
            iovErrorDescription = ex.Message
        Catch ex As Exception
            iovErrorDescription = ex.Message
        End Try
        Return Nothing
    End Function
#End Region

#Region "Privates"
    ''' <summary>
    ''' Constructor for CyrptoKey array for encrypt/decrypt
    ''' </summary>
    ''' <param name="ivPassword"></param>
    ''' <param name="ivSalt"></param>
    ''' <returns>boolean</returns>
    Private Function UpdateKey(ivPassword As String, ivSalt As String) As Boolean
        Try
            ''Set "last" password and salt
            Me._Password = ivPassword
            ' Stored before validation, so IsValid reflects the last values given even when no key
            ' was made.
            Me._Salt = ivSalt

            ''Check for invalid input
            If String.IsNullOrWhiteSpace(ivPassword) Then Throw New ArgumentException("ivPassword = Nothing")
            If String.IsNullOrWhiteSpace(ivSalt) Then Throw New ArgumentException("ivSalt = Nothing")

            ''Converte o SALT para byte
            Dim saltBytes As Byte() = Encoding.UTF8.GetBytes(ivSalt)

            ' PBKDF2 with SHA-256 and 10000 iterations. The same password and UTF-8 salt always
            ' give the same 32-byte AES-256 key, so both sides must use identical strings.
            Using rfc2898 As New Rfc2898DeriveBytes(ivPassword, saltBytes, 10000, HashAlgorithmName.SHA256)
                ''Generate a byte array for 256bits key
                _CryptoKey = rfc2898.GetBytes(32)
            End Using

            Return True
        Catch ex As Exception

        End Try
        ''error => reset crypto key
        Me._CryptoKey = Nothing
        Return False
    End Function
#End Region

End Class
