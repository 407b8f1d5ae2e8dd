' Supplies the year list for help lookups, read from the table resolved for "f_inf_label_list"
' with the system connection string.
Namespace eBOOK.DataLayer.InternalBooks

  Public Class CLS_AniosDAL

    Public Const BookName As String = "Anios"

#Region "   Methods "

    Public Shared Function GetSimpleHelpTable() As DataTable

      Dim Result As DataTable

      Dim headerTableName As String


      Try

        headerTableName = GetHeaderTableName("f_inf_label_list", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        ' Each year fills both id and name, with the newest year first.
        Result = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {0} as id, {0} as name FROM {1} ORDER BY {2} DESC", "anio", headerTableName, "anio"), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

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
