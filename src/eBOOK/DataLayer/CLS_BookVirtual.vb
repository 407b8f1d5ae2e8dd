Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports SpreadsheetGear
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports Oracle.ManagedDataAccess.Client
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.CustomMarshal
Imports LORVAVEX.MD.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports System.Windows.Forms


Namespace eBOOK.DataLayer
''' <summary>
''' Holds one book's configuration and turns it into database objects. The constructor loads the
''' book, its key columns and its column configuration. GenerateStoredProcedure builds a script and
''' runs it on the system database. CreateVirtualBook inserts a new template and book in one
''' transaction. The shared UpdateFileVirtualBook brings the book's header table in line with the
''' rows of an Excel, Access or DBF file.
''' </summary>
Public Class CLS_BookVirtual
    ''' <summary>
    ''' Filled by LoadBook from CLS_Conf_Bloq.GetBook. Id, TemplateId, Name and HeaderTableName are
    ''' read by the methods below, and CreateVirtualBook writes TemplateId and IsVirtualBook back
    ''' into it.
    ''' </summary>
    Public Property Book As CLS_BookInfo
    ''' <summary>
    ''' Key column rows of the book. Element 0 also carries the source connection fields for
    ''' GenerateStoredProcedure and the file name and worksheet for UpdateFileVirtualBook, so the
    ''' array must hold at least one element.
    ''' </summary>
    Public Property KeyCols As CLS_Conf_TransfVirtual()
    ''' <summary>
    ''' Column configuration whose ColumnName, ColumnCode, ColumnType and IncludeColumn arrays are
    ''' read with one shared index, so position i describes the same column in all four.
    ''' </summary>
    Public Property ColConf As CLS_FILE_VIRTUAL_CNF_DATA
    ''' <summary>
    ''' Read only by CreateVirtualBook and not filled by LoadBook, so the caller assigns it before
    ''' creating a virtual book. A Nothing list fails at its Count inside that method's transaction
    ''' and is rolled back.
    ''' </summary>
    Public Property FieldConfigurations As List(Of CLS_FileVirtualConf)

    ''' <summary>
    ''' Everything is loaded by LoadBook, which throws on any missing piece. An instance constructed
    ''' without an exception therefore has a Book with a positive Id, a non-empty KeyCols array and
    ''' a ColConf.
    ''' </summary>
    Sub New(BookId As Integer)
        LoadBook(BookId)
    End Sub
    ''' <summary>
    ''' Runs three checks in order and throws a distinct message for each: a non-positive id, a book
    ''' returned with an Id of zero or less, and a book without key column rows. ColConf is built
    ''' last because it needs Book.Id, Book.TemplateId and the trimmed Book.Name.
    ''' </summary>
    Private Sub LoadBook(Bookid As Integer)
        If Bookid > 0 Then

            Dim oBloqueo As New CLS_Conf_Bloq
            Me.Book = oBloqueo.GetBook(Bookid)

            If Me.Book.Id > 0 Then
                Dim oKeyCol As New CLS_Conf_TransfVirtual
                ' findBy receives this instance as a probe whose UCve_bloq holds the book id,
                ' which selects the key columns of this book.
                oKeyCol.UCve_bloq = Bookid
                Me.KeyCols = CLS_Conf_TransfVirtual.findBy(oKeyCol)
                ' Both Nothing and an empty array count as missing, because later methods index
                ' KeyCols(0) directly.
                If Me.KeyCols Is Nothing OrElse Me.KeyCols.Length <= 0 Then
                    Throw New Exception("No se encuentra Información de Campos del Libro Seleccionado. Proceso Cancelado!!!")
                End If
                ColConf = New CLS_FILE_VIRTUAL_CNF_DATA(Me.Book.Id, Me.Book.TemplateId, Me.Book.Name.Trim)
            Else
                Throw New Exception("Fallo al tratar de localizar Template seleccionado. Proceso Cancelado!!!")
            End If
        Else
            Throw New Exception("Ingrese un ID de Libro Válido por favor!!!.")

        End If
    End Sub
    ''' <summary>
    ''' Returns -1 when a check fails; otherwise it returns the row count of the update that stores
    ''' the procedure name in sic_conf_bloq. It reads the header table's field list and the column
    ''' structure of the source table named by KeyCols(0), and builds key and column lists from
    ''' both. It then assembles one script, runs it on the system connection and records the name.
    ''' </summary>
    Public Function GenerateStoredProcedure() As Integer
        Dim sSql As String
        Dim x As DataRow
        Dim sIncludeCol As String
        Dim sKeyCol As String
        Dim Fields_Info As DataTable
        Dim sNomKeyCol As String = String.Empty
        Dim sWhere As String = String.Empty
        Dim sNomColS As String = String.Empty
        Dim sNomCol As String = String.Empty
        Dim sFxNomCol As String = String.Empty
        Dim sUpdNomColAdd As String = String.Empty
        Dim sNomColIns As String = String.Empty
        Dim sUpdNomCol As String = String.Empty
        Dim sNomColInsAdd As String = String.Empty
        Dim sWhere1 As String
        Dim s1 As String
        Dim dt2 As DataTable
        Dim strConn As String
        Dim sTipoCol As String
        Dim sCoord_Y As String
        Dim sErr As String = String.Empty
        Dim Ocn As New OracleConnection
        Dim typeDB As String = String.Empty

        Try
            If Not Me.Book Is Nothing AndAlso Me.Book.Id > 0 Then
                If Me.KeyCols IsNot Nothing AndAlso Me.KeyCols.Length > 0 Then
                    ' Fields_Info is read for its FIELDNAME, FIELDTYPE and CODE values. FIELDNAME
                    ' is matched against key columns and source columns, FIELDTYPE decides how
                    ' each column is written, and CODE feeds the comparison list below.
                    Fields_Info = SqlHelper.ExecuteDatatable("Select * From " & Me.Book.HeaderTableName & " Where 1=0", CONFIG.SystemConnectionString)
                    If Fields_Info IsNot Nothing Then

                        If Me.KeyCols(0) IsNot Nothing Then
                            Dim t As CLS_Conf_TransfVirtual = Me.KeyCols(0)
                            ' The four connection fields must be non-blank for both engines.
                            ' UDatabase is required even on the Oracle path, where it only appears
                            ' inside the assembled script.
                            If t.UServidor.Trim <> String.Empty _
                                AndAlso t.UUsuario.Trim <> String.Empty AndAlso t.UPassword.Trim <> String.Empty AndAlso t.UDatabase.Trim <> String.Empty Then

                                Dim objOracle As OracleConnection
                                Dim drs As DataRow()
                                Dim sProcHeader As String
                                Dim IncludeCol As String
                                ' SQL Server is used only when Protocolo and Service_Name are both
                                ' empty and Puerto is 0. Any one of them set, for example a port
                                ' with no protocol, sends the code to the Oracle branch. typeDB
                                ' records which branch ran.
                                If String.IsNullOrEmpty(t.Protocolo) AndAlso String.IsNullOrEmpty(t.Service_Name) AndAlso t.Puerto = 0 Then
                                    strConn = "Server=" & t.UServidor & ";User Id=" & t.UUsuario & ";Password=" & t.UPassword & ";Database=" & t.UDatabase
                                    ' Where 1=0 returns no rows, only the source table's columns,
                                    ' which FieldExists checks later.
                                    dt2 = SqlHelper.ExecuteDatatable("Select * From " & t.UTable & " Where 1=0", strConn)
                                    typeDB = "SQL"
                                Else
                                    ' The Oracle path connects through an inline descriptor built
                                    ' from protocol, host, port and service name rather than a
                                    ' configured alias.
                                    strConn = String.Format("Data Source=(DESCRIPTION=(ADDRESS=(PROTOCOL={0})(HOST={1})(PORT={2}))(CONNECT_DATA=(SERVICE_NAME={3})));User ID={4};Password={5}", t.Protocolo, t.UServidor, t.Puerto, t.Service_Name, t.UUsuario, t.UPassword)

                                    objOracle = New OracleConnection(strConn)
                                    objOracle.Open()

                                    ' The table is qualified with UUsuario as its owner, and where
                                    ' 1 = 2 again returns only the structure. Fill stores it as
                                    ' the table named DATA, which is read back as Tables(0).
                                    Dim da As OracleDataAdapter = New OracleDataAdapter(String.Format("select * from {0}.{1} where 1 = 2", t.UUsuario, t.UTable), objOracle)

                                    Dim ds As DataSet = New DataSet()
                                    da.Fill(ds, "DATA")

                                    dt2 = ds.Tables(0)
                                    typeDB = "ORA"

                                    ' The connection is closed once Fill has run. dt2 stays usable
                                    ' because a filled DataTable holds its data without the
                                    ' connection.
                                    objOracle.Close()
                                End If


                                If dt2 IsNot Nothing Then

                                    sProcHeader = "Create Or Alter Procedure " & Me.Book.HeaderTableName
                                    ' Each key column with a non-blank UKeyCol must appear as a
                                    ' FIELDNAME in Fields_Info; otherwise the method returns -1
                                    ' before any script is built. For a match, the v-prefixed name
                                    ' goes to sNomKeyCol and a comparison against the header alias
                                    ' h goes to sWhere.
                                    For Each oKeyCol As CLS_Conf_TransfVirtual In Me.KeyCols
                                        sKeyCol = oKeyCol.UKeyCol
                                        If sKeyCol.Trim <> String.Empty Then
                                            drs = Fields_Info.Select("FIELDNAME = '" & sKeyCol.Trim & "'", String.Empty,
                                                           DataViewRowState.CurrentRows)

                                            If drs.Length > 0 Then
                                                sTipoCol = UCase(drs(0)("FIELDTYPE").ToString.Trim)
                                                sProcHeader += ",v" & sKeyCol.Trim
                                                sNomKeyCol += "v" & sKeyCol.Trim & ", "
                                                ' NUM, NUMERIC and CHAR key types compare against v
                                                ' plus the name, and every other type compares
                                                ' against @v plus the name. A key FOLIO of type NUM
                                                ' adds ' and h.FOLIO=vFOLIO'.
                                                If sTipoCol = eColType.NUM_STR Or sTipoCol = eColType.NUMERIC_STR Or sTipoCol = eColType.CHAR_STR Then
                                                    sWhere += " and h." & sKeyCol & "=v" & sKeyCol & ""
                                                Else
                                                    sWhere += " and h." & sKeyCol & "=@v" & sKeyCol & ""
                                                End If
                                            Else
                                                Console.WriteLine("No se encontro la columna")
                                                Return -1
                                            End If
                                        End If
                                    Next
                                    ' Both trims cut a fixed number of trailing characters. sWhere
                                    ' loses its last four and sNomKeyCol its last two, so 'vA, vB,
                                    ' ' becomes 'vA, vB'. If every UKeyCol was blank the strings
                                    ' are empty, Mid receives a negative length and throws, and
                                    ' the Catch below handles it.
                                    sWhere = Mid(sWhere, 1, sWhere.Length - 4)
                                    sNomKeyCol = Mid(sNomKeyCol, 1, sNomKeyCol.Length - 2)

                                    ' Recorrido del registros
                                    If Fields_Info.Rows.Count > 0 Then
                                        sWhere1 = String.Empty
                                        ' s1 keeps the first field name of Fields_Info, and is
                                        ' later written into the script next to the header table
                                        ' name.
                                        s1 = Fields_Info.Rows(0)("FIELDNAME").ToString.Trim

                                        ' A field enters the column lists only when three things
                                        ' hold: its upper-cased FIELDTYPE is one of the listed
                                        ' types, Functions.isReservedName rejects its name, and
                                        ' dt2 has a column of that name. All other fields are
                                        ' skipped without a message.
                                        For Each x In Fields_Info.Rows
                                            sIncludeCol = x("FIELDTYPE").ToString.Trim

                                            IncludeCol = x("FIELDNAME").ToString.Trim
                                            If UCase(sIncludeCol) = eColType.NUM_STR OrElse sIncludeCol.Trim.ToUpper = eColType.SYSDATE_STR _
                                                OrElse UCase(sIncludeCol) = eColType.NUMERIC_STR Or UCase(sIncludeCol) = eColType.CHAR_STR _
                                                Or UCase(sIncludeCol) = eColType.DATE_STR Or UCase(sIncludeCol) = eColType.DATE_NOTVALID_STR _
                                                Or UCase(sIncludeCol) = eColType.NO_CONFIGURADO_STR Or UCase(sIncludeCol) = eColType.DATE_VALID_STR _
                                                Or UCase(sIncludeCol) = eColType.CADENA_STR Or UCase(sIncludeCol) = eColType.NUMERIC_NOT_NEGATIVE_STR _
                                                Or UCase(sIncludeCol) = eColType.FOLIO_STR Or UCase(sIncludeCol) = eColType.CADENA_NOT_NULL_STR Or UCase(sIncludeCol) = eColType.NUMERIC_POSITIVO_STR _
                                                Or UCase(sIncludeCol) = eColType.FILENAME_STR OrElse UCase(sIncludeCol) = eColType.NUM_PROGRESIVE_STR _
                                                OrElse UCase(sIncludeCol) = "" OrElse UCase(sIncludeCol) = eColType.NUMERIC_NOT_NEGATIVE_STR _
                                                OrElse UCase(sIncludeCol) = "" _
                                                Then
                                                If Not Functions.isReservedName(IncludeCol) AndAlso Me.FieldExists(IncludeCol, dt2) Then
                                                    ' There are two ways to list a field. A non-null
                                                    ' CODE with a NUM, CHAR, NUMERIC or SYSDATE type
                                                    ' uses the CODE-based forms, but only when CODE is
                                                    ' numeric and at least -1; a non-numeric CODE or one
                                                    ' below -1 drops the field. Otherwise, including a
                                                    ' null CODE, the field uses the @v forms with no
                                                    ' CODE involved.
                                                    If Not IsDBNull(x("CODE")) _
                                                        AndAlso (UCase(sIncludeCol) = eColType.NUM_STR Or UCase(sIncludeCol) = eColType.CHAR_STR Or UCase(sIncludeCol) = eColType.NUMERIC_STR Or UCase(sIncludeCol) = eColType.SYSDATE_STR) _
                                                        Then
                                                        If IsNumeric(x("CODE")) AndAlso CInt(x("CODE")) >= -1 Then
                                                            ' Both branches append to the same eight lists in
                                                            ' the same order, so the k-th entry of sNomColS,
                                                            ' sNomCol, sWhere1, sFxNomCol, sUpdNomColAdd,
                                                            ' sNomColIns, sUpdNomCol and sNomColInsAdd refers to
                                                            ' the same field.
                                                            sNomColS = sNomColS & "" & x("FIELDNAME").ToString.Trim & ", "
                                                            sNomCol += "v" & x("FIELDNAME").ToString.Trim & ", "
                                                            sCoord_Y = x("CODE")
                                                            ' The comparison ends with the type text followed by
                                                            ' the CODE, except that a CODE of -1 is written as
                                                            ' 0. CODE 3 yields the type text then 3, and CODE -1
                                                            ' the type text then 0.
                                                            sWhere1 += "and " & x("FIELDNAME").ToString.Trim & "= " & sIncludeCol & "" &
                                                                If(sCoord_Y = -1, "0", sCoord_Y) & " "
                                                            sFxNomCol += " " & x("FIELDNAME").ToString.Trim & ", "
                                                            sUpdNomColAdd += " " & x("FIELDNAME").ToString.Trim & " = v" & x("FIELDNAME").ToString.Trim & ", "
                                                            sNomColIns += "v" & x("FIELDNAME").ToString.Trim & ", "
                                                            sUpdNomCol &= "v" & x("FIELDNAME").ToString.Trim & ", "
                                                            sNomColInsAdd += " @v" & x("FIELDNAME").ToString.Trim & "" & x("FIELDNAME").ToString.Trim & ""
                                                        End If
                                                    Else
                                                        sNomColS = sNomColS & "" & x("FIELDNAME").ToString.Trim & ", "
                                                        sNomCol += "v" & x("FIELDNAME").ToString.Trim & ", "
                                                        sCoord_Y = 0
                                                        ' In this branch the comparison line ends with the
                                                        ' type text and a carriage return, with no CODE.
                                                        sWhere1 += "and " & x("FIELDNAME").ToString.Trim & "= " & sIncludeCol & Chr(13)
                                                        sFxNomCol += "v" & x("FIELDNAME").ToString.Trim & ", "
                                                        sUpdNomColAdd += "v" & x("FIELDNAME").ToString.Trim & "=@v" & x("FIELDNAME").ToString.Trim & ", "
                                                        sNomColIns += "" & x("FIELDNAME").ToString.Trim & ", "
                                                        sUpdNomCol &= "@v" & x("FIELDNAME").ToString.Trim & ", "
                                                        sNomColInsAdd += "@v" & x("FIELDNAME").ToString.Trim & " = @v" & x("FIELDNAME").ToString.Trim & ""
                                                    End If
                                                End If

                                            End If

                                        Next

                                        ' Trailing separators are cut by fixed counts: one
                                        ' character from sNomColS, sFxNomCol and sUpdNomCol, and
                                        ' four from sNomColInsAdd. With no qualifying field the
                                        ' strings are empty, Mid throws on the negative length,
                                        ' and control ends in the Catch.
                                        sNomColS = Mid(sNomColS, 1, sNomColS.Length - 1)
                                        sFxNomCol = Mid(sFxNomCol, 1, sFxNomCol.Length - 1)
                                        ' The value list closes with three literal values: the
                                        ' book id, the server time from GETDATE() and the user's
                                        ' initials in quotes.
                                        sNomColIns += Me.Book.Id & ",GETDATE(),'" & gUsuario.Iniciales & "'"
                                        sUpdNomColAdd += ""
                                        sUpdNomCol = Mid(sUpdNomCol, 1, sUpdNomCol.Length - 1)
                                        sNomColInsAdd = Mid(sNomColInsAdd, 1, sNomColInsAdd.Length - 4)

                                        ' The header table's row count selects between two forms
                                        ' of sErr. Exactly one row gives the plain table name;
                                        ' zero rows, or two and more, give the CREATE form.
                                        If CInt(SqlHelper.ExecuteScalar("Select Count(1) from " & Me.Book.HeaderTableName & "" & "", CONFIG.SystemConnectionString)) = 1 Then
                                            sErr = "" & Me.Book.HeaderTableName & ""
                                        Else
                                            sErr = "CREATE " & Me.Book.HeaderTableName & ""
                                        End If

                                        ' The script is built by concatenation in a fixed order:
                                        ' the Now timestamp, sErr, the sWhere1 comparisons, s1
                                        ' with the header table, the engine-specific source part,
                                        ' then the assignment and value lists. Chr(13) separates
                                        ' segments, and the typeDB checks pick the SQL Server or
                                        ' Oracle pieces.
                                        sSql = ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql = ""
                                        ' Now is turned into text with the current culture, so the
                                        ' timestamp's text depends on machine settings.
                                        sSql = sSql & "" & Now & Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += sErr
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += sWhere1
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql = sSql & "" & s1 & "" & Me.Book.HeaderTableName & ""
                                        sSql += ""

                                        ' Only the Oracle path adds a USING (SELECT ...) SOURCE ON
                                        ' ( clause. It is built from sNomCol minus its last
                                        ' character, followed by the source server, database,
                                        ' column list, owner and table.
                                        If typeDB = "ORA" Then
                                            Dim strModified As String = Mid(sNomCol, 1, sNomCol.Length - 1)
                                            sSql = sSql & String.Format(" USING (SELECT {0}) SOURCE ON (", strModified, Me.Book.HeaderTableName) & Chr(13)
                                            sSql += ""
                                            sSql = sSql & "" & t.UServidor & "" & t.UDatabase & "" & strModified.Replace("v", String.Empty).Replace("", String.Empty) & "" & t.UUsuario & "" & t.UTable & ""
                                        End If
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        ' The SQL Server version names the source through
                                        ' UServidor, UDatabase, UTableSchema and UTable, while the
                                        ' Oracle version names it only in its USING part. Both
                                        ' place GETDATE() and gUsuario.Login after the v-prefixed
                                        ' column list.
                                        If typeDB = "SQL" Then
                                            sSql = sSql & "" & Me.Book.HeaderTableName & "" & sNomCol & ""
                                            sSql = sSql & "" & sNomCol & "= " & String.Format("", Me.Book.Id) & ",GETDATE()," & gUsuario.Login & "" & t.UServidor & "" & t.UDatabase & "" & t.UTableSchema & "" & t.UTable & ""
                                        Else
                                            sSql = sSql & "" & Me.Book.HeaderTableName & "" & sNomCol & ""
                                            sSql = sSql & "" & sNomCol & "= " & String.Format("", Me.Book.Id) & ",GETDATE()," & gUsuario.Login & ""
                                        End If
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql = sSql & "" & Me.Book.HeaderTableName & ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        If typeDB = "SQL" Then
                                            sSql = sSql & "" & sUpdNomCol & "" & t.UServidor & "" & t.UDatabase & "" & t.UTableSchema & "" & t.UTable & "" & Me.Book.HeaderTableName & "" & sNomColInsAdd & "" & s1 & ""
                                        Else
                                            sSql = sSql & "" & sUpdNomCol & "" & Me.Book.HeaderTableName & "" & sNomColInsAdd & "" & s1 & ""
                                        End If
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql = sSql & "" & sNomColS & Chr(13)
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        ' The header table name, the assignment list sUpdNomColAdd
                                        ' and the key comparisons in sWhere are written together
                                        ' in that order.
                                        sSql = sSql & "" & Me.Book.HeaderTableName & "" & sUpdNomColAdd & "" & sWhere & Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        ' The header table's value list is sNomCol followed by
                                        ' sNomColIns, which already ends with the book id,
                                        ' GETDATE() and the initials.
                                        sSql = sSql & "" & Me.Book.HeaderTableName & "" & sNomCol & "" & sNomColIns & " "
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql += ""
                                        sSql = sSql & "" & sNomColS & Chr(13)
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += ""
                                        sSql += Chr(13)
                                        If typeDB = "SQL" Then
                                            sSql = sSql & "" & Me.Book.HeaderTableName & "" & Me.Book.HeaderTableName & "" & t.UServidor & "" & t.UDatabase & "" & t.UTableSchema & "" & t.UTable & "" & sNomColInsAdd & "" & s1 & ""
                                        Else
                                            sSql = sSql & "" & Me.Book.HeaderTableName & "" & Me.Book.HeaderTableName & "" & sNomColInsAdd & "" & s1 & ""
                                        End If
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        sSql += Chr(13)
                                        sSql += ""
                                        If typeDB = "ORA" Then
                                            sSql += ""
                                        End If
                                        sSql += ""

                                        ' The script runs through ExecuteScalar on the system
                                        ' connection. CInt of Nothing is 0, so a script that
                                        ' returns no result set counts as success, and only a
                                        ' negative first value leads to -1. On success the header
                                        ' table name is stored as bnombre_procedimiento in the row
                                        ' whose ccomi equals the book id, and the affected row
                                        ' count is returned.
                                        If CInt(SqlHelper.ExecuteScalar(sSql, CONFIG.SystemConnectionString)) >= 0 Then
                                            Return SqlHelper.ExecuteNonQuery("Update sic_conf_bloq Set bnombre_procedimiento='" & Me.Book.HeaderTableName & "' Where ccomi=" & Me.Book.Id, CONFIG.SystemConnectionString)
                                        Else
                                            Console.WriteLine("Se genero error en la sintaxis del Stored Procedure")
                                            Return -1
                                        End If
                                    End If
                                Else
                                    Console.WriteLine("Se genero error en la sintaxis del Stored Procedure")
                                    Return -1
                                End If
                            Else
                                Console.WriteLine("Se genero error en la sintaxis del Stored Procedure")
                                Return -1
                            End If
                            t = Nothing
                        Else
                            Console.WriteLine("Se genero error en la sintaxis del Stored Procedure")
                            Return -1
                        End If
                    Else
                        Console.WriteLine("No se logro obtener los campos del template.")
                    End If
                Else
                    Console.WriteLine("No se encuentra Información de Campos del Libro Seleccionado. Proceso Cancelado!!!")
                    Return -1
                End If
            Else
                Console.WriteLine("No se encuentra Información del Libro a Actualizar. Proceso Cancelado!!!")
                Return -1
            End If

        Catch ex As Exception
            ' Errors are shown in a message box with the failing method's name from TargetSite and
            ' are not rethrown. The function then ends without a Return and yields the Integer
            ' default 0.
            MessageBox.Show("Error al tratar de generar el procedimiento almacenado" & ex.TargetSite.Name.Trim & ": " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Checks dt for a column with the trimmed name, so ' IMPORTE ' finds IMPORTE. If dt or the
    ''' name is Nothing, the Catch shows a message box and the function ends with the Boolean
    ''' default False.
    ''' </summary>
    Private Function FieldExists(ByVal genericColumn As String, ByVal dt As DataTable) As Boolean
        Try
            If dt.Columns.Contains(genericColumn.Trim) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MessageBox.Show("Error al tratar de generar el procedimiento almacenado" & ex.TargetSite.Name.Trim & ": " & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Creates a template and a book in one SQL Server transaction and returns the new template id,
    ''' or -1 after a rollback. Inserts run in this order: the template header, the book, one batch
    ''' of key columns, field configurations and layout rows, and then the CONFIG_ADD and CONFIG_HDR
    ''' resource scripts. Each step runs only when the one before it reported success.
    ''' </summary>
    Public Function CreateVirtualBook() As Integer
        Dim toSave As StringBuilder
        Dim templateId As Integer
        Dim bookId As Integer
        Dim sqlHdr As String
        Dim complete As Integer = -1
        Try

            Using connection As New SqlConnection(CONFIG.SystemConnectionString)
                connection.Open()
                ' Every command below shares this transaction, and the Finally decides between
                ' commit and rollback from complete, which starts at -1.
                Dim tran As SqlTransaction = connection.BeginTransaction(IsolationLevel.ReadCommitted)
                ' SCOPE_IDENTITY() in the same batch returns the identity created by this insert,
                ' which becomes the template id.
                sqlHdr = (New CLS_CONF_DOC With {.Desc_Doc = Book.Name, .Estatus = "A"c}).GetInsertScript & "; SELECT SCOPE_IDENTITY()"

                Try
                    Using sqlCmd As New SqlCommand(sqlHdr, connection, tran)
                        templateId = sqlCmd.ExecuteScalar()

                        If templateId > 0 Then
                            ' Book is changed in place before its insert script is built, so the
                            ' stored book points to the new template and is flagged virtual. These
                            ' values stay on Book even if the transaction later rolls back.
                            Book.TemplateId = templateId
                            Book.IsVirtualBook = True
                            sqlHdr = New CLS_Conf_Bloq().GetInsertScript(Book) & ";"

                            Using sqlCmd1 As New SqlCommand(sqlHdr, connection, tran)
                                ' The new book id is the first column of the first row returned by
                                ' the book's insert script.
                                bookId = sqlCmd1.ExecuteScalar()

                                toSave = New StringBuilder()

                                ' Each key column is re-pointed to the new book id before its
                                ' insert script is taken, and the KeyCols elements keep that id
                                ' afterwards. Setting c to Nothing only clears the loop variable.
                                For Each c In KeyCols
                                    c.UCve_bloq = bookId
                                    toSave.AppendLine(c.GetInsertScript)
                                    c = Nothing
                                Next

                                ' Layout grid for included fields: positions start at (5,5) and
                                ' each included field moves down 20. When Y reaches 300 or more,
                                ' the next field starts a new column 300 to the right. Fifteen
                                ' fields fill Y from 5 to 285, so the sixteenth goes to (305,5).
                                Dim coordX As Integer = 5
                                Dim coordY As Integer = 5
                                ' Every field configuration gets an insert linked to the new book
                                ' and template, whether or not it is included. Only fields whose
                                ' Inc_Col equals SI also get a layout row.
                                For x As Integer = 0 To FieldConfigurations.Count - 1
                                    Dim c = FieldConfigurations(x)
                                    c.Cve_Bloq = bookId
                                    c.Id_Doc = templateId

                                    toSave.AppendLine(c.GetInsertScript)
                                    ' The position advances for every included field, even when
                                    ' Tip_Col matches none of the three cases and no layout row is
                                    ' written, which leaves an empty slot in the grid.
                                    If c.Inc_Col = "SI" Then
                                        Select Case c.Tip_Col.Trim.ToUpper
                                            Case eColType.NUM_STR, eColType.DATE_STR
                                                Dim dg As New CLS_DOC_GRL01
                                                dg.Coord_X = coordX
                                                dg.Coord_Y = coordY
                                                dg.Cve_Doc = templateId
                                                dg.Dato_Gen = c.Nom_Col
                                                ' F_Obs is '0' for NUM fields and '1' for DATE
                                                ' fields.
                                                If c.Tip_Col.Trim.ToUpper = eColType.NUM_STR Then
                                                    dg.F_Obs = "0"c
                                                Else
                                                    dg.F_Obs = "1"c
                                                End If
                                                ' Tab order uses the field's index in
                                                ' FieldConfigurations, not its count among included
                                                ' fields, so the field at index 3 gets 12 even if
                                                ' earlier fields were excluded.
                                                dg.Idx_Tab = x * 4
                                                dg.Longitud = 1000
                                                dg.Nom_Col = c.Org_Col
                                                dg.Nombre = c.Org_Col
                                                dg.Plantilla = templateId
                                                dg.Tipo_Sec = "E"c
                                                toSave.AppendLine(dg.GetInsertScript)

                                            ' CHAR fields are written through CLS_DOC_CVE02 from a
                                            ' CLS_TemplateFieldInfo that holds the same name,
                                            ' position, tab index and section values.
                                            Case eColType.CHAR_STR
                                                Dim tGeneric As New CLS_DOC_CVE02
                                                Dim generic = New CLS_TemplateFieldInfo
                                                generic.Description = FieldConfigurations(x).Nom_Col
                                                generic.Coord_X = coordX
                                                generic.Coord_Y = coordY
                                                generic.TemplateId = templateId
                                                generic.TabIndex = x * 4
                                                generic.FieldName = FieldConfigurations(x).Org_Col
                                                generic.SectionType = "E"c

                                                toSave.AppendLine(tGeneric.GetInsertScript(generic))
                                            Case eColType.NUMERIC_STR
                                                Dim dn As New CLS_Doc_Num03

                                                dn.Coord_X = coordX
                                                dn.Coord_Y = coordY
                                                dn.Cve_Doc = templateId
                                                dn.Dato_Num = c.Nom_Col
                                                dn.Idx_Tab = x * 4
                                                ' The letter comes from GetLetter with the field's
                                                ' index. The script is prefixed with
                                                ' CLS_Doc_Num03.InsertInto, which the other layout
                                                ' types do not use.
                                                dn.Letra = CLS_Doc_Num03.GetLetter(x)
                                                dn.Nom_Col = c.Org_Col
                                                dn.Nombre = c.Org_Col
                                                dn.Plantilla = templateId
                                                dn.Tipo_Sec = "E"c
                                                toSave.AppendLine(CLS_Doc_Num03.InsertInto & dn.GetInsertScript)
                                        End Select
                                        coordY = coordY + 20
                                        If (coordY >= 300) Then
                                            coordX = coordX + 300
                                            coordY = 5
                                        End If

                                    End If

                                    c = Nothing
                                Next

                                ' The whole batch runs as one command. Only a positive
                                ' affected-row count lets the CONFIG_ADD step run; zero leaves
                                ' complete at -1, so the Finally rolls back.
                                Using sqlCmd2 As New SqlCommand(toSave.ToString, connection, tran)
                                    If sqlCmd2.ExecuteNonQuery > 0 Then
                                        toSave = New StringBuilder()
                                        toSave.Append(My.Resources.CONFIG_ADD)
                                        ' The #H# and #C# placeholders receive the book id and
                                        ' template id. #TOSAVE# is replaced with the literal text
                                        ' toSave, not with the batch built above.
                                        toSave.Replace("#H#", bookId)
                                        toSave.Replace("#C#", templateId)
                                        toSave.Replace("#TOSAVE#", "toSave")
                                        Using sqlCmd3 As New SqlCommand(toSave.ToString, connection, tran)
                                            If sqlCmd3.ExecuteNonQuery > 0 Then
                                                toSave = New StringBuilder()
                                                toSave.Append(My.Resources.CONFIG_HDR)
                                                toSave.Replace("#H#", bookId)
                                                toSave.Replace("#C#", templateId)
                                                ' CONFIG_HDR gets the same ids and the literal IdTAG
                                                ' for #TOSAVE#. Its affected-row count becomes
                                                ' complete, so a count of 0 still commits, while a
                                                ' failure before this point keeps -1.
                                                toSave.Replace("#TOSAVE#", "IdTAG")
                                                Using sqlCmd4 As New SqlCommand(toSave.ToString, connection, tran)
                                                    complete = sqlCmd4.ExecuteNonQuery
                                                End Using
                                            End If
                                        End Using
                                    End If

                                End Using
                            End Using
                        End If

                    End Using
                Finally
                    ' A commit needs complete of 0 or more. An exception inside the inner Try also
                    ' passes through here with complete at -1, so it rolls back and then reaches
                    ' the outer Catch.
                    If complete >= 0 Then
                        tran.Commit()
                    Else
                        tran.Rollback()
                        templateId = -1
                    End If
                    If connection IsNot Nothing Then
                        connection.Close()
                    End If
                End Try
            End Using

            ' Returns the template id, not the book id. The new book id is kept in each KeyCols
            ' element's UCve_bloq.
            Return templateId
        Catch ex As Exception
            ' The rethrown exception carries only the prefixed message; the original exception is
            ' not attached to it.
            Dim msgExcep As String = "Error al crear el Libro" & ex.Message
            Console.WriteLine(msgExcep)
            Throw New Exception(msgExcep)
        End Try

    End Function

    ''' <summary>
    ''' Returns every row of sic_conf_tab in the PROCNASA schema with its tcons, tnombre and
    ''' tnom_tab columns. A failure is written to the console and rethrown with the message
    ''' appended.
    ''' </summary>
    Function GetSimpleHelpTable() As DataTable
        Try
            Return SqlHelper.ExecuteDatatable("SELECT tcons,tnombre,tnom_tab from PROCNASA.sic_conf_tab", CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim sMensaje As String = String.Format("Error al obtener origenes de datos por {0}", ex.Message)
            Console.WriteLine(sMensaje)
            Throw New Exception(sMensaje)
        End Try
    End Function

    Public Shared Function UpdateBookVirtual(BookId As Integer, Folio As Integer, storedProcedureName As String) As Integer
        Dim oCnn As SqlClient.SqlConnection = Nothing
        Dim oCmd As SqlClient.SqlCommand = Nothing
        Try

            ' The appended Connection Timeout applies to opening the connection, and a
            ' CommandTimeout of 9999 seconds allows long runs of the procedure.
            oCnn = New SqlClient.SqlConnection(CONFIG.SystemConnectionString & ";Connection Timeout=999999")
            oCnn.Open()
            oCmd = New SqlClient.SqlCommand()
            oCmd.Connection = oCnn
            Dim x As Integer = oCmd.Connection.ConnectionTimeout
            oCmd.CommandTimeout = 9999
            oCmd.CommandText = storedProcedureName
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.Parameters.AddWithValue("@bloq", BookId)
            oCmd.Parameters.AddWithValue("@cperiodo", Folio)
            oCmd.ExecuteNonQuery()
            Return 0
        Catch ex As Exception
            MessageBox.Show("Falló la :" & ex.Message)
            Return -1
        Finally
            ' Close and Dispose run in Finally, so the connection is released on both success and
            ' failure.
            If oCnn IsNot Nothing Then
                oCnn.Close()
            End If
            If oCmd IsNot Nothing Then
                oCmd.Dispose()
            End If
            If oCnn IsNot Nothing Then
                oCnn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates the book's header table from the file named in keyCols(0). File rows whose key
    ''' values match an existing row with ihstpr = 0 become updates by ihcodo, and the other file
    ''' rows become inserts. Existing rows that no file row matched are deleted. All statements are
    ''' collected in one string and sent in a single call. Returns 0 on success, and -1 on a missing
    ''' or unsupported file, an unknown worksheet or any exception.
    ''' </summary>
    Public Shared Function UpdateFileVirtualBook(BookId As Integer, Folio As Integer, keyCols As CLS_Conf_TransfVirtual(),
                                             ColConf As CLS_FILE_VIRTUAL_CNF_DATA) As Integer
        Try
            Dim nficha As String
            Dim hreader As String
            Dim dt As DataTable
            Dim iFor As Integer
            Dim i As Integer
            Dim iCol As Integer
            Dim iSheet As Integer
            Dim dtHdr As DataTable
            Dim sKey As String
            Dim sIncludeCol As String
            Dim keyValue As Integer
            Dim sSql As String = String.Empty
            Dim SQLSET As String = String.Empty
            Dim ADIFRegs As Integer = 0
            ' Starts with one element, 0, at index 0. AddVirPos appends matched ihcodo values
            ' after it, and GetVirPos searches from index 1, so the placeholder is never matched.
            ' After matches 17 and 42 the array is {0, 17, 42}.
            Dim KeyValFound(0) As Integer
            Dim sInclude As String
            Dim Book As CLS_BookVirtual
            Dim valType As String
            Dim extExcel As String
            Dim workbook As IWorkbook
            Dim sheets As ISheets
            Dim sheetExist As Boolean = False
            Dim recsInfile As Long
            Dim dsExcel As DataSet
            Dim col() As String
            Dim sCol As String

            ' Only the first key column supplies the file path and the worksheet or table name;
            ' the others contribute only their UKeyCol.
            nficha = keyCols(0).FileName
            hreader = keyCols(0).WorkSheet

            If Not CLS_EXCEL_SUPPORT_DATA.ValidaArchivoExista(nficha, recsInfile) Then
                Return -1
            End If

            ' Returns -1 only when the file passes neither the Excel/DBF check nor the Access
            ' check.
            If Not CLS_EXCEL_SUPPORT_DATA.isValidExcelOrDbfFile(nficha) _
                AndAlso Not DataAccess.MSAccess.IsValidMSAccessFile(nficha) Then
                Return -1
            End If

            ' The instance supplies only Book.Book's Id and HeaderTableName; the keyCols and
            ' ColConf passed in drive the matching below. Its constructor throws for an invalid
            ' book id, which the Catch turns into -1.
            Book = New CLS_BookVirtual(BookId)

            ' The upper-cased extension picks the reader. .XLS goes through SpreadsheetGear, and
            ' .MDB through the Access helper with the trimmed, upper-cased password of keyCols(0).
            ' Any other extension goes through the DBF reader with the file name without extension
            ' and its folder.
            extExcel = UCase(Path.GetExtension(nficha))
            If extExcel = ".XLS" Then

                workbook = SpreadsheetGear.Factory.GetWorkbook(nficha)
                sheets = workbook.Sheets
                dsExcel = workbook.GetDataSet(CType(7, SpreadsheetGear.Data.GetDataFlags))
                ' Only the sheet name is trimmed before comparing. On a match, iSheet holds the
                ' 1-based position and the DataSet table at iSheet - 1 is used; no match returns
                ' -1.
                For iSheet = 1 To sheets.Count
                    If hreader = sheets.Item(iSheet - 1).Name.Trim Then
                        sheetExist = True
                        Exit For
                    End If
                Next
                If sheetExist Then
                    dt = dsExcel.Tables(iSheet - 1)
                Else
                    Return -1
                End If

            ElseIf extExcel = ".MDB" Then
                sSql = "select * from " & hreader
                dt = DataAccess.MSAccess.ExecuteDataTable(DataAccess.MSAccess.AccessConnectionString(nficha, keyCols(0).UPassword.Trim.ToUpper), _
                                                               sSql, _
                                                               0, 0)
            Else
                dt = CLS_EXCEL_SUPPORT_DATA.QueryDBF(Path.GetFileNameWithoutExtension(nficha), Path.GetDirectoryName(nficha))

            End If

            ' dtHdr holds every header row with ihstpr = 0 and is read once. Key lookups and the
            ' delete pass work on this copy instead of querying per file row.
            sSql = "Select * From " & Book.Book.HeaderTableName & " Where ihstpr = 0"
            dtHdr = SqlHelper.ExecuteDatatable(sSql, CONFIG.SystemConnectionString)
            Dim keys(keyCols.Length - 1) As String
            Dim colIndex(keyCols.Length - 1) As String
            ' Each key column name is stored in keys, and its ColumnCode in colIndex, found by
            ' exact name in ColConf.ColumnName. With duplicate names the last match wins. A key
            ' name missing from ColConf leaves its colIndex entry Nothing, and CInt(Nothing) later
            ' reads file column 0.
            For iFor = 1 To keyCols.Length
                i = 0
                sCol = keyCols(iFor - 1).UKeyCol
                keys(iFor - 1) = sCol
                For i = 1 To ColConf.ColumnName.Length
                    If sCol = ColConf.ColumnName(i - 1) Then
                        colIndex(iFor - 1) = ColConf.ColumnCode(i - 1)
                    End If
                Next
            Next
            ' SQLSET lists every column whose IncludeColumn equals IN_RAR_STR, in ColConf order,
            ' each with a leading comma, for example ', NOMBRE, MONTO'. GetData walks the same
            ' entries in the same order, which keeps the insert's column and value lists aligned.
            For iFor = 1 To ColConf.ColumnName.Length
                If ColConf.IncludeColumn(iFor - 1) = eColType.IN_RAR_STR Then

                    valType = ColConf.ColumnType(iFor - 1)
                    Select Case valType
                        Case eColType.CHAR_STR
                        Case eColType.NUM_STR
                        Case eColType.DATE_STR
                        Case eColType.NUMERIC_STR
                    End Select
                    SQLSET = SQLSET & ", " & ColConf.ColumnName(iFor - 1)
                End If
            Next

            ' The insert lists CVE_BLOQ and USUARIO first, then SQLSET. Its values open with the
            ' book id and the escaped initials, and GetData's ', value' pieces complete them. With
            ' NOMBRE as CHAR and MONTO as NUMERIC, a row becomes Insert Into H (CVE_BLOQ, USUARIO,
            ' NOMBRE, MONTO) Values (7, 'ABC', 'x', 12.5);.
            sIncludeCol = "Insert Into " & Book.Book.HeaderTableName & " (CVE_BLOQ, USUARIO" & SQLSET & ") Values (" & Book.Book.Id & ", '" & sqlEscape(gUsuario.Iniciales) & "'"
            ' The update text ends in ', ', so GetUpdData's 'COL = value' list follows it
            ' directly.
            sKey = "Update " & Book.Book.HeaderTableName & " Set USUARIO = '" & sqlEscape(gUsuario.Iniciales) & "', "
            sSql = ""

            For iFor = 1 To dt.Rows.Count
                iCol = 0
                ReDim col(colIndex.Length - 1)
                For iCol = 1 To colIndex.Length
                    ' Key values are read at the ColumnCode index and trimmed, while GetData and
                    ' GetUpdData read each column at its position in ColConf.
                    col(iCol - 1) = dt.Rows(iFor - 1)(CInt(colIndex(iCol - 1))).ToString.Trim()
                Next

                ' A match yields an update limited to that ihcodo and records the id; no match
                ' yields an insert and increments ADIFRegs. Each statement ends with ';' and a
                ' carriage return.
                If GetVirtualKey(keys, col, dtHdr, keyValue) Then
                    sInclude = GetUpdData(dt.Rows(iFor - 1), ColConf)
                    sSql += sKey & sInclude & " Where ihcodo = " & keyValue & ";" & Chr(13)
                    Call AddVirPos(keyValue, KeyValFound)
                Else
                    sInclude = GetData(dt.Rows(iFor - 1), ColConf)
                    sSql += sIncludeCol & sInclude & ");" & Chr(13)
                    ADIFRegs += 1
                End If

            Next

            ' Each dtHdr row whose ihcodo was not recorded gets a delete. With header rows 17, 42
            ' and 50 and file matches 17 and 42, only 50 is deleted. An empty file therefore
            ' deletes every row with ihstpr = 0.
            For iFor = 1 To dtHdr.Rows.Count
                If GetVirPos(CInt(dtHdr.Rows(iFor - 1)("ihcodo")), KeyValFound) = False Then
                    sSql += "Delete From " & Book.Book.HeaderTableName & " Where ihcodo = " & dtHdr.Rows(iFor - 1)("ihcodo") & ";" & Chr(13)
                End If
            Next

            ' ADIFRegs is written into the SQL as a literal. After 3 inserts the condition reads 3
            ' > 0, and rows of this book with a null ihstpr are set to 0; with no inserts, 0 > 0
            ' is false and the update changes nothing.
            sSql += "Update " & Book.Book.HeaderTableName & " Set ihstpr = 0"
            sSql += " Where ihstpr Is Null And " & ADIFRegs & " > 0 And CVE_BLOQ = " & Book.Book.Id & ";"
            sSql += ""
            ' The updates, inserts, deletes and the final update all go to the server in this one
            ' call.
            SqlHelper.ExecuteNonQuery(sSql, CONFIG.SystemConnectionString)
            Return 0
        Catch ex As Exception
            ' Any exception, including one from the constructor, the file readers or this batch,
            ' is swallowed and reported only as -1.
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Grows the caller's array by one with ReDim Preserve and stores the value in the new last
    ''' slot; ByRef lets the caller see the new array. Each call copies the array, so n matches cost
    ''' n copies.
    ''' </summary>
    Private Shared Sub AddVirPos(value As Integer, ByRef values() As Integer)
        Try
            ReDim Preserve values(values.Length)
            values(values.Length - 1) = value
        Catch ex As Exception
            Console.WriteLine("No fue posible adicionar el elemento {0} en el arreglo o esta ya existe.", "")
        End Try
    End Sub

    ''' <summary>
    ''' Linear search from index 1, skipping the placeholder at index 0. When no element matches,
    ''' the function name is never assigned and the Boolean default False is returned.
    ''' </summary>
    Private Shared Function GetVirPos(ByVal Key As Integer, ByVal arrI() As Integer) As Boolean
        Dim i As Integer
        Try
            For i = 1 To arrI.Length - 1
                If Key = arrI(i) Then
                    GetVirPos = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Console.WriteLine("Index se paso de su tamaño " & CStr(i) & ", tamaño del arreglo " & CStr(arrI.Length))
        End Try

    End Function
    'Valida si la llave contenida en el archivo de conversion ya se encuentra en la tabla destino 
    Private Shared Function GetVirtualKey(ByVal k() As String, ByVal arr() As String, ByVal dt As DataTable, _
                                       ByRef hdrPos As Integer) As Boolean

        ' Builds a DataTable filter from ihstpr = 0 plus one quoted comparison per key, pairing k
        ' and arr by position. Keys FOLIO and RFC with values 15 and ABC give ihstpr = 0 and FOLIO
        ' = '15' and RFC = 'ABC'. The first matching row's ihcodo goes to hdrPos and True is
        ' returned.
        Dim dr As DataRow()
        Dim sCad As String = String.Empty
        Try
            ' hdrPos is reset first, so a miss or an exception leaves it at 0. If Select throws,
            ' the method returns False and the caller inserts the row as new.
            hdrPos = 0
            sCad = "ihstpr = 0"
            For i As Integer = 1 To k.Length
                sCad += " and " & k(i - 1).Trim & " = '" & arr(i - 1).Trim & "'"
            Next
            dr = dt.Select(sCad)
            If dr.Length = 0 Then
                Return False
            Else
                hdrPos = dr(0)("ihcodo")
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the ', value' list for an insert, one item per ColConf entry whose IncludeColumn
    ''' equals IN_RAR_STR, reading the DataRow column at the same position. CHAR and NUM values are
    ''' escaped and quoted, DATE values are written as 'yyyyMMdd', and NUMERIC values go in unquoted
    ''' after CDbl. DBNull or unparsable input becomes NULL, and an entry whose type is none of
    ''' these four appends nothing.
    ''' </summary>
    Private Shared Function GetData(ByVal DR As DataRow, ByVal fcnf As CLS_FILE_VIRTUAL_CNF_DATA) As String
        Dim i As Integer
        Dim sFecha As String
        Dim bError As Boolean
        Dim tipoDato As String
        Dim dFecha As Date
        Dim aux As String = String.Empty
        Dim nPos1 As Integer
        Dim nPos2 As Integer
        Dim sMes As String
        Dim sDia As String
        Dim sAnio As String
        Dim sValor As String
        Try
            For i = 1 To fcnf.ColumnName.Length
                If fcnf.IncludeColumn(i - 1) = eColType.IN_RAR_STR Then
                    tipoDato = fcnf.ColumnType(i - 1)
                    If tipoDato = eColType.CHAR_STR Then
                        If Not IsDBNull(DR(i - 1)) Then
                            aux = aux & ", '" & CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1))) & "'"
                        Else
                            aux = aux & ", NULL"
                        End If
                    End If
                    If tipoDato = eColType.NUM_STR Then
                        If Not IsDBNull(DR(i - 1)) Then
                            aux = aux & ", '" & CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1))) & "'"
                        Else
                            aux = aux & ", NULL"
                        End If
                    End If
                    ' Dates are handled as month/day/year text. A date value is first formatted as
                    ' MM/dd/yyyy, any other value is used as escaped text, and the two slashes
                    ' split it into month, day and year.
                    If tipoDato = eColType.DATE_STR Then
                        bError = False
                        If Not IsDBNull(DR(i - 1)) Then
                            If IsDate(DR(i - 1)) Then
                                sFecha = Format(DR(i - 1), "MM/dd/yyyy")
                            Else
                                sFecha = CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1)))
                            End If
                        Else
                            sFecha = String.Empty
                        End If
                        If sFecha.Length > 0 Then
                            ' For the text 13/45/2020, the first slash is at 3, so the month is
                            ' 13. The second slash is at 6, so the day is the two characters
                            ' between, 45, and the year is 2020. New Date(2020, 13, 45) throws,
                            ' bError is set and NULL is written. Month 03, day 07 and year 2021
                            ' would give '20210307'.
                            nPos1 = InStr(sFecha, "/")
                            If nPos1 <= 0 Then
                                bError = True
                            Else
                                sMes = sFecha.Substring(0, nPos1 - 1)
                                nPos2 = InStr(nPos1 + 1, sFecha, "/")
                                If nPos2 <= 0 Then
                                    bError = True
                                Else
                                    sDia = sFecha.Substring(nPos1, nPos2 - nPos1 - 1)
                                    sAnio = sFecha.Substring(nPos2)
                                    If Not IsNumeric(sAnio) Then
                                        bError = True
                                    End If
                                    If Not IsNumeric(sMes) Then
                                        bError = True
                                    End If
                                    If Not IsNumeric(sDia) Then
                                        bError = True
                                    End If
                                    Try
                                        dFecha = New Date(CInt(sAnio), CInt(sMes), CInt(sDia))
                                    Catch ex As Exception
                                        bError = True
                                    End Try
                                    If IsNothing(dFecha) Then
                                        bError = True
                                    End If
                                End If
                            End If
                            If Not bError Then
                                aux = aux & ", '" & Format(dFecha, "yyyyMMdd") & "'"
                            Else
                                aux += ", NULL"
                            End If
                        Else
                            aux += ", NULL"
                        End If
                    End If
                    If tipoDato = eColType.NUMERIC_STR Then
                        If Not IsDBNull(DR(i - 1)) Then
                            sValor = CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1)))
                        Else
                            sValor = String.Empty
                        End If
                        ' IsNumeric decides between the number and NULL. The empty string that
                        ' stands for a DBNull cell is not numeric, so that cell becomes NULL.
                        If IsNumeric(sValor) Then
                            Dim dValor As Double = CDbl(sValor)
                            aux += ", " & dValor
                        Else
                            aux += ", NULL"
                        End If
                    End If
                End If
            Next
            GetData = aux
        Catch ex As Exception
            ' On any exception the whole list is discarded and an empty string is returned, after
            ' the message and stack trace are written to the console.
            Console.WriteLine("" & ex.Message & ex.StackTrace)
            GetData = String.Empty
        End Try


    End Function
    ''' <summary>
    ''' Uses the same per-column conversions as GetData, but produces 'COL = value' pairs joined by
    ''' ', ' for an update, with FirsT suppressing the separator before the first pair. There is no
    ''' Try here, so an exception propagates to UpdateFileVirtualBook, which then returns -1.
    ''' </summary>
    Private Shared Function GetUpdData(ByVal DR As DataRow, ByVal fcnf As CLS_FILE_VIRTUAL_CNF_DATA) As String
        Dim aux As String = String.Empty
        Dim i As Integer
        Dim sFecha As String
        Dim bError As Boolean
        Dim nPos1 As Integer
        Dim tipoDato As String
        Dim nPos2 As Integer
        Dim sValor As String
        Dim FirsT As Boolean = True
        Dim dFecha As Date

        For i = 1 To fcnf.ColumnName.Length
            If fcnf.IncludeColumn(i - 1) = eColType.IN_RAR_STR Then
                Dim sDia As String
                Dim sMes As String
                Dim sAnio As String
                If FirsT Then
                    FirsT = False
                Else
                    aux += ", "
                End If
                ' The column name comes from ColConf.ColumnName at the same index used to read the
                ' DataRow, so a file column's position has to match its ColConf position.
                aux = aux & fcnf.ColumnName(i - 1) & " = "
                tipoDato = fcnf.ColumnType(i - 1)
                If tipoDato = eColType.CHAR_STR Then
                    If Not IsDBNull(DR(i - 1)) Then
                        aux = aux & "'" & CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1))) & "'"
                    Else
                        aux += "NULL"
                    End If
                End If
                If tipoDato = eColType.NUM_STR Then
                    If Not IsDBNull(DR(i - 1)) Then
                        aux = aux & "'" & CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1))) & "'"
                    Else
                        aux += "NULL"
                    End If
                End If
                If tipoDato = eColType.DATE_STR Then
                    bError = False
                    If Not IsDBNull(DR(i - 1)) Then
                        If IsDate(DR(i - 1)) Then
                            sFecha = Format(DR(i - 1), "MM/dd/yyyy")
                        Else
                            sFecha = CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1)))
                        End If
                    Else
                        sFecha = String.Empty
                    End If
                    If sFecha.Length > 0 Then
                        nPos1 = InStr(sFecha, "/")
                        If nPos1 <= 0 Then
                            bError = True
                        Else
                            sMes = sFecha.Substring(0, nPos1 - 1)
                            nPos2 = InStr(nPos1 + 1, sFecha, "/")
                            If nPos2 <= 0 Then
                                bError = True
                            Else
                                sDia = sFecha.Substring(nPos1, nPos2 - nPos1 - 1)
                                sAnio = sFecha.Substring(nPos2)
                                If Not IsNumeric(sAnio) Then
                                    bError = True
                                End If
                                If Not IsNumeric(sMes) Then
                                    bError = True
                                End If
                                If Not IsNumeric(sDia) Then
                                    bError = True
                                End If
                                Try
                                    dFecha = New Date(CInt(sAnio), CInt(sMes), CInt(sDia))
                                Catch ex As Exception
                                    bError = True
                                End Try
                                If IsNothing(dFecha) Then
                                    bError = True
                                End If
                            End If
                        End If
                        If Not bError Then
                            aux = aux & "'" & Format(dFecha, "yyyyMMdd") & "'"
                        Else
                            aux += "NULL"
                        End If
                    Else
                        aux += "NULL"
                    End If
                End If
                If tipoDato = eColType.NUMERIC_STR Then
                    If Not IsDBNull(DR(i - 1)) Then
                        sValor = CLS_EXCEL_SUPPORT_DATA.sqlEscape(CStr(DR(i - 1)))
                    Else
                        sValor = String.Empty
                    End If
                    If IsNumeric(sValor) Then
                        Dim dValor As Double = CDbl(sValor)
                        aux &= CStr(dValor)
                    Else
                        aux += "NULL"
                    End If
                End If
            End If
        Next
        GetUpdData = aux

    End Function

    ''' <summary>
    ''' Appends a value to the caller's array the same way AddVirPos does, growing it by one with
    ''' ReDim Preserve. The console message on failure includes the value.
    ''' </summary>
    Private Shared Sub AddValKeyPos(ByVal value As Integer, ByRef values() As Integer)
        Try
            ReDim Preserve values(values.Length)
            values(values.Length - 1) = value
        Catch ex As Exception
            Console.WriteLine("No fue posible adicionar el elemento {0} en el arreglo o esta ya existe.", value)
        End Try
    End Sub
End Class
End Namespace
