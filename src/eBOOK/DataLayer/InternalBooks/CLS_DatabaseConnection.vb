' Reads, writes and searches database-connection records kept in an internal book, whose physical
' header table is looked up by book name before each query. The Id, program-and-section and
' example-based lookups each build a SELECT on that table and map every returned DataRow through
' the shared row mapper, so all readers share one column-to-property mapping. Insert and Update
' pass typed field lists to the shared book functions instead of writing SQL. GetConnectionString
' turns a loaded entity into a connection string. Most methods log errors to the console and
' rethrow, while Update reports failure by returning -1.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports System.Text

Namespace eBOOK.DataLayer.InternalBooks

    ''' <summary>
    ''' Column names in every query and field list come from NameOf on the entity's properties, so
    ''' renaming an entity property also renames the table column this code expects.
    ''' </summary>
    Public Class CLS_DatabaseConnection
        ''' <summary>
        ''' Book key passed to every header-table lookup and to the insert and update calls;
        ''' changing it points all methods at a different book.
        ''' </summary>
        Public Const BookName As String = "iDBConnection"
        ''' <summary>
        ''' Read only by the instance lookup by program and section; it stays Nothing when no system
        ''' connection string is configured.
        ''' </summary>
        Public Property ConnectionString As String = Nothing

        Public Sub New()

            ' Both checks are needed: without the first, a missing global configuration would
            ' throw here, and an empty configured string is treated the same as no configuration.
            If (PROCNASA.GLOBAL.CONFIG IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
                Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If

        End Sub


        ''' <summary>
        ''' Loads one record by Id through the globally configured connection, not through the
        ''' instance ConnectionString; returns Nothing when the header table name is missing or
        ''' blank or when no row matches.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Id As Long) As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo
            Dim ConnInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo = Nothing
            Dim HeaderTableName As String

            Dim dt As DataTable
            Try
                Dim DA As New CLS_MAESTRA()
                HeaderTableName = DA.GetHeaderTableName(CLS_DatabaseConnection.BookName)

                ' A Nothing or whitespace-only table name ends the lookup quietly with Nothing
                ' rather than an exception.
                If HeaderTableName IsNot Nothing Then
                    If (HeaderTableName.Trim <> String.Empty) Then
                        ' The Id is a Long, so it is formatted straight into the SQL as a number
                        ' without quotes; for Id 42 the clause reads "WHERE Id = 42".
                        dt = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = {2}", HeaderTableName, NameOf(ConnInfo.Id), Id), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                        ' Only the first row is mapped; if several rows share the Id, the rest are
                        ' ignored.
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            ConnInfo = GetEntityObject(dt.Rows(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors are written to the console and then rethrown, so callers still see the
                ' failure.
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try
            Return ConnInfo
        End Function


        ''' <summary>
        ''' Instance lookup that uses this object's ConnectionString both to resolve the header
        ''' table and to run the query, so a constructor that left it Nothing affects both steps.
        ''' </summary>
        Public Function GetEntityObject(ByVal ProgramName As String, ByVal SectionName As String) As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo
            Dim ConnInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo = Nothing
            Dim HeaderTableName As String
            Dim ConnString As String

            Dim dt As DataTable
            Try
                ' The lookup object receives this instance's connection string, unlike the Id
                ' lookup, which creates it with its own defaults.
                Dim DA As New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
                HeaderTableName = DA.GetHeaderTableName(CLS_DatabaseConnection.BookName)
                ConnString = ConnectionString

                If HeaderTableName IsNot Nothing Then
                    If (HeaderTableName.Trim <> String.Empty) Then
                        Dim SB As New StringBuilder

                        SB.AppendLine(String.Format("SELECT * FROM {0}", HeaderTableName))
                        ' A Nothing argument becomes an empty string and single quotes are doubled
                        ' so the value stays one SQL literal; a ProgramName of O'Hara is written
                        ' as 'O''Hara'.
                        SB.AppendLine(String.Format("WHERE {0} = '{1}'", NameOf(ConnInfo.ProgramName), If(ProgramName, String.Empty).Replace("'", "''")))
                        ' Both conditions must match; the appended lines join into one statement
                        ' with line breaks between the clauses.
                        SB.AppendLine(String.Format("AND {0} = '{1}'", NameOf(ConnInfo.ProgramSectionName), If(SectionName, String.Empty).Replace("'", "''"), NameOf(ConnInfo.Id)))

                        dt = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(SB.ToString, ConnString)

                        ' As in the Id lookup, the first matching row wins and no match returns
                        ' Nothing.
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            ConnInfo = Me.GetEntityObject(dt.Rows(0))
                        End If
                    End If

                End If

            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try
            Return ConnInfo
        End Function

        ''' <summary>
        ''' Maps a row to a new entity by reading columns named after the entity properties; a
        ''' column absent from the row makes the indexer throw, which is logged and rethrown.
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo

            Dim ConnInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo = Nothing

            Try
                ConnInfo = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo

                ' A Nothing row is rejected with an exception instead of yielding an empty entity.
                If Row IsNot Nothing Then
                    With ConnInfo
                        ' Id and DatabaseType keep the entity's default values when the column
                        ' holds DBNull, since CInt on DBNull would throw.
                        If Not IsDBNull(Row(NameOf(ConnInfo.Id))) Then
                            .Id = CInt(Row(NameOf(ConnInfo.Id)))
                        End If
                        ' Text columns need no DBNull check because DBNull.ToString yields an
                        ' empty string, so a null text column becomes "" after Trim.
                        .Database = Row(NameOf(ConnInfo.Database)).ToString.Trim
                        If Not IsDBNull(Row(NameOf(ConnInfo.DatabaseType))) Then
                            .DatabaseType = CInt(Row(NameOf(ConnInfo.DatabaseType)))
                        End If

                        .Password = Row(NameOf(ConnInfo.Password)).ToString.Trim
                        .ProgramName = Row(NameOf(ConnInfo.ProgramName)).ToString.Trim
                        .ProgramSectionName = Row(NameOf(ConnInfo.ProgramSectionName)).ToString.Trim
                        .Server = Row(NameOf(ConnInfo.Server)).ToString.Trim
                        .UserName = Row(NameOf(ConnInfo.UserName)).ToString.Trim
                    End With
                Else
                    Throw New Exception("Error al Obtener Conexion a Base de Datos, Valores Incorrectos")
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try
            Return ConnInfo
        End Function

        ''' <summary>
        ''' Writes every property except Id, leaving the key to the book insert routine; returns
        ''' whatever InsertinBook returns and rethrows on error.
        ''' </summary>
        Public Shared Function Insert(ByVal ConnInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo) As Integer
            Dim ReturnValue As Integer
            Try
                Dim ListFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With ConnInfo
                    ' Each value carries a field type, Texto or Numero, so the shared routine
                    ' knows how to format it; DatabaseType is sent as a number.
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Database), .Database, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.DatabaseType), .DatabaseType, ModEnums.FieldType.Numero))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Password), .Password, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.ProgramName), .ProgramName, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.ProgramSectionName), .ProgramSectionName, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Server), .Server, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.UserName), .UserName, ModEnums.FieldType.Texto))
                End With
                ReturnValue = Functions.InsertinBook(BookName, ListFieldValues, Nothing)
            Catch ex As Exception
                Console.WriteLine(String.Format("Se produjo el siguiente Error: {0}", ex.Message))
                Throw ex
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Unlike Insert, failures are not rethrown: the error is logged and -1 is returned, so
        ''' callers must check the result.
        ''' </summary>
        Public Shared Function Update(ByVal ConnInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo) As Long
            Dim ReturnValue As Long
            Try
                Dim ListFieldValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
                With ConnInfo
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Id), .Id, ModEnums.FieldType.Numero))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Database), .Database, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.DatabaseType), .DatabaseType, ModEnums.FieldType.Numero))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Password), .Password, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.ProgramName), .ProgramName, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.ProgramSectionName), .ProgramSectionName, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.Server), .Server, ModEnums.FieldType.Texto))
                    ListFieldValues.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues(NameOf(ConnInfo.UserName), .UserName, ModEnums.FieldType.Texto))
                End With
                ' Id appears both in the field list and as the separate record key, so the row to
                ' change is chosen by ConnInfo.Id.
                ReturnValue = Functions.UpdateinBook(BookName, ListFieldValues, Nothing, ConnInfo.Id)

            Catch ex As Exception
                Console.WriteLine(String.Format("Se produjo el siguiente Error: {0}", ex.Message))
                ' -1 is the only failure signal here; the exception itself is not passed on to the
                ' caller.
                ReturnValue = -1
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Builds a connection string from a loaded entity; only the SQL Server database type
        ''' produces one.
        ''' </summary>
        Public Shared Function GetConnectionString(ByVal ConnInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo) As String
            Dim ConnString As String = String.Empty
            Dim Type As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo.eDatabaseType
            Try
                If ConnInfo IsNot Nothing Then

                    With ConnInfo
                        Type = .DatabaseType
                        Select Case Type
                            Case CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo.eDatabaseType.SQL_Server
                                ConnString = PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(.Server, .UserName, .Password, .Database)

                            ' Any other database type falls through, and the method returns
                            ' String.Empty, so callers should test for an empty result.
                            Case Else
                                'Do Nothing

                        End Select
                    End With

                Else
                    ' A Nothing entity throws here, and the catch below rewraps that exception.
                    Throw New Exception("Objeto con Informacion de Conexion son Valores Nulos, verifique!")
                End If

            Catch ex As Exception
                Dim Message As String = String.Format("Se produjo el siguiente Error: {0}", ex.Message)
                Console.WriteLine(Message)
                ' The new exception keeps only the prefixed message; the original exception's type
                ' and its inner details are not carried over.
                Throw New Exception(Message)
            End Try

            Return ConnString
        End Function


        ''' <summary>
        ''' Query by example: each property that differs from a freshly constructed entity becomes
        ''' an AND-ed equality filter. Returns a list when rows match and Nothing when none do.
        ''' </summary>
        Public Shared Function FindBy(ByVal ConnString As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo) As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo)
            Dim dtResult As DataTable
            Dim HeaderTableName As String
            Dim WhereQuery As StringBuilder
            Dim listConnInfo As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo)
            Dim ConnEntity1, ConnEntity2 As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo
            Dim dr1 As DataRow

            Try

                If ConnString IsNot Nothing Then

                    ' Resolves the table through Functions rather than CLS_MAESTRA; a Nothing or
                    ' empty name leads to the exception in the Else branch.
                    HeaderTableName = Functions.GetHeaderTableName(CLS_DatabaseConnection.BookName)

                    If Not String.IsNullOrEmpty(HeaderTableName) Then

                        ' This new entity supplies the default values; a property equal to its
                        ' default (text compared trimmed and case-insensitively) is treated as not
                        ' specified and adds no filter.
                        ConnEntity2 = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo
                        WhereQuery = New System.Text.StringBuilder

                        With ConnString
                            ConnEntity1 = ConnString

                            If (ConnEntity1.Database.Trim.ToUpper <> ConnEntity2.Database.Trim.ToUpper) Then
                                ' The " AND " separator is added only once a filter already
                                ' exists, so the filters can be switched on in any combination.
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                ' Only the Database column name is wrapped in square brackets;
                                ' text values go through sqlEscape inside quotes, while numeric
                                ' ones are written without quotes.
                                WhereQuery.Append(String.Format("[{0}] = '{1}'", NameOf(ConnString.Database), PROCNASA.Funciones.sqlEscape(ConnEntity1.Database)))
                            End If

                            If (ConnEntity1.DatabaseType <> ConnEntity2.DatabaseType) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = {1}", NameOf(ConnString.DatabaseType), PROCNASA.Funciones.sqlEscape(ConnEntity1.DatabaseType)))
                            End If

                            If (ConnEntity1.Id <> ConnEntity2.Id) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = {1}", NameOf(ConnString.Id), PROCNASA.Funciones.sqlEscape(ConnEntity1.Id)))

                            End If

                            If (ConnEntity1.Password.Trim.ToUpper <> ConnEntity2.Password.Trim.ToUpper) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = '{1}'", NameOf(ConnString.Password), PROCNASA.Funciones.sqlEscape(ConnEntity1.Password)))
                            End If

                            If (ConnEntity1.ProgramName.Trim.ToUpper <> ConnEntity2.ProgramName.Trim.ToUpper) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = '{1}'", NameOf(ConnString.ProgramName), PROCNASA.Funciones.sqlEscape(ConnEntity1.ProgramName)))
                            End If

                            If (ConnEntity1.ProgramSectionName.Trim.ToUpper <> ConnEntity2.ProgramSectionName.Trim.ToUpper) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = '{1}'", NameOf(ConnString.ProgramSectionName), PROCNASA.Funciones.sqlEscape(ConnEntity1.ProgramSectionName)))
                            End If

                            If (ConnEntity1.Server.Trim.ToUpper <> ConnEntity2.Server.Trim.ToUpper) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = '{1}'", NameOf(ConnString.Server), PROCNASA.Funciones.sqlEscape(ConnEntity1.Server)))
                            End If


                            If (ConnEntity1.UserName.Trim.ToUpper <> ConnEntity2.UserName.Trim.ToUpper) Then
                                If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                                WhereQuery.Append(String.Format("{0} = '{1}'", NameOf(ConnString.UserName), PROCNASA.Funciones.sqlEscape(ConnEntity1.UserName)))
                            End If

                            ConnEntity1 = Nothing
                            ' This final filter keeps the WHERE clause from being empty when
                            ' nothing differs from the defaults. An entity with only ProgramName
                            ' set to Billing gives "ProgramName = 'Billing' AND Id IS NOT NULL";
                            ' an unchanged entity gives just "Id IS NOT NULL", matching every row
                            ' with an Id.
                            If (WhereQuery.ToString.Trim <> String.Empty) Then WhereQuery.Append(" AND ")
                            WhereQuery.Append(String.Format("{0} IS NOT NULL", NameOf(ConnString.Id)))
                        End With

                        ' Runs against the global system connection, not an instance connection
                        ' string.
                        dtResult = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}", HeaderTableName, WhereQuery.ToString), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                        If (dtResult IsNot Nothing) AndAlso (dtResult.Rows.Count > 0) Then
                            listConnInfo = New List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_DatabaseConnectionInfo)
                            ' Each row goes through the shared row mapper, so a mapping error
                            ' aborts the whole search.
                            For Each dr1 In dtResult.Rows
                                listConnInfo.Add(GetEntityObject(dr1))
                            Next dr1
                            ' Returning inside the Try hands back the filled list directly; with
                            ' no rows, control falls through to the final Return.
                            Return listConnInfo

                        End If
                    Else
                        ' The message names the book so the missing header table can be traced to
                        ' its configuration.
                        Throw New Exception(String.Format("No se pudo obtener el catalogo de caracteristicas del libro '{0}'", BookName))
                    End If

                Else
                    Throw New Exception("Objeto con Informacion de Conexion son Valores Nulos, verifique!")
                End If

            Catch ex As Exception
                Dim Message As String = String.Format("Se produjo el siguiente Error: {0}", ex.Message)
                Console.WriteLine(Message)
                ' As in GetConnectionString, callers receive a fresh exception carrying only the
                ' prefixed message.
                Throw New Exception(Message)
            End Try

            ' Reached only when the query returns Nothing or no rows; an empty list is never
            ' returned.
            Return Nothing
        End Function

    End Class

End Namespace
