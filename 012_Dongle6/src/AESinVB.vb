''' <summary>
''' AES decryption of a text with a password, over the framework's AES. The key is the password's
''' SHA-256 hash cut to the key size; the text is Base64 of the 16-byte IV followed by the cipher
''' (CBC, PKCS7 padding) of the UTF-8 plain text.
''' </summary>
Friend Class AESinVB

    Public Enum KeySize
        Bits256 = 256
    End Enum

    Private ReadOnly Key() As Byte

    Public Sub New(ByVal Size As KeySize, ByVal Password As String)
        Using Sha As New System.Security.Cryptography.SHA256Managed
            Key = Sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Password))
        End Using
        ReDim Preserve Key(Size \ 8 - 1)
    End Sub

    Public Function Decrypt(ByVal Text As String) As String
        Dim Data() As Byte = Convert.FromBase64String(Text)
        Dim IV(15) As Byte
        Array.Copy(Data, IV, 16)
        Using Aes As New System.Security.Cryptography.AesManaged
            Using Decryptor As System.Security.Cryptography.ICryptoTransform = Aes.CreateDecryptor(Key, IV)
                Return System.Text.Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(Data, 16, Data.Length - 16))
            End Using
        End Using
    End Function

End Class
