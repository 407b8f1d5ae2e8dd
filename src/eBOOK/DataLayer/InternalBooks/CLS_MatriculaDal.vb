' Reads and writes the per-series folio counters of the iMatriculaConfig book, where each row
' holds a serie, a descripcion and nextfol, the next folio to hand out. The read and counter
' methods first ask CLS_MAESTRA for the header table name mapped to BookName, then run SQL text
' through SqlHelper on the instance's ConnectionString, so that string must be set before any
' call. GetMatriculas by Id or by serie both pass the first matching row to the DataRow overload,
' which does the field mapping. GetOrCreateFolioScript returns T-SQL that the caller must run
' itself to claim a folio in one batch.
Imports System.Text

Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.WinApp.General
Imports LORVAVEX.PROCNASA.CoreFoundation

Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks


Namespace eBook.DataLayer.InternalBooks
    Public Class CLS_MatriculaDal
        ''' <summary>
        ''' Key handed to CLS_MAESTRA.GetHeaderTableName to find the physical table, and also
        ''' written verbatim as the maestra value of traceability rows.
        ''' </summary>
        Public Const BookName As String = "iMatriculaConfig"
        Private Property _Conexion As String = String.Empty
        ''' <summary>
        ''' If [GLOBAL].CONFIG is Nothing or its SystemConnectionString is empty, the instance keeps
        ''' an empty connection string until ConnectionString is set.
        ''' </summary>
        Public Sub New()
            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    _Conexion = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub
        ''' <summary>
        ''' Read by every query method at call time, so a value set after construction applies to
        ''' all later calls.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return _Conexion
            End Get
            Set(ByVal value As String)
                _Conexion = value
            End Set
        End Property

#Region "Methods CRUD."
        ''' <summary>
        ''' Looks up one row by primary key; Id is an Integer, so it is formatted straight into the
        ''' WHERE clause. Returns Nothing when no row matches, and any failure, including one in row
        ''' mapping, reaches the caller as a plain Exception carrying only the original message.
        ''' </summary>
        Public Function GetMatriculas(ByVal Id As Integer) As CLS_MatriculaInfo

            Dim _Info As CLS_MatriculaInfo = Nothing

            Dim strTableName As String
            Dim _Table As DataTable = Nothing

            Try

                Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                strTableName = _Maestra.GetHeaderTableName(BookName)

                ' SELECT * is used because the DataRow overload reads the pId, serie, descripcion
                ' and nextfol columns by name.
                _Table = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = {2}", strTableName, ConstantsFieldNames.pId, Id), Me.ConnectionString)

                If _Table IsNot Nothing Then
                    If _Table.Rows.Count > 0 Then
                        _Info = GetMatriculas(_Table.Rows.Item(0))
                    End If
                End If

            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO ENCONTRAR LA TABLA [MATRICULA INFO]: {0}", ex.Message))
                Throw New Exception(ex.Message)
            End Try

            Return _Info

        End Function
        ''' <summary>
        ''' Matches on serie with quotes doubled, so O'Neil is sent as 'O''Neil'. When several rows
        ''' share the serie, ORDER BY pId makes the lowest id win. This overload has no handler, so
        ''' errors propagate with their original type.
        ''' </summary>
        Public Function GetMatriculas(ByVal serie As String) As CLS_MatriculaInfo
            Dim _Info As CLS_MatriculaInfo = Nothing

            Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim strTableName As String = _Maestra.GetHeaderTableName(BookName)
            Dim _Table As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & strTableName & " WHERE [serie] = '" & Replace(serie, "'", "''") & "' ORDER BY " & ConstantsFieldNames.pId, Me.ConnectionString)
            If _Table IsNot Nothing Then
                If _Table.Rows.Count > 0 Then
                    _Info = GetMatriculas(_Table.Rows.Item(0))
                End If
            End If
            Return _Info
        End Function
        ''' <summary>
        ''' A DBNull column leaves the matching property at its default, while a row lacking any of
        ''' the four columns makes Row.Item throw, and that error is rewrapped.
        ''' </summary>
        Public Function GetMatriculas(ByVal Row As DataRow) As CLS_MatriculaInfo
            Dim _Info As CLS_MatriculaInfo = Nothing
            Try

                Dim _Table As New CLS_MatriculaInfo
                With _Table

                    If Not IsDBNull(Row.Item(ConstantsFieldNames.pId)) Then
                        .Id = CInt(Row.Item(ConstantsFieldNames.pId))
                    End If

                    If Not IsDBNull(Row.Item("serie")) Then
                        .Serie = CStr(Row.Item("serie"))
                    End If

                    If Not IsDBNull(Row.Item("descripcion")) Then
                        .Descripcion = CStr(Row.Item("descripcion"))
                    End If

                    If Not IsDBNull(Row.Item("nextfol")) Then
                        .NextFol = CInt(Row.Item("nextfol"))
                    End If

                End With

                _Info = _Table

            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO ENCONTRAR LA TABLA [MATRICULA INFO]: {0}", ex.Message))
                Throw New Exception(ex.Message)
            End Try
            Return _Info
        End Function
        ''' <summary>
        ''' Returns every row of the header table with only the four mapped columns, unfiltered and
        ''' unsorted; errors propagate unchanged.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Dim Result As DataTable
            Dim _Info As String
            Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim strTableName As String = _Maestra.GetHeaderTableName(BookName)
            _Info = "SELECT " & _
                    ConstantsFieldNames.pId & ", " & _
                    "serie" & ", " & _
                    "descripcion" & ", " & _
                    "nextfol" & " " & _
                    " FROM  " & strTableName
            Result = DataAccess.SqlHelper.ExecuteDatatable(_Info, Me.ConnectionString)
            Return Result
        End Function
        ''' <summary>
        ''' Sends descripcion, nextfol and serie but no id. The target is the literal
        ''' iMatriculaConfig name, not the header table resolved through CLS_MAESTRA. The meaning of
        ''' the returned Integer is decided by FUNCTIONS.InsertinBook. Errors are logged and the
        ''' same exception object is rethrown.
        ''' </summary>
        Public Function Insert(ByVal MatriculaInfo As CLS_MatriculaInfo) As Integer
            Const TableName As String = "iMatriculaConfig"
            Dim Result As Integer
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With MatriculaInfo
                    Values.Add(New CLS_FieldValues("descripcion", .Descripcion, FieldType.Texto))
                    ' NextFol travels as text tagged Numero, so 12 is passed as "12".
                    Values.Add(New CLS_FieldValues("nextfol", CStr(.NextFol), FieldType.Numero))
                    Values.Add(New CLS_FieldValues("serie", .Serie, FieldType.Texto))
                End With
                Result = FUNCTIONS.InsertinBook(TableName, Values, Nothing, Me.ConnectionString)
            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO INSERTAR LA SERIE ELEGIDA: {0}", ex.Message))
                Throw ex
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Writes the same three fields as Insert to the row whose key is MatriculaInfo.Id, so Id
        ''' must be filled in; it also uses the literal table name rather than the resolved one.
        ''' </summary>
        Public Function Update(ByVal MatriculaInfo As CLS_MatriculaInfo) As Integer
            Const TableName As String = "iMatriculaConfig"
            Dim Result As Integer
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With MatriculaInfo
                    Values.Add(New CLS_FieldValues("descripcion", .Descripcion, FieldType.Texto))
                    Values.Add(New CLS_FieldValues("nextfol", CStr(.NextFol), FieldType.Numero))
                    Values.Add(New CLS_FieldValues("serie", .Serie, FieldType.Texto))
                End With
                Result = FUNCTIONS.UpdateinBook(TableName, Values, Nothing, MatriculaInfo.Id, Me.ConnectionString)
            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO INSERTAR LA SERIE ELEGIDA: {0}", ex.Message))
                Throw ex
            End Try
            Return Result
        End Function
#End Region

#Region "Functions."
        ''' <summary>
        ''' Returns the stored nextfol for the serie without changing it, so reading it does not
        ''' reserve the folio.
        ''' </summary>
        Public Function GetFolio(ByVal Serie As String) As Integer
            Dim strTableName As String
            Try
                Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                strTableName = _Maestra.GetHeaderTableName(BookName)
                Return CInt(DataAccess.SqlHelper.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", "nextfol", strTableName, "serie", Replace(Serie, "'", "''")), Me.ConnectionString))
            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO OBTENER EL FOLIO: {0}", ex.Message))
                Throw New Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Read together with GetFolio, advancing the counter takes two separate round trips,
        ''' unlike the single batch from GetOrCreateFolioScript.
        ''' </summary>
        Public Function UpdateFol(ByVal Serie As String) As Integer
            Dim strTableName As String
            Try
                Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                strTableName = _Maestra.GetHeaderTableName(BookName)
                ' Raises nextfol by 1 (5 becomes 6) on every row with this serie.
                Return CInt(DataAccess.SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET {1} = {2} + 1 WHERE {3}='{4}'", strTableName, "nextfol", "nextfol", "serie", Replace(Serie, "'", "''")), Me.ConnectionString))
            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO ACTUALIZAR EL FOLIO: {0}", ex.Message))
                Throw New Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Reverses UpdateFol, lowering nextfol by 1 on every row with the serie, so 6 becomes 5.
        ''' </summary>
        Public Function DescuentaFolio(ByVal Serie As String) As Integer
            Dim strTableName As String
            Try
                Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                strTableName = _Maestra.GetHeaderTableName(BookName)
                Return CInt(DataAccess.SqlHelper.ExecuteScalar("UPDATE " & strTableName & " SET nextfol = nextfol - 1 WHERE serie='" & Replace(Serie, "'", "''") & "'", Me.ConnectionString))
            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO DESCONTAR EL FOLIO: {0}", ex.Message))
                Throw New Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Only builds text: apart from the table-name lookup nothing touches the database here,
        ''' and the caller must execute the batch and read its scalar result. For a serie already at
        ''' nextfol 7, the batch yields folio 7 and leaves nextfol at 8. An unknown serie is
        ''' inserted at 2, yields folio 2 and leaves nextfol at 3.
        ''' </summary>
        Public Function GetOrCreateFolioScript(ByVal Serie As String) As String
            Dim strTableName As String
            Try
                Dim _Maestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
                strTableName = _Maestra.GetHeaderTableName(BookName)
                Dim sb As New StringBuilder
                ' The script runs as a batch of its own and gives the folio it takes.
                sb.AppendLine(String.Format("DECLARE @Folio INT, @Serie NVARCHAR(MAX) = '{0}'", Replace(Serie, "'", "''")))
                sb.AppendLine(String.Format("SELECT @Folio = nextfol FROM {0} WHERE [serie] = '{1}'", strTableName, Replace(Serie, "'", "''")))
                ' The NULL check detects a missing serie and creates it before the folio is read
                ' again.
                sb.AppendLine("IF @Folio IS NULL")
                sb.AppendLine("BEGIN")
                ' A new series starts at nextfol 2. The row goes into the table resolved in
                ' strTableName.
                sb.AppendLine(String.Format("INSERT INTO {0} ([serie], [nextfol])VALUES('{1}', 2)", strTableName, Replace(Serie, "'", "''")))
                sb.AppendLine(String.Format("SELECT @Folio = nextfol FROM {0} WHERE [serie] = '{1}'", strTableName, Replace(Serie, "'", "''")))
                sb.AppendLine("END")
                sb.AppendLine("")
                sb.AppendLine("-- TRAZABILIDAD")
                ' Falls back to folio 1 if the serie still could not be read after the insert.
                sb.AppendLine("IF @Folio IS NULL")
                sb.AppendLine("SET @Folio = 1")
                sb.AppendLine(" ")
                ' IF NOT EXISTS guards only the next INSERT, because the comment line between them
                ' is ignored. A folio that already has a traceability row for this serie is
                ' therefore not logged twice, while the increment below still runs.
                sb.AppendLine(String.Format("IF NOT EXISTS(SELECT 1 FROM [dbo].[trazabilidad] WHERE maestra = '{0}' AND anexo1 = @Folio AND Serie = @Serie )", BookName))
                sb.AppendLine(String.Format("-- {0}", strTableName))
                ' Reg and Anexo1 both hold the folio. Hora takes 16 characters from position 12 of
                ' the style 126 text, so from yyyy-mm-ddThh:mi:ss.mmm it keeps hh:mi:ss.mmm. The
                ' user initials come from [GLOBAL].gUsuario with quotes doubled.
                sb.AppendLine(String.Format("INSERT INTO [dbo].[trazabilidad]([maestra], [Reg], [Usua], [Fecha], [Hora], [Accion], [Serie],  [Anexo1])VALUES('iMatriculaConfig', @Folio, '{0}', GETDATE(), SUBSTRING(CONVERT(NVARCHAR(50), GETDATE(), 126), 12, 16), 'AlMac', '{1}', @Folio)", Replace([GLOBAL].gUsuario.Iniciales, "'", "''"), Replace(Serie, "'", "''")))
                ' Runs after @Folio was captured, so the batch returns the value nextfol had
                ' before the increment.
                sb.AppendLine(String.Format("UPDATE {0} SET nextfol += 1 WHERE [serie] = '{1}'", strTableName, Replace(Serie, "'", "''")))
                sb.AppendLine("SELECT @Folio")

                Return sb.ToString
            Catch ex As Exception
                Console.WriteLine(String.Format("NO SE PUDO DESCONTAR EL FOLIO: {0}", ex.Message))
                Throw New Exception(ex.Message)
            End Try
        End Function
#End Region


    End Class
End Namespace
