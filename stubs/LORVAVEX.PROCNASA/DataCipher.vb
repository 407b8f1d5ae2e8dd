' Stand-in for the maker's PROCNASA library: the one reversible cipher behind Funciones.Codifica_ /
' Decodifica_, BusinessLayer.CLS_Encryption and Components.CLS_AES. AES-256-CBC over UTF-8 text,
' Base64 output. Key and IV come from this stand-in's own passphrase; the cipher is deterministic
' (fixed IV) because the project searches stored values by encrypting the value it looks for
' (CLS_User / CLS_SuperUser FindBy) and writes with Codifica_ what it later compares with
' CLS_Encryption.Encrypt.
Imports System.Security.Cryptography
Imports System.Text

Friend Module DataCipher

    Private Const Passphrase As String = "CoreFoundation stand-in data cipher"

    Private Function NewAes() As Aes
        Dim cipher As Aes = Aes.Create()
        cipher.KeySize = 256
        cipher.Mode = CipherMode.CBC
        cipher.Padding = PaddingMode.PKCS7
        Using sha As SHA256 = SHA256.Create()
            cipher.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(Passphrase))
            Dim ivSource As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(Passphrase & "/iv"))
            Dim iv(15) As Byte
            Array.Copy(ivSource, iv, 16)
            cipher.IV = iv
        End Using
        Return cipher
    End Function

    ''' <summary>Encrypts text; Nothing and "" give "".</summary>
    Friend Function EncryptText(ByVal PlainText As String) As String
        If String.IsNullOrEmpty(PlainText) Then Return String.Empty
        Dim data As Byte() = Encoding.UTF8.GetBytes(PlainText)
        Using cipher As Aes = NewAes(), encryptor As ICryptoTransform = cipher.CreateEncryptor()
            Return Convert.ToBase64String(encryptor.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    ''' <summary>Decrypts what EncryptText gave; Nothing and "" give "". Anything else throws.</summary>
    Friend Function DecryptText(ByVal CipherText As String) As String
        If String.IsNullOrEmpty(CipherText) Then Return String.Empty
        Dim data As Byte() = Convert.FromBase64String(CipherText)
        Using cipher As Aes = NewAes(), decryptor As ICryptoTransform = cipher.CreateDecryptor()
            Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

End Module
