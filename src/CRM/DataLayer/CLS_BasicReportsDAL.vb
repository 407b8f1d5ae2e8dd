' Builds SQL text for the CRM basic reports, and in one case runs DDL against the system database.
' The activity and contact methods first resolve physical table names through GetHeaderTableName
' and reject any that come back empty. They then compose the query with a StringBuilder and return
' it for the caller to run. GetCompanyContactsViewScript creates or alters VIEW_COMPANYCONTACTS,
' and the three company listings select from that view by its column aliases, so it must exist in
' the database before their scripts are run. Every method catches any failure, writes a Spanish
' message to the console and throws a new exception carrying that message.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer


Namespace CRM.DataLayer
''' <summary>
''' Shared helpers that build the query text for the basic reports. No instance state is kept;
''' table names are resolved again on each call.
''' </summary>
Public Class CLS_BasicReportsDAL

    ''' <summary>
    ''' Name of the view that GetCompanyContactsViewScript creates and that the company listings
    ''' read. The INFORMATION_SCHEMA.VIEWS lookup compares it against the stored name.
    ''' </summary>
    Private Shared TABLE_COMPANYCONTACT As String = "VIEW_COMPANYCONTACTS"

#Region " REPORTS "

#Region " ACTIVITIES "
    ''' <summary>
    ''' Returns query text that lists activities whose link row in MINETRA_ACTIVITIES_X_STATES has
    ''' status 1, together with the company name and the state name.
    ''' </summary>
    Public Shared Function GetPendingActivitiesReportScript() As String
        Dim strScript As String
        Dim ACTIVITIES As String
        Dim STATES As String
        Dim ORGCOMPANY As String

        Try
            ' All three names are resolved before any is checked. When several are missing, the
            ' error names the first empty one in the order Activity, Status, Company.
            ACTIVITIES = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Activity)
            STATES = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Status)
            ORGCOMPANY = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Company)
            ' This throw happens inside the Try, so the caller sees it wrapped. The result is
            ' "Ocurrio un error al obtener el script para obtener las actividades pendientes: No
            ' se encontró la tabla asociada al libro ..", with the book value where the dots
            ' begin.
            If String.IsNullOrEmpty(ACTIVITIES) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Activity))
            End If
            If String.IsNullOrEmpty(STATES) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Status))
            End If
            If String.IsNullOrEmpty(ORGCOMPANY) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Company))
            End If
            Dim builder As New System.Text.StringBuilder
            builder.AppendLine(String.Format("SELECT a.{0} AS NOMBRE ", DefaultBooks.Activity.NameField))
            builder.AppendLine(String.Format(",a.{0} AS FICHA ", "IDACTIVITY"))
            builder.AppendLine(String.Format(",d.{0} AS ACTIVIDAD ", DefaultBooks.State.NameField))
            ' d.IDSTATUS equals b.IDSTATUS through the join, and the filter fixes b.IDSTATUS at 1,
            ' so the STATUS column is 1 on every row of this report.
            builder.AppendLine(String.Format(",c.{0} AS EMPRESA ,d.{1} AS STATUS ", "NOMBREORGCOMPANY", "IDSTATUS"))
            ' The placeholders are out of order: {0} is the activities table a, {2} the company
            ' table c and {1} the states table d. Reordering the Format arguments would put the
            ' wrong table behind an alias. The inner joins drop activities that lack a link row, a
            ' company row or a state row.
            builder.AppendLine(String.Format("FROM {0} a INNER JOIN MINETRA_ACTIVITIES_X_STATES b ON a.IDACTIVITY=b.IDACTIVITY INNER JOIN {2} c ON b.IDORGCOMPANY=c.IDORGCOMPANY INNER JOIN {1} d ON b.IDSTATUS = d.IDSTATUS WHERE b.IDSTATUS = 1", ACTIVITIES, STATES, ORGCOMPANY))
            strScript = builder.ToString
            Return strScript

        Catch ex As Exception
            ' Only the message text of the caught exception is carried into the new one, prefixed
            ' with the report description.
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener las actividades pendientes: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function

    ''' <summary>
    ''' Returns query text for activities whose link row has status 2. Each row holds a concatenated
    ''' person name, the activity id and the activity end date.
    ''' </summary>
    Public Shared Function GetCompletedActivitiesReportScript() As String
        Dim strScript As String
        Dim ACTIVITIES As String
        Dim STATES As String
        Dim ORGCOMPANY As String

        Try
            ACTIVITIES = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Activity)
            STATES = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Status)
            ORGCOMPANY = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Company)
            If String.IsNullOrEmpty(ACTIVITIES) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Activity))
            End If
            If String.IsNullOrEmpty(STATES) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Status))
            End If
            If String.IsNullOrEmpty(ORGCOMPANY) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Company))
            End If
            Dim builder As New System.Text.StringBuilder
            ' CONCAT treats NULL as an empty string, so missing name parts leave extra spaces.
            ' Parts A, NULL, B, NULL give "A  B ".
            builder.AppendLine("SELECT CONCAT(a.PRIMER_NOMBRE, ' ', a.SEGUNDO_NOMBRE, ' ', a.PRIMER_APELLIDO, ' ', a.SEGUNDO_APELLIDO) AS NOMBRE ")
            builder.AppendLine(String.Format(",a.{0} AS FICHA ", "IDACTIVITY"))
            ' The states join d adds no column, but as an inner join it still drops link rows
            ' whose IDSTATUS has no row in the states table. FECHA_ACTIVIDAD_FIN has no alias, so
            ' it keeps its own name in the result.
            builder.AppendLine(String.Format(",a.FECHA_ACTIVIDAD_FIN FROM {0} a INNER JOIN MINETRA_ACTIVITIES_X_STATES b ON a.IDACTIVITY=b.IDACTIVITY INNER JOIN {1} d ON b.IDSTATUS = d.IDSTATUS WHERE b.IDSTATUS = 2", ACTIVITIES, STATES))
            strScript = builder.ToString
            Return strScript
        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener las actividades completadas: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function

    ''' <summary>
    ''' Returns query text for pending activities, status 1, with the executive stored on each
    ''' activity and the company name.
    ''' </summary>
    Public Shared Function GetPendingsByExecutivesReportScript() As String
        Dim strScript As String
        Dim ACTIVITIES As String
        Dim STATES As String
        Dim ORGCOMPANY As String
        Try
            ACTIVITIES = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Activity)
            STATES = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Status)
            ORGCOMPANY = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Company)
            If String.IsNullOrEmpty(ACTIVITIES) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Activity))
            End If
            If String.IsNullOrEmpty(STATES) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Status))
            End If
            If String.IsNullOrEmpty(ORGCOMPANY) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Company))
            End If
            Dim builder As New System.Text.StringBuilder
            builder.AppendLine(String.Format("SELECT a.{0} AS NOMBRE ", DefaultBooks.Activity.NameField))
            builder.AppendLine(String.Format(",a.{0} AS FICHA ", "IDACTIVITY"))
            builder.AppendLine(String.Format(",a.{0} AS EJECUTIVO ", "EJECUTIVO"))
            builder.AppendLine(String.Format(",d.{0} AS EMPRESA ,b.{1} AS STATUS ", "NOMBREORGCOMPANY", "IDSTATUS"))
            ' The status filter sits in the ON clause rather than a WHERE, which yields the same
            ' rows for an inner join. STATUS is read from link row b, so it is always 1 here.
            builder.AppendLine(String.Format("FROM {0} a INNER JOIN MINETRA_ACTIVITIES_X_STATES  b ON a.IDACTIVITY=b.IDACTIVITY INNER JOIN {1}  d ON  b.IDORGCOMPANY = d.IDORGCOMPANY AND b.IDSTATUS=1 ", ACTIVITIES, ORGCOMPANY))
            strScript = builder.ToString
            Return strScript

        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener las actividades pendientes por ejecutivo: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function
#End Region

#Region " CONTACTS "

    ''' <summary>
    ''' Despite its name, this method executes DDL against the system connection string. It returns
    ''' the ExecuteNonQuery result converted to a string, not the script text.
    ''' </summary>
    Public Shared Function GetCompanyContactsViewScript() As String
        Dim strheaderTable As String, strheaderState As String, strheaderOrgCompany As String, strheaderPerson As String, strheaderContact As String
        Dim strCreate As String
        Try
            ' Obtenemos la tabla de los libros.
            strheaderTable = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.CompanyContact)
            strheaderState = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Status)
            strheaderOrgCompany = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Company)
            strheaderPerson = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Person)
            strheaderContact = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Contact)
            If String.IsNullOrEmpty(strheaderTable) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.CompanyContact))
            End If

            If String.IsNullOrEmpty(strheaderState) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Status))
            End If

            If String.IsNullOrEmpty(strheaderOrgCompany) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Company))
            End If

            If String.IsNullOrEmpty(strheaderPerson) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Person))
            End If
            If String.IsNullOrEmpty(strheaderContact) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Contact))
            End If

            ' The existence check decides the verb because CREATE VIEW fails when the view already
            ' exists and ALTER VIEW fails when it is absent. The first call therefore creates the
            ' view, and every later call redefines it.
            Dim builderExists As New System.Text.StringBuilder
            ' The scalar is always 1 or 0.
            builderExists.AppendLine(String.Format("SELECT CASE WHEN EXISTS (SELECT 1 FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME = '{0}') ", TABLE_COMPANYCONTACT))
            builderExists.AppendLine("THEN 1 ")
            builderExists.AppendLine("ELSE 0 END ")
            ' The check and the DDL below use the same SystemConnectionString, so both look at the
            ' same database.
            If CInt(SQLDisconectedSchema.ExecuteScalar(builderExists.ToString, PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)) = 1 Then
                strCreate = "ALTER VIEW"
            Else
                strCreate = "CREATE VIEW"
            End If

            Dim builder As New System.Text.StringBuilder
            ' On a database without the view this produces "CREATE VIEW VIEW_COMPANYCONTACTS AS".
            builder.AppendLine(String.Format("{0} {1} AS ", strCreate, TABLE_COMPANYCONTACT))
            ' The nombre column is read from the person table p using the name field of the
            ' Activity book.
            builder.AppendLine(String.Format("SELECT cc.{0}, p.{1} AS nombre, cc.{2} ", "IDSTATUS", DefaultBooks.Activity.NameField, "IDCOMPANYCONTACT"))
            builder.AppendLine(String.Format(",cc.{0} AS {1}, st.{2} AS status ", "NOMBRECARGO", "cargo", DefaultBooks.State.NameField))
            ' The placeholders are out of order: {2} is NOMBREORGCOMPANY, {0} is empresa and {1}
            ' is IDSTATUS, which gives "o.NOMBREORGCOMPANY AS empresa, o.IDSTATUS AS
            ' status_empresa". The company listings filter and order by the aliases empresa, cargo
            ' and status_empresa, so renaming any of them breaks those scripts.
            builder.AppendLine(String.Format(",o.{2} AS {0}, o.{1} AS status_empresa ", "empresa", "IDSTATUS", "NOMBREORGCOMPANY"))
            builder.AppendLine(String.Format(",p.{0} AS {1} ", "TELEFONOPERSONA", "telefono"))
            builder.AppendLine(String.Format(",p.{0} AS {1}, c.{2} AS contacto ", "MAILPERSONA", "mail", "CODIGOCONTACTO"))
            builder.AppendLine(String.Format("FROM {0} o ", strheaderOrgCompany))
            ' Company contacts with a null IDSTATUS are left out of the view.
            builder.AppendLine(String.Format("INNER JOIN {0} cc ON cc.{1} = o.{1} AND cc.{2} IS NOT NULL ", strheaderTable, "IDORGCOMPANY", "IDSTATUS"))
            builder.AppendLine(String.Format("INNER JOIN {0} p ON p.{1} = cc.{2} ", strheaderPerson, "IDPERSONA", "IDPERSONACONTACTO"))
            ' Here the state table is keyed by IDESTADO and matched against the contact's
            ' IDSTATUS.
            builder.AppendLine(String.Format("INNER JOIN {0} st ON st.{1} = cc.IDSTATUS ", strheaderState, "IDESTADO"))
            ' A contact row joins only when both its IDSTATUS and its IDCONTACT match the company
            ' contact row.
            builder.AppendLine(String.Format("INNER JOIN {0} c ON c.{1} = cc.{1} AND c.{2} = cc.{2} ", strheaderContact, "IDSTATUS", "IDCONTACT"))
            ' Companies with a null IDSTATUS are excluded, so status_empresa is never null in the
            ' view.
            builder.AppendLine(String.Format("WHERE o.{0} IS NOT NULL", "IDSTATUS"))

            Return CStr(SQLDisconectedSchema.ExecuteNonQuery(builder.ToString, PROCNASA.[GLOBAL].CONFIG.SystemConnectionString))
        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener el listado de contactos: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function

    ''' <summary>
    ''' Validates the Activity, Status and Company tables, then returns "SELECT * FROM" followed by
    ''' the table resolved for the Activity book.
    ''' </summary>
    Public Shared Function GetCompaniesAndContactsReportScript() As String
        Dim strScript As String, strheaderTable As String, strheaderState As String, strheaderOrgCompany As String
        Try
            ' Obtenemos la tabla de los libros.
            strheaderTable = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Activity)
            strheaderState = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Status)
            strheaderOrgCompany = eBOOK.DataLayer.Functions.GetHeaderTableName(DefaultBooks.None.Company)
            If String.IsNullOrEmpty(strheaderTable) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Activity))
            End If

            If String.IsNullOrEmpty(strheaderState) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Status))
            End If

            If String.IsNullOrEmpty(strheaderOrgCompany) Then
                Throw New Exception(String.Format("No se encontró la tabla asociada al libro {0}", DefaultBooks.None.Company))
            End If

            Dim builder As New System.Text.StringBuilder
            ' AppendLine puts a line break between FROM and the table name, and SQL reads the
            ' break as ordinary whitespace.
            builder.AppendLine("SELECT * FROM ")
            builder.AppendLine(String.Format("{0}", strheaderTable))
            strScript = builder.ToString
            Return strScript
        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener el reporte de contactos y empresas: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function

#End Region

#Region " COMPANIES "

    ''' <summary>
    ''' Reads VIEW_COMPANYCONTACTS directly without any table lookup, so
    ''' GetCompanyContactsViewScript must already have run against the target database.
    ''' </summary>
    Public Shared Function GetAllCompaniesReportScript() As String
        Dim strScript As String
        Try
            'Listado de todas las empresas.
            Dim builder As New System.Text.StringBuilder
            builder.AppendLine("SELECT * FROM ")
            builder.AppendLine(String.Format("{0}", TABLE_COMPANYCONTACT))
            ' Orders by the view alias empresa, which holds the company name.
            builder.AppendLine(String.Format("ORDER BY {0}", "empresa"))
            strScript = builder.ToString
            Return strScript
        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener el listado de empresas: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function

    ''' <summary>
    ''' Lists view rows whose job title contains the word EJECUTIVO, grouped by title and then by
    ''' company.
    ''' </summary>
    Public Shared Function GetCompaniesByExecutivesReportScript() As String
        Dim strScript As String
        Try
            Dim builder As New System.Text.StringBuilder
            builder.AppendLine("SELECT * FROM ")
            builder.AppendLine(String.Format("{0}", TABLE_COMPANYCONTACT))
            ' UPPER makes the match independent of case and collation, so "Ejecutivo Comercial"
            ' matches, and so does any title that merely contains the word. Rows with a null cargo
            ' never match, because LIKE on NULL is not true.
            builder.AppendLine("WHERE UPPER(cargo) LIKE '%EJECUTIVO%' ORDER BY cargo, empresa")
            strScript = builder.ToString
            Return strScript
        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener el listado de empresas por ejecutivo: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function

    ''' <summary>
    ''' Sorts by status_empresa, which is the company's IDSTATUS, and then by name. For example,
    ''' companies with status 1 come first in alphabetical order, followed by those with status 2.
    ''' </summary>
    Public Shared Function GetCompaniesByCoreBusinessReportScript() As String
        Dim strScript As String
        Try
            Dim builder As New System.Text.StringBuilder
            builder.AppendLine("SELECT * FROM ")
            builder.AppendLine(String.Format("{0}", TABLE_COMPANYCONTACT))
            builder.AppendLine("ORDER BY status_empresa, empresa")
            strScript = builder.ToString
            Return strScript
        Catch ex As Exception
            Dim stMsg = String.Format("Ocurrio un error al obtener el script para obtener el listado de empresas por giro de negocio: {0}.", ex.Message)
            Console.WriteLine(stMsg)
            Throw New Exception(stMsg)
        End Try
    End Function
#End Region

#End Region

End Class
End Namespace
