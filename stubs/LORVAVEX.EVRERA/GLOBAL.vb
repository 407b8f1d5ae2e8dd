' Stand-in for the maker's EVRERA library: its [GLOBAL] module. CONFIG is the PROCNASA stand-in's
' [GLOBAL].CONFIG (one configuration object for both libraries).
Public Module [GLOBAL]

    Public Property CONFIG As Global.LORVAVEX.PROCNASA.BusinessLayer.CLS_Config99
        Get
            Return Global.LORVAVEX.PROCNASA.[GLOBAL].CONFIG
        End Get
        Set(value As Global.LORVAVEX.PROCNASA.BusinessLayer.CLS_Config99)
            Global.LORVAVEX.PROCNASA.[GLOBAL].CONFIG = value
        End Set
    End Property

End Module
