' Reads and writes button records of an eBook internal book, mapping each database row to a
' CLS_ButtonInfo. Every method finds its table through the same p.a(-941501176) key, passed either
' to GetHeaderTableName or to InsertinBook/UpdateinBook, so all operations work on one table. The
' three lookups build SQL text with String.Format and run it through SqlHelper.ExecuteDatatable on
' CONFIG.SystemConnectionString. Every row they get back passes through GetEntityObject(Row),
' which holds the DBNull rules. Insert and Update build a CLS_FieldValues list with the same keys
' that GetEntityObject(Row) reads, and they store the two flags as 1 or 0, so a saved record reads
' back through the same mapping.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks


Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>
    ''' Data-access helper for buttons. Every member except Delete is Shared, so Delete is the only
    ''' one that needs a CLS_Button instance.
    ''' </summary>
    Public Class CLS_Button
        ''' <summary>
        ''' Relación del objeto <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> con la tabla en el libro geenrado en el eBook
        ''' </summary>
        Public Const BookName As String = "iProcess"

        ''' <summary>
        ''' Obtiene una instancia de <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> a partir de su Id.
        ''' </summary>
        ''' <param name="Id">Identificador del Botón a buscar</param>
        ''' <returns>Un objeto <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> con los datos del elemento</returns>
        Public Shared Function GetEntityObject(ByVal Id As Long) As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
            ' Stays Nothing when the table name can't be resolved or the query returns no rows, so
            ' callers must test the result for Nothing.
            Dim oReturn As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo = Nothing

            Try
                ' Obtener el nombre de la Tabla en el Esquema del Libro
                Dim TableName As String = LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.Functions.GetHeaderTableName(p.a(-941501176))

                ' A Nothing, empty or whitespace-only table name skips the query entirely, and the
                ' method returns Nothing instead of failing.
                If TableName IsNot Nothing AndAlso TableName.Trim() <> String.Empty Then
                    ' Formar el Query
                    Dim oDataTable As DataTable = SqlHelper.ExecuteDatatable(String.Format(p.a(-941483517), TableName, p.a(-941370214), Id), CONFIG.SystemConnectionString)

                    If oDataTable IsNot Nothing Then
                        If oDataTable.Rows.Count > 0 Then
                            ' Only the first row is mapped; if several rows match, the rest are
                            ' ignored.
                            oReturn = GetEntityObject(oDataTable.Rows(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure, including one raised inside GetEntityObject(Row), is written to the
                ' console and then rethrown, so the caller still receives the exception.
                Console.WriteLine(String.Format(p.a(-941501159), ex.Message))
                Throw ex
            End Try

            Return oReturn
        End Function

        ''' <summary>
        ''' Obtiene una instancia de <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> a partir de parámetros de búsqueda
        ''' </summary>
        ''' <returns>Una instancia de <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> que cumple con los requisitos de búsqueda</returns>
        Public Shared Function GetEntityObject(ByVal ProgramName As String, ByVal SectionName As String, ByVal Prompt As String) As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
            ' Remains Nothing unless the query built below returns at least one row.
            Dim oReturn As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo = Nothing

            Try
                ' Obtener el nombre de la Tabla en el Esquema del Libro
                Dim TableName As String = LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.Functions.GetHeaderTableName(p.a(-941501176))

                If TableName IsNot Nothing AndAlso TableName.Trim() <> String.Empty Then
                    ' Formar el Query
                    Dim strSql As New Text.StringBuilder()

                    ' Each piece is added with AppendLine, so the query text has one clause per
                    ' line. The first condition uses format p.a(-941501070), while the two
                    ' conditions after it use p.a(-941501010).
                    strSql.AppendLine(String.Format(p.a(-941477160), TableName))
                    ' A Nothing argument is turned into String.Empty before escaping, so it is
                    ' sent as an empty value rather than dropped. For example, ProgramName Nothing
                    ' with SectionName "Main" still produces all three condition lines.
                    strSql.AppendLine(String.Format(p.a(-941501070), p.a(-941501095), LORVAVEX.PROCNASA.Funciones.sqlEscape(If(ProgramName, String.Empty))))
                    strSql.AppendLine(String.Format(p.a(-941501010), p.a(-941501001), LORVAVEX.PROCNASA.Funciones.sqlEscape(If(SectionName, String.Empty))))
                    strSql.AppendLine(String.Format(p.a(-941501010), p.a(-941501027), LORVAVEX.PROCNASA.Funciones.sqlEscape(If(Prompt, String.Empty))))
                    ' The closing line uses the Id key, the same one that is read into the Id
                    ' property.
                    strSql.AppendLine(String.Format(p.a(-941500945), p.a(-941370214)))

                    Dim oDataTable As DataTable = SqlHelper.ExecuteDatatable(strSql.ToString(), CONFIG.SystemConnectionString)

                    If oDataTable IsNot Nothing Then
                        If oDataTable.Rows.Count > 0 Then
                            ' Only the first matching row is mapped, using the DataRow overload.
                            oReturn = GetEntityObject(oDataTable.Rows(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format(p.a(-941501159), ex.Message))
                Throw ex
            End Try

            Return oReturn
        End Function

        ''' <summary>
        ''' Obtiene una instancia de <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> de una fila datatable
        ''' </summary>
        ''' <param name="Row">Fila de un datatable con los datos del Botón</param>
        ''' <returns><see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/></returns>
        Public Shared Function GetEntityObject(ByVal Row As DataRow) As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo
            ' Receives the mapped object only after the whole mapping succeeds. On any exception
            ' the method throws, so it never returns a partly filled object.
            Dim strSolution As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo

            Try

                ' Mapeo del ProcessInfo
                Dim toProcessInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo()

                ' A Nothing row falls through to the Else branch, which throws. That exception is
                ' caught below, printed and rethrown.
                If Row IsNot Nothing Then
                    With toProcessInfo
                        ' Value-typed properties are assigned only when their column isn't DBNull.
                        ' Otherwise they keep whatever value a new CLS_ButtonInfo starts with.
                        If Not IsDBNull(Row(p.a(-941370214))) Then
                            .Id = Row(p.a(-941370214))
                        End If
                        ' Text columns go through ToString().Trim(). A DBNull value becomes an
                        ' empty string and surrounding spaces are dropped, so these properties
                        ' never come back as Nothing from this method.
                        .Description = Row(p.a(-941500932)).ToString().Trim()
                        .ExeFullPath = Row(p.a(-941500991)).ToString().Trim()

                        ' Mapeo del qry principal
                        If Not IsDBNull(Row(p.a(-941500969))) Then
                            .Order = Row(p.a(-941500969))
                        End If
                        If Not IsDBNull(Row(p.a(-941503966))) Then
                            .ProcessType = Row(p.a(-941503966))
                        End If
                        .ProgramName = Row(p.a(-941501095)).ToString().Trim()
                        .ProgramSectionName = Row(p.a(-941501001)).ToString().Trim()
                        .Prompt = Row(p.a(-941501027)).ToString().Trim()
                        .StoredProcedure = Row(p.a(-941503945)).ToString().Trim()
                        .IconPath = Row(p.a(-941503975)).ToString().Trim()
                        .ExeParameters = Row(p.a(-941503895)).ToString().Trim()

                        ' Mapeo del qry Opciones
                        If Not IsDBNull(Row(p.a(-941503875))) Then
                            .MinetraOptionType = Row(p.a(-941503875))
                        End If
                        .OptionTypeId = Row(p.a(-941503924)).ToString().Trim()

                        ' Mapeo de Filtros
                        If Not IsDBNull(Row(p.a(-941503919))) Then
                            .IdConfiguracion = Row(p.a(-941503919))
                        End If

                        ' Mapeo del MinetraParameters
                        .MinetraParameters = Row(p.a(-941503813)).ToString().Trim()
                        ' UpdateAfterExecution becomes True when the column holds 1 or is DBNull;
                        ' any other stored value leaves the property at its starting value. For
                        ' example, a record Insert saved with the flag False holds 0, so neither
                        ' block sets it, while a row with no value maps to True.
                        If Not IsDBNull(Row(p.a(-941503869))) Then
                            If Row(p.a(-941503869)) = 1 Then
                                .UpdateAfterExecution = True
                            End If
                        End If
                        If IsDBNull(Row(p.a(-941503869))) Then
                            .UpdateAfterExecution = True
                        End If
                        ' Enabled follows the same rule: 1 or DBNull gives True, and any other
                        ' value is not assigned here.
                        If Not IsDBNull(Row(p.a(-941503768))) Then
                            If Row(p.a(-941503768)) = 1 Then
                                .Enabled = True
                            End If
                        End If
                        If IsDBNull(Row(p.a(-941503768))) Then
                            .Enabled = True
                        End If

                    End With
                Else
                    ' Thrown inside the Try, so the Catch below prints its message before
                    ' rethrowing it.
                    Throw New Exception(p.a(-941501808))
                End If

                strSolution = toProcessInfo

            Catch ex As Exception
                Console.WriteLine(String.Format(p.a(-941501159), ex.Message))
                Throw ex
            End Try

            Return strSolution

        End Function

        ''' <summary>
        ''' Elimina el botón con el Identificador indicado
        ''' </summary>
        ''' <param name="Id">Identificador del botón a eliminar</param>
        Public Function Delete(ByVal Id As Integer) As Boolean

            ' Delete resolves the table through a CLS_MAESTRA instance instead of the Functions
            ' module used elsewhere, but with the same p.a(-941501176) key.
            Dim oOficioRecibido As New CLS_MAESTRA()
            Dim TableName As String = oOficioRecibido.GetHeaderTableName(p.a(-941501176))

            ' The result of ExecuteDatatable is discarded and no row count is checked, so an Id
            ' that matches nothing still finishes normally.
            SqlHelper.ExecuteDatatable(String.Format(p.a(-941503750), TableName, Id), CONFIG.SystemConnectionString)

            ' True is returned whenever no exception occurred. There is no Try block, so any
            ' failure reaches the caller unchanged.
            Return True

        End Function

        ''' <summary>
        ''' Inserta un nuevo botón en los datos del eBook
        ''' </summary>
        ''' <param name="ProcessInfo">Información del botón</param>
        ''' <returns>Indica el Identificador del registro insertado. Devuelve -1 en el caso de que hubiera algún error</returns>
        Public Shared Function Insert(ByVal ProcessInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo) As Integer

            ' Guardar Datos Maestros
            Dim foosValues As New List(Of CLS_FieldValues)
            ' ProcessInfo is not checked; passing Nothing raises a NullReferenceException at the
            ' first property read below.
            Dim oMainInfo = ProcessInfo

            ' Id is left out of the list, unlike in Update, and the method hands back whatever
            ' InsertinBook returns.
            foosValues.Add(New CLS_FieldValues(p.a(-941500932), oMainInfo.Description, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941500991), oMainInfo.ExeFullPath, ModEnums.FieldType.Texto))

            ' Each entry pairs a key with a value and a FieldType: Numero for numeric properties
            ' and Texto for strings.
            foosValues.Add(New CLS_FieldValues(p.a(-941500969), oMainInfo.Order, ModEnums.FieldType.Numero))
            foosValues.Add(New CLS_FieldValues(p.a(-941503966), oMainInfo.ProcessType, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941501095), oMainInfo.ProgramName, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941501001), oMainInfo.ProgramSectionName, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941501027), oMainInfo.Prompt, ModEnums.FieldType.Texto))

            foosValues.Add(New CLS_FieldValues(p.a(-941503945), oMainInfo.StoredProcedure, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941503975), oMainInfo.IconPath, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941503895), oMainInfo.ExeParameters, ModEnums.FieldType.Texto))

            foosValues.Add(New CLS_FieldValues(p.a(-941503875), oMainInfo.MinetraOptionType, ModEnums.FieldType.Numero))
            foosValues.Add(New CLS_FieldValues(p.a(-941503924), oMainInfo.OptionTypeId, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941503919), oMainInfo.IdConfiguracion, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941503813), oMainInfo.MinetraParameters, ModEnums.FieldType.Texto))
            ' Booleans are stored as 1 or 0. This matches the 1 check in GetEntityObject(Row), so
            ' a True flag reads back as True.
            foosValues.Add(New CLS_FieldValues(p.a(-941503869), If(oMainInfo.UpdateAfterExecution, 1, 0), ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941503768), If(oMainInfo.Enabled, 1, 0), ModEnums.FieldType.Numero))

            ' The book key is passed rather than a resolved table name, with Nothing as the third
            ' argument.
            Return CoreFoundation.eBook.DataLayer.Functions.InsertinBook(p.a(-941501176), foosValues, Nothing)
        End Function

        ''' <summary>
        ''' Actualiza los datos de un CLS_ButtonInfo
        ''' </summary>
        ''' <param name="ProcessInfo">Valores del CLS_ButtonInfo</param>
        ''' <returns>Indica el Identificador del registro actualizado. Devuelve -1 en el caso de que hubiera algún error</returns>
        Public Shared Function Update(ByVal ProcessInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo) As Long

            ' Guardar Datos Maestros
            Dim foosValues As New List(Of CLS_FieldValues)
            Dim oMainInfo = ProcessInfo

            ' The Id entry comes first here, and Id is also passed separately as the last argument
            ' to UpdateinBook.
            foosValues.Add(New CLS_FieldValues(p.a(-941370214), oMainInfo.Id, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941500932), oMainInfo.Description, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941500991), oMainInfo.ExeFullPath, ModEnums.FieldType.Texto))

            foosValues.Add(New CLS_FieldValues(p.a(-941500969), oMainInfo.Order, ModEnums.FieldType.Numero))
            foosValues.Add(New CLS_FieldValues(p.a(-941503966), oMainInfo.ProcessType, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941501095), oMainInfo.ProgramName, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941501001), oMainInfo.ProgramSectionName, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941501027), oMainInfo.Prompt, ModEnums.FieldType.Texto))

            foosValues.Add(New CLS_FieldValues(p.a(-941503945), oMainInfo.StoredProcedure, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941503975), oMainInfo.IconPath, ModEnums.FieldType.Texto))
            foosValues.Add(New CLS_FieldValues(p.a(-941503895), oMainInfo.ExeParameters, ModEnums.FieldType.Texto))

            foosValues.Add(New CLS_FieldValues(p.a(-941503875), oMainInfo.MinetraOptionType, ModEnums.FieldType.Numero))
            foosValues.Add(New CLS_FieldValues(p.a(-941503924), oMainInfo.OptionTypeId, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941503919), oMainInfo.IdConfiguracion, ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941503813), oMainInfo.MinetraParameters, ModEnums.FieldType.Texto))
            ' Uses the same 1/0 encoding as Insert, so updated flags read back the same way.
            foosValues.Add(New CLS_FieldValues(p.a(-941503869), If(oMainInfo.UpdateAfterExecution, 1, 0), ModEnums.FieldType.Numero))

            foosValues.Add(New CLS_FieldValues(p.a(-941503768), If(oMainInfo.Enabled, 1, 0), ModEnums.FieldType.Numero))

            ' The Long returned by UpdateinBook is passed straight to the caller without being
            ' checked.
            Return CoreFoundation.eBook.DataLayer.Functions.UpdateinBook(p.a(-941501176), foosValues, Nothing, oMainInfo.Id)
        End Function

        ''' <summary>
        ''' Obtiene una instancia de <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/> con filtro a partir de los valores del la instancia de <see cref="LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo"/>
        ''' </summary>
        ''' <param name="ProcessInfo">Valores del CLS_ButtonInfo con los filtros a aplicar</param>
        ''' <returns>Lista de elementos encontrados</returns>
        Public Shared Function FindBy(ByVal ProcessInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo) As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo)
            ' Returns Nothing rather than an empty list when no rows match, so callers must check
            ' for Nothing before iterating.
            Dim colReturn As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo) = Nothing

            Try
                If ProcessInfo IsNot Nothing Then
                    ' Obtener el nombre de la Tabla en el Esquema del Libro
                    Dim strTableName As String = LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.Functions.GetHeaderTableName(p.a(-941501176))

                    If Not String.IsNullOrEmpty(strTableName) Then
                        ' A newly constructed CLS_ButtonInfo is the baseline. A property of
                        ' ProcessInfo becomes a filter only when it differs from the value a new
                        ' instance starts with, so properties left unset add no condition.
                        Dim toProcessInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo()
                        Dim strSql As New Text.StringBuilder()

                        ' ProcessType, MinetraParameters, UpdateAfterExecution and Enabled have no
                        ' block here, so they never narrow the search.
                        With ProcessInfo
                            ' String comparisons ignore case (third argument True), so a value
                            ' that differs from the baseline only in letter case adds no filter.
                            If (String.Compare(toProcessInfo.Description, .Description, True) <> 0) Then
                                ' The separator p.a(-941363866) is added only when the builder
                                ' already holds something, so it always sits between conditions
                                ' and never leads. For example, setting only Description and
                                ' Prompt produces clause, separator, clause.
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941500932), LORVAVEX.PROCNASA.Funciones.sqlEscape(.Description)))
                            End If
                            If (String.Compare(toProcessInfo.ExeFullPath, .ExeFullPath, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941500991), LORVAVEX.PROCNASA.Funciones.sqlEscape(.ExeFullPath)))
                            End If

                            ' Id and Order are compared as numbers. They are formatted with
                            ' p.a(-941363854), without sqlEscape, instead of the text format
                            ' p.a(-941366891).
                            If (toProcessInfo.Id <> .Id) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941363854), p.a(-941370214), .Id))
                            End If
                            If (toProcessInfo.Order <> .Order) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941363854), p.a(-941500969), .Order))
                            End If
                            If (String.Compare(toProcessInfo.ProgramName, .ProgramName, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941501095), LORVAVEX.PROCNASA.Funciones.sqlEscape(.ProgramName)))
                            End If
                            If (String.Compare(toProcessInfo.ProgramSectionName, .ProgramSectionName, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941501001), LORVAVEX.PROCNASA.Funciones.sqlEscape(.ProgramSectionName)))
                            End If
                            If (String.Compare(toProcessInfo.Prompt, .Prompt, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941501027), LORVAVEX.PROCNASA.Funciones.sqlEscape(.Prompt)))
                            End If

                            If (String.Compare(toProcessInfo.StoredProcedure, .StoredProcedure, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941503945), LORVAVEX.PROCNASA.Funciones.sqlEscape(.StoredProcedure)))
                            End If
                            If (String.Compare(toProcessInfo.IconPath, .IconPath, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941503975), LORVAVEX.PROCNASA.Funciones.sqlEscape(.IconPath)))
                            End If
                            If (String.Compare(toProcessInfo.ExeParameters, .ExeParameters, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941503895), LORVAVEX.PROCNASA.Funciones.sqlEscape(.ExeParameters)))
                            End If
                            If (String.Compare(toProcessInfo.OptionTypeId, .OptionTypeId, True) <> 0) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941503924), LORVAVEX.PROCNASA.Funciones.sqlEscape(.OptionTypeId)))
                            End If
                            ' MinetraOptionType and IdConfiguracion are compared as numbers but,
                            ' like the string properties, go through sqlEscape and the text
                            ' format.
                            If (toProcessInfo.MinetraOptionType <> .MinetraOptionType) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941503875), LORVAVEX.PROCNASA.Funciones.sqlEscape(.MinetraOptionType)))
                            End If

                            If (toProcessInfo.IdConfiguracion <> .IdConfiguracion) Then
                                If strSql.ToString().Trim() <> String.Empty Then
                                    strSql.Append(p.a(-941363866))
                                End If
                                strSql.Append(String.Format(p.a(-941366891), p.a(-941503919), LORVAVEX.PROCNASA.Funciones.sqlEscape(.IdConfiguracion)))
                            End If
                        End With

                        ' A last condition on the Id key is always added, with a separator before
                        ' it when any filter exists. Even an instance identical to the baseline
                        ' therefore produces a query with this one condition.
                        If strSql.ToString().Trim() <> String.Empty Then
                            strSql.Append(p.a(-941363866))
                        End If
                        strSql.Append(String.Format(p.a(-941501585), p.a(-941370214)))

                        ' The outer format p.a(-941503688) receives the table name, the joined
                        ' conditions and the Order key as its three arguments.
                        Dim oDataTable As DataTable = SqlHelper.ExecuteDatatable(String.Format(p.a(-941503688), strTableName, strSql.ToString(), p.a(-941500969)), CONFIG.SystemConnectionString)
                        If oDataTable IsNot Nothing Then
                            If oDataTable.Rows.Count > 0 Then
                                colReturn = New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ButtonInfo)
                                ' Every returned row is mapped by GetEntityObject(Row); a failure
                                ' on any one row aborts the whole search.
                                For Each oRow As DataRow In oDataTable.Rows
                                    colReturn.Add(GetEntityObject(oRow))
                                Next
                            End If
                        End If
                    Else
                        ' Error: se reporta la tabla no encontrada
                        Throw New Exception(String.Format(p.a(-941379094), p.a(-941501176)))
                    End If
                Else
                    ' Error: no se proporciona una instancia de CLS_ButtonInfo a partir de la cual buscar
                    Throw New Exception(p.a(-941503656))
                End If

            Catch ex As Exception
                ' Every exception, including the two thrown above, is replaced by a new Exception
                ' whose message wraps the original text. The original is not attached as
                ' InnerException, so callers receive only the formatted message.
                Dim strError As String = String.Format(p.a(-941503605), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try

            Return colReturn
        End Function
    End Class
End Namespace
