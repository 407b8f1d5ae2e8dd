' Loads help entries for a Crystal dashboard filter from the table resolved for
' "INF_AyudasTablerosCrystal", using the system connection string.
Namespace eBOOK.DataLayer.InternalBooks
  Public Class CLS_AyudaTableroslCrystalDAL
    Public Const BookName As String = "AyudaTablerosCrystal"

#Region "   Methods "

    Public Shared Function GetSimpleHelpTable(ByVal idfiltro As Integer) As DataTable

      Dim Result As DataTable

      Dim headerTableName As String

      Try

        headerTableName = GetHeaderTableName("INF_AyudasTablerosCrystal", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        If Not String.IsNullOrEmpty(headerTableName) Then


          ' Rows with the given idfiltro are kept together with rows whose idfiltro is NULL. SQL
          ' Server sorts NULLs last in DESC order, so for idfiltro 3 the rows with 3 come before
          ' the shared rows with NULL.
          Result = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT Id,consulta,title,tamanhox,tamanhoy
                                                                from {0}
                                                                where (idfiltro={1} or idfiltro is null)
                                                                Order By  {2} desc", headerTableName, idfiltro, "idfiltro"), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)


        Else

          ' The message names the table key, and the Catch below wraps it again as "Error:[...]".
          Throw New Exception(String.Format("No se encontro la tabla asociada a Libro:{0}", "INF_AyudasTablerosCrystal"))

        End If

      Catch ex As Exception

        Dim _Message As String = String.Format("Error:[{0}]", ex.Message)
        Console.WriteLine(_Message)
        Throw New Exception(_Message)

      End Try

      Return Result

    End Function

#End Region
  End Class
End Namespace
