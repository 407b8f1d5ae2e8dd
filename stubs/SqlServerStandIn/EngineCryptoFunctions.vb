' Stand-in for Microsoft SQL Server: ENCRYPTBYPASSPHRASE(passphrase, cleartext), registered in SQLite.
' The value is encrypted with AES-256 in CBC mode under a key derived from the passphrase (SHA-256 of
' its UTF-16 text) and a random IV; the varbinary holds a version mark, the IV and the cipher text.
' Text is encrypted as its nvarchar (UTF-16) bytes. NULL gives NULL.
Imports System.Security.Cryptography
Imports System.Text
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    <SqliteFunction(Name:="tsql_encryptbypassphrase", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class EncryptByPassphraseFunction
        Inherits SqliteFunction

        Private Shared ReadOnly Version As Byte() = {2, 0, 0, 0}

        Public Overrides Function Invoke(args() As Object) As Object
            If NullOrDb(args(0)) OrElse NullOrDb(args(1)) Then Return DBNull.Value
            Dim clear As Byte() = If(TypeOf args(1) Is Byte(), CType(args(1), Byte()), Encoding.Unicode.GetBytes(TextOf(args(1))))
            Using aes As Aes = Aes.Create()
                Using sha As SHA256 = SHA256.Create()
                    aes.Key = sha.ComputeHash(Encoding.Unicode.GetBytes(TextOf(args(0))))
                End Using
                aes.GenerateIV()
                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.PKCS7
                Using enc = aes.CreateEncryptor()
                    Dim cipher = enc.TransformFinalBlock(clear, 0, clear.Length)
                    Dim result(Version.Length + aes.IV.Length + cipher.Length - 1) As Byte
                    Version.CopyTo(result, 0)
                    aes.IV.CopyTo(result, Version.Length)
                    cipher.CopyTo(result, Version.Length + aes.IV.Length)
                    Return result
                End Using
            End Using
        End Function
    End Class

End Namespace
