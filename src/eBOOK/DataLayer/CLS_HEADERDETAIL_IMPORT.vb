' Persists and applies a mapping that copies rows from one pair of header/detail tables into
' another. An instance holds three book ids and a list of field rules, stored as one header row
' plus one detail row per rule. The constructor loads a saved mapping by key through GetConfig.
' Insert and Update write it back, taking the two storage table names from the first row of the
' GetConfigHeaderInsert query, while DeleteLogic, FindBy and GetSimpleReportTable resolve them
' from BookName. UpdateBook turns the rules into one transactional SQL batch that fills the import
' book's tables, and the data methods log failures to the console and rethrow them.
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions

Namespace eBOOK.DataLayer
Partial Public Class CLS_HEADERDETAIL_IMPORT
    Implements IMINETRA_DATA
#Region "Constructor"
    ''' <summary>
    ''' Building an instance with a key queries the database at once through GetConfig. Construction
    ''' throws when the configuration query returns nothing, and leaves the properties at their
    ''' defaults when no live header with that key has detail rows.
    ''' </summary>
    Public Sub New(Id As Integer)
        GetConfig(Id)
    End Sub
#End Region

#Region "Constantes"
    ''' <summary>
    ''' Passed as the book name to GetHeaderTableName and GetDetailTableName, and also used as the
    ''' prefix of the key column, so the SQL below reads and writes HdrDetImport_SistId.
    ''' </summary>
    Public Const BookName As String = "HdrDetImport_Sist"
#End Region

#Region "Atributos"
    ''' <summary>
    ''' Key of the stored header row. It is set only by GetConfig from the loaded row, never from
    ''' the constructor argument, so it stays 0 when nothing is found; Update and DeleteLogic match
    ''' on its absolute value.
    ''' </summary>
    Public Property Id As Integer
    ''' <summary>
    ''' Stored in the header's Actualizb_AtributoId column; UpdateBook resolves it to the table that
    ''' the imported header rows are read from.
    ''' </summary>
    Public Property HeaderBook As Integer
    ''' <summary>
    ''' Stored in Actualizb_FormatoCampoDinamicoId; UpdateBook resolves it through
    ''' GetHeaderTableName to the table that the imported detail rows are read from.
    ''' </summary>
    Public Property DetailBook As Integer
    ''' <summary>
    ''' Stored in Actualizb_LibroImportacionId. Its header and detail tables are where UpdateBook
    ''' writes, and its value stamps each imported header row's Actualizb_ImportacionId.
    ''' </summary>
    Public Property ImportBook As Integer
    ''' <summary>
    ''' Holds one entry per stored detail row, and ConfigType decides how UpdateBook uses
    ''' SourceField and TargetField. It stays Nothing until GetConfig finds rows.
    ''' </summary>
    Public Property FieldConfig As List(Of CLS_HeaderDetailImportFieldConfiguration)
#End Region


    Public Function Insert() As Integer Implements IMINETRA_DATA.Insert
        Dim Script As String = String.Empty
        Dim Resp As Integer
        Dim dt As DataTable
        Dim HeaderFieldReference As String = String.Empty
        Dim DetailFieldReference As String = String.Empty
        Dim Login As String = String.Empty
        Dim Fld As CLS_HeaderDetailImportFieldConfiguration
        Try
            ' Each failure branch below throws, so Insert returns a key only after the whole batch
            ' has run.
            If CONFIG IsNot Nothing AndAlso CONFIG.SystemConnectionString.Trim <> String.Empty Then
                ' The header table name comes from the CLS_FormatoCampoDinamico column of this
                ' query's first row, and the detail table name from the CLS_AtributoDinamico
                ' column.
                Script = GetConfigHeaderInsert
                dt = SqlHelper.ExecuteDatatable(Script, CONFIG.SystemConnectionString)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        HeaderFieldReference = dt.Rows(0).Item(CLS_FormatoCampoDinamico.ColumnName).ToString.Trim
                        DetailFieldReference = dt.Rows(0).Item(CLS_AtributoDinamico.ColumnName).ToString.Trim
                        ' The user column gets the initials, and only when a login is present;
                        ' otherwise it is stored as an empty string.
                        If gUsuario IsNot Nothing Then
                            If gUsuario.Login.Trim <> String.Empty Then
                                Login = gUsuario.Iniciales
                            End If
                        End If
                        If HeaderFieldReference.Trim <> String.Empty AndAlso DetailFieldReference.Trim <> String.Empty Then
                            ' NOCOUNT keeps the inserts' row-count messages out of the output, so
                            ' the final select is the batch's only result.
                            Script = "Set NOCOUNT on"
                            ' SCOPE_IDENTITY is read right after the header insert, so it holds
                            ' that row's identity and not one produced by a trigger or another
                            ' session.
                            Script &= vbCrLf & "insert into " & HeaderFieldReference & " (Actualizb_Usuario, Actualizb_AtributoId, Actualizb_FormatoCampoDinamicoId, Actualizb_LibroImportacionId) values ('" & sqlEscape(Login) & "', " & Me.HeaderBook & ", " & Me.DetailBook & ", " & Me.ImportBook & ")" & vbCrLf & "declare @HeaderId int = SCOPE_IDENTITY()"
                            If Me.FieldConfig IsNot Nothing AndAlso Me.FieldConfig.Count > 0 Then
                                For Each Fld In Me.FieldConfig
                                    If Fld IsNot Nothing Then
                                        With Fld
                                            Script &= vbCrLf & "insert into " & DetailFieldReference & " (" & BookName & "Id, Actualizb_Usuario, ConfigType, SourceField, TargetField) values (@HeaderId, '" & sqlEscape(Login) & "', '" & sqlEscape(.ConfigType) & "', '" & sqlEscape(.SourceField) & "', '" & sqlEscape(.TargetField) & "')"
                                        End With
                                    End If
                                Next
                            End If
                            ' Resp receives the new header's identity, which the detail rows carry.
                            Script &= vbCrLf & "Select @HeaderId"
                            Script &= vbCrLf & "Set NOCOUNT off"
                            ' The transaction is wrapped around the script only after all
                            ' statements are built, so one explicit transaction encloses both the
                            ' header insert and the detail inserts.
                            Script = "BEGIN TRANSACTION" & vbCrLf & Script & vbCrLf & "COMMIT TRANSACTION"
                            Resp = SqlHelper.ExecuteScalar(Script, CONFIG.SystemConnectionString)
                        Else
                            Console.WriteLine("--->")
                            Throw New Exception("No ha sido posible recuperar de las configuraciones del usuario los campos de referencia")
                        End If
                    Else
                        Console.WriteLine("--->")
                        Throw New Exception("No ha sido posible recuperar de las configuraciones del usuario los campos de referencia")
                    End If
                Else
                    Console.WriteLine("--->")
                    Throw New Exception("No ha sido posible recuperar de las configuraciones del usuario los campos de referencia")
                End If
            Else
                Console.WriteLine("No ha sido posible leer la configuración del sistema")
                Throw New Exception("No ha sido posible leer la configuración del sistema")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [Insert] --->" + ex.Message)
            Throw ex
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Rewrites the stored mapping for key Abs(Me.Id) in one transaction. It updates the header
    ''' columns, deletes every detail row of that key, and reinserts one detail row per non-null
    ''' rule.
    ''' </summary>
    Public Function Update() As Integer Implements IMINETRA_DATA.Update
        Dim Script As String = String.Empty
        Dim Resp As Integer
        Dim dt As DataTable
        Dim HeaderFieldReference As String
        Dim DetailFieldReference As String
        Dim Fld As CLS_HeaderDetailImportFieldConfiguration
        Dim Login As String = String.Empty
        Try
            If CONFIG IsNot Nothing AndAlso CONFIG.SystemConnectionString.Trim <> String.Empty Then
                Script = GetConfigHeaderInsert
                dt = SqlHelper.ExecuteDatatable(Script, CONFIG.SystemConnectionString)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        HeaderFieldReference = dt.Rows(0).Item(CLS_FormatoCampoDinamico.ColumnName).ToString.Trim
                        DetailFieldReference = dt.Rows(0).Item(CLS_AtributoDinamico.ColumnName).ToString.Trim
                        If gUsuario IsNot Nothing Then
                            If gUsuario.Login.Trim <> String.Empty Then
                                Login = gUsuario.Iniciales
                            End If
                        End If
                        If HeaderFieldReference.Trim <> String.Empty AndAlso DetailFieldReference.Trim <> String.Empty Then
                            ' Because the batch opens with a select of the key, that key is the
                            ' first value it returns, so Resp holds the existing key when the
                            ' header row exists. For example, Id = -7 matches rows keyed 7.
                            Script = "begin" & vbCrLf & "select " & BookName & "Id from " & HeaderFieldReference & " where " & BookName & "Id = " & Math.Abs(Me.Id) & vbCrLf
                            ' Actualizb_RegistroId takes Me.Id with its sign while the where
                            ' clause uses the absolute value, so for Id = -7 the row keyed 7 gets
                            ' Actualizb_RegistroId = -7.
                            Script &= "update " & HeaderFieldReference & " set Actualizb_Usuario = '" & sqlEscape(Login) & "', Actualizb_RegistroId = " & Me.Id & ", Actualizb_AtributoId = " & Me.HeaderBook & ", Actualizb_FormatoCampoDinamicoId = " & Me.DetailBook & ", Actualizb_LibroImportacionId = " & Me.ImportBook & " where " & BookName & "Id = " & Math.Abs(Me.Id) & vbCrLf
                            ' Deleting before reinserting removes any rule that is no longer in
                            ' FieldConfig. An empty or null FieldConfig leaves the mapping with no
                            ' detail rows, which GetConfig's inner join then cannot load.
                            Script &= "delete from " & DetailFieldReference & " where " & BookName & "Id = " & Math.Abs(Me.Id) & vbCrLf
                            If Me.FieldConfig IsNot Nothing Then
                                If Me.FieldConfig.Count > 0 Then
                                    For Each Fld In Me.FieldConfig
                                        If Fld IsNot Nothing Then
                                            With Fld
                                                Script &= vbCrLf & "insert into " & DetailFieldReference & " (" & BookName & "Id, Actualizb_Usuario, ConfigType, SourceField, TargetField) values (" & Math.Abs(Me.Id) & ", '" & sqlEscape(Login) & "', '" & sqlEscape(.ConfigType) & "', '" & sqlEscape(.SourceField) & "', '" & sqlEscape(.TargetField) & "')"
                                            End With
                                        End If
                                    Next
                                End If
                            End If
                            Script &= vbCrLf & "end"
                            Script = "BEGIN TRANSACTION" & vbCrLf & Script & vbCrLf & "COMMIT TRANSACTION"
                            Resp = SqlHelper.ExecuteScalar(Script, CONFIG.SystemConnectionString)
                        Else
                            Console.WriteLine("--->")
                            Throw New Exception("No ha sido posible recuperar de las configuraciones del usuario los campos de referencia")
                        End If
                    Else
                        Console.WriteLine("--->")
                        Throw New Exception("No ha sido posible recuperar de las configuraciones del usuario los campos de referencia")
                    End If
                Else
                    Console.WriteLine("--->")
                    Throw New Exception("No ha sido posible recuperar de las configuraciones del usuario los campos de referencia")
                End If
            Else
                Console.WriteLine("No ha sido posible leer la configuración del sistema")
                Throw New Exception("No ha sido posible leer la configuración del sistema")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [Update] / FUENTE [" & ex.TargetSite.Name & "] --->" & ex.Message)
            Throw ex
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Marks the header and its detail rows with Actualizb_BorradoId = 1 instead of deleting them;
    ''' GetConfig and the report skip such headers through their "is null" filters.
    ''' </summary>
    Public Function DeleteLogic() As Integer Implements IMINETRA_DATA.DeleteLogic
        Try
            Dim Resp As Integer
            Dim HeaderName As String = GetHeaderTableName(BookName)
            Dim DetailName As String = GetDetailTableName(BookName)
            If HeaderName IsNot Nothing AndAlso HeaderName.Trim <> String.Empty AndAlso DetailName IsNot Nothing AndAlso DetailName.Trim <> String.Empty Then
                ' @@ROWCOUNT reflects only the last statement, so the result is the number of
                ' detail rows marked. A header with three detail rows returns 3, and one with none
                ' returns 0.
                Resp = SqlHelper.ExecuteScalar("update " & HeaderName & " set Actualizb_BorradoId = 1 where " & BookName & "Id = " & Math.Abs(Me.Id) & "; update " & DetailName & " set Actualizb_BorradoId = 1 where " & BookName & "Id = " & Math.Abs(Me.Id) & "; select @@ROWCOUNT", CONFIG.SystemConnectionString)
                Return Resp
            Else
                Throw New Exception("No fue recuperado ningún encabezado")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [DeleteLogic] --->" + ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Verifica que exista el libro en la base de datos, en caso de que así sea, 
    '''  entonces lo carga en la instancia para su visualización
    ''' </summary>
    Public Sub GetConfig(Id As Integer)
        ' Each joined row yields one rule, while the scalar properties are read from the first row
        ' because they repeat on every row of the same header.
        Try
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(GetConfigHeaderInsert, CONFIG.SystemConnectionString)
            Dim HeaderFieldReference As String
            Dim DetailFieldReference As String
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    HeaderFieldReference = dt.Rows(0).Item(CLS_FormatoCampoDinamico.ColumnName).ToString.Trim
                    DetailFieldReference = dt.Rows(0).Item(CLS_AtributoDinamico.ColumnName).ToString.Trim
                    If HeaderFieldReference.Trim <> String.Empty Then
                        If DetailFieldReference.Trim <> String.Empty Then
                            ' The inner join returns nothing for a header without detail rows, and
                            ' the Actualizb_BorradoId filter hides logically deleted headers; in
                            ' both cases the properties keep their prior values.
                            dt = SqlHelper.ExecuteDatatable("select h.*, d.* from " & HeaderFieldReference & " as h join " & DetailFieldReference & " as d on d." & BookName & "Id = h." & BookName & "Id where h." & BookName & "Id = " & Id & " and h.Actualizb_BorradoId is null", CONFIG.SystemConnectionString)
                            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                ' A null column leaves the matching property unchanged instead of
                                ' failing the conversion.
                                If Not IsDBNull(dt.Rows(0).Item(CLS_AtributoDinamico.ColumnNameTo)) Then
                                    Me.HeaderBook = dt.Rows(0).Item(CLS_AtributoDinamico.ColumnNameTo)
                                End If
                                If Not IsDBNull(dt.Rows(0).Item(CLS_FormatoCampoDinamico.ColumnNameTo)) Then
                                    Me.DetailBook = dt.Rows(0).Item(CLS_FormatoCampoDinamico.ColumnNameTo)
                                End If
                                If Not IsDBNull(dt.Rows(0).Item(CLS_HeaderDetailImportFieldConfiguration.ColumnName)) Then
                                    Me.ImportBook = dt.Rows(0).Item(CLS_HeaderDetailImportFieldConfiguration.ColumnName)
                                End If
                                If Not IsDBNull(dt.Rows(0).Item(CLS_AtributoDinamico.COLUMNID)) Then
                                    Me.Id = dt.Rows(0).Item(CLS_AtributoDinamico.COLUMNID)
                                End If
                                ' A new list replaces any earlier rules, so calling GetConfig
                                ' again on a loaded instance does not duplicate them.
                                Me.FieldConfig = New List(Of CLS_HeaderDetailImportFieldConfiguration)
                                For Each dr As DataRow In dt.Rows
                                    Dim FLD As New CLS_HeaderDetailImportFieldConfiguration()
                                    FLD.ConfigType = dr.Item(CLS_HeaderDetailImportFieldConfiguration.ColumnNameType).ToString.Trim
                                    FLD.SourceField = dr.Item(CLS_HeaderDetailImportFieldConfiguration.ColumnNameSourceField).ToString.Trim
                                    FLD.TargetField = dr.Item(CLS_HeaderDetailImportFieldConfiguration.ColumnNameTargetField).ToString.Trim
                                    FieldConfig.Add(FLD)
                                Next
                            End If
                        Else
                            Throw New Exception("No ha sido posible cargar la configuración")
                        End If
                    Else
                        Throw New Exception("No ha sido posible cargar la configuración")
                    End If
                Else
                    Throw New Exception("No ha sido posible cargar la configuración")
                End If
            Else
                Throw New Exception("No ha sido posible cargar la configuración")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [GetConfig] --->" + ex.Message)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copies rows from the HeaderBook and DetailBook tables into the ImportBook tables as
    ''' FieldConfig directs, and returns ExecuteNonQuery's value. When the HeaderBook table name
    ''' resolves blank, nothing runs and 0 is returned.
    ''' </summary>
    Public Function UpdateBook(TruncateTables As Boolean) As Integer
        Dim Script As String
        Dim HeaderImportBook As String
        Dim DetailImportBook As String
        Dim HeaderDestinationBook As String
        Dim Resp As Integer
        Dim Fld As CLS_HeaderDetailImportFieldConfiguration
        Dim Src As String = String.Empty
        Dim Upd As String = String.Empty
        Dim SourceReference As String = String.Empty
        Dim TargetReference As String = String.Empty
        Dim SelectFields As String = String.Empty
        Dim SelectTo As String = String.Empty
        Dim CConfig As Integer = 0
        Try
            If Me.FieldConfig IsNot Nothing AndAlso Me.FieldConfig.Count > 0 Then
                HeaderImportBook = Functions.GetHeaderTableName(Me.HeaderBook)
                DetailImportBook = Functions.GetHeaderTableName(Me.DetailBook)
                HeaderDestinationBook = Functions.GetHeaderTableName(Me.ImportBook)
                Dim DetailDestinationBook As String = Functions.GetDetailTableName(Me.ImportBook)
                'Generar los elementos de selección y cargue
                For Each Fld In Me.FieldConfig
                    If Fld IsNot Nothing Then
                        ' ConfigType is compared trimmed and upper-cased. FromSource rules list
                        ' header columns, AtSource rules list detail columns, JoinSource rules
                        ' build the join, and any other type is ignored.
                        If Fld.ConfigType.Trim.ToUpper = CLS_HEADERDETAIL_IMPORT_FieldConfigType.FromSource Then
                            ' Example: FromSource rules A→X and B→Y give Src = "[A], [B]" and Upd
                            ' = "[X], [Y]", so the two lists stay aligned by position.
                            Src &= IIf(Src.Trim = String.Empty, BracketName(Fld.SourceField), ", " & BracketName(Fld.SourceField))
                            Upd &= IIf(Upd.Trim = String.Empty, BracketName(Fld.TargetField), ", " & BracketName(Fld.TargetField))
                        End If
                        If Fld.ConfigType.Trim.ToUpper = CLS_HEADERDETAIL_IMPORT_FieldConfigType.AtSource Then
                            SelectFields &= IIf(SelectFields.Trim = String.Empty, BracketName(Fld.SourceField), ", " & BracketName(Fld.SourceField))
                            SelectTo &= IIf(SelectTo.Trim = String.Empty, BracketName(Fld.TargetField), ", " & BracketName(Fld.TargetField))
                        End If
                        If Fld.ConfigType.Trim.ToUpper = CLS_HEADERDETAIL_IMPORT_FieldConfigType.JoinSource Then
                            ' Each JoinSource rule pairs the source detail table's TargetField
                            ' with the destination header's SourceField, and successive pairs are
                            ' joined with "and".
                            SourceReference &= IIf(SourceReference.Trim = String.Empty, DetailImportBook & "." & BracketName(Fld.TargetField) & " = " & HeaderDestinationBook & "." & BracketName(Fld.SourceField), " and " & DetailImportBook & "." & BracketName(Fld.TargetField) & " = " & HeaderDestinationBook & "." & BracketName(Fld.SourceField))
                            ' The same SourceField is also copied into #Import under the aliases
                            ' Ref0, Ref1 and so on, numbered by CConfig in rule order.
                            TargetReference &= IIf(TargetReference.Trim = String.Empty, BracketName(Fld.SourceField) & " as [Ref" & CConfig & "]", ", " & BracketName(Fld.SourceField) & " as [Ref" & CConfig & "]")
                            CConfig += 1
                        End If
                    End If
                Next

                ' Example: with no join rules this gives "(D.Actualizb_BorradoId is null)", and
                ' with one rule "(D.[T] = H.[S] and D.Actualizb_BorradoId is null)", where D and H
                ' are the resolved table names.
                SourceReference = "(" & SourceReference & IIf(SourceReference = String.Empty, "", " and ") & DetailImportBook & ".Actualizb_BorradoId is null)"
                If HeaderImportBook IsNot Nothing AndAlso HeaderImportBook.Trim <> String.Empty Then
                    Script = "select count(1) from Libro where Libro1Id = " & Me.ImportBook & ";"
                    SqlHelper.ExecuteScalar(Script, CONFIG.SystemConnectionString)
                    ' The steps run in this order. Optional truncates empty both destination
                    ' tables, live source headers are staged in #Import, and the destination
                    ' header is filled from #Import stamped with ImportBook and the user. Last,
                    ' the Libro row of ImportBook has Actualizb_BorradoId cleared. Unlike Insert
                    ' and Update, this stamps gUsuario.Login rather than the initials.
                    Script = IIf(TruncateTables, "truncate table " & HeaderDestinationBook & vbCrLf & "truncate table " & DetailDestinationBook & ";", String.Empty) & vbCrLf & "select " & TargetReference & IIf(TargetReference = String.Empty, "", ", ") & Src & " into #Import from " & HeaderImportBook & " where Actualizb_BorradoId is null;" & vbCrLf & "set nocount on;" & vbCrLf & vbCrLf & "insert into " & HeaderDestinationBook & " (Actualizb_ImportacionId, Actualizb_Usuario, " & Upd & ")" & vbCrLf & "select " & Me.ImportBook & ", '" & sqlEscape(gUsuario.Login) & "', " & Src & " from #Import;" & vbCrLf & "update Libro set Actualizb_BorradoId = null where Libro1Id = " & Me.ImportBook & ";" & vbCrLf
                    ' Detail rows are added only when at least one AtSource rule exists. Each
                    ' takes the key, import id and user of the destination header row it joins to,
                    ' so this step must follow the header insert; #Import is dropped in either
                    ' case.
                    Script &= IIf(SelectFields.Trim <> String.Empty, vbCrLf & "insert into " & DetailDestinationBook & " (Actualizb_RegistroId, Actualizb_ImportacionId, Actualizb_UsuarioOrigen, Actualizb_Usuario, " & SelectTo & ")" & vbCrLf & "select " & HeaderDestinationBook & ".Id, " & HeaderDestinationBook & ".Actualizb_ImportacionId, " & HeaderDestinationBook & ".Actualizb_Usuario, '" & sqlEscape(gUsuario.Login) & "', " & SelectFields & " from " & DetailImportBook & " join " & HeaderDestinationBook & " on " & SourceReference & " where " & HeaderDestinationBook & ".Actualizb_BorradoId is null and " & HeaderDestinationBook & ".Actualizb_ImportacionId is not null", String.Empty) & vbCrLf & "drop table #Import;"
                    ' With xact_abort on, an error in any statement rolls back the whole
                    ' transaction, so a failed run leaves neither truncated nor half-filled tables
                    ' behind.
                    Script = "set xact_abort on" & vbCrLf & "begin transaction" & vbCrLf & Script & vbCrLf & "commit transaction"
                    ' The complete script is passed to push_bitacora_ with the user and 99 before
                    ' it executes.
                    Funciones.push_bitacora_(gUsuario, Script, 99)
                    Resp = SqlHelper.ExecuteNonQuery(Script, CONFIG.SystemConnectionString)
                End If
            Else
                Throw New Exception("No existe configuración de campos para la importación")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [UpdateBook] --->" + ex.Message)
            Throw ex
        End Try

        Return Resp
    End Function

    ''' <summary>
    ''' Quotes an identifier for SQL Server by doubling each closing bracket: "a]b" becomes
    ''' "[a]]b]", and Nothing becomes "[]".
    ''' </summary>
    Private Shared Function BracketName(Name As String) As String
        If Name Is Nothing Then
            Name = String.Empty
        End If
        Return "[" & Name.Replace("]", "]]") & "]"
    End Function

#Region "Comparer"
    ''' <summary>
    ''' Queries by example. Each of DetailBook, HeaderBook, Id and ImportBook becomes an equality
    ''' filter only when it differs from the value on a newly constructed instance, and the filters
    ''' are joined with "and". Returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function FindBy(ImportCfg As CLS_HEADERDETAIL_IMPORT) As List(Of CLS_HEADERDETAIL_IMPORT)
        Dim Script As String = String.Empty
        Dim dt As DataTable
        Dim tbName As String
        Dim Ln As List(Of CLS_HEADERDETAIL_IMPORT) = Nothing
        Try
            If ImportCfg IsNot Nothing Then
                Dim UPConfig As New CLS_HEADERDETAIL_IMPORT
                With ImportCfg
                    If .DetailBook <> UPConfig.DetailBook Then
                        If Script.Trim = String.Empty Then
                            Script &= CLS_FormatoCampoDinamico.ColumnNameTo & " = " & .DetailBook
                        Else
                            Script &= " and " & CLS_FormatoCampoDinamico.ColumnNameTo & " = " & .DetailBook
                        End If
                    End If
                    If .HeaderBook <> UPConfig.HeaderBook Then
                        If Script.Trim = String.Empty Then
                            Script &= CLS_AtributoDinamico.ColumnNameTo & " = " & .HeaderBook
                        Else
                            Script &= " and " & CLS_AtributoDinamico.ColumnNameTo & " = " & .HeaderBook
                        End If
                    End If
                    If .Id <> UPConfig.Id Then
                        If Script.Trim = String.Empty Then
                            Script &= BookName & "Id = " & .Id
                        Else
                            Script &= " and " & BookName & "Id = " & .Id
                        End If
                    End If
                    If .ImportBook <> UPConfig.ImportBook Then
                        If Script.Trim = String.Empty Then
                            Script &= CLS_HeaderDetailImportFieldConfiguration.ColumnName & " = " & .ImportBook
                        Else
                            Script &= " and " & CLS_HeaderDetailImportFieldConfiguration.ColumnName & " = " & .ImportBook
                        End If
                    End If
                    ' When no property differs, no where clause is added, and the deleted-row
                    ' filter appears only alongside other filters.
                    Script = IIf(Script.Trim = String.Empty, "", " where " & Script & " and Actualizb_BorradoId is null")
                    tbName = GetHeaderTableName(BookName)
                    If tbName IsNot Nothing AndAlso tbName.Trim <> String.Empty Then
                        dt = SqlHelper.ExecuteDatatable("select Id from " & tbName & Script, CONFIG.SystemConnectionString)
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                            Dim RS As New List(Of CLS_HEADERDETAIL_IMPORT)
                            For Each dr As DataRow In dt.Rows
                                If Not IsDBNull(dr.Item(CLS_AtributoDinamico.COLUMNID)) Then
                                    ' Each match is loaded through the constructor, so every
                                    ' result costs one more GetConfig round trip.
                                    RS.Add(New CLS_HEADERDETAIL_IMPORT(dr.Item(CLS_AtributoDinamico.COLUMNID)))
                                End If
                            Next
                            Return RS
                        End If
                    Else
                        Throw New Exception("No fue recuperado ningún encabezado")
                    End If
                End With
            Else
                Throw New Exception("Instancia nula")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [FindBy] --->" + ex.Message)
            Throw ex
        End Try

        Return Ln
    End Function

#Region "Reports"
    ''' <summary>
    ''' Lists each live header's id, with the nombre of the Libro row matched on
    ''' Actualizb_FormatoCampoDinamicoId returned as Origen. The inner joins drop headers that have
    ''' no matching Super_Libros or Libro row.
    ''' </summary>
    Public Shared Function GetSimpleReportTable() As DataTable
        Dim Resp As DataTable = Nothing
        Try
            Dim HeaderName As String = GetHeaderTableName(BookName)
            If HeaderName IsNot Nothing AndAlso HeaderName.Trim <> String.Empty Then
                Resp = SqlHelper.ExecuteDatatable("select h.id, b.nombre as Origen from " & HeaderName & " as h join Super_Libros as A on h.Actualizb_AtributoId = A.SUPER_LibrosId join Libro as B on h.Actualizb_FormatoCampoDinamicoId = B.Libro1Id where h.Actualizb_BorradoId is null", CONFIG.SystemConnectionString)
            Else
                ' On this path the user sees a message box and Nothing is returned instead of an
                ' exception.
                MessageBox.Show("No fueron encontradas tablas")
            End If
        Catch ex As Exception
            Console.WriteLine("MÉTODO [GetSimpleReportTable] --->" + ex.Message)
            Throw ex
        End Try

        Return Resp
    End Function
#End Region

#End Region
End Class
End Namespace
