' Stand-in for the maker's PROCNASA library: BusinessLayer.CLS_Encryption, reversible encryption of
' stored data (AES-256 keyed by this stand-in's own passphrase, see DataCipher.vb).
Namespace BusinessLayer

    Public NotInheritable Class CLS_Encryption

        Public Shared Function Encrypt(ByVal Text As String) As String
            Return DataCipher.EncryptText(Text)
        End Function

        Public Shared Function Decrypt(ByVal Text As String) As String
            Return DataCipher.DecryptText(Text)
        End Function

        ''' <summary>Decrypts an AES-256 value written by Encrypt.</summary>
        Public Shared Function AES256_Decrypt(ByVal Text As String) As String
            Return DataCipher.DecryptText(Text)
        End Function

    End Class

End Namespace
