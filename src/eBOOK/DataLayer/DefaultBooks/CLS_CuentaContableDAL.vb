Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBookConfig
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace eBook.DataLayer.DefaultBooks
    ''' <summary>
    ''' D A O - CAPA DE ACCESO A DATOS DEFAULT BOOK: CUENTA CONTABLE
    ''' </summary>
    Public Class CLS_CuentaContableDAL

#Region "PROPIEDADES & VARIABLES"

        ''' <summary>
        ''' Holds the book identifier. When it is greater than zero, the methods pass it to the
        ''' header-name and insert functions. At zero, which is the default, they pass the literal
        ''' book name "eCuentaContable" instead.
        ''' </summary>
        Private _BookId As Integer
        ''' <summary>
        ''' Filled by the constructor from the global configuration. Insert, the key-based
        ''' GetCuentaInfo and several query methods use it. DeleteCuenta, DeleteCuentaCatalogo,
        ''' GetCuentaPadre and the Id-based GetCuentaInfo read
        ''' [GLOBAL].CONFIG.SystemConnectionString directly, so changing this property does not
        ''' redirect them.
        ''' </summary>
        Private _ConnectionString As String
        ''' <summary>
        ''' GetCuentasByCtaPadre, GetCuentaByDescripcion and GetCuentasContablesExt resolve their
        ''' table from this constant and ignore BookId. The other methods repeat the same literal
        ''' inside IIf.
        ''' </summary>
        Public Const BookName As String = "eCuentaContable"
        ''' <summary>
        ''' Several methods declare a local variable with this same name, which hides the constant
        ''' inside those methods.
        ''' </summary>
        Public Const HeaderTableName As String = "eCuentaContable"

        ''' <summary>
        ''' Copies the system connection string only when the configuration exists and the string is
        ''' non-empty. Otherwise ConnectionString stays Nothing until a caller assigns it, and the
        ''' methods that use it have no connection.
        ''' </summary>
        Sub New()
            If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = CType([GLOBAL].CONFIG.SystemConnectionString, String).ToString()
            End If
        End Sub

        Public Property BookId As Integer
            Get
                Return _BookId
            End Get
            Set(ByVal Value As Integer)
                _BookId = Value
            End Set
        End Property

        Public Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal Value As String)
                _ConnectionString = Value
            End Set
        End Property
#End Region

#Region "IXLAVEX"
        ''' <summary>
        ''' Shared, so it uses no instance state. Its BookName parameter hides the class constant,
        ''' and the lookup is handed to CLS_TAB_EST.GetBindingId unchanged.
        ''' </summary>
        Public Shared Function GetBindingCuentas(ByVal BookName As String, ByVal FieldName As String, ByVal FieldDescription As String) As Integer
            Dim ta As New CLS_TAB_EST
            Return ta.GetBindingId(BookName, FieldName, FieldDescription)
        End Function
#End Region

#Region "CRUD - INSERT/UPDATE/DELETE"

        ''' <summary>
        ''' D A O : Crea un nuevo registro de Cuenta Contable
        ''' </summary>
        ''' <param name="Cuenta">Objeto Entidad Cuenta Contable</param>
        ''' <returns>nuevo id del registro guardado</returns>
        Public Function Insert(ByVal Cuenta As CLS_CuentaContableInfo) As Integer
            ' Maps the entity into an ordered list of column name, value and field-type triples.
            ' It hands that list to TransInsertData and converts the returned object with CInt to
            ' get the new record id.
            Try
                ' The guard throws inside the Try, so a null entity surfaces as a wrapped
                ' exception whose message starts with "CREAR CLIENTE:".
                If Cuenta Is Nothing Then Throw New Exception("ENTIDAD CUENTA CONTABLE NO ESTABLECIDA")

                Dim FieldValuesList As New List(Of CLS_FieldValues)
                With Cuenta
                    FieldValuesList.Add(New CLS_FieldValues("CveCtaContable", .CveCtaContable, ModEnums.FieldType.Clave))
                    FieldValuesList.Add(New CLS_FieldValues("Descripcion", .Descripcion, ModEnums.FieldType.Texto))
                    ' Numeric and Boolean properties are converted to strings with CType. The
                    ' ModEnums.FieldType tag that travels with each value tells TransInsertData
                    ' how the column is typed.
                    FieldValuesList.Add(New CLS_FieldValues("TipoCuenta", CType(.TipoCuenta, String), ModEnums.FieldType.Numero))
                    FieldValuesList.Add(New CLS_FieldValues("NivelSum", CType(.NivelSum, String), ModEnums.FieldType.Numero))
                    FieldValuesList.Add(New CLS_FieldValues("CategoriaCuenta", .CategoriaCuenta, ModEnums.FieldType.Clave))
                    FieldValuesList.Add(New CLS_FieldValues("CveCtaEquivalencia", .CveCtaEquivalencia, ModEnums.FieldType.Clave))
                    FieldValuesList.Add(New CLS_FieldValues("CodAgrupacionSAT", .CodAgrupacionSAT, ModEnums.FieldType.Clave))
                    FieldValuesList.Add(New CLS_FieldValues("CodigoBancoSAT", .CodigoBancoSAT, ModEnums.FieldType.Clave))
                    FieldValuesList.Add(New CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario, ModEnums.FieldType.Clave))
                    FieldValuesList.Add(New CLS_FieldValues("IdCuentaPadre", .IdCuentaPadre, ModEnums.FieldType.Numero))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel1", .Nivel1, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel2", .Nivel2, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel3", .Nivel3, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel4", .Nivel4, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel5", .Nivel5, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel6", .Nivel6, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel7", .Nivel7, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("Nivel8", .Nivel8, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel1", .TextoNivel1, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel2", .TextoNivel2, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel3", .TextoNivel3, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel4", .TextoNivel4, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel5", .TextoNivel5, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel6", .TextoNivel6, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel7", .TextoNivel7, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("TextoNivel8", .TextoNivel8, ModEnums.FieldType.Texto))
                    FieldValuesList.Add(New CLS_FieldValues("EsDolares", CType(.EsDolares, String), ModEnums.FieldType.SiNo))
                    FieldValuesList.Add(New CLS_FieldValues("CveCtaComplementaria", .CveCtaComplementaria, ModEnums.FieldType.Texto))
                End With

                ' IIf evaluates both branches and returns Object, so the first argument is either
                ' the Integer BookId or the String book name. For example, BookId 0 sends
                ' "eCuentaContable" and BookId 12 sends 12.
                Return CInt(eBOOK.DataLayer.Functions.TransInsertData(IIf(BookId > 0, BookId, "eCuentaContable"), FieldValuesList, Nothing, ConnectionString))

            Catch ex As Exception
                ' The rethrown exception carries only the prefixed message text, not the original
                ' exception, so callers receive a plain Exception.
                Dim MsgError As String = String.Format("CREAR CLIENTE: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene el objeto de CAT.CONT a partir del CLAVE DE CUENTA
        ''' </summary>
        ''' <param name="CveCtaContable">Clave de la Cuenta Contable</param>
        ''' <returns>Objeto cuenta</returns>
        Public Function GetCuentaInfo(ByVal CveCtaContable As String) As CLS_CuentaContableInfo
            Dim Cuenta As CLS_CuentaContableInfo = Nothing
            Try

                ' Resolves the physical table for this book, then reads the whole row for the key.
                Dim HeaderTableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), ConnectionString))
                ' Single quotes in the key are doubled before it is placed between quotes. For
                ' example, O'1 is sent as 'O''1'.
                Dim HeaderData As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}'", HeaderTableName, "CveCtaContable", Replace(CveCtaContable, "'", "''")), ConnectionString)
                ' When no row matches, the method returns Nothing rather than throwing. When
                ' several rows match, only the first is mapped.
                If HeaderData IsNot Nothing AndAlso HeaderData.Rows.Count > 0 Then
                    Cuenta = LlenaEntidad(HeaderData.Rows(0))
                End If
            Catch ex As Exception
                Dim MsgError As String = String.Format("OBTENER CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
            Return Cuenta
        End Function

        ''' <summary>
        ''' Obtiene el objeto de CAT.CONT a partir del ID de CARGA
        ''' </summary>
        ''' <param name="Id">Id de la Cuenta Contable</param>
        ''' <returns>Objeto cuenta</returns>
        Public Function GetCuentaInfo(ByVal Id As Integer) As CLS_CuentaContableInfo
            Dim Cuenta As CLS_CuentaContableInfo = Nothing
            Try

                ' Unlike the key overload, this one resolves the table and runs the query on the
                ' global system connection string, not on the ConnectionString property.
                Dim HeaderTableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), [GLOBAL].CONFIG.SystemConnectionString))
                ' Id is an Integer, so it is formatted into the filter without quotes.
                Dim HeaderData As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = {2}", HeaderTableName, "id", Id), [GLOBAL].CONFIG.SystemConnectionString)
                If HeaderData IsNot Nothing AndAlso HeaderData.Rows.Count > 0 Then
                    Cuenta = LlenaEntidad(HeaderData.Rows(0))
                End If
            Catch ex As Exception
                Dim MsgError As String = String.Format("OBTENER CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
            Return Cuenta
        End Function

        ''' <summary>
        ''' PASAR DataRow a ENTIDAD CuentaContableInfo
        ''' </summary>
        ''' <param name="DataRow">Data Row a traspasar a la entidad</param>
        ''' <returns>Objeto CuentaContableInfo</returns>
        Private Function LlenaEntidad(ByVal DataRow As DataRow) As CLS_CuentaContableInfo
            Try
                If DataRow Is Nothing Then Throw New Exception("DAL - NO HAY DATOS PARA MAPEAR EN ENTIDAD")

                Dim Cuenta As New CLS_CuentaContableInfo
                ' id, TipoCuenta, NivelSum, IdCuentaPadre, EsDolares and CveCtaComplementaria are
                ' checked for DBNull and keep the entity defaults when null. The plain text
                ' columns use ToString, which turns DBNull into an empty string.
                If Not IsDBNull(DataRow("id")) Then Cuenta.Id = DataRow("id")
                Cuenta.CveCtaContable = DataRow("CveCtaContable").ToString
                Cuenta.Descripcion = DataRow("Descripcion").ToString
                ' CShort accepts only values from -32768 to 32767. A larger stored value raises an
                ' OverflowException, which is rewrapped below.
                If Not IsDBNull(DataRow("TipoCuenta")) Then Cuenta.TipoCuenta = CShort(DataRow("TipoCuenta"))
                If Not IsDBNull(DataRow("NivelSum")) Then Cuenta.NivelSum = CShort(DataRow("NivelSum"))
                Cuenta.CategoriaCuenta = DataRow("CategoriaCuenta").ToString
                Cuenta.CveCtaEquivalencia = DataRow("CveCtaEquivalencia").ToString
                Cuenta.CodAgrupacionSAT = DataRow("CodAgrupacionSAT").ToString
                Cuenta.CodigoBancoSAT = DataRow("CodigoBancoSAT").ToString

                ' CtaBeneficiario is the only mapped text field that is trimmed.
                Cuenta.CtaBeneficiario = CStr(DataRow("CtaBeneficiario").ToString).Trim()
                Cuenta.Nivel1 = DataRow("Nivel1").ToString
                Cuenta.Nivel2 = DataRow("Nivel2").ToString
                Cuenta.Nivel3 = DataRow("Nivel3").ToString
                Cuenta.Nivel4 = DataRow("Nivel4").ToString
                Cuenta.Nivel5 = DataRow("Nivel5").ToString
                Cuenta.Nivel6 = DataRow("Nivel6").ToString
                Cuenta.Nivel7 = DataRow("Nivel7").ToString
                Cuenta.Nivel8 = DataRow("Nivel8").ToString

                Cuenta.TextoNivel1 = DataRow("TextoNivel1").ToString
                Cuenta.TextoNivel2 = DataRow("TextoNivel2").ToString
                Cuenta.TextoNivel3 = DataRow("TextoNivel3").ToString
                Cuenta.TextoNivel4 = DataRow("TextoNivel4").ToString
                Cuenta.TextoNivel5 = DataRow("TextoNivel5").ToString
                Cuenta.TextoNivel6 = DataRow("TextoNivel6").ToString
                Cuenta.TextoNivel7 = DataRow("TextoNivel7").ToString
                Cuenta.TextoNivel8 = DataRow("TextoNivel8").ToString

                ' The value goes through its string form before CInt. For example, a stored 12
                ' becomes "12" and then 12.
                If Not IsDBNull(DataRow("IdCuentaPadre")) Then Cuenta.IdCuentaPadre = CInt(DataRow("IdCuentaPadre").ToString())

                ' CBool on text accepts "True" or "False". It also accepts numeric text, where any
                ' nonzero number counts as True.
                If Not IsDBNull(DataRow("EsDolares")) Then Cuenta.EsDolares = CBool(DataRow("EsDolares").ToString())

                If Not IsDBNull(DataRow("CveCtaComplementaria")) Then Cuenta.CveCtaComplementaria = CStr(DataRow("CveCtaComplementaria").ToString())

                Return Cuenta

            Catch ex As Exception
                ' This prefix matches the one in GetCuentaInfo, so a mapping failure reaches the
                ' caller as "OBTENER CUENTA: OBTENER CUENTA: ..." after both wrappers.
                Dim MsgError As String = String.Format("OBTENER CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene una lista de entidades de CuentaContable con el ID y la CLAVE de la Cuenta Contable
        ''' </summary>
        ''' <returns>Tabla de resultados IdCuenta - CveCuenta</returns>
        Public Function GetSimpleHelpTable() As DataTable
            Try
                Dim HeaderTableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), ConnectionString))

                ' Returns every row of the table, unfiltered and unordered, with Id renamed IdCta.
                Return SqlHelper.ExecuteDatatable(String.Format("SELECT Id As IdCta, CveCtaContable  FROM {0}", HeaderTableName), ConnectionString)

            Catch ex As Exception
                Dim MsgError As String = String.Format("OBTENER ID/CVE CUENTAS: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene las cuentas de Nivel 1 y 2 para crear los catálogos
        ''' </summary>
        Public Function GetCuentasNivelX(ByVal Nivel As Integer) As DataTable
            Try
                Dim HeaderTableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), ConnectionString))
                ' Any integer is accepted for Nivel and inserted unquoted, and rows must also have
                ' sumoDetalle equal to 's'. For example, Nivel 2 yields the filter "sumoDetalle =
                ' 's' AND NivelSum = 2".
                Return SqlHelper.ExecuteDatatable(String.Format("SELECT Id As IdCta, CveCtaContable, NivelSum, Descripcion, CategoriaCuenta, TipoCuenta FROM {0} WHERE sumoDetalle = 's' AND NivelSum = {1}", HeaderTableName, Nivel), ConnectionString)
            Catch ex As Exception
                Dim MsgError As String = String.Format("OBTENER CUENTAS NIVEL1: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' The BookId parameter hides the property. The table name comes from GetHeaderTableName,
        ''' not TransObtenerHeaderName. There is no Try block, so database errors reach the caller
        ''' unwrapped. The method returns Nothing when no table name resolves.
        ''' </summary>
        Public Function GetCuentasNivel8(ByVal BookId As Integer) As DataTable
            Dim HeaderTableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookId, ConnectionString)
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' The level is fixed at NivelSum = 8, and the id column is aliased Id_Cta.
                Return SqlHelper.ExecuteDatatable(String.Format("SELECT Id AS Id_Cta, CveCtaContable, Descripcion, Nivel1, Nivel2, Nivel3, Nivel4, Nivel5, Nivel6, Nivel7, Nivel8 FROM {0} WHERE {1} = 8", HeaderTableName, "NivelSum"), ConnectionString)
            End If
            Return Nothing
        End Function

        Public Function GetCuentasByCtaPadre(ByVal CtaPadre As String) As DataTable

            Dim HeaderTableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)
            If Not String.IsNullOrEmpty(HeaderTableName) Then

                ' LIKE is used without added wildcards, so it matches the exact key unless
                ' CtaPadre itself contains % or _. Those characters act as wildcards here.
                Dim dtBookPadre As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT Id AS Id_Cta, CveCtaContable, Descripcion, Nivel1, Nivel2, Nivel3, Nivel4, Nivel5, Nivel6, Nivel7, Nivel8 FROM {0} WHERE {1} like '{2}' ", HeaderTableName, "CveCtaContable", Replace(CtaPadre, "'", "''")), ConnectionString)
                If dtBookPadre IsNot Nothing AndAlso dtBookPadre.Rows.Count > 0 Then
                    ' Uses the first match's Id_Cta as the parent id and returns its children with
                    ' sumoDetalle equal to 'd'. The method returns Nothing when the parent key is
                    ' absent, and an empty table when the parent exists but has no such children.
                    Return SqlHelper.ExecuteDatatable(String.Format("SELECT Id AS Id_Cta, CveCtaContable, Descripcion, Nivel1, Nivel2, Nivel3, Nivel4, Nivel5, Nivel6, Nivel7, Nivel8 FROM {0} WHERE {1} = {2} AND sumoDetalle = 'd' ", HeaderTableName, "IdCuentaPadre", dtBookPadre.Rows(0)("id_cta")), ConnectionString)
                End If
            End If
            Return Nothing

        End Function

        Public Function GetCuentaByDescripcion(ByVal Descripcion As String) As DataTable
            Dim HeaderTableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString)
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' Upper is applied to the stored column only, so the search text should already be
                ' upper case. For example, "CAJA" becomes the pattern '%CAJA%'.
                Return SqlHelper.ExecuteDatatable(String.Format("SELECT Id AS Id_Cta, CveCtaContable, Descripcion, Nivel1, Nivel2, Nivel3, Nivel4, Nivel5, Nivel6, Nivel7, Nivel8 FROM {0} WHERE Upper({1}) like '%{2}%' ", HeaderTableName, "Descripcion", Replace(Descripcion, "'", "''")), ConnectionString)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Branches on the account's NivelSum in the contactual schema. If the key does not exist,
        ''' ExecuteScalar yields Nothing and CInt turns it into 0, so the non-level-8 branch runs.
        ''' Every path either deletes by key and returns the affected row count, or throws.
        ''' </summary>
        Public Function DeleteCuenta(ByVal CveCtaContable As String) As Integer
            Dim TotalRows As Integer = 0
            Try
                Dim TableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), [GLOBAL].CONFIG.SystemConnectionString))
                'VERIFICA SI TIENE SUBCUENTAS
                If CInt(SqlHelper.ExecuteScalar(String.Format("select nivelsum from contactual." & TableName & " where cvectacontable = '{0}'", Replace(CveCtaContable, "'", "''")), [GLOBAL].CONFIG.SystemConnectionString)) = 8 Then
                    'BUSCA SI ESTA EN ESTADOS FINANCIEROS
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("select nombre, fieldvalue from contactual.cat_tabest_det where fieldvalue = '{0}'", Replace(CveCtaContable, "'", "''")), [GLOBAL].CONFIG.SystemConnectionString)
                    ' For a level-8 account, the delete runs only when no cat_tabest_det row has a
                    ' fieldvalue equal to the key.
                    If dt Is Nothing Or dt.Rows.Count <= 0 Then
                        TotalRows = SqlHelper.ExecuteNonQuery(String.Format("delete from contactual." & TableName & " where cvectacontable = '{0}'", Replace(CveCtaContable, "'", "''")), [GLOBAL].CONFIG.SystemConnectionString)
                    Else
                        ' Lists every referencing row as "nombre - fieldvalue", one per line,
                        ' inside the exception message.
                        Dim sb As New StringBuilder
                        For Each dr As DataRow In dt.Rows
                            sb.AppendLine(String.Format("{0} - {1}", dr("nombre"), dr("FieldValue")))
                        Next
                        Throw New Exception(String.Format("{0}{1}", "LA CUENTA SE UTILIZA EN ESTADOS FINANCIEROS: ", sb.ToString))
                    End If
                Else
                    'ESTA EN ESTADOS FINANCIEROS
                    Dim Id_Cta As Integer = CInt(SqlHelper.ExecuteScalar(String.Format("select id from contactual." & TableName & " where cvectacontable = '{0}'", Replace(CveCtaContable, "'", "''")), [GLOBAL].CONFIG.SystemConnectionString))
                    ' For other levels, the account's numeric id is matched against cantidad in
                    ' det_tab_est rows whose idfiel is 24. Any match blocks the delete.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("select nombre from contactual.det_tab_est where idfiel = 24 and cantidad = {0}", Id_Cta), [GLOBAL].CONFIG.SystemConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Throw New Exception(String.Format("LA CUENTA SE UTILIZA EN ESTADOS FINANCIEROS"))
                    End If
                    'NO ESTA EN ESTADOS FINANCIEROS, SE BORRA
                    TotalRows = SqlHelper.ExecuteNonQuery(String.Format("delete from contactual." & TableName & " where cvectacontable = '{0}'", Replace(CveCtaContable, "'", "''")), [GLOBAL].CONFIG.SystemConnectionString)
                End If
            Catch ex As Exception
                Dim MsgError As String = String.Format("ERROR BORRAR CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
            ' Returns 0 when the delete statement removed no rows.
            Return TotalRows
        End Function

        ''' <summary>
        ''' Level-8 accounts are checked against the identifier table of book "18". The
        ''' accounting-catalog path builds name lists from det_tab_est; the other path queries
        ''' cat_cont by cuentamayor. Other levels are checked through cat_cont.desbloqueo and
        ''' cat_amor_det. The method deletes only when its checks find nothing and otherwise throws
        ''' a message naming the blocking use.
        ''' </summary>
        Public Function DeleteCuentaCatalogo(ByVal CveCtaContable As String, ByVal IsAccountingCatalog As Boolean) As Integer
            Dim TotalRows As Integer = 0
            Dim dt As DataTable = Nothing
            Try
                Dim HeaderTableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), [GLOBAL].CONFIG.SystemConnectionString))
                'VERIFICA SI TIENE SUBCUENTAS
                Dim sql As String = String.Format("select nivelsum from {0} where cvectacontable = '{1}'", HeaderTableName, Replace(CveCtaContable, "'", "''"))
                ' A missing key yields 0 from CInt(Nothing), so it follows the non-level-8 path
                ' further down.
                If CInt(SqlHelper.ExecuteScalar(sql, [GLOBAL].CONFIG.SystemConnectionString)) = 8 Then
                    'BUSCA SI ESTA EN ESTADOS FINANCIEROS O EN IDENTIFICADORES
                    Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName("18")
                    Dim sqlIdentificadores As String = String.Format("select id_baja, id_alta from {0}", TableName)
                    Dim resultTable As DataTable = New DataTable
                    Dim msg As String = String.Empty
                    resultTable = SqlHelper.ExecuteDatatable(sqlIdentificadores, [GLOBAL].CONFIG.SystemConnectionString)
                    If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                        sql = String.Empty
                        Dim dtNombreBaja As New DataTable
                        Dim dtNombreAlta As New DataTable

                        If IsAccountingCatalog Then
                            ' For each identifier row, looks up the det_tab_est fieldvalue for
                            ' id_baja and for id_alta. It collects "name - key" entries, joined by
                            ' CRLF between rows, into sql and msg respectively.
                            For i As Integer = 0 To resultTable.Rows.Count - 1
                                dtNombreBaja = SqlHelper.ExecuteDatatable("select fieldvalue as Nombre from det_tab_est where id = " + resultTable.Rows(i)("id_baja").ToString, [GLOBAL].CONFIG.SystemConnectionString)
                                If dtNombreBaja.Rows.Count > 0 Then
                                    sql = sql + String.Format("{0} - {1}", dtNombreBaja.Rows(0)("nombre").ToString, CveCtaContable)
                                    If i < resultTable.Rows.Count - 1 Then sql = sql + vbCrLf
                                End If

                                dtNombreAlta = SqlHelper.ExecuteDatatable("select fieldvalue as Nombre from det_tab_est where id = " + resultTable.Rows(i)("id_alta").ToString, [GLOBAL].CONFIG.SystemConnectionString)
                                If dtNombreAlta.Rows.Count > 0 Then
                                    msg = msg + String.Format("{0} - {1}", dtNombreAlta.Rows(0)("nombre").ToString, CveCtaContable)
                                    If i < resultTable.Rows.Count - 1 Then msg = msg + vbCrLf
                                End If
                            Next
                        Else
                            ' Outside the accounting catalog, a blank key is rejected before any
                            ' cat_cont lookup is built.
                            If CveCtaContable.Trim() = "" Then
                                Throw New Exception(String.Format("CLAVE DE CUENTA CONTABLE NO ESTABLECIDA"))
                            Else
                                sql = String.Format("select descripcion from cat_cont where cuentamayor = '{0}'", Replace(CveCtaContable, "'", "''"))
                            End If
                        End If
                    End If
                    ' The outcome depends on dtBaja and dt. If both are empty, the account is
                    ' deleted by key. If dtBaja is empty but dt has rows, the method throws the
                    ' descriptors message. If dtBaja has rows, it throws one of the two messages
                    ' below.
                    Dim dtBaja As DataTable = SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG.SystemConnectionString)
                    dt = SqlHelper.ExecuteDatatable(msg, [GLOBAL].CONFIG.SystemConnectionString)

                    If dtBaja Is Nothing OrElse dtBaja.Rows.Count <= 0 Then
                        If dt Is Nothing OrElse dt.Rows.Count <= 0 Then
                            ' The LIKE pattern has no added wildcard, so it removes rows whose key
                            ' equals the given one unless the key contains % or _.
                            sql = String.Format("delete from {0} where cveCtaContable like '{1}'", HeaderTableName, Replace(CveCtaContable, "'", "''"))
                            TotalRows = SqlHelper.ExecuteNonQuery(sql, [GLOBAL].CONFIG.SystemConnectionString)
                            Return TotalRows
                        End If
                        Throw New Exception("LA CUENTA SE UTILIZA EN DESCRIPTORES")
                    End If

                    'LA CUENTA ESTA EN ESTADOS FINANCIEROS O DESCRIPTORES
                    If IsAccountingCatalog Then
                        ' Formats each blocking row as "CveCtaContable - FieldValue". This
                        ' requires dtBaja to contain both columns.
                        Dim sb As New StringBuilder
                        For Each dr As DataRow In dtBaja.Rows
                            sb.AppendLine(String.Format("{0} - {1}", dr("CveCtaContable"), dr("FieldValue")))
                        Next

                        Throw New Exception(String.Format("{0}{1}", "LA CUENTA SE UTILIZA EN ESTADOS FINANCIEROS: ", sb.ToString))
                    End If
                    ' Reached when dtBaja has rows and the request is not for the accounting
                    ' catalog.
                    Throw New Exception("LA CUENTA NO PUEDE ELIMINARSE DEL CATALOGO")
                End If

                'VERIFICA SI ESTA EN ESTADOS FINANCIEROS O EN CONCEPTOS EN CAT_CONC
                sql = String.Format("select desbloqueo from {0}.cat_cont where cuentamayor='{1}'", HeaderTableName, Replace(CveCtaContable, "'", "''"))
                ' CInt(Nothing) gives 0 when cat_cont has no row for the key, so cat_amor_det is
                ' then searched for desbloqueo = 0.
                Dim identificador As Integer = CInt(SqlHelper.ExecuteScalar(sql, [GLOBAL].CONFIG.SystemConnectionString))
                sql = String.Format("select descripcion from {0}.cat_amor_det where desbloqueo={1}", HeaderTableName, identificador)
                Dim dtIdFields As DataTable = SqlHelper.ExecuteDatatable(sql, [GLOBAL].CONFIG.SystemConnectionString)
                If dtIdFields IsNot Nothing AndAlso dtIdFields.Rows.Count > 0 Then
                    Throw New Exception(String.Format("LA CUENTA SE UTILIZA EN CONCEPTOS DE CATALOGOS"))
                End If
                ' Reached only when no cat_amor_det row shares the account's desbloqueo value.
                sql = String.Format("delete from {0} where cveCtaContable like '{1}'", HeaderTableName, Replace(CveCtaContable, "'", "''"))
                TotalRows = SqlHelper.ExecuteNonQuery(sql, [GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim MsgError As String = String.Format("ERROR BORRAR CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
            Return TotalRows
        End Function

        ''' <summary>
        ''' Returns the given key itself, trimmed, when a row with that key exists at exactly
        ''' NivelSum = Nivel, below level 8, and whose description does not contain CONTINUA.
        ''' Otherwise it returns an empty string. For example, Nivel 8 returns "" because both level
        ''' conditions cannot hold at once.
        ''' </summary>
        Public Function GetCuentaPadre(ByVal CveCtaContable As String, ByVal Nivel As Integer) As String
            Dim sRes As String = String.Empty
            Try
                Dim CtaPadre As String = String.Empty
                Dim dt As DataTable = Nothing
                Dim TableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), [GLOBAL].CONFIG.SystemConnectionString))

                ' The query is assembled from four concatenated parts against the contactual
                ' schema. Only the quotes in the key are doubled, because Nivel is an Integer.
                dt = SqlHelper.ExecuteDatatable(String.Concat(String.Concat(String.Concat("Select cvectacontable from contactual." + TableName, String.Format(" WHERE CveCtaContable = '{0}' AND NivelSum = {1} ", Replace(CveCtaContable, "'", "''"), Nivel)), " AND NivelSum < 8"), " AND descripcion not like '%CONTINUA%'"), [GLOBAL].CONFIG.SystemConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    CtaPadre = dt.Rows(0)("cvectacontable").ToString.Trim
                End If

                sRes = CtaPadre
                Return sRes
            Catch ex As Exception
                ' The message prefix is the same text the delete methods use.
                Dim MsgError As String = String.Format("ERROR BORRAR CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' Requires a positive book id and throws otherwise. DetailTable fills {0} with alias t1
        ''' and HeaderTable fills {1} with alias t2, and the join keeps only rows whose t2.estatus
        ''' is 1.
        ''' </summary>
        Public Function GetRelacionCuentaDepto(ByVal BookRelacionCuentaDepto As Integer) As DataTable
            If BookRelacionCuentaDepto > 0 Then
                With New CLS_MAESTRA
                    Dim HeaderTable As String = .GetHeaderTableName(BookRelacionCuentaDepto)
                    Dim DetailTable As String = .GetDetailTableName(BookRelacionCuentaDepto)

                    Return SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM eCatalogos.{0} t1 INNER JOIN eCatalogos.{1} t2 ON (t2.idHeader = t1.Id) WHERE t2.estatus = 1 ", DetailTable, HeaderTable), ConnectionString)
                End With
            Else
                Throw New Exception("LA FUNCIÓN NO ESTA NO ESTA SOPORTADA EN PRODUCCIÓN")
            End If
        End Function

        Public Function SaveRelacionCuentaDepto(ByVal Rows() As DataRow, ByVal BookRelacionCuentaDepto As Integer) As Boolean
            ' QUERY1 and QUERY2 number their placeholders differently. QUERY1 uses {1} and {2}, so
            ' the DetailTable passed as {0} does not appear in its text.
            Const QUERY1 As String = "select * from eCatalogos.{1} where cta_cont = '{2}'"
            Const QUERY2 As String = "update eCatalogos.{0} set estatus = 0 where cta_cont = '{1}'"
            ' Sets one named flag column to 1 for a given detail row id.
            Const QUERY6 As String = "update eCatalogos.{0} set {1} = 1 where id = {2}"

            ' A null or empty array skips all database work. The method returns True whenever it
            ' completes, and failures surface as exceptions.
            If Rows IsNot Nothing AndAlso Rows.Length > 0 Then
                Dim HeaderTable As String
                Dim DetailTable As String

                With New CLS_MAESTRA
                    HeaderTable = .GetHeaderTableName(BookRelacionCuentaDepto)
                    DetailTable = .GetDetailTableName(BookRelacionCuentaDepto)
                End With

                Dim sb As New StringBuilder

                For Each Row As DataRow In Rows
                    ' A row with no selected Boolean column has its account's relation rows set to
                    ' estatus 0. sb is not cleared in this branch, so each execution sends again
                    ' everything appended for earlier rows.
                    If Not HasDataSelected(Row) Then
                        sb.AppendLine(String.Format(QUERY1, DetailTable, HeaderTable, Replace(Row("cveCtaContable").ToString.Trim, "'", "''")))
                        sb.AppendLine(String.Format(QUERY2, HeaderTable, Replace(Row("cveCtaContable").ToString.Trim, "'", "''")))
                        SqlHelper.ExecuteNonQuery(sb.ToString, ConnectionString)
                    Else
                        ' A row with a selection gets a batch that deactivates the active
                        ' relation, inserts new relation rows and updates eCuentaAjuste. The batch
                        ' runs in one ExecuteScalar call.
                        sb.AppendLine(String.Format("update eCatalogos.{0} set estatus = 0 where cta_cont = '{1}' and estatus = 1", HeaderTable, Replace(Row("cveCtaContable").ToString.Trim, "'", "''")))
                        sb.AppendLine(String.Format("insert into eCatalogos.{0} (cta_cont, estatus) values ('{1}', 1)", HeaderTable, Replace(Row("cveCtaContable").ToString.Trim, "'", "''")))
                        sb.AppendLine("DECLARE  @idHeader AS bigint;")
                        sb.AppendLine("DECLARE @idDetalle as bigint")
                        sb.AppendLine("")
                        ' BookRelacionCuentaDepto is written as quoted text for cveObjeto, while
                        ' it is written unquoted into cveCtaAjuste two lines below.
                        sb.AppendLine(String.Format("SET @idDetalle = (SELECT id FROM eCatalogos.eCuentaAjuste WHERE cveObjeto='{0}')", BookRelacionCuentaDepto))
                        sb.AppendLine(String.Format("insert into eCatalogos.{0} (cta_cont, cveCtaAjuste, estatus) values ('{2}', {1}, 1)", HeaderTable, BookRelacionCuentaDepto, Replace(Row("cveCtaContable").ToString.Trim, "'", "''")))
                        sb.AppendLine(String.Format("UPDATE eCatalogos.eCuentaAjuste SET estatus = 0 where cveObjeto='{0}'", BookRelacionCuentaDepto))
                        sb.AppendLine("")
                        sb.AppendLine("SET @idHeader = (Select max(id) from eCatalogos.eCuentaAjuste where cveCtaContable='85')")
                        Dim ResultValue As Object = SqlHelper.ExecuteScalar(sb.ToString, ConnectionString)

                        ' The per-column updates run only when the scalar result is a positive
                        ' number. That number is then used as the detail row id.
                        If ResultValue IsNot Nothing AndAlso IsNumeric(ResultValue) AndAlso CInt(ResultValue) > 0 Then
                            sb = New StringBuilder

                            ' Boolean columns decide the flags. For example, with result 7, column
                            ' A True and column B False, A is set to 1 with idObjeto updated where
                            ' id = 7, and B is set to 0 where id = 7.
                            For Each Col As DataColumn In Row.Table.Columns
                                If GetType(Boolean).Equals(Col.DataType) Then
                                    ' DBNull is treated like False here, so the column is reset to
                                    ' 0.
                                    If Not IsDBNull(Row(Col)) AndAlso Row(Col) = True Then
                                        sb.AppendLine(String.Format(QUERY6, DetailTable, Col.ColumnName, CInt(ResultValue)))
                                        sb.AppendLine(String.Format("update eCatalogos.{0} set idObjeto = {1} where id = {2} and {3} = 1", DetailTable, BookRelacionCuentaDepto, CInt(ResultValue), Col.ColumnName))
                                    Else
                                        sb.AppendLine(String.Format("update eCatalogos.{0} set {2} = 0 where id = {1}", DetailTable, CInt(ResultValue), Col.ColumnName))
                                    End If
                                End If
                            Next

                            SqlHelper.ExecuteNonQuery(sb.ToString, ConnectionString)
                        End If
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns True at the first Boolean column holding True. CBool on DBNull throws, so
        ''' Boolean columns must hold a value when this runs.
        ''' </summary>
        Private Function HasDataSelected(ByVal Row As DataRow) As Boolean
            For Each Col As DataColumn In Row.Table.Columns
                If GetType(Boolean).Equals(Col.DataType) Then
                    If CBool(Row(Col)) Then Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The procedure is dropped first so the creation script from the embedded resource can run
        ''' when the procedure already exists. The method returns True or lets exceptions propagate.
        ''' </summary>
        Public Function CreateActualizaNivelesCuenta() As Boolean
            SqlHelper.DropProcedure("actualiza_niveles_ctacont")
            SqlHelper.ExecuteNonQuery(My.Resources.Files.CreaActualizaNivelesCta, [GLOBAL].CONFIG.SystemConnectionString)
            Return True
        End Function

        ''' <summary>
        ''' The untyped parameters are converted with CStr and CInt. The query finds keys that start
        ''' with CveCtaMayor at level NivelCtaMayor below 8, ordered by ascending id, and returns
        ''' the first key trimmed, or "" when none match. For example, "1101" and 3 give LIKE
        ''' '1101%' AND NivelSum = 3.
        ''' </summary>
        Public Function obtieneSiguienteCtaDeMayor(CveCtaMayor, NivelCtaMayor) As String
            Try
                Dim sRes As String = String.Empty
                Dim dt As DataTable = Nothing
                Dim TableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), [GLOBAL].CONFIG.SystemConnectionString))
                dt = SqlHelper.ExecuteDatatable(String.Concat(CStr("SELECT * FROM contactual." + TableName & (" WHERE CveCtaContable LIKE '" & Replace(CStr(CveCtaMayor), "'", "''") & "%' AND NivelSum = " & CInt(NivelCtaMayor))) + " AND NivelSum < 8", " ORDER BY id ASC"), [GLOBAL].CONFIG.SystemConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    sRes = dt.Rows(0)("cvectacontable").ToString.Trim
                End If
                Return sRes
            Catch ex As Exception
                Dim MsgError As String = String.Format("ERROR OBTENER CUENTA PADRE DE CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try

        End Function

        ''' <summary>
        ''' BETWEEN compares strings, and the % appended to the lower bound is an ordinary character
        ''' there, not a wildcard. For example, "1101" and "1199" give BETWEEN '1101%' AND '1199'.
        ''' Rows containing CONTINUA in their description and rows at level 8 or above are excluded.
        ''' </summary>
        Public Function ObtenerSubCuentasDeUnaCtaMayor(CveCtaMayor, CuentaFinal) As DataTable
            Try
                Dim TableName As String = CStr(eBOOK.DataLayer.Functions.TransObtenerHeaderName(IIf(BookId > 0, BookId, "eCuentaContable"), [GLOBAL].CONFIG.SystemConnectionString))
                Return SqlHelper.ExecuteDatatable(String.Concat(CStr("SELECT * FROM contactual." + TableName & (" WHERE CveCtaContable BETWEEN '" & Replace(CStr(CveCtaMayor), "'", "''") & "%' AND '" & Replace(CStr(CuentaFinal), "'", "''") & "' ")) + " AND descripcion not like '%CONTINUA%'", " AND NivelSum < 8"), [GLOBAL].CONFIG.SystemConnectionString)

            Catch ex As Exception
                Dim MsgError As String = String.Format("ERROR OBTENER SUBCUENTAS DE CUENTA MAYOR: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' Replaces the #cuentamayor# and #idClienteProveedor# markers in the resource script with
        ''' the raw arguments, then executes it. Returns True or throws.
        ''' </summary>
        Public Function AltaCuentaBySCR(ByVal FoliosClientes As String, ByVal CuentaMayor As String) As Boolean
            Try
                SqlHelper.ExecuteNonQuery(My.Resources.Files.insert_cum.Replace("#cuentamayor#", CuentaMayor).Replace("#idClienteProveedor#", FoliosClientes), ConnectionString, 999)
                Return True
            Catch ex As Exception
                Dim msgError = String.Format("DAL => EditarCliente Empresa: {0}", ex.Message)
                Console.WriteLine(msgError)
                Throw New Exception(msgError)
            End Try
        End Function

        ''' <summary>
        ''' Only looks the object up and never creates one. It returns the id of the lowest-id
        ''' frmwrk_objetos row whose cveobjeto equals ViewName, or 0 when none exists. The name
        ''' column it builds is not read.
        ''' </summary>
        Public Function GetOrCreateViewRelacCuentaDepto(ViewName As String) As Integer
            Try
                Dim CreationValue As Integer = 0
                Dim ResultValue As DataTable = Nothing
                'CONSIGUE EL IDENTIFICADOR
                ResultValue = SqlHelper.ExecuteDatatable(String.Concat("select id as cve, cveobjeto + ' - ' + descripcion as [name] from eBooksFW.frmwrk_objetos" + String.Format(" where cveobjeto = '" + Replace(ViewName, "'", "''") + "' "), "order by id"), [GLOBAL].CONFIG.SystemConnectionString)
                If ResultValue IsNot Nothing Then
                    If ResultValue.Rows.Count > 0 Then
                        CreationValue = CInt(ResultValue.Rows(0)("cve").ToString.Trim)
                    End If
                End If
                Return CreationValue

            Catch ex As Exception
                Dim MsgError As String = String.Format("ERROR BORRAR CUENTA: {0}", ex.Message)
                Console.WriteLine(MsgError)
                Throw New Exception(MsgError)
            End Try
        End Function

        ''' <summary>
        ''' Both strings are placed verbatim into the statement, so they must be valid SQL. For
        ''' example, Fields "CveCtaContable, Descripcion" with Filters "NivelSum = 8" produces
        ''' "SELECT CveCtaContable, Descripcion FROM &lt;table&gt;  WHERE NivelSum = 8".
        ''' </summary>
        Public Function GetCuentasContablesExt(ByVal Fields As String, Optional ByVal Filters As String = "") As DataTable
            Try
                ' A null Fields throws a NullReferenceException at ToString, which is rewrapped
                ' below. An empty Fields selects every column.
                If String.IsNullOrEmpty(Fields.ToString) Then Fields = "* "
                If Not String.IsNullOrEmpty(Filters.ToString) Then
                    Filters = String.Format(" WHERE {0}", Filters)
                End If
                Return SqlHelper.ExecuteDatatable(String.Format("SELECT {0} FROM {1} {2}", Fields.ToString, eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, ConnectionString), Filters), ConnectionString)
            Catch ex As Exception
                ' Unlike the other methods, this one writes nothing to the console before
                ' rethrowing.
                Throw New Exception(String.Format("ERROR GET CUENTAS: {0}", ex.Message))
            End Try
        End Function

#End Region

    End Class

End Namespace
