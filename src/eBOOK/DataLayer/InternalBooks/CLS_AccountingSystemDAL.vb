' Reads and writes the accounting-system records of the book named by BookName. The constructor
' resolves a connection string and the header table name from global configuration. The readers
' fill SQL templates from Sentencias with that table name and turn each result row into a
' CLS_AccountingSystemInfo through ArmaRegistroCabecera. Insert and Update flatten an entity into
' a CLS_FieldValues list and hand it to InsertinBook or UpdateinBook. Everything depends on the
' constructor having found a configuration: without one, the table name stays String.Empty and
' ConnectionString stays Nothing. Apart from the constructor and VerifyCodeField, each method
' writes any error to the console and rethrows it as a plain Exception carrying only the original
' message.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Common

Namespace eBOOK.DataLayer.InternalBooks
  Public Class CLS_AccountingSystemDAL
#Region " Propiedades "
    ''' <summary>
    ''' Header table name, resolved once in the constructor. It stays String.Empty when no
    ''' configuration or connection string exists, and Delete and GetSimpleHelpTable then return
    ''' without querying.
    ''' </summary>
    Private NombreTablaCabecera As String = String.Empty
    ''' <summary>
    ''' Book key used twice: to look up the header table in the constructor, and as the target book
    ''' passed to InsertinBook and UpdateinBook.
    ''' </summary>
    Public Const BookName As String = "eAccountingSystem"
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The two nested checks make sure CONFIG exists before its connection string is read. The
    ''' table-name lookup runs only when a connection string is present, so both values are set
    ''' together or neither is.
    ''' </summary>
    Public Sub New()
      If [GLOBAL].CONFIG IsNot Nothing Then
        If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
          Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString

          ' CLS_MAESTRA maps the book name to the table that holds its header rows; every SQL
          ' template below is formatted with that result.
          Dim o_Maestra As New CLS_MAESTRA
          Me.NombreTablaCabecera = o_Maestra.GetHeaderTableName(BookName)

        End If
      End If
    End Sub
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Public and writable after construction. The readers, Insert and Update use it, while Delete
    ''' reads the global connection string instead.
    ''' </summary>
    Public Property ConnectionString As String

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Copies one result row into a new entity. A DBNull column is skipped, so that property keeps
    ''' its default. Column keys come from CMD_AccountingSystem, and a few differ from the property
    ''' names: NombreEnSistema fills Nombre, IdAuxiliarMensual fills IdAuxMensual,
    ''' IdRelacionCtaDepto fills BookRelacionCuentaDepto. A Nothing row returns Nothing. A key
    ''' absent from the row makes the DataRow indexer throw, which surfaces through the catch below.
    ''' </summary>
    Private Function ArmaRegistroCabecera(DataRow As System.Data.DataRow) As CLS_AccountingSystemInfo
      Try
        Dim AccountingSystemInfo As CLS_AccountingSystemInfo = Nothing
        AccountingSystemInfo = New CLS_AccountingSystemInfo
        If DataRow Is Nothing Then Return Nothing
        With AccountingSystemInfo
          ' Id and the book and catalog reference columns are cast to Integer. A column holding
          ' something not convertible throws here, and no partly filled entity is returned.
          If Not IsDBNull(DataRow(CMD_AccountingSystem.Id)) Then .Id = CType(DataRow(CMD_AccountingSystem.Id), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.Clave)) Then .Clave = CType(DataRow(CMD_AccountingSystem.Clave), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.NombreEnSistema)) Then .Nombre = CType(DataRow(CMD_AccountingSystem.NombreEnSistema), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.Descripcion)) Then .Descripcion = CType(DataRow(CMD_AccountingSystem.Descripcion), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdBookPolizas)) Then .IdBookPolizas = CType(DataRow(CMD_AccountingSystem.IdBookPolizas), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdBookSaldos)) Then .IdBookSaldos = CType(DataRow(CMD_AccountingSystem.IdBookSaldos), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdBookPresupuestos)) Then .IdBookPresupuestos = CType(DataRow(CMD_AccountingSystem.IdBookPresupuestos), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdCapturaContable)) Then .IdCapturaContable = CType(DataRow(CMD_AccountingSystem.IdCapturaContable), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdCatalogoCuentas)) Then .IdCatalogoCuentas = CType(DataRow(CMD_AccountingSystem.IdCatalogoCuentas), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdCatalogoDeptos)) Then .IdCatalogoDeptos = CType(DataRow(CMD_AccountingSystem.IdCatalogoDeptos), Integer)

          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdBalanzaComprobacion)) Then .IdBalanzaComprobacion = CType(DataRow(CMD_AccountingSystem.IdBalanzaComprobacion), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdPolizasPorFecha)) Then .IdPolizasPorFecha = CType(DataRow(CMD_AccountingSystem.IdPolizasPorFecha), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdPolizasXFechaResumen)) Then .IdPolizasXFechaResumen = CType(DataRow(CMD_AccountingSystem.IdPolizasXFechaResumen), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdAuxiliarMensual)) Then .IdAuxMensual = CType(DataRow(CMD_AccountingSystem.IdAuxiliarMensual), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdAuxiliarAnual)) Then .IdAuxAnual = CType(DataRow(CMD_AccountingSystem.IdAuxiliarAnual), Integer)

          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdRelacionCtaDepto)) Then .BookRelacionCuentaDepto = CType(DataRow(CMD_AccountingSystem.IdRelacionCtaDepto), Integer)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdBalanzaComprobacionAnual)) Then .IdBalanzaComprobacionAnual = CType(DataRow(CMD_AccountingSystem.IdBalanzaComprobacionAnual), Integer)

          ' These department, level and statement columns are cast to String, not Integer, so
          ' their properties hold text.
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdAuxiliarMensualDepto)) Then .IdAuxiliarMensualDepto = CType(DataRow(CMD_AccountingSystem.IdAuxiliarMensualDepto), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdNivelAuxiliarMensualDeptoContable)) Then .IdAuxiliarMensualDeptoNivel = CType(DataRow(CMD_AccountingSystem.IdNivelAuxiliarMensualDeptoContable), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdAuxiliarAnualDepto)) Then .IdAuxiliarAnualDepto = CType(DataRow(CMD_AccountingSystem.IdAuxiliarAnualDepto), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdNivelAuxiliarAnualDeptoContable)) Then .IdAuxiliarAnualDeptoNivel = CType(DataRow(CMD_AccountingSystem.IdNivelAuxiliarAnualDeptoContable), String)

          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdPolizasXFechaResumenDepto)) Then .IdPolizasXFechaResumenDepto = CType(DataRow(CMD_AccountingSystem.IdPolizasXFechaResumenDepto), String)

          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdEstadoResultados)) Then .IdEstadoResultados = CType(DataRow(CMD_AccountingSystem.IdEstadoResultados), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdEstadoResultadosxDepto)) Then .IdEstadoResultadosxDepto = CType(DataRow(CMD_AccountingSystem.IdEstadoResultadosxDepto), String)
          If Not IsDBNull(DataRow(CMD_AccountingSystem.IdBalanceGeneral)) Then .IdBalanceGeneral = CType(DataRow(CMD_AccountingSystem.IdBalanceGeneral), String)

          ' The consolidating-company and lock-editing flags are also carried as String values,
          ' exactly as stored.
          If Not IsDBNull(DataRow(CMD_AccountingSystem.EsEmpresaConsolidadora)) Then .EsEmpresaConsolidadora = CType(DataRow(CMD_AccountingSystem.EsEmpresaConsolidadora), String)

          If Not IsDBNull(DataRow(CMD_AccountingSystem.lBloquearEditarPolizas)) Then .lBloquearEditarPolizas = CType(DataRow(CMD_AccountingSystem.lBloquearEditarPolizas), String)

        End With
        Return AccountingSystemInfo
      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try
    End Function


#End Region

#Region "Métodos Públicos"

    ''' <summary>
    ''' Loads one record by its numeric key. Returns Nothing when the key is not positive, when no
    ''' table comes back, or when no row matches.
    ''' </summary>
    Public Function GetEntityObjects(Id As Integer) As CLS_AccountingSystemInfo
      Try
        Dim AccountingSystemInfo As CLS_AccountingSystemInfo = Nothing
        ' Zero and negative ids return at once, without a database round trip.
        If Id <= 0 Then Return AccountingSystemInfo
        ' The SELECT template receives the table name as {0} and the id as {1}. Because the id is
        ' an Integer, it needs no quote escaping.
        Dim Table As DataTable = SqlHelper.ExecuteDatatable(String.Format(Sentencias.SELECT, Me.NombreTablaCabecera, Id), Me.ConnectionString)
        If Table Is Nothing Then Return AccountingSystemInfo
        ' Only the first row is mapped; any further rows with the same id are ignored.
        If Table.Rows.Count > 0 Then
          AccountingSystemInfo = ArmaRegistroCabecera(DataRow:=Table.Rows(0))
        End If
        Return AccountingSystemInfo
      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try
    End Function

    ''' <summary>
    ''' Loads one record by its code, following the same Nothing rules as the id overload. An empty
    ''' or Nothing code returns before querying.
    ''' </summary>
    Public Function GetEntityObjects(Clave As String) As CLS_AccountingSystemInfo
      Try
        Dim AccountingSystemInfo As CLS_AccountingSystemInfo = Nothing
        If String.IsNullOrEmpty(Clave) Then Return AccountingSystemInfo
        ' Single quotes are doubled so the code stays inside the SQL string literal: O'Neil
        ' becomes O''Neil before it reaches the template.
        Dim Table As DataTable = SqlHelper.ExecuteDatatable(String.Format(Sentencias.SELECT_BY_CODE, Me.NombreTablaCabecera, Clave.Replace("'", "''")), Me.ConnectionString)
        If Table Is Nothing Then Return AccountingSystemInfo
        If Table.Rows.Count > 0 Then
          AccountingSystemInfo = ArmaRegistroCabecera(DataRow:=Table.Rows(0))
        End If
        Return AccountingSystemInfo
      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try
    End Function

    ''' <summary>
    ''' Loads every record of the header table. The list is returned only when at least one row
    ''' exists. With no table or no rows, control reaches End Function and the caller receives
    ''' Nothing, not an empty list.
    ''' </summary>
    Public Function GetEntityObjects() As List(Of CLS_AccountingSystemInfo)
      Try
        Dim LstPoliza As List(Of CLS_AccountingSystemInfo) = New List(Of CLS_AccountingSystemInfo)
        ' The field starts as String.Empty, not Nothing, so this test passes even when the
        ' constructor found no configuration.
        If Not Me.NombreTablaCabecera Is Nothing Then
          Dim Table As DataTable = SqlHelper.ExecuteDatatable(String.Format(Sentencias.SELECT_ALL, Me.NombreTablaCabecera), Me.ConnectionString)
          If Not Table Is Nothing Then
            If Not Table.Rows.Count = 0 Then
              For Each row As DataRow In Table.Rows
                ' Each row goes through the same mapper as the single-record reads, so all three
                ' readers build entities identically.
                LstPoliza.Add(ArmaRegistroCabecera(DataRow:=row))
              Next row

              Return LstPoliza
            End If
          End If
        End If

      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try

    End Function

    ''' <summary>
    ''' Adds a record by sending every editable property as a field list. Id is not sent. Whatever
    ''' InsertinBook returns is passed back, and a Nothing entity returns 0, the Integer default.
    ''' </summary>
    Public Function Insert(AccountingSystemInfo As CLS_AccountingSystemInfo) As Integer
      Try
        If Not AccountingSystemInfo Is Nothing Then
          With AccountingSystemInfo
            Dim lstFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

            ' Each entry pairs a CMD_AccountingSystem column with a property value and a
            ' FieldType. Texto or Numero tells the book helper how to render the value. A new
            ' column must be added here, in Update and in ArmaRegistroCabecera to round-trip.
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.Clave, .Clave, FieldType.Texto))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.Descripcion, .Descripcion, FieldType.Texto))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBookPolizas, .IdBookPolizas, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBookSaldos, .IdBookSaldos, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBookPresupuestos, .IdBookPresupuestos, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdCapturaContable, .IdCapturaContable, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdCatalogoCuentas, .IdCatalogoCuentas, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdCatalogoDeptos, .IdCatalogoDeptos, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.NombreEnSistema, .Nombre, FieldType.Texto))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBalanzaComprobacion, .IdBalanzaComprobacion, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdPolizasPorFecha, .IdPolizasPorFecha, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdPolizasXFechaResumen, .IdPolizasXFechaResumen, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarAnual, .IdAuxAnual, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarMensual, .IdAuxMensual, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdRelacionCtaDepto, .BookRelacionCuentaDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBalanzaComprobacionAnual, .IdBalanzaComprobacionAnual, FieldType.Numero))

            ' These properties are read back as String by ArmaRegistroCabecera, but they are sent
            ' here tagged as Numero.
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarMensualDepto, .IdAuxiliarMensualDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdNivelAuxiliarMensualDeptoContable, .IdAuxiliarMensualDeptoNivel, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarAnualDepto, .IdAuxiliarAnualDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdNivelAuxiliarAnualDeptoContable, .IdAuxiliarAnualDeptoNivel, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdPolizasXFechaResumenDepto, .IdPolizasXFechaResumenDepto, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdEstadoResultados, .IdEstadoResultados, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdEstadoResultadosxDepto, .IdEstadoResultadosxDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBalanceGeneral, .IdBalanceGeneral, FieldType.Numero))

            ' The two flags are tagged Texto, matching the String values read back for them.
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.EsEmpresaConsolidadora, .EsEmpresaConsolidadora, FieldType.Texto))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.lBloquearEditarPolizas, .lBloquearEditarPolizas, FieldType.Texto))

            ' The book name, not the resolved table name, selects the destination, together with
            ' this instance's ConnectionString.
            Dim Id As Integer = InsertinBook(BookName, lstFields, Nothing, Me.ConnectionString)
            Return Id
          End With
        End If

      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try
    End Function

    ''' <summary>
    ''' Rewrites an existing record using the same field list as Insert, in the same order. The row
    ''' is chosen by the entity's Id. A Nothing entity returns 0.
    ''' </summary>
    Public Function Update(AccountingSystemInfo As CLS_AccountingSystemInfo) As Integer
      Try
        If Not AccountingSystemInfo Is Nothing Then
          With AccountingSystemInfo

            Dim lstFields As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.Clave, .Clave, FieldType.Texto))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.Descripcion, .Descripcion, FieldType.Texto))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBookPolizas, .IdBookPolizas, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBookSaldos, .IdBookSaldos, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBookPresupuestos, .IdBookPresupuestos, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdCapturaContable, .IdCapturaContable, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdCatalogoCuentas, .IdCatalogoCuentas, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdCatalogoDeptos, .IdCatalogoDeptos, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.NombreEnSistema, .Nombre, FieldType.Texto))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBalanzaComprobacion, .IdBalanzaComprobacion, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdPolizasPorFecha, .IdPolizasPorFecha, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdPolizasXFechaResumen, .IdPolizasXFechaResumen, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarAnual, .IdAuxAnual, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarMensual, .IdAuxMensual, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdRelacionCtaDepto, .BookRelacionCuentaDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBalanzaComprobacionAnual, .IdBalanzaComprobacionAnual, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarMensualDepto, .IdAuxiliarMensualDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdNivelAuxiliarMensualDeptoContable, .IdAuxiliarMensualDeptoNivel, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdAuxiliarAnualDepto, .IdAuxiliarAnualDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdNivelAuxiliarAnualDeptoContable, .IdAuxiliarAnualDeptoNivel, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdPolizasXFechaResumenDepto, .IdPolizasXFechaResumenDepto, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdEstadoResultados, .IdEstadoResultados, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdEstadoResultadosxDepto, .IdEstadoResultadosxDepto, FieldType.Numero))
            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.IdBalanceGeneral, .IdBalanceGeneral, FieldType.Numero))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.EsEmpresaConsolidadora, .EsEmpresaConsolidadora, FieldType.Texto))

            lstFields.Add(New CLS_FieldValues(CMD_AccountingSystem.lBloquearEditarPolizas, .lBloquearEditarPolizas, FieldType.Texto))

            ' The entity's Id is passed separately to pick the row. Since Id is not in the field
            ' list, it is never changed by an update.
            Dim result As Integer = UpdateinBook(BookName, lstFields, Nothing, .Id, Me.ConnectionString)
            Return result
          End With
        End If

      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try
    End Function

    ''' <summary>
    ''' Removes the record with the given id. The id is not checked for being positive. Returns 0
    ''' without querying when the header table name is empty.
    ''' </summary>
    Public Overloads Function Delete(Id As Integer) As Integer
      Try
        If Not String.IsNullOrEmpty(Me.NombreTablaCabecera) Then
          ' The connection comes from [GLOBAL].CONFIG directly, so changing the ConnectionString
          ' property after construction does not affect deletes. The scalar result is converted
          ' with CInt and returned as the affected-row count.
          Dim filasAfectadas As Integer = CInt(SqlHelper.ExecuteScalar(String.Format(Sentencias.DELETE, Me.NombreTablaCabecera, Id), [GLOBAL].CONFIG.SystemConnectionString))
          Return filasAfectadas
        End If

      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try

    End Function

    ''' <summary>
    ''' Returns the raw DataTable from the same SELECT_ALL template used by the list reader, without
    ''' mapping it to entities. Nothing means no table name was resolved.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
      Try
        Dim dtResult As DataTable = Nothing
        If String.IsNullOrEmpty(Me.NombreTablaCabecera) Then Return dtResult
        dtResult = SqlHelper.ExecuteDatatable(String.Format(Sentencias.SELECT_ALL, Me.NombreTablaCabecera), ConnectionString)
        Return dtResult
      Catch ex As Exception
        Dim sMsg As String = ex.Message
        Console.WriteLine(sMsg)
        Throw New Exception(sMsg)
      End Try
    End Function

    ''' <summary>
    ''' Tells whether the given code already exists in the header table. It has no Try block, so
    ''' database errors propagate unchanged.
    ''' </summary>
    Public Function VerifyCodeField(Code As String) As Boolean
      Dim SafeCode As String = Code
      ' Quotes are doubled only in the copy used for SQL. The comparison below uses the original
      ' Code, so O'Neil still matches a stored O'Neil.
      If SafeCode IsNot Nothing Then SafeCode = SafeCode.Replace("'", "''")
      Dim CodeResult As String = CType(SqlHelper.ExecuteScalar(String.Format(Sentencias.VERIFY_CODE_SELECT, Me.NombreTablaCabecera, SafeCode), ConnectionString), String)
      ' A Nothing or blank result skips this block and reaches End Function, so the function
      ' returns False, the Boolean default.
      If Not String.IsNullOrWhiteSpace(CodeResult) Then
        ' Both sides are upper-cased before comparing, so the check ignores case: an input of ab1
        ' and a stored AB1 give True.
        If String.Compare(Code.ToUpper, CodeResult.ToUpper) = 0 Then Return True Else Return False
      End If
    End Function
#End Region

  End Class

End Namespace
