' Reads and writes per-project permission flags in tca_Permiso_Project, selected by the Iniciales
' value. The two readers return the same rows in different shapes: a Hashtable from Indice_Custom
' to the active flag, or a list of tuples holding the permission name, the active flag and the
' index. SaveProjectPermitions builds one SQL batch that rewrites each given flag and adds an
' audit row for it.
Imports System.Text
Imports LORVAVEX.PROCNASA
Namespace ABCP.DataLayer

Public Class CLS_ProjectPermit
    Public Property ConnectionString As String

    Public Sub New()
        ' When the global config is missing or its connection string is empty, ConnectionString
        ' stays Nothing.
        If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.PassConnectionString) Then ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.PassConnectionString
    End Sub

    Public Function GetProjectPermitions(ByVal Iniciales As String) As Hashtable
        Return GetCustomPermits(Iniciales)
    End Function

    Private Function GetCustomPermits(ByVal Iniciales As String) As Hashtable
        Dim ProjectPermitions As New Hashtable
        Dim Data As DataTable

        ' Single quotes are doubled because the value is placed inside a SQL string literal; for
        ' example, O'Neil becomes O''Neil.
        Data = DataAccess.SqlHelper.ExecuteDatatable(String.Format("select Activo, Indice_Custom from tca_Permiso_Project where Iniciales = '{0}'", Replace(Iniciales, "'", "''")), ConnectionString)

        If Data IsNot Nothing Then
            If Data.Rows.Count > 0 Then
                For Each dr As DataRow In Data.Rows
                    ' Entries are keyed by Indice_Custom, and a repeated value makes
                    ' Hashtable.Add throw. A NULL Activo is stored as False.
                    ProjectPermitions.Add(dr("Indice_Custom"), IIf(Not IsDBNull(dr("Activo")), dr("Activo"), False))
                Next
            End If
        End If

        Return ProjectPermitions
    End Function

    Public Function GetProjectPermitionsDbMinetra(ByVal Iniciales As String) As List(Of (permiso As String, activo As Boolean, indice As Integer))
        Dim ProjectPermitions As New List(Of (permiso As String, activo As Boolean, indice As Integer))
        Dim Data As DataTable

        Data = DataAccess.SqlHelper.ExecuteDatatable(String.Format("select Activo, Permiso, Indice from tca_Permiso_Project where Iniciales = '{0}'", Replace(Iniciales, "'", "''")), ConnectionString)

        If Data IsNot Nothing Then
            If Data.Rows.Count > 0 Then
                For Each dr As DataRow In Data.Rows
                    ' A NULL Activo becomes False and a NULL Indice becomes 99. Rows with repeated
                    ' values are all kept, unlike in the Hashtable reader.
                    ProjectPermitions.Add((dr("Permiso"), If(Not IsDBNull(dr("Activo")), dr("Activo"), False), If(Not IsDBNull(dr("Indice")), dr("Indice"), 99)))
                Next
            End If
        End If

        Return ProjectPermitions
    End Function

    Public Function SaveProjectPermitions(ByVal Iniciales As String, ByVal ProjectPermitions As Hashtable) As Boolean
        Dim Query As New StringBuilder

        ' Each key is read as an Integer, and each value is written as 1 when true and 0
        ' otherwise.
        For Each Index As Integer In ProjectPermitions.Keys
            ' Deleting before inserting leaves one row per Iniciales and Indice_Custom.
            Query.AppendLine(String.Format("delete from tca_Permiso_Project where Iniciales ='{0}' and Indice_Custom = {1}", Replace(Iniciales, "'", "''"), Index))
            Query.AppendLine(String.Format("insert into tca_Permiso_Project(Activo, Iniciales, Indice_custom) values ({0}, '{1}', {2})", IIf(ProjectPermitions.Item(Index), 1, 0), Replace(Iniciales, "'", "''"), Index))
            Query.AppendLine(String.Format(""))
            Query.AppendLine(String.Format("insert into tca_Permiso_Auditoria(Tipo_Objeto, Id_Objeto, Nivel, Significado, Usuario) values (4,'{0}',{1},'{2}',1)", Replace(Iniciales, "'", "''"), Index, IIf(ProjectPermitions.Item(Index), 1, 0)))
        Next

        ' All statements run in a single call. Any failure surfaces as an exception, so the method
        ' returns True only after the batch has run.
        DataAccess.SqlHelper.ExecuteNonQuery(Query.ToString, ConnectionString)

        Return True
    End Function

End Class

End Namespace
