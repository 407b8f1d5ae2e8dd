' Pairs an assembly field with a book field, tagged with a section type and documentation text;
' the three strings start out empty.
Imports Microsoft.VisualBasic
Imports System
Imports LORVAVEX.MINETRA.CoreFoundation.eBook

Namespace eBOOK.DataLayer
Public Class CLS_AppExtAssemblyBookField
    Public Property AssemblyField As String = String.Empty

    Public Property BookField As String = String.Empty

    Public Property SectionType As ModEnums.eSectionType

    Public Property FieldDocumentation As String = String.Empty

End Class
End Namespace
