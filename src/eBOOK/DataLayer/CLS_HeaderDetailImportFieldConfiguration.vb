' Plain data holder pairing a configuration type with a source field and a target field.
Namespace eBOOK.DataLayer
Public Class CLS_HeaderDetailImportFieldConfiguration
    Public Property ConfigType As String
    Public Property SourceField As String
    Public Property TargetField As String
End Class
End Namespace
