' Stand-in for System.Security.Cryptography.AesGcm (.NET Core 3+), which net48 lacks. It hands on
' to BouncyCastle's GCM; the caller keeps its own byte layout (nonce | tag | ciphertext).
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Parameters

Namespace Global.System.Security.Cryptography

    ''' <summary>
    ''' Runs AES-GCM through BouncyCastle, joining ciphertext and tag before decrypting and
    ''' splitting them after encrypting. Unlike .NET's AesGcm, no key, nonce or tag length is
    ''' checked, and ciphertext and plaintext lengths are not compared.
    ''' </summary>
    Public NotInheritable Class AesGcm
        Implements IDisposable

        Private _Key As Byte()

        Public Sub New(ivKey As Byte())
            _Key = CType(ivKey.Clone(), Byte())
        End Sub

        Public Sub Encrypt(nonce As Byte(), plaintext As Byte(), ciphertext As Byte(), tag As Byte(), Optional associatedData As Byte() = Nothing)
            Dim output As Byte() = Run(True, nonce, plaintext, tag.Length, associatedData)
            Array.Copy(output, 0, ciphertext, 0, plaintext.Length)
            Array.Copy(output, plaintext.Length, tag, 0, tag.Length)
        End Sub

        ''' <summary>
        ''' Throws CryptographicException when the tag does not match, as the real class does.
        ''' </summary>
        Public Sub Decrypt(nonce As Byte(), ciphertext As Byte(), tag As Byte(), plaintext As Byte(), Optional associatedData As Byte() = Nothing)
            Dim input As Byte() = New Byte(ciphertext.Length + tag.Length - 1) {}
            Array.Copy(ciphertext, input, ciphertext.Length)
            Array.Copy(tag, 0, input, ciphertext.Length, tag.Length)
            Try
                Dim output As Byte() = Run(False, nonce, input, tag.Length, associatedData)
                Array.Copy(output, plaintext, output.Length)
            Catch ex As InvalidCipherTextException
                Throw New CryptographicException(ex.Message, ex)
            End Try
        End Sub

        Private Function Run(ivEncrypt As Boolean, ivNonce As Byte(), ivInput As Byte(), ivTagSize As Integer, ivAad As Byte()) As Byte()
            Dim cipher As New GcmBlockCipher(New AesEngine())
            cipher.Init(ivEncrypt, New AeadParameters(New KeyParameter(_Key), ivTagSize * 8, ivNonce, ivAad))
            Dim output As Byte() = New Byte(cipher.GetOutputSize(ivInput.Length) - 1) {}
            Dim len As Integer = cipher.ProcessBytes(ivInput, 0, ivInput.Length, output, 0)
            cipher.DoFinal(output, len)
            Return output
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Key IsNot Nothing Then Array.Clear(_Key, 0, _Key.Length)
        End Sub

    End Class

End Namespace
