' Lists the companies linked to one hotel by joining a hotel-company relation book with a company
' book. Both books are named by the Front-layer general configuration. The result is a raw
' DataTable ordered by company name. The company columns are renamed (IdEmpresa, ClaveEmpresa,
' Item_LocalEmpresa) so they don't clash with the relation's own columns.
Imports System.Text
Imports FRONTDAL = LORVAVEX.MINETRA.CoreFoundation.Front.DataLayer
Imports LORVAVEX.EVRERA

Namespace CRM.DataLayer
    Public Class CLS_HotelCompanyDAL
        Public Shared Function GetLocalHotelCompanies(HotelId As Integer) As DataTable
            Try
                ' Rejecting zero and negative ids also means HotelId is a positive Integer when it
                ' is formatted straight into the WHERE clause below.
                If HotelId <= 0 Then Throw New Exception("Argument 'HotelId' can't be zero (0) or negative.")
                ' This is the Front data layer's configuration class, not the CRM one above; its
                ' two book ids name the company and relation books.
                With FRONTDAL.CLS_GeneralConfigDAL.GetEntityObject
                    Dim EstBook As String = eBOOK.DataLayer.Functions.GetHeaderTableName(.Tab_EstBookId)
                    Dim RelEstComBook As String = eBOOK.DataLayer.Functions.GetHeaderTableName(.Tabcia73BookId)
                    If Not String.IsNullOrEmpty(EstBook) AndAlso Not String.IsNullOrEmpty(RelEstComBook) Then
                        Dim SQLCmd As New StringBuilder
                        SQLCmd.Append(String.Format("SELECT Emp.{0} AS {1}, {2}", "icEstablecimiento", "IdEmpresa", "Emp.Nombre"))
                        SQLCmd.Append(String.Format(", {0}.{1} AS {2}", "Emp", "Clave", "ClaveEmpresa"))
                        SQLCmd.Append(String.Format(", {0}.{1} AS {2}", "R", "ClaveHotel", "ClaveHotel"))
                        SQLCmd.Append(String.Format(", {0}, {1}, {2}", "R.IdHotel", "R.Item_Local", "Emp.Item_Local AS Item_LocalEmpresa"))
                        SQLCmd.Append(String.Format(" FROM {0} R", RelEstComBook))
                        SQLCmd.Append(String.Format(" INNER JOIN {0} Emp On R.{1} = Emp.{2}", EstBook, "IdEmpresa", "icEstablecimiento"))
                        SQLCmd.Append(String.Format(" WHERE (R.{1} = {0})", HotelId, "IdHotel"))
                        SQLCmd.Append(" ORDER BY Emp.Nombre")
                        Return Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(SQLCmd.ToString, EVRERA.GLOBAL.CONFIG.SystemConnectionString)
                    Else
                        ' When both names are missing, the message reports the company book id,
                        ' because that one is checked first.
                        Throw New Exception(String.Format("No book {0} setted up to get the related Hotel-Companies", If(String.IsNullOrEmpty(EstBook), .Tab_EstBookId, .Tabcia73BookId)))
                    End If
                End With
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
    End Class
End Namespace
