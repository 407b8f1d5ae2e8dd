' Reads and writes the workflow step records kept under the iPasosFlujoDeTrabajo book, and runs
' joins that relate those steps to signer groups, user groups and files within a cycle. Each query
' first gets the step table's physical name by passing BookName to GetHeaderTableName, then builds
' SQL text with String.Format and runs it through SqlHelper into a DataTable, a scalar or an
' entity filled field by field. Table lookups, entity reads, Insert and Update always use the
' global SystemConnectionString. Delete and the help and join queries run on the instance
' ConnectionString taken in the constructor, so both must reach the same database. Most methods
' log a failure to the console and rethrow it as a plain Exception that carries only the message,
' while GetFilterByID and GetOrdenPasoById swallow errors and return Nothing.
Imports LORVAVEX.PROCNASA.DataAccess
Imports ePM = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports cFun = LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.Functions
Imports coreData = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports Config = LORVAVEX.PROCNASA
Namespace eBOOK.DataLayer.InternalBooks


#Region " CLS_PasosFlujoDeTrabajoDAL Class "

    ''' <summary>
    ''' Keeps no state besides ConnectionString, and every method resolves its table names again on
    ''' each call rather than holding them.
    ''' </summary>
    Public Class CLS_PasosFlujoDeTrabajoDAL

#Region " Declarations "
        ''' <summary>
        ''' Book key handed to GetHeaderTableName, InsertinBook and UpdateinBook, and the route by
        ''' which every query here reaches the step table's physical name.
        ''' </summary>
        Public Const BookName As String = "iPasosFlujoDeTrabajo" 'constante para nombre del libro
        Public Const SubSetName As String = "SubSet-iPasosFlujoDeTrabajo" 'constante para nombre subconjunto
#End Region

#Region " CLS_PasosFlujoDeTrabajoDAL Constructors "

        Public Sub New()
            ' Copies the global connection string only when the configuration exists and the
            ' string is not empty. Otherwise ConnectionString stays Nothing until a caller sets
            ' it, and the methods that run on it get no connection string, while table lookups
            ' still read the global directly.
            If Config.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(Config.GLOBAL.CONFIG.SystemConnectionString) Then ConnectionString = Config.GLOBAL.CONFIG.SystemConnectionString
        End Sub

#End Region

#Region " MGP Persistent "

        ''' <summary>
        ''' Its backing field _ConnectionString is read directly by several methods below. Setting
        ''' this property changes where those queries run, but it does not change where table names
        ''' are resolved or where entity reads, Insert and Update run.
        ''' </summary>
        Public Property ConnectionString As String
#End Region
#Region " MGP General "
        ''' <summary>
        ''' Returns the rows whose Id equals the argument, or Nothing when the query gives no table
        ''' or no rows, so callers must test for Nothing rather than for an empty table.
        ''' </summary>
        Public Function GetEntityObject_dt(Id As Integer) As DataTable
            Try
                Dim _Table As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} Where Id={1}", _Table, Id), Config.GLOBAL.CONFIG.SystemConnectionString)

                If _Dt IsNot Nothing Then

                    If _Dt.Rows.Count > 0 Then
                        Return _Dt
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                ' Only the message text survives, and the original exception is not attached as
                ' InnerException. Callers catching a specific exception type therefore only ever
                ' see System.Exception from these methods.
                Dim _msg As String = (String.Format("Error al ejecutar GetEntityObject: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Works like the Id overload but with no filter, so it returns the whole step table, or
        ''' Nothing when the table is empty.
        ''' </summary>
        Public Function GetEntityObject_dt() As DataTable
            Try
                Dim _Table As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0}", _Table), Config.GLOBAL.CONFIG.SystemConnectionString)

                If _Dt IsNot Nothing Then

                    If _Dt.Rows.Count > 0 Then
                        Return _Dt
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetEntityObject: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Maps the first step of the given cycle onto a new entity. When the cycle has no steps,
        ''' the entity comes back holding its default values and never Nothing, so a miss can only
        ''' be told apart from a real row by checking the fields.
        ''' </summary>
        Public Function GetEntityObject(IdCiclo As Integer) As ePM.CLS_PasosFlujoDeTrabajoInfo
            Try
                Dim _Table As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select top 1 * from {0} Where IdCiclo={1}", _Table, IdCiclo), Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Pasos As New ePM.CLS_PasosFlujoDeTrabajoInfo
                ' _PasosVacio refers to the same object as _Pasos and is not a copy. Each fallback
                ' reads a field before that same field is assigned, so a DBNull column keeps
                ' whatever value the entity's constructor gave it.
                Dim _PasosVacio As ePM.CLS_PasosFlujoDeTrabajoInfo = _Pasos
                If _Dt IsNot Nothing Then

                    If _Dt.Rows.Count > 0 Then

                        ' IIf evaluates both branches and returns Object, and the result is
                        ' converted to the property's type on assignment. A value that cannot
                        ' convert raises an error, which the Catch rewraps.
                        _Pasos.Id = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Id)), _PasosVacio.Id, _Dt.Rows(0).Item(COL_Id))
                        _Pasos.IdCiclo = IIf(IsDBNull(_Dt.Rows(0).Item(COL_IdCiclo)), _PasosVacio.IdCiclo, _Dt.Rows(0).Item(COL_IdCiclo))
                        _Pasos.ClavePaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ClavePaso)), _PasosVacio.ClavePaso, _Dt.Rows(0).Item(COL_ClavePaso))
                        _Pasos.Nombre = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Nombre)), _PasosVacio.Nombre, _Dt.Rows(0).Item(COL_Nombre))
                        _Pasos.Descripcion = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Descripcion)), _PasosVacio.Descripcion, _Dt.Rows(0).Item(COL_Descripcion))
                        _Pasos.OrdenDelPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_OrdenPaso)), _PasosVacio.OrdenDelPaso, _Dt.Rows(0).Item(COL_OrdenPaso))
                        _Pasos.PermiteImportarDocto = IIf(IsDBNull(_Dt.Rows(0).Item(COL_PermiteImportarDocto)), _PasosVacio.PermiteImportarDocto, _Dt.Rows(0).Item(COL_PermiteImportarDocto))
                        _Pasos.DigitalizaParaFirmar = IIf(IsDBNull(_Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto)), _PasosVacio.DigitalizaParaFirmar, _Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto))
                        _Pasos.ReglasPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ReglasPaso)), _PasosVacio.ReglasPaso, _Dt.Rows(0).Item(COL_ReglasPaso))

                    End If
                End If

                Return _Pasos

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetEntityObject: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' The Id argument is matched against the IdCiclo column, and every step of that cycle is
        ''' fetched. With no ORDER BY, the database decides which row lands first, and only that row
        ''' is mapped.
        ''' </summary>
        Public Function GetEntityObjectByNumDoc(Id As Integer) As ePM.CLS_PasosFlujoDeTrabajoInfo
            Try
                Dim _Table As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} Where IdCiclo={1}", _Table, Id), Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Pasos As New ePM.CLS_PasosFlujoDeTrabajoInfo
                Dim _PasosVacio As ePM.CLS_PasosFlujoDeTrabajoInfo = _Pasos
                If _Dt IsNot Nothing Then

                    If _Dt.Rows.Count > 0 Then

                        _Pasos.Id = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Id)), _PasosVacio.Id, _Dt.Rows(0).Item(COL_Id))
                        _Pasos.IdCiclo = IIf(IsDBNull(_Dt.Rows(0).Item(COL_IdCiclo)), _PasosVacio.IdCiclo, _Dt.Rows(0).Item(COL_IdCiclo))
                        _Pasos.ClavePaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ClavePaso)), _PasosVacio.ClavePaso, _Dt.Rows(0).Item(COL_ClavePaso))
                        _Pasos.Nombre = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Nombre)), _PasosVacio.Nombre, _Dt.Rows(0).Item(COL_Nombre))
                        _Pasos.Descripcion = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Descripcion)), _PasosVacio.Descripcion, _Dt.Rows(0).Item(COL_Descripcion))
                        _Pasos.OrdenDelPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_OrdenPaso)), _PasosVacio.OrdenDelPaso, _Dt.Rows(0).Item(COL_OrdenPaso))
                        _Pasos.PermiteImportarDocto = IIf(IsDBNull(_Dt.Rows(0).Item(COL_PermiteImportarDocto)), _PasosVacio.PermiteImportarDocto, _Dt.Rows(0).Item(COL_PermiteImportarDocto))
                        _Pasos.DigitalizaParaFirmar = IIf(IsDBNull(_Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto)), _PasosVacio.DigitalizaParaFirmar, _Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto))
                        _Pasos.ReglasPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ReglasPaso)), _PasosVacio.ReglasPaso, _Dt.Rows(0).Item(COL_ReglasPaso))

                    End If
                End If

                Return _Pasos

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetEntityObject: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Looks up the step at a given order within a cycle. For example, Paso 2 and IdCiclo 7
        ''' filter on OrdenDelPaso=2 and IdCiclo=7. If several rows share that pair only the first
        ''' is mapped, and no match returns a default entity.
        ''' </summary>
        Public Function GetEntityObjectByOrdenPaso(Paso As Integer, IdCiclo As Integer) As ePM.CLS_PasosFlujoDeTrabajoInfo
            Try
                Dim _Table As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} Where OrdenDelPaso={1}  and IdCiclo={2}", _Table, Paso, IdCiclo), Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Pasos As New ePM.CLS_PasosFlujoDeTrabajoInfo
                Dim _PasosVacio As ePM.CLS_PasosFlujoDeTrabajoInfo = _Pasos
                If _Dt IsNot Nothing Then

                    If _Dt.Rows.Count > 0 Then

                        _Pasos.Id = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Id)), _PasosVacio.Id, _Dt.Rows(0).Item(COL_Id))
                        _Pasos.IdCiclo = IIf(IsDBNull(_Dt.Rows(0).Item(COL_IdCiclo)), _PasosVacio.IdCiclo, _Dt.Rows(0).Item(COL_IdCiclo))
                        _Pasos.ClavePaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ClavePaso)), _PasosVacio.ClavePaso, _Dt.Rows(0).Item(COL_ClavePaso))
                        _Pasos.Nombre = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Nombre)), _PasosVacio.Nombre, _Dt.Rows(0).Item(COL_Nombre))
                        _Pasos.Descripcion = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Descripcion)), _PasosVacio.Descripcion, _Dt.Rows(0).Item(COL_Descripcion))
                        _Pasos.OrdenDelPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_OrdenPaso)), _PasosVacio.OrdenDelPaso, _Dt.Rows(0).Item(COL_OrdenPaso))
                        _Pasos.PermiteImportarDocto = IIf(IsDBNull(_Dt.Rows(0).Item(COL_PermiteImportarDocto)), _PasosVacio.PermiteImportarDocto, _Dt.Rows(0).Item(COL_PermiteImportarDocto))
                        _Pasos.DigitalizaParaFirmar = IIf(IsDBNull(_Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto)), _PasosVacio.DigitalizaParaFirmar, _Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto))
                        _Pasos.ReglasPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ReglasPaso)), _PasosVacio.ReglasPaso, _Dt.Rows(0).Item(COL_ReglasPaso))

                    End If
                End If

                Return _Pasos

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetEntityObject: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Reads the whole unfiltered table but maps only its first row; the other rows are
        ''' ignored.
        ''' </summary>
        Public Function GetEntityObject() As ePM.CLS_PasosFlujoDeTrabajoInfo
            Try
                Dim _Table As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("Select * from {0}", _Table), Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Pagos As New ePM.CLS_PasosFlujoDeTrabajoInfo
                Dim _DocVacio As ePM.CLS_PasosFlujoDeTrabajoInfo = _Pagos
                If _Dt IsNot Nothing Then

                    If _Dt.Rows.Count > 0 Then

                        _Pagos.Id = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Id)), _DocVacio.Id, _Dt.Rows(0).Item(COL_Id))
                        _Pagos.IdCiclo = IIf(IsDBNull(_Dt.Rows(0).Item(COL_IdCiclo)), _DocVacio.IdCiclo, _Dt.Rows(0).Item(COL_IdCiclo))
                        _Pagos.ClavePaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ClavePaso)), _DocVacio.ClavePaso, _Dt.Rows(0).Item(COL_ClavePaso))
                        _Pagos.Nombre = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Nombre)), _DocVacio.Nombre, _Dt.Rows(0).Item(COL_Nombre))
                        _Pagos.Descripcion = IIf(IsDBNull(_Dt.Rows(0).Item(COL_Descripcion)), _DocVacio.Descripcion, _Dt.Rows(0).Item(COL_Descripcion))
                        _Pagos.OrdenDelPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_OrdenPaso)), _DocVacio.OrdenDelPaso, _Dt.Rows(0).Item(COL_OrdenPaso))
                        _Pagos.PermiteImportarDocto = IIf(IsDBNull(_Dt.Rows(0).Item(COL_PermiteImportarDocto)), _DocVacio.PermiteImportarDocto, _Dt.Rows(0).Item(COL_PermiteImportarDocto))
                        _Pagos.DigitalizaParaFirmar = IIf(IsDBNull(_Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto)), _DocVacio.DigitalizaParaFirmar, _Dt.Rows(0).Item(COL_DigitalizaParaFirmarDocto))
                        _Pagos.ReglasPaso = IIf(IsDBNull(_Dt.Rows(0).Item(COL_ReglasPaso)), _DocVacio.ReglasPaso, _Dt.Rows(0).Item(COL_ReglasPaso))
                    End If
                End If

                Return _Pagos

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetEntityObject: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Maps a row that has already been fetched, without querying, for example while iterating
        ''' the tables returned above. A Nothing row yields a default entity.
        ''' </summary>
        Public Function GetEntityObject_dr(Row As DataRow) As ePM.CLS_PasosFlujoDeTrabajoInfo
            Dim Ent As New ePM.CLS_PasosFlujoDeTrabajoInfo
            If Row Is Nothing Then
                Return Ent
            End If

            With Ent
                ' When the column is DBNull, Id keeps the entity's own default, unlike the other
                ' fields, which get the explicit fallbacks below.
                If Not IsDBNull(Row(COL_Id)) Then .Id = Row(COL_Id)
                ' A DBNull cycle falls back to 0, a key or text to String.Empty, order to 1, and
                ' both flags to False.
                .IdCiclo = If(Not IsDBNull(Row(COL_IdCiclo)), Row(COL_IdCiclo), 0)

                .ClavePaso = If(Not IsDBNull(Row(COL_ClavePaso)), Row(COL_ClavePaso), String.Empty)
                .Nombre = If(Not IsDBNull(Row(COL_Nombre)), Row(COL_Nombre), String.Empty)
                .Descripcion = If(Not IsDBNull(Row(COL_Descripcion)), Row(COL_Descripcion), String.Empty)
                .OrdenDelPaso = If(Not IsDBNull(Row(COL_OrdenPaso)), Row(COL_OrdenPaso), 1)
                .PermiteImportarDocto = If(Not IsDBNull(Row(COL_PermiteImportarDocto)), Row(COL_PermiteImportarDocto), False)
                .DigitalizaParaFirmar = If(Not IsDBNull(Row(COL_DigitalizaParaFirmarDocto)), Row(COL_DigitalizaParaFirmarDocto), False)
                .ReglasPaso = If(Not IsDBNull(Row(COL_ReglasPaso)), Row(COL_ReglasPaso), String.Empty)
            End With
            Return Ent
        End Function

        ''' <summary>
        ''' Sends eight columns and never the Id, and returns whatever InsertinBook returns. IdCiclo
        ''' and ClavePaso are tagged Clave, name, description and rules Texto, the order Numero, and
        ''' both flags SiNo, and each tag travels with its value.
        ''' </summary>
        Public Function Insert(EntityObject As ePM.CLS_PasosFlujoDeTrabajoInfo) As Integer
            Try
                If (EntityObject IsNot Nothing) Then

                    With EntityObject
                        Dim Lista As New List(Of coreData.CLS_FieldValues)
                        Lista.Add(New coreData.CLS_FieldValues(COL_IdCiclo, .IdCiclo, ModEnums.FieldType.Clave))
                        Lista.Add(New coreData.CLS_FieldValues(COL_ClavePaso, .ClavePaso, ModEnums.FieldType.Clave))
                        Lista.Add(New coreData.CLS_FieldValues(COL_Nombre, .Nombre, ModEnums.FieldType.Texto))
                        Lista.Add(New coreData.CLS_FieldValues(COL_Descripcion, .Descripcion, ModEnums.FieldType.Texto))
                        Lista.Add(New coreData.CLS_FieldValues(COL_OrdenPaso, .OrdenDelPaso, ModEnums.FieldType.Numero))
                        Lista.Add(New coreData.CLS_FieldValues(COL_PermiteImportarDocto, .PermiteImportarDocto, ModEnums.FieldType.SiNo))
                        Lista.Add(New coreData.CLS_FieldValues(COL_DigitalizaParaFirmarDocto, .DigitalizaParaFirmar, ModEnums.FieldType.SiNo))
                        Lista.Add(New coreData.CLS_FieldValues(COL_ReglasPaso, .ReglasPaso, ModEnums.FieldType.Texto))
                        Return cFun.InsertinBook(BookName, Lista, Nothing, Config.GLOBAL.CONFIG.SystemConnectionString)
                    End With
                Else
                    ' This throw is caught just below, so for a Nothing entity the caller gets
                    ' this text after the "Error al ejecutar Insert: " prefix.
                    Throw New Exception("\No puede insertar valores de una entidad nula.")
                End If

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar Insert: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Sends the same eight columns as Insert and passes .Id to UpdateinBook to select the row,
        ''' so the entity must carry the Id of an existing row. UpdateinBook's return value is
        ''' handed back unchanged.
        ''' </summary>
        Public Function Update(EntityObject As ePM.CLS_PasosFlujoDeTrabajoInfo) As Integer
            Try
                If (EntityObject IsNot Nothing) Then

                    With EntityObject
                        Dim Lista As New List(Of coreData.CLS_FieldValues)
                        Lista.Add(New coreData.CLS_FieldValues(COL_IdCiclo, .IdCiclo, ModEnums.FieldType.Clave))
                        Lista.Add(New coreData.CLS_FieldValues(COL_ClavePaso, .ClavePaso, ModEnums.FieldType.Clave))
                        Lista.Add(New coreData.CLS_FieldValues(COL_Nombre, .Nombre, ModEnums.FieldType.Texto))
                        Lista.Add(New coreData.CLS_FieldValues(COL_Descripcion, .Descripcion, ModEnums.FieldType.Texto))
                        Lista.Add(New coreData.CLS_FieldValues(COL_OrdenPaso, .OrdenDelPaso, ModEnums.FieldType.Numero))
                        Lista.Add(New coreData.CLS_FieldValues(COL_PermiteImportarDocto, .PermiteImportarDocto, ModEnums.FieldType.SiNo))
                        Lista.Add(New coreData.CLS_FieldValues(COL_DigitalizaParaFirmarDocto, .DigitalizaParaFirmar, ModEnums.FieldType.SiNo))
                        Lista.Add(New coreData.CLS_FieldValues(COL_ReglasPaso, .ReglasPaso, ModEnums.FieldType.Texto))
                        Return cFun.UpdateinBook(BookName, Lista, Nothing, .Id, Config.GLOBAL.CONFIG.SystemConnectionString)
                    End With
                Else
                    ' Same text as in Insert; the Catch below puts the Update prefix in front of
                    ' it.
                    Throw New Exception("\No puede insertar valores de una entidad nula.")
                End If

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar Update: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        Public Function Delete(Id As Integer) As Integer
            Dim TableName As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
            Return CInt(SqlHelper.ExecuteScalar(String.Format("DELETE FROM {0} WHERE Id={1}; SELECT @@ROWCOUNT;", TableName, Id), ConnectionString))

        End Function

#Region " MGP Financiñas "

        ''' <summary>
        ''' Lists every step of one cycle sorted by ClavePaso ascending. The DataTable is returned
        ''' exactly as SqlHelper gives it, with no change of an empty result to Nothing.
        ''' </summary>
        Public Function GetSimpleHelpTable(CicloId As Integer) As DataTable
            Try
                Dim _Tbl As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)

                Dim Ent As New ePM.CLS_PasosFlujoDeTrabajoInfo
                Dim sql As String = String.Format("select * from {0} where {1}={2} order by ClavePaso asc", _Tbl, Ent.COL_IdCiclo, CicloId)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(sql, _ConnectionString)


                Return _Dt

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetSimpleHelpTable: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Returns the highest-ordered steps of a cycle that at least one signer-group row points
        ''' to, capped by the number of signers in that cycle.
        ''' </summary>
        Public Function GetFilterSimpleHelpTable(CicloId As Integer) As DataTable
            Try
                Dim _Tbl As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _TablaGruposFirmantes As String = cFun.GetHeaderTableName(ModPModuleBase.GrupoFirmantes, Config.GLOBAL.CONFIG.SystemConnectionString)

                Dim CicloCount As Integer = SqlHelper.ExecuteScalar(String.Format("Select count(*) from {0} where IdCiclo={1}", _Tbl, CicloId.ToString), _ConnectionString)
                ' This count reads GruposFirmantes by that literal name, the table of the
                ' signer groups' book.
                Dim GrupoFirmanteCount As Integer = SqlHelper.ExecuteScalar(String.Format("Select count(*) from GruposFirmantes where CicloId={0} and Firmante=1", CicloId), _ConnectionString)

                Dim Ent As New ePM.CLS_PasosFlujoDeTrabajoInfo

                ' The inner DISTINCT keeps each step once, even when several signer-group rows
                ' name it in PasoFlujoTrabajo. The outer TOP keeps as many steps as there are
                ' Firmante=1 rows, taking the highest OrdenDelPaso first. For example, 3 signers
                ' and matched steps of order 1 to 5 give steps 5, 4 and 3, while 0 signers give
                ' TOP 0 and an empty table.
                Dim sql As String = String.Format("select top {3} * from (select distinct {0}.* From {0},{1} where {0}.ClavePaso={1}.PasoFlujoTrabajo and {0}.IdCiclo={2}) A order by OrdenDelPaso  desc", _Tbl, _TablaGruposFirmantes, CicloId.ToString, GrupoFirmanteCount.ToString)
                Dim _Dt As DataTable = SqlHelper.ExecuteDatatable(sql, _ConnectionString)

                Return _Dt

            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetSimpleHelpTable: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Works like GetFilterSimpleHelpTable but keeps only the join rows whose signer-group Id
        ''' equals FilterId, while the TOP limit still counts the signers of the whole cycle.
        ''' FilterId is declared ByRef but is only read. Any error, including a failed count, is
        ''' swallowed, so Nothing comes back and callers must test for it.
        ''' </summary>
        Public Function GetFilterByID(CicloId As Integer, ByRef FilterId As Integer) As DataTable
            Dim _Dt As DataTable = Nothing
            Try
                Dim _Tbl As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _TablaGruposFirmantes As String = cFun.GetHeaderTableName(ModPModuleBase.GrupoFirmantes, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim CicloCount As Integer = SqlHelper.ExecuteScalar(String.Format("Select count(*) from {0} where IdCiclo={1}", _Tbl, CicloId.ToString), _ConnectionString)
                Dim GrupoFirmanteCount As Integer = SqlHelper.ExecuteScalar(String.Format("Select count(*) from GruposFirmantes where CicloId={0} and Firmante=1", CicloId), _ConnectionString)
                Dim sql As String = String.Format("select top {4} * from (select distinct {0}.* From {0},{1} where {0}.ClavePaso={1}.PasoFlujoTrabajo and {0}.IdCiclo={2} and {1}.Id={3}) A order by OrdenDelPaso  desc", _Tbl, _TablaGruposFirmantes, CicloId, FilterId, GrupoFirmanteCount.ToString)

                _Dt = SqlHelper.ExecuteDatatable(sql, _ConnectionString)
            Catch
            End Try
            Return _Dt
        End Function

#End Region

        ''' <summary>
        ''' Returns a one-column table of OrdenDelPaso values, smallest first, for the steps in the
        ''' group's cycle whose ClavePaso equals the group's PasoFlujoTrabajo. Single quotes in that
        ''' key are doubled so the value stays inside its SQL literal. Errors are swallowed, so
        ''' Nothing can mean a failure.
        ''' </summary>
        Public Function GetOrdenPasoById(GrupoFirmante As ePM.CLS_GruposFirmantesInfo) As DataTable
            Dim _Dt As DataTable = Nothing
            Try
                Dim _TableFlujoPasos As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                _Dt = SqlHelper.ExecuteDatatable(String.Format("select {2} from {0} where {1}={3} and ClavePaso='{4}' Order by {2}", _TableFlujoPasos, COL_IdCiclo, COL_OrdenPaso, GrupoFirmante.CicloId, Replace(CStr(GrupoFirmante.PasoFlujoTrabajo), "'", "''")), Me._ConnectionString)

            Catch
            End Try
            Return _Dt
        End Function

        ''' <summary>
        ''' Returns the step key and order of the steps reached from the given initials within the
        ''' cycle, sorted by step order. Returns Nothing when nothing matches.
        ''' </summary>
        Public Function GetWorkFlowStep(Iniciales As String, CicloId As Integer) As DataTable
            Try
                Dim _Dt As DataTable = Nothing
                If (1 = 1) Then

                    Dim _TableFlujoPasos As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                    Dim _TableGruposUsuarios As String = cFun.GetHeaderTableName(ModGruposUsuarios, Config.GLOBAL.CONFIG.SystemConnectionString)
                    Dim _TableGrupos As String = cFun.GetHeaderTableName(ModGrupos, Config.GLOBAL.CONFIG.SystemConnectionString)
                    ' In the format string, {5} is the steps table, {2} the table resolved from
                    ' ModGruposUsuarios and {3} the one from ModGrupos. The step key is joined to
                    ' {3}'s COL_IdUsuario column and {3}'s COL_IdGrupo column to {2}.id. The
                    ' initials are matched in {2} and the cycle in {3}, with quotes in the
                    ' initials doubled.
                    _Dt = SqlHelper.ExecuteDatatable(String.Format("select {5}.{0}, {5}.{1} from  {5}, {3}, {2} where {5}.{0} = {3}.{6} and  {3}.{4} = {2}.id and {2}.{7}='{8}' and {3}.{9}={10} order by {1} asc", COL_ClavePaso, COL_OrdenPaso, _TableGruposUsuarios, _TableGrupos, COL_IdGrupo, _TableFlujoPasos, COL_IdUsuario, COL_Iniciales, Replace(Iniciales, "'", "''"), COL_CicloId, CicloId, COL_IdCiclo, COL_Nombre), ConnectionString)
                End If

                If _Dt IsNot Nothing Then
                    If _Dt.Rows.Count > 0 Then
                        Return _Dt
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetOrdenPasoById: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function

        ''' <summary>
        ''' Lists the Id and name of each group that the user with these initials belongs to,
        ''' limited to groups of the given cycle. Returns Nothing when there are no such groups.
        ''' </summary>
        Public Function GetGruposUsuario(Iniciales As String, CicloId As Integer) As DataTable
            Try
                Dim _Dt As DataTable = Nothing
                If (1 = 1) Then

                    Dim _TableGruposUsuarios As String = cFun.GetHeaderTableName(ModGruposUsuarios, Config.GLOBAL.CONFIG.SystemConnectionString)
                    Dim _TableGrupos As String = cFun.GetHeaderTableName(ModGrupos, Config.GLOBAL.CONFIG.SystemConnectionString)
                    ' The join runs from the user row found by its initials, through that user's
                    ' rows in the group-user table via IdUsuario, to the groups via the group
                    ' column, and is then filtered on the groups' cycle column.
                    _Dt = SqlHelper.ExecuteDatatable(String.Format("select {3}.{0}, {4}.{1} from  {2}, {3}, {4} where {3}.{0}={4}.Id and {3}.IdUsuario={2}.Id and {2}.{5}='{6}' and {4}.{7}={8}", COL_IdGrupo, COL_Nombre, TBL_Usuarios, _TableGruposUsuarios, _TableGrupos, COL_Iniciales, Replace(Iniciales, "'", "''"), COL_CicloId, CicloId), ConnectionString)
                End If

                If _Dt IsNot Nothing Then
                    If _Dt.Rows.Count > 0 Then
                        Return _Dt
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar GetGruposUsuario: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function
        ''' <summary>
        ''' Reads DigitalizaParaFirmar of the step that the group reaches through ClavePaso within
        ''' the cycle; the variable _TableGruposUsuarios holds the steps table here. ExecuteScalar
        ''' takes the first column of the first row, so no row gives Nothing, which converts to
        ''' False. A DBNull flag fails the Boolean conversion and is rethrown.
        ''' </summary>
        Public Function GetDigitalizadorActive(IdCiclo As Integer, IdGrupo As Integer) As Boolean
            Try
                Dim _TableGruposUsuarios As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _TableGrupos As String = cFun.GetHeaderTableName(ModGrupos, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Valor As Boolean = SqlHelper.ExecuteScalar(String.Format("select DigitalizaParaFirmar from {2} join {3} on {3}.ClavePaso={2}.ClavePaso where {2}.IdCiclo={0}  and {3}.Id={1} ", IdCiclo, IdGrupo, _TableGruposUsuarios, _TableGrupos), ConnectionString)

                Return _Valor
            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar CountIndexValue: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function
        ''' <summary>
        ''' Unlike its neighbours, this check goes through Expedientes to tie the group to one
        ''' document, matching that document's cycle and its current ClavePaso against the step.
        ''' </summary>
        Public Function ValidateDigitGruposUsuario(IdCiclo As Integer, IdGrupo As Integer, IdDoc As Integer) As Boolean
            Try
                ' Table names are written literally here and not resolved through
                ' GetHeaderTableName. The join to grupos only lets rows with DigitalizaParaFirmar
                ' = 1 through, for the group of the document's step. So any match yields True, and
                ' no match leaves the scalar empty, which converts to False.
                Dim _Valor As Boolean = SqlHelper.ExecuteScalar(String.Format("select TPD.DigitalizaParaFirmar from Expedientes E  join flujodepasos TPD  on e.ciclo = tpd.iDCiclo and e.ClavePaso = tpd.ClavePaso  inner join grupos g on g.ClavePaso = TPD.ClavePaso and TPD.DigitalizaParaFirmar = 1 where Documento = {0} and g.Id = {1} and E.idCiclo ={2}", IdDoc, IdGrupo, IdCiclo), ConnectionString)

                Return _Valor
            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar ValidateDigitGruposUsuario: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function
        ''' <summary>
        ''' Runs the same query as GetDigitalizadorActive, so for the same arguments it returns the
        ''' same value and fails in the same cases.
        ''' </summary>
        Public Function GetPermisoFirmaDigit(IdCiclo As Integer, IdGrupo As Integer) As Boolean
            Try
                Dim _TableGruposUsuarios As String = cFun.GetHeaderTableName(BookName, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _TableGrupos As String = cFun.GetHeaderTableName(ModGrupos, Config.GLOBAL.CONFIG.SystemConnectionString)
                Dim _Valor As Boolean = SqlHelper.ExecuteScalar(String.Format("select DigitalizaParaFirmar from {2} join {3} on {3}.ClavePaso={2}.ClavePaso where {2}.IdCiclo={0}  and  {3}.Id={1}", IdCiclo, IdGrupo, _TableGruposUsuarios, _TableGrupos), ConnectionString)

                Return _Valor
            Catch ex As Exception
                Dim _msg As String = (String.Format("Error al ejecutar CountIndexValue: {0}. ", ex.Message))
                Console.WriteLine(_msg)
                Throw New Exception(_msg)
            End Try
        End Function
#End Region


    End Class

#End Region

#Region " EXTERNAL Class "

#End Region

End Namespace
