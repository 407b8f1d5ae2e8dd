Namespace eBook.DataLayer.InternalBooks
    ''' <summary>The hidden strings of CLS_ProceduresDbDAL.</summary>
    Partial Public Class CLS_ProceduresDbDAL

        ''' <summary>
        ''' Hidden strings: the code's owner hid these texts behind numeric keys. p(n) gives the
        ''' key's decimal text unchanged, like the root class p's a(id); nothing here decodes them.
        ''' </summary>
        Private Shared Function p(ByVal n As Integer) As String
            Return LORVAVEX.MINETRA.CoreFoundation.p.a(n)
        End Function

    End Class
End Namespace
