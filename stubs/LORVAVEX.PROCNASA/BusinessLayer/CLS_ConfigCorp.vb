' Stand-in for the maker's PROCNASA library: the type of [GLOBAL].CONFIG_CORP (settings of the
' corporate DbMinetra database, set by the host).
Namespace BusinessLayer

    Public Class CLS_ConfigCorp
        Public Property DbMinetraConnectionString As String = String.Empty
        Public Property DbMinetraServer As String = String.Empty
        Public Property LicenseSerial As String = String.Empty
    End Class

End Namespace
