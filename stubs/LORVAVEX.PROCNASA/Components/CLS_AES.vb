' Stand-in for the maker's PROCNASA library: Components.CLS_AES, AES encryption of stored values
' (the same cipher as BusinessLayer.CLS_Encryption, see DataCipher.vb).
Namespace Components

    Public NotInheritable Class CLS_AES

        Public Shared Function Encrypt(ByVal Text As String) As String
            Return DataCipher.EncryptText(Text)
        End Function

        Public Shared Function Decrypt(ByVal Text As String) As String
            Return DataCipher.DecryptText(Text)
        End Function

    End Class

End Namespace
