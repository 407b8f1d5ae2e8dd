Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.InternalBooks
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer.DefaultBooks
    Public Class CLS_PolizaDAL

        ''' <summary>
        ''' Starts from the default book and table names, then, when the id is positive, asks
        ''' CLS_Conf_Bloq for that book and takes its name and header table from the result. The
        ''' connection string is read from the global configuration first, because the book lookup
        ''' uses it. With an id of zero or less, the defaults stay in place and no query runs.
        ''' </summary>
        Public Sub New(pIdBookPolizas As Integer)

            Me.BookName = "ePoliza"
            Me.HeaderTableName = "ePoliza"
            Me.IdBookPolizas = pIdBookPolizas

            ' ConnectionString is copied only when the configuration exists and holds a non-empty
            ' value. Otherwise it stays Nothing until a caller sets it.
            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

            If IdBookPolizas > 0 Then
                Dim confBlo As New CLS_Conf_Bloq
                Dim BookInfo As EntityObjects.CLS_BookInfo

                confBlo.ConnectionString = Me.ConnectionString
                BookInfo = confBlo.GetBook(IdBookPolizas)
                Me.BookName = BookInfo.Name
                Me.HeaderTableName = BookInfo.HeaderTableName
            End If
        End Sub

        ''' <summary>
        ''' Resolves a book by name. The given text, or a subquery built from it, is passed to
        ''' CLS_Conf_Bloq.GetBook, and whatever string was sent becomes BookName. IdBookPolizas and
        ''' HeaderTableName change only when a book comes back, so an unknown name leaves Id at 0
        ''' and the default header table.
        ''' </summary>
        Public Sub New(PolizasBookName As String)

            Me.BookName = "ePoliza"
            Me.HeaderTableName = "ePoliza"

            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

            If Not String.IsNullOrEmpty(PolizasBookName) Then
                Dim confBlo As New CLS_Conf_Bloq
                Dim BookInfo As EntityObjects.CLS_BookInfo

                confBlo.ConnectionString = Me.ConnectionString

                ' IndexOf here is case-sensitive, so only input holding lowercase "epoliza" is
                ' rewritten. The replacement is SQL text, not a name: a subquery that finds the
                ' _bloques row whose Nombre, after normalising, equals the input. Normalising
                ' drops ')', turns '(', '-' and ' ' into '_', then appends '_'. For example,
                ' Nombre "epoliza ventas" becomes "epoliza_ventas_", so input "epoliza_ventas_"
                ' picks it. BookName then holds this subquery text, not the resolved name.
                If PolizasBookName.IndexOf("epoliza") > -1 Then
                    PolizasBookName = String.Format("(select top 1 Nombre from _bloques where replace(replace(replace(replace(Nombre, ')',''), '(', '_'),'-','_'), ' ', '_') + '_' = '{0}')", Funciones.sqlEscape(PolizasBookName))
                End If

                BookInfo = confBlo.GetBook(PolizasBookName)
                Me.BookName = PolizasBookName

                If BookInfo IsNot Nothing Then
                    Me.IdBookPolizas = BookInfo.Id
                    Me.HeaderTableName = BookInfo.HeaderTableName
                End If


            End If
        End Sub
        ''' <summary>
        ''' Uses only the default book and header table, with IdBookPolizas left at 0, and takes the
        ''' connection string from the global configuration when one is set.
        ''' </summary>
        Public Sub New()

            Me.BookName = "ePoliza"
            Me.HeaderTableName = "ePoliza"

            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

        End Sub

        ''' <summary>
        ''' Same values the constructors use as defaults for BookName and HeaderTableName.
        ''' </summary>
        Public Const ePolizaBookName As String = "ePoliza"
        Public Const ePolizaHeaderTableName As String = "ePoliza"

        Private mConnectionString As String
        ''' <summary>
        ''' Used by every query and transaction in this class, and passed on to the CLS_Conf_Bloq
        ''' and CLS_MatriculaDal helpers it creates.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = value
            End Set
        End Property

        Private mIdBookPolizas As Integer
        ''' <summary>
        ''' Written into the [ModSource] column of every row that Insert builds, so rows saved
        ''' through the default constructor carry 0 there.
        ''' </summary>
        Public Property IdBookPolizas() As Integer
            Get
                Return mIdBookPolizas
            End Get
            Set(value As Integer)
                mIdBookPolizas = value
            End Set
        End Property
        Private mBookName As String
        Public Property BookName() As String
            Get
                Return mBookName
            End Get
            Set(value As String)
                mBookName = value
            End Set
        End Property
        Private mHeaderTableName As String
        ''' <summary>
        ''' Target table for Insert, Update and ActualizaPolizasExistentes. GetSaldoFactura and
        ''' GetPolizaDelUUID always query the ePoliza table, whatever this holds.
        ''' </summary>
        Public Property HeaderTableName() As String
            Get
                Return mHeaderTableName
            End Get
            Set(value As String)
                mHeaderTableName = value
            End Set
        End Property

        ''' <summary>
        ''' Looks up the first ePoliza row matching the client reference and invoice number, with
        ''' both values escaped into the SQL text. The scalar is converted to Decimal only when it
        ''' is present and numeric. Otherwise the result stays at the Decimal default of 0, so "no
        ''' row" and a zero result look the same to callers.
        ''' </summary>
        Public Function GetSaldoFactura(CveCtaCliente As String, NumeroReferencia As String) As Decimal
            Dim Value As Decimal
            Dim OValue As Object = SqlHelper.ExecuteScalar(String.Format("select TOP 1 1 Saldo FROM ePoliza where ReferenciaMovto = '{0}' AND [Factura-Referencia] = '{1}' ", Funciones.sqlEscape(CveCtaCliente), Funciones.sqlEscape(NumeroReferencia)), Me.ConnectionString)

            If OValue IsNot Nothing Then
                If IsNumeric(OValue) Then
                    Value = CDec(OValue)
                End If
            End If
            Return Value

        End Function

        ''' <summary>
        ''' Same lookup as the two-argument overload, with the invoice series added as a third
        ''' filter. It also returns 0 when nothing matches or the scalar is not numeric.
        ''' </summary>
        Public Function GetSaldoFactura(CveCtaCliente As String, SerieReferencia As String, NumeroReferencia As String) As Decimal
            Dim Value As Decimal
            Dim OValue As Object = SqlHelper.ExecuteScalar(String.Format("select TOP 1 1 from ePoliza where ReferenciaMovto = '{0}' AND [Serie_Referencia] = '{1}' AND [Factura-Referencia] = '{2}' ", Funciones.sqlEscape(CveCtaCliente), Funciones.sqlEscape(SerieReferencia), Funciones.sqlEscape(NumeroReferencia)), Me.ConnectionString)

            If OValue IsNot Nothing Then
                If IsNumeric(OValue) Then
                    Value = CDec(OValue)
                End If
            End If
            Return Value
        End Function
        ''' <summary>
        ''' Finds another poliza file that already carries the given UUID, skipping the file named
        ''' in PolizaAIgnorar. The LIKE pattern wraps the UUID in '%' on both sides, so it matches
        ''' the value anywhere inside UUID_Timbre. Only the first row's _nombre_archivo is returned.
        ''' </summary>
        Public Function GetPolizaDelUUID(PolizaAIgnorar As String, UUID As String) As String
            Dim sqlGetPol As String = "select Top 1 _nombre_archivo from ePoliza where _nombre_archivo <> '{0}' and UUID_Timbre Like '%{1}%'  "
            Return SqlHelper.ExecuteScalar(String.Format(sqlGetPol, Funciones.sqlEscape(PolizaAIgnorar), Funciones.sqlEscape(UUID)), Me.ConnectionString)

        End Function
        ''' <summary>
        ''' Returns a table holding just the Id column of every row in the named table for one
        ''' process year and month, matched on YearInt and MonthInt. The table name is wrapped in
        ''' brackets and the two integers are formatted straight into the query.
        ''' </summary>
        Public Function getPolizasInvert(tableName As String, anio As Integer, mes As Integer)

            Return SqlHelper.ExecuteDatatable(String.Format("SELECT Id FROM [{0}]  WHERE [YearInt]= {1} AND [MonthInt]= {2}", tableName, anio, mes), Me.ConnectionString)

        End Function
        ''' <summary>
        ''' Saves a list of poliza rows in one Serializable transaction on its own connection. It
        ''' assigns a new folio if no row has one yet, marks any PolizasExistentes as updated, then
        ''' runs one batch of INSERT and UPDATE statements. On any error everything rolls back and
        ''' only the original message is kept in the new exception. The returned folio is empty when
        ''' the rows already had one.
        ''' </summary>
        Public Function Save(DetalleDePoliza As List(Of CLS_PolizaInfo), Optional PolizasExistentes As List(Of CLS_PolizaInfo) = Nothing) As String
            Dim Transaction As SqlTransaction
            Dim SqlCommand As SqlCommand
            Dim FolioPoliza As String = String.Empty
            Dim MatriculaDAL As CLS_MatriculaDal

            Using CnPoliza = New SqlConnection(ConnectionString)
                SqlCommand = New SqlCommand
                CnPoliza.Open()
                Transaction = CnPoliza.BeginTransaction(Data.IsolationLevel.Serializable)
                Try
                    ' A folio is fetched only when no row carries one; a single row with a folio
                    ' above 0 skips generation. The lookup keys on the first row's
                    ' IdCapturaContable, the last two digits of its year (2024 gives "24") and a
                    ' two-digit month (3 gives "03"). The query is wrapped by
                    ' GetOrCreateFolioScript and runs inside this transaction, so a rollback also
                    ' undoes any folio it created.
                    If Not RegistrosTienenFolioPoliza(DetalleDePoliza) Then
                        MatriculaDAL = New CLS_MatriculaDal
                        MatriculaDAL.ConnectionString = Me.ConnectionString
                        Dim scriptFolio As String = String.Format("select TOP 1 [Folio] from _matriculacontable where IdCapturaContable = {0} AND AñoProceso = {1} AND MesProceso = {2} ", IIf(DetalleDePoliza(0).IdCapturaContable > 0, DetalleDePoliza(0).IdCapturaContable, String.Empty), DetalleDePoliza(0).AnioProceso.ToString.Substring(2), IIf(DetalleDePoliza(0).MesProceso < 10, "0" + DetalleDePoliza(0).MesProceso.ToString, DetalleDePoliza(0).MesProceso.ToString))
                        Using cmdScript = New SqlCommand(MatriculaDAL.GetOrCreateFolioScript(scriptFolio), CnPoliza, Transaction)
                            FolioPoliza = cmdScript.ExecuteScalar()
                        End Using

                        ' Every row gets the same folio before validation, so PolizaEsValida's
                        ' check that all folios match passes for generated folios.
                        For Each CLS_PolInfo As CLS_PolizaInfo In DetalleDePoliza
                            CLS_PolInfo.FolioPoliza = FolioPoliza
                        Next
                    End If

                    ' Existing rows are flagged before the new batch runs, inside the same
                    ' transaction, so a failure later in Save also undoes the flag.
                    If PolizasExistentes IsNot Nothing Then
                        If PolizasExistentes.Count > 0 Then
                            Using cmdActualiza = New SqlCommand(ActualizaPolizasExistentes(PolizasExistentes), CnPoliza, Transaction)
                                cmdActualiza.ExecuteScalar()
                            End Using
                        End If
                    End If
                    Dim sqlInsert As New StringBuilder
                    ' Recorrer los registros del asiento
                    Dim Key As Integer = 1
                    ' PolizaEsValida throws on an empty list, negative amounts, zero-amount rows
                    ' or mixed folios, which sends control to the Catch and rollback. When it just
                    ' returns False, no statements are added to the batch.
                    If PolizaEsValida(DetalleDePoliza) Then
                        ' Rows with Id 0 become INSERTs and all others UPDATEs by Id. Key numbers
                        ' only the inserted rows, in list order: for rows with Ids 0, 7, 0 the two
                        ' inserts get NumMovto 1 and 2.
                        For Each Detalle In DetalleDePoliza
                            If Detalle.Id = 0 Then
                                sqlInsert.AppendLine(Me.Insert(Detalle, Key))
                                Key += 1
                            Else
                                sqlInsert.AppendLine(Me.Update(Detalle))
                            End If
                        Next
                    End If

                    sqlInsert.ToString()

                    SqlCommand.Transaction = Transaction
                    SqlCommand.CommandText = 1
                    SqlCommand.CommandText = sqlInsert.ToString
                    SqlCommand.Connection = CnPoliza
                    ' All inserts and updates travel in one command, so they succeed or fail
                    ' together before the commit.
                    SqlCommand.ExecuteNonQuery()
                    Transaction.Commit()
                Catch ex As Exception
                    ' Rollback undoes the folio creation, the existing-row flags and the batch
                    ' together. The Finally disposes the transaction and closes the connection on
                    ' both paths.
                    Transaction.Rollback()
                    Throw New Exception(String.Format("No se logro Guardar la poliza {0}", ex.Message))
                Finally
                    Transaction.Dispose()
                    CnPoliza.Close()
                End Try
            End Using

            Return FolioPoliza
        End Function

        ''' <summary>
        ''' Same save flow as the other overload, but run on a transaction owned by the caller.
        ''' Validation runs first, and an invalid list returns an empty string before any folio is
        ''' requested. This method does not commit, so the caller decides when the work becomes
        ''' permanent. Existing rows are not flagged here.
        ''' </summary>
        Public Function Save(DetalleDePoliza As List(Of CLS_PolizaInfo), Transaction As CLS_SqlCommandWithTransaction) As String
            Dim FolioPoliza As String = String.Empty
            Dim MatriculaDAL As CLS_MatriculaDal

            Try
                If Not PolizaEsValida(DetalleDePoliza) Then Return FolioPoliza

                If Not RegistrosTienenFolioPoliza(DetalleDePoliza) Then
                    MatriculaDAL = New CLS_MatriculaDal
                    MatriculaDAL.ConnectionString = Me.ConnectionString
                    Dim scriptFolio As String = String.Format("select TOP 1 [Folio] from _matriculacontable where IdCapturaContable = {0} AND AñoProceso = {1} AND MesProceso = {2} ", IIf(DetalleDePoliza(0).IdCapturaContable > 0, DetalleDePoliza(0).IdCapturaContable, String.Empty), DetalleDePoliza(0).AnioProceso.ToString.Substring(2), IIf(DetalleDePoliza(0).MesProceso < 10, "0" + DetalleDePoliza(0).MesProceso.ToString, DetalleDePoliza(0).MesProceso.ToString))
                    ' The scalar from the folio script is turned into text for the return value
                    ' and into an Integer for each row. A result that cannot convert throws and
                    ' reaches the rollback below.
                    FolioPoliza = CStr(Transaction.ExecuteScalar(MatriculaDAL.GetOrCreateFolioScript(scriptFolio)))
                    For Each CLS_PolInfo As CLS_PolizaInfo In DetalleDePoliza
                        CLS_PolInfo.FolioPoliza = CInt(FolioPoliza)
                    Next
                End If

                Dim sqlInsert As New StringBuilder
                ' Recorrer los registros del asiento
                Dim Key As Integer = 1
                ' Row numbering and the insert-or-update choice match the other Save: only Id 0
                ' rows are inserted, numbered 1, 2, 3 in list order.
                For Each Detalle In DetalleDePoliza
                    If Detalle.Id = 0 Then
                        sqlInsert.AppendLine(Me.Insert(Detalle, Key))
                        Key += 1
                    Else
                        sqlInsert.AppendLine(Me.Update(Detalle))
                    End If
                Next
                Transaction.ExecuteScalar(sqlInsert.ToString)
            Catch ex As Exception
                ' Rolls back the shared transaction, so work the caller did earlier on it is
                ' undone too, then rethrows with only the original message.
                Transaction.RollBackTransaction()
                Throw New Exception(String.Format("No se logro Guardar la poliza {0}", ex.Message))
            End Try
            Return FolioPoliza
        End Function


        ''' <summary>
        ''' Builds one INSERT for HeaderTableName, followed by SELECT SCOPE_IDENTITY() so the new Id
        ''' is produced after the row is written. Columns and values are built as two parallel lists
        ''' in the same order. Each values line must stay in step with the fields line at the same
        ''' position, or values land in the wrong columns.
        ''' </summary>
        Public Function Insert(PolizaDetalleInfo As CLS_PolizaInfo, NumeroDemovimiento As Integer) As String
            Dim fields As String = String.Empty

            ' fields columns 
            fields += String.Format("{0}, {1}, {2}, {3}, ", "[FechaCap]", "[ModSource]", "[FechaMod]", "[UsuarioMod]")
            fields += String.Format("{0}, {1}, {2}, ", "[HoraCap]", "[HoraMod]", "[IdCorreoFactura]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4}, ", "[CveEmpresa]", "[CveBusqueda1]", "[CveBusqueda2]", "[Estatus]", "[CveCtaContable]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4}, ", "[CveDepartamento]", "[Serie_Referencia]", "[EstatusDet]", "[TipoMovto]", "[CveFlujo]")
            fields += String.Format("{0}, {1}, {2}, {3}, ", "[RFC]", "[Config]", "[Moneda]", "[DescripCuenta]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4}, ", "[ReferenciaMovto]", "[ReferPoliza]", "[UUID_Timbre]", "[FechaPoliza]", "[FechaMovto]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4}, ", "[FechaDocto]", "[Folio]", "[NumPoliza]", "[IdCapturaContable]", "[NumMovto]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4}, ", "[Debe]", "[Haber]", "[Factura-Referencia]", "[MonthInt]", "[YearInt]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4}, ", "[MesSinfExport]", "[INV_TipoDoc]", "[INV_NoDoc]", "[INV_IdSupplier]", "[IdGuardata]")
            fields += String.Format("{0}, {1}, {2}, {3}, {4} ", "[TotalXML]", "[IdGrupoXMLs]", "[IdProcesoImportacion]", "[Paridad]", "[CopaConceptoServicio]")

            ' The first seven values are not taken from the row. They are capture date and
            ' modification time from GETDATE(), the book id as ModSource, the current user's
            ' initials, zeros for both hour columns, and NULL for IdCorreoFactura.
            Dim values As String = String.Empty

            ' Values Columns
            values += String.Format("{0}, {1}, {2}, '{3}', ", "CONVERT(DATETIME, GETDATE(), 103)", IdBookPolizas, "GETDATE()", Funciones.sqlEscape([GLOBAL].gUsuario.Iniciales))
            values += String.Format("{0}, {1}, {2}, ", "0", "0", "NULL")
            ' Text fields are escaped and quoted, and a field that is Nothing becomes the SQL
            ' keyword Null rather than an empty string.
            values += String.Format("{0}, {1}, {2}, {3}, {4}, ", IIf(PolizaDetalleInfo.CveEmpresa IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveEmpresa)), "Null"), IIf(PolizaDetalleInfo.CveBusqueda1 IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveBusqueda1)), "Null"), IIf(PolizaDetalleInfo.CveBusqueda2 IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveBusqueda2)), "Null"), IIf(PolizaDetalleInfo.Estatus IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.Estatus)), "Null"), IIf(PolizaDetalleInfo.CveCtaContable IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveCtaContable)), "Null"))
            values += String.Format("{0}, {1}, {2}, {3}, {4}, ", IIf(PolizaDetalleInfo.CveDepartamento IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveDepartamento)), "Null"), IIf(PolizaDetalleInfo.SerieReferencia IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.SerieReferencia)), "Null"), IIf(PolizaDetalleInfo.EstatusDet IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.EstatusDet)), "Null"), IIf(PolizaDetalleInfo.TipoMovimiento IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.TipoMovimiento)), "Null"), IIf(PolizaDetalleInfo.CveFlujo IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveFlujo)), "Null"))
            values += String.Format("{0}, {1}, {2}, {3}, ", IIf(PolizaDetalleInfo.RFCxml IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.RFCxml)), "Null"), IIf(PolizaDetalleInfo.versPoliza IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.versPoliza)), "Null"), IIf(PolizaDetalleInfo.Moneda IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.Moneda)), "Null"), IIf(PolizaDetalleInfo.DescripCuenta IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.DescripCuenta)), "Null"))
            ' Dates are written as dd/MM/yyyy text literals. A date that formats as 01/01/1900 is
            ' treated as unset and stored as NULL; for example, a FechaPoliza of 15 March 2024
            ' becomes '15/03/2024'.
            values += String.Format("{0}, {1}, {2}, {3}, {4}, ", IIf(PolizaDetalleInfo.ReferenciaMovto IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.ReferenciaMovto)), "Null"), IIf(PolizaDetalleInfo.ReferPoliza IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.ReferPoliza)), "Null"), IIf(PolizaDetalleInfo.UUIDxml IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.UUIDxml)), "Null"), IIf(PolizaDetalleInfo.FechaPoliza.ToString("dd/MM/yyyy") <> "01/01/1900", String.Format("'{0}'", PolizaDetalleInfo.FechaPoliza.ToString("dd/MM/yyyy")), "Null"), IIf(PolizaDetalleInfo.FechaMovto.ToString("dd/MM/yyyy") <> "01/01/1900", String.Format("'{0}'", PolizaDetalleInfo.FechaMovto.ToString("dd/MM/yyyy")), "Null"))
            ' NumeroDemovimiento, the position counter from Save, goes into NumMovto, while Folio
            ' and IdCapturaContable come from the row.
            values += String.Format("{0}, {1}, {2}, {3}, {4}, ", IIf(PolizaDetalleInfo.FechaDocumento.ToString("dd/MM/yyyy") <> "01/01/1900", String.Format("'{0}'", PolizaDetalleInfo.FechaDocumento.ToString("dd/MM/yyyy")), "Null"), IIf(PolizaDetalleInfo.FolioPoliza.ToString IsNot Nothing, PolizaDetalleInfo.FolioPoliza, "Null"), IIf(PolizaDetalleInfo.NumPoliza IsNot Nothing, PolizaDetalleInfo.NumPoliza, "Null"), IIf(PolizaDetalleInfo.IdCapturaContable.ToString IsNot Nothing, PolizaDetalleInfo.IdCapturaContable, "Null"), NumeroDemovimiento)
            values += String.Format("{0}, {1}, {2}, {3}, {4}, ", IIf(PolizaDetalleInfo.Cargo.ToString IsNot Nothing, PolizaDetalleInfo.Cargo, "Null"), IIf(PolizaDetalleInfo.Credito.ToString IsNot Nothing, PolizaDetalleInfo.Credito, "Null"), IIf(PolizaDetalleInfo.NumReferencia IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.NumReferencia)), "Null"), IIf(PolizaDetalleInfo.MesProceso.ToString IsNot Nothing, PolizaDetalleInfo.MesProceso, "Null"), IIf(PolizaDetalleInfo.AnioProceso.ToString IsNot Nothing, PolizaDetalleInfo.AnioProceso, "Null"))
            values += String.Format("{0}, {1}, {2}, {3}, {4}, ", IIf(PolizaDetalleInfo.MesSinfExport.ToString IsNot Nothing, PolizaDetalleInfo.MesSinfExport, "Null"), IIf(PolizaDetalleInfo.INV_TipoDoc.ToString IsNot Nothing, PolizaDetalleInfo.INV_TipoDoc, "Null"), IIf(PolizaDetalleInfo.INV_NoDoc.ToString IsNot Nothing, PolizaDetalleInfo.INV_NoDoc, "Null"), IIf(PolizaDetalleInfo.INV_IdSupplier.ToString IsNot Nothing, PolizaDetalleInfo.INV_IdSupplier, "Null"), IIf(PolizaDetalleInfo.IdGuardata.ToString IsNot Nothing, PolizaDetalleInfo.IdGuardata, "Null"))
            ' Paridad and CopaConceptoServicio are the only nullable values here. A missing
            ' Paridad becomes NULL, and a present one goes in unquoted through its ToString.
            values += String.Format("{0}, {1}, {2}, {3}, {4} ", IIf(PolizaDetalleInfo.MontoXML.ToString IsNot Nothing, PolizaDetalleInfo.MontoXML, "Null"), IIf(PolizaDetalleInfo.IdGrupoXMLs.ToString IsNot Nothing, PolizaDetalleInfo.IdGrupoXMLs, "Null"), IIf(PolizaDetalleInfo.IdProcesoImportacion.ToString IsNot Nothing, PolizaDetalleInfo.IdProcesoImportacion, "Null"), If(PolizaDetalleInfo.Paridad IsNot Nothing, PolizaDetalleInfo.Paridad.ToString, "Null"), If(PolizaDetalleInfo.CopaConceptoServicio IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CopaConceptoServicio.ToString)), "Null"))

            Return String.Format("INSERT INTO {0} ({1}) VALUES ({2}); SELECT SCOPE_IDENTITY();", Me.HeaderTableName, fields, values, Me.IdBookPolizas)
        End Function

        ''' <summary>
        ''' Builds one UPDATE on HeaderTableName keyed by the row's Id. It rewrites the same data
        ''' columns as Insert but leaves the capture columns alone: FechaCap, ModSource, HoraCap,
        ''' HoraMod, IdCorreoFactura and NumMovto. It stamps FechaMod with GETDATE() and UsuarioMod
        ''' with the current user's initials.
        ''' </summary>
        Public Function Update(PolizaDetalleInfo As CLS_PolizaInfo) As String

            Dim Set_values As String = String.Empty

            Set_values += String.Format(" {0}  = {1},  {2}  = '{3}', ", "[FechaMod]", "GETDATE()", "[UsuarioMod]", Funciones.sqlEscape([GLOBAL].gUsuario.Iniciales))

            ' Null rules match Insert: text is escaped and quoted, and Nothing becomes Null.
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[CveEmpresa]", IIf(PolizaDetalleInfo.CveEmpresa IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveEmpresa)), "Null"), "[CveBusqueda1]", IIf(PolizaDetalleInfo.CveBusqueda1 IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveBusqueda1)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[CveBusqueda2]", IIf(PolizaDetalleInfo.CveBusqueda2 IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveBusqueda2)), "Null"), "[Estatus]", IIf(PolizaDetalleInfo.Estatus IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.Estatus)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[CveCtaContable]", IIf(PolizaDetalleInfo.CveCtaContable IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveCtaContable)), "Null"), "[CveDepartamento]", IIf(PolizaDetalleInfo.CveDepartamento IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveDepartamento)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[Serie_Referencia]", IIf(PolizaDetalleInfo.SerieReferencia IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.SerieReferencia)), "Null"), "[EstatusDet]", IIf(PolizaDetalleInfo.EstatusDet IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.EstatusDet)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[TipoMovto]", IIf(PolizaDetalleInfo.TipoMovimiento IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.TipoMovimiento)), "Null"), "[CveFlujo]", IIf(PolizaDetalleInfo.CveFlujo IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CveFlujo)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[RFC]", IIf(PolizaDetalleInfo.RFCxml IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.RFCxml)), "Null"), "[Config]", IIf(PolizaDetalleInfo.versPoliza IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.versPoliza)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[Moneda]", IIf(PolizaDetalleInfo.Moneda IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.Moneda)), "Null"), "[DescripCuenta]", IIf(PolizaDetalleInfo.DescripCuenta IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.DescripCuenta)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[ReferenciaMovto]", IIf(PolizaDetalleInfo.ReferenciaMovto IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.ReferenciaMovto)), "Null"), "[ReferPoliza]", IIf(PolizaDetalleInfo.ReferPoliza IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.ReferPoliza)), "Null"))
            ' The 01/01/1900 date sentinel maps to NULL here as in Insert, so a date cleared on
            ' the object is cleared in the table.
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[UUID_Timbre]", IIf(PolizaDetalleInfo.UUIDxml IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.UUIDxml)), "Null"), "[FechaPoliza]", IIf(PolizaDetalleInfo.FechaPoliza.ToString("dd/MM/yyyy") <> "01/01/1900", String.Format("'{0}'", PolizaDetalleInfo.FechaPoliza.ToString("dd/MM/yyyy")), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2} = {3},", "[FechaMovto]", IIf(PolizaDetalleInfo.FechaMovto.ToString("dd/MM/yyyy") <> "01/01/1900", String.Format("'{0}'", PolizaDetalleInfo.FechaMovto.ToString("dd/MM/yyyy")), "Null"), "[FechaDocto]", IIf(PolizaDetalleInfo.FechaDocumento.ToString("dd/MM/yyyy") <> "01/01/1900", String.Format("'{0}'", PolizaDetalleInfo.FechaDocumento.ToString("dd/MM/yyyy")), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[Folio]", IIf(PolizaDetalleInfo.FolioPoliza.ToString IsNot Nothing, PolizaDetalleInfo.FolioPoliza, "Null"), "[NumPoliza]", IIf(PolizaDetalleInfo.NumPoliza.ToString IsNot Nothing, PolizaDetalleInfo.NumPoliza, "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[IdCapturaContable]", IIf(PolizaDetalleInfo.IdCapturaContable.ToString IsNot Nothing, PolizaDetalleInfo.IdCapturaContable, "Null"), "[Debe]", IIf(PolizaDetalleInfo.Cargo.ToString IsNot Nothing, PolizaDetalleInfo.Cargo, "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[Haber]", IIf(PolizaDetalleInfo.Credito.ToString IsNot Nothing, PolizaDetalleInfo.Credito, "Null"), "[Factura-Referencia]", If(PolizaDetalleInfo.NumReferencia IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.NumReferencia)), "Null"))
            Set_values += String.Format(" {0}  = {1}, {2} = {3},", "[MonthInt]", IIf(PolizaDetalleInfo.MesProceso.ToString IsNot Nothing, PolizaDetalleInfo.MesProceso, "Null"), "[YearInt]", IIf(PolizaDetalleInfo.AnioProceso.ToString IsNot Nothing, PolizaDetalleInfo.AnioProceso, "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[MesSinfExport]", IIf(PolizaDetalleInfo.MesSinfExport.ToString IsNot Nothing, PolizaDetalleInfo.MesSinfExport, "Null"), "[INV_TipoDoc]", IIf(PolizaDetalleInfo.INV_TipoDoc.ToString IsNot Nothing, PolizaDetalleInfo.INV_TipoDoc, "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[INV_NoDoc]", IIf(PolizaDetalleInfo.INV_NoDoc.ToString IsNot Nothing, PolizaDetalleInfo.INV_NoDoc, "Null"), "[INV_IdSupplier]", IIf(PolizaDetalleInfo.INV_IdSupplier.ToString IsNot Nothing, PolizaDetalleInfo.INV_IdSupplier, "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[IdGuardata]", IIf(PolizaDetalleInfo.IdGuardata.ToString IsNot Nothing, PolizaDetalleInfo.IdGuardata, "Null"), "[TotalXML]", IIf(PolizaDetalleInfo.MontoXML.ToString IsNot Nothing, PolizaDetalleInfo.MontoXML, "Null"))
            Set_values += String.Format(" {0}  = {1}, {2}  = {3},", "[IdGrupoXMLs]", IIf(PolizaDetalleInfo.IdGrupoXMLs.ToString IsNot Nothing, PolizaDetalleInfo.IdGrupoXMLs, "Null"), "[IdProcesoImportacion]", IIf(PolizaDetalleInfo.IdProcesoImportacion.ToString IsNot Nothing, PolizaDetalleInfo.IdProcesoImportacion, "Null"))
            ' Paridad is the last item in the comma-separated list, so CopaConceptoServicio on the
            ' next line brings its own leading comma.
            Set_values += String.Format(" {0}  = {1} ", "[Paridad]", IIf(PolizaDetalleInfo.Paridad IsNot Nothing, PolizaDetalleInfo.Paridad, "Null"))
            Set_values += String.Format(", {0}  = {1} ", "[CopaConceptoServicio]", If(PolizaDetalleInfo.CopaConceptoServicio IsNot Nothing, String.Format("'{0}'", Funciones.sqlEscape(PolizaDetalleInfo.CopaConceptoServicio.ToString)), "Null"))

            Return String.Format("UPDATE {0} SET {1} WHERE [Id]= {2};", Me.HeaderTableName, Set_values, PolizaDetalleInfo.Id)
        End Function

        ''' <summary>
        ''' Concatenates one UPDATE per row that sets [Status] to 'Actualizado' by Id on
        ''' HeaderTableName, each ended with a semicolon so the string runs as a single batch. An
        ''' empty list yields an empty string; Save calls this only when the list has items.
        ''' </summary>
        Public Function ActualizaPolizasExistentes(ListaPolizaInvert As List(Of CLS_PolizaInfo)) As String
            Dim acumulaScripts As String = String.Empty
            For Each PolizaInv As CLS_PolizaInfo In ListaPolizaInvert
                acumulaScripts += String.Format("Update [{0}] SET [Status] = 'Actualizado' where Id = {1} ; ", Me.HeaderTableName, PolizaInv.Id)
            Next
            Return acumulaScripts
        End Function


        ''' <summary>
        ''' Checks a poliza before it is saved. Structural problems throw: the list is missing or
        ''' empty, an amount is negative, a row has no amount, or rows disagree on folio. Problems
        ''' that are not structural return False: total charges and credits differ by more than 2,
        ''' or some row is flagged by the department check.
        ''' </summary>
        Public Function PolizaEsValida(DetalleDePoliza As List(Of CLS_PolizaInfo)) As Boolean
            Dim Polizas As CLS_PolizaInfo
            Dim Cargo As Double = 0D
            Dim Abono As Double = 0D
            Dim FolioPoliza As Integer = 0
            Dim cuentasSinConceptoServicio As Integer = 0

            ' Both Save overloads reach this point, so an empty list always ends in an exception,
            ' never in an empty batch being saved.
            If DetalleDePoliza Is Nothing OrElse DetalleDePoliza.Count = 0 Then Throw New Exception("La poliza que intenta cargar no tiene detalle")

            ' The first row's folio is the reference for the others. If it is 0 and a later row
            ' has folio 5, the check below throws because 0 differs from 5.
            FolioPoliza = DetalleDePoliza(0).FolioPoliza

            For Each item As CLS_PolizaInfo In DetalleDePoliza
                ' Obtiene el objeto del tipo poliza info
                Polizas = item
                ' Suma el cargo del asiento   
                Cargo += Polizas.Cargo
                ' Suma el credito del asiento
                Abono += Polizas.Credito

                ' Each row must have non-negative charge and credit, and their sum must be above
                ' zero. A row with Cargo 0 and Credito 0 throws even though neither value is
                ' negative.
                If Polizas.Cargo < 0 Then Throw New Exception(String.Format("El asiento : {0}; Contiene el valor con negativo", Polizas.CveCtaContable))
                If Polizas.Credito < 0 Then Throw New Exception(String.Format("El asiento : {0}; Contiene el valor con negativo", Polizas.CveCtaContable))
                If ((Polizas.Cargo + Polizas.Credito) <= 0) Then Throw New Exception(String.Format("El asiento No puede estar pagado : {0}; Contiene el valor con negativo", Polizas.CveCtaContable))

                ' Any row whose CveDepartamento is Nothing raises the counter, and a count above
                ' zero makes the function return False at the end.
                If item.CveDepartamento Is Nothing Then
                    If item.CveDepartamento <> "1000" OrElse item.CveDepartamento <> "1400" Then
                        cuentasSinConceptoServicio += 1
                    End If

                End If

                ' Rows with folio 0 are skipped; only rows that carry a folio must equal the first
                ' row's.
                If Polizas.FolioPoliza > 0 Then
                    If Not FolioPoliza = Polizas.FolioPoliza Then
                        Throw New Exception(String.Format("La poliza cuenta con el folio {0} y uno de los asientos tiene el folio {1} ", FolioPoliza, Polizas.FolioPoliza))
                    End If
                End If

                Polizas = Nothing
            Next

            'por alguna razón la tabla de polizas del sistema cuentas de su saberan antes de 2 decimales, se le agrega un valor dos para tolerar el error de centavos.
            If Math.Abs(Cargo - Abono) <= 2 AndAlso cuentasSinConceptoServicio = 0 Then
                ' Reached when the totals differ by at most 2 and no row was counted. For example,
                ' charges of 1000.00 against credits of 1001.50 pass, while 1000.00 against
                ' 1002.50 return False.
                Return True
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' Returns True as soon as any row has a folio above 0, and False for a missing or empty
        ''' list. Both Save overloads skip folio generation when this is True.
        ''' </summary>
        Public Function RegistrosTienenFolioPoliza(PolizaInfo As List(Of CLS_PolizaInfo)) As Boolean
            If PolizaInfo IsNot Nothing AndAlso PolizaInfo.Count > 0 Then

                For Each polizaitem In PolizaInfo
                    If polizaitem.FolioPoliza > 0 Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function


    End Class
End Namespace
