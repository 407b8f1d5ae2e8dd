' Reads and writes employee records kept in a "book" whose physical header table is looked up at
' run time instead of being written into the SQL. The three lookups (by key, by RFC, by
' NumEmpleado) each resolve that table through CLS_MAESTRA, run a SELECT through SqlHelper, and
' pass the first row to the DataRow overload of GetEmployee, which maps the columns onto a
' CLS_EmployeeInfo. Insert and Update go the other way: they flatten the entity into a list of
' CLS_FieldValues and hand it, with BookName, to the shared InsertinBook and UpdateinBook
' functions. Every database call uses the ConnectionString property, which the constructor seeds
' from the global configuration and a caller may replace before calling. Failures are written to
' the console and rethrown as a plain Exception that carries only the message text.
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.EBook.EntityObjects.DefaultBooks

Namespace eBOOK.DataLayer.DefaultBooks
Public Class CLS_EmployeeDAL
    ''' <summary>
    ''' Logical book key. It is used both to resolve the header table and as the book argument for
    ''' inserts and updates. The row mapper reads the literal column PK_eEmployee, while the Id
    ''' lookup builds PK_ plus the resolved table name, so the two agree only when the header table
    ''' is itself named eEmployee.
    ''' </summary>
    Public Const BookName As String = "eEmployee"
    Public Sub New()
        ' The property is seeded only when a global configuration exists and its system connection
        ' string is non-empty. Otherwise it stays Nothing, and the caller must assign
        ' ConnectionString before using any database method.
        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    Public Property ConnectionString As String

    ''' <summary>
    ''' Returns Nothing both when no row matches and when the book's table cannot be resolved; only
    ''' database or mapping errors throw. Because Id is a Long it is formatted straight into the SQL
    ''' without quotes, e.g. table eEmployee and Id 42 give SELECT * FROM eEmployee WHERE
    ''' PK_eEmployee = 42.
    ''' </summary>
    Public Function GetEmployee(Id As Long) As CLS_EmployeeInfo
        Dim Result As CLS_EmployeeInfo = Nothing
        Try
            ' A fresh CLS_MAESTRA is built per call with this instance's connection string, so the
            ' table name is resolved against the same database the query then runs on.
            Dim BookModel As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim Table As String = BookModel.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(Table) Then
                Dim Dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE PK_{0} = {1}", Table, Id), ConnectionString)
                ' Only the first row is mapped, and the row-count check means the DataRow overload
                ' never receives Nothing from here.
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    Result = GetEmployee(Dt.Rows(0))
                End If
            Else
                ' The missing-table case shows a modal dialog and falls through to return Nothing,
                ' so a caller cannot tell it apart from "no such employee" by the return value
                ' alone.
                MessageBox.Show(String.Format("No se encontro la tabla {0}", BookName))
            End If
        Catch ex As Exception
            ' The original exception type and stack trace are not kept, only its message. An error
            ' already wrapped by the DataRow overload arrives with this prefix and gets it a
            ' second time.
            Dim Msg As String = String.Format("Error al obtener el empleado. {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Looks up by the RFC column as text. Single quotes are doubled before being placed inside the
    ''' quoted literal, so an input ab'c becomes 'ab''c' in the WHERE clause.
    ''' </summary>
    Public Function GetEmployee(RFC As String) As CLS_EmployeeInfo
        Dim Result As CLS_EmployeeInfo = Nothing
        Try
            Dim BookModel As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim Table As String = BookModel.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(Table) Then
                ' With no ORDER BY, if several rows share the RFC the one mapped is whichever the
                ' database returns first.
                Dim Dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}'", Table, "RFC", Replace(RFC, "'", "''")), ConnectionString)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    Result = GetEmployee(Dt.Rows(0))
                End If
            Else
                MessageBox.Show(String.Format("No se encontro la tabla {0}", BookName))
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("Error al obtener el empleado. {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Same flow as the RFC lookup, but matched on NumEmpleado compared as text, so a number with
    ''' leading zeros only matches the exact stored string.
    ''' </summary>
    Public Function GetEmployeeByNumEmpleado(NumEmpleado As String) As CLS_EmployeeInfo
        Dim Result As CLS_EmployeeInfo = Nothing
        Try
            Dim BookModel As New CLS_MAESTRA With {
                .ConnectionString = ConnectionString
            }
            Dim Table As String = BookModel.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(Table) Then
                Dim Dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}'", Table, "NumEmpleado", Replace(NumEmpleado, "'", "''")), ConnectionString)
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    Result = GetEmployee(Dt.Rows(0))
                End If
            Else
                MessageBox.Show(String.Format("No se encontro la tabla {0}", BookName))
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("Error al obtener el empleado. {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Maps one result row onto a new entity and needs every column named below to exist in the
    ''' row's table; a missing column throws and is wrapped like any other error. A Nothing row is
    ''' turned into an exception, not a Nothing result.
    ''' </summary>
    Public Function GetEmployee(Row As DataRow) As CLS_EmployeeInfo
        Dim Result As CLS_EmployeeInfo = Nothing
        Try
            If Row IsNot Nothing Then
                Dim Employee As New CLS_EmployeeInfo()
                With Employee
                    ' The key is converted with CInt, so a stored value outside the Int32 range
                    ' throws OverflowException here.
                    .Id = CInt(Row("PK_eEmployee"))
                    ' Nullable text columns follow one rule throughout: DBNull becomes
                    ' String.Empty, so these properties are never Nothing after mapping, and the
                    ' stored text is kept untrimmed.
                    If Not IsDBNull(Row("RFC")) Then
                        .RFC = CStr(Row("RFC"))
                    Else
                        .RFC = String.Empty
                    End If
                    ' RazonSocial, RFCEmpresa, RegistroPatronal and MetodoDePago use ToString and
                    ' Trim instead. DBNull also becomes an empty string this way, but surrounding
                    ' spaces are removed, unlike in the CStr columns.
                    .RazonSocial = Row("RazonSocial").ToString.Trim()
                    If Not IsDBNull(Row("Nombre")) Then
                        .Nombre = CStr(Row("Nombre"))
                    Else
                        .Nombre = String.Empty
                    End If
                    .RFCEmpresa = Row("RFCEmpresa").ToString.Trim()
                    .RegistroPatronal = Row("RegistroPatronal").ToString.Trim()
                    If Not IsDBNull(Row("Curp")) Then
                        .Curp = CStr(Row("Curp"))
                    Else
                        .Curp = String.Empty
                    End If
                    If Not IsDBNull(Row("NumEmpleado")) Then
                        .NumEmpleado = CStr(Row("NumEmpleado"))
                    Else
                        .NumEmpleado = String.Empty
                    End If
                    If Not IsDBNull(Row("NumSeguridadSocial")) Then
                        .NumSeguridadSocial = CStr(Row("NumSeguridadSocial"))
                    Else
                        .NumSeguridadSocial = String.Empty
                    End If
                    If Not IsDBNull(Row("Departamento")) Then
                        .Departamento = CStr(Row("Departamento"))
                    Else
                        .Departamento = String.Empty
                    End If
                    If Not IsDBNull(Row("Puesto")) Then
                        .Puesto = CStr(Row("Puesto"))
                    Else
                        .Puesto = String.Empty
                    End If
                    If Not IsDBNull(Row("RiesgoPuesto")) Then
                        .RiesgoPuesto = CStr(Row("RiesgoPuesto"))
                    Else
                        .RiesgoPuesto = String.Empty
                    End If
                    If Not IsDBNull(Row("TipoRegimen")) Then
                        .TipoRegimen = CStr(Row("TipoRegimen"))
                    Else
                        .TipoRegimen = String.Empty
                    End If
                    If Not IsDBNull(Row("TipoContrato")) Then
                        .TipoContrato = CStr(Row("TipoContrato"))
                    Else
                        .TipoContrato = String.Empty
                    End If
                    If Not IsDBNull(Row("TipoJornada")) Then
                        .TipoJornada = CStr(Row("TipoJornada"))
                    Else
                        .TipoJornada = String.Empty
                    End If
                    If Not IsDBNull(Row("Sindicalizado")) Then
                        .Sindicalizado = CStr(Row("Sindicalizado"))
                    Else
                        .Sindicalizado = String.Empty
                    End If
                    If Not IsDBNull(Row("Antiguedad")) Then
                        .Antiguedad = CStr(Row("Antiguedad"))
                    Else
                        .Antiguedad = String.Empty
                    End If
                    ' No Else branch here, so a NULL start date leaves the property at whatever
                    ' default CLS_EmployeeInfo gives it.
                    If Not IsDBNull(Row("FechaInicioRelLaboral")) Then
                        .FechaInicioRelLaboral = CDate(Row("FechaInicioRelLaboral"))
                    End If
                    ' NULL salaries become 0D, so after mapping a stored NULL cannot be told apart
                    ' from a stored zero.
                    If Not IsDBNull(Row("SalarioBaseCotApor")) Then
                        .SalarioBaseCotApor = CDec(Row("SalarioBaseCotApor"))
                    Else
                        .SalarioBaseCotApor = 0D
                    End If
                    If Not IsDBNull(Row("SalarioDiarioIntegrado")) Then
                        .SalarioDiarioIntegrado = CDec(Row("SalarioDiarioIntegrado"))
                    Else
                        .SalarioDiarioIntegrado = 0D
                    End If
                    If Not IsDBNull(Row("PeriodicidadPago")) Then
                        .PeriodicidadPago = CStr(Row("PeriodicidadPago"))
                    Else
                        .PeriodicidadPago = String.Empty
                    End If
                    .MetodoDePago = Row("MetodoDePago").ToString.Trim()
                    If Not IsDBNull(Row("Banco")) Then
                        .Banco = CStr(Row("Banco"))
                    Else
                        .Banco = String.Empty
                    End If
                    If Not IsDBNull(Row("CuentaBancaria")) Then
                        .CuentaBancaria = CStr(Row("CuentaBancaria"))
                    Else
                        .CuentaBancaria = String.Empty
                    End If
                    If Not IsDBNull(Row("ClaveEntFed")) Then
                        .ClaveEntFed = CStr(Row("ClaveEntFed"))
                    Else
                        .ClaveEntFed = String.Empty
                    End If
                    If Not IsDBNull(Row("AgrupadorSAT")) Then
                        .AgrupadorSAT = CStr(Row("AgrupadorSAT"))
                    Else
                        .AgrupadorSAT = String.Empty
                    End If
                    ' As with the start date, a NULL flag leaves the property at its default
                    ' instead of setting it explicitly.
                    If Not IsDBNull(Row("EstatusMigracionEspirit")) Then
                        .EstatusMigracionEspirit = CBool(Row("EstatusMigracionEspirit"))
                    End If
                    If Not IsDBNull(Row("CLAVE_EMPRESA")) Then
                        .CLAVE_EMPRESA = CStr(Row("CLAVE_EMPRESA"))
                    Else
                        .CLAVE_EMPRESA = String.Empty
                    End If
                    If Not IsDBNull(Row("CLAVE_SUCURSAL")) Then
                        .CLAVE_SUCURSAL = CStr(Row("CLAVE_SUCURSAL"))
                    Else
                        .CLAVE_SUCURSAL = String.Empty
                    End If
                    If Not IsDBNull(Row("CLAVE_DEPARTAMENTO")) Then
                        .CLAVE_DEPARTAMENTO = CStr(Row("CLAVE_DEPARTAMENTO"))
                    Else
                        .CLAVE_DEPARTAMENTO = String.Empty
                    End If
                    If Not IsDBNull(Row("CLAVE_PUESTO")) Then
                        .CLAVE_PUESTO = CStr(Row("CLAVE_PUESTO"))
                    Else
                        .CLAVE_PUESTO = String.Empty
                    End If
                    If Not IsDBNull(Row("CLAVE_CENTROC")) Then
                        .CLAVE_CENTROC = CStr(Row("CLAVE_CENTROC"))
                    Else
                        .CLAVE_CENTROC = String.Empty
                    End If
                End With
                Result = Employee
            Else
                ' Raised inside the Try, so the caller sees "Error al obtener el empleado. No se
                ' encontro el empleado." as the final message.
                Throw New Exception("No se encontro el empleado.")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("Error al obtener el empleado. {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' The key column is not in the list, so the key is left to InsertinBook or the database.
    ''' Whatever integer InsertinBook returns is passed back unchanged. Any column added to the
    ''' entity must also be added here, in Update and in the DataRow mapper.
    ''' </summary>
    Public Function Insert(Employee As CLS_EmployeeInfo) As Integer
        Dim Result As Integer
        Try
            If Employee IsNot Nothing Then
                Dim Lista As New List(Of CLS_FieldValues)
                With Employee
                    Lista.Add(New CLS_FieldValues("RFC", .RFC, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("RazonSocial", .RazonSocial, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Nombre", .Nombre, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("RFCEmpresa", .RFCEmpresa, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("RegistroPatronal", .RegistroPatronal, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Curp", .Curp, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("NumEmpleado", .NumEmpleado, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("NumSeguridadSocial", .NumSeguridadSocial, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Departamento", .Departamento, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Puesto", .Puesto, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("RiesgoPuesto", .RiesgoPuesto, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("TipoRegimen", .TipoRegimen, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("TipoContrato", .TipoContrato, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("TipoJornada", .TipoJornada, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Sindicalizado", .Sindicalizado, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Antiguedad", .Antiguedad, FieldType.Texto))
                    ' CStr renders dates and decimals with the current culture's formats, so the
                    ' text sent for Fecha and Numero fields depends on the machine's regional
                    ' settings; for example, 1234.5 becomes "1234,5" under a comma-decimal
                    ' culture.
                    Lista.Add(New CLS_FieldValues("FechaInicioRelLaboral", CStr(.FechaInicioRelLaboral), FieldType.Fecha))
                    Lista.Add(New CLS_FieldValues("SalarioBaseCotApor", CStr(.SalarioBaseCotApor), FieldType.Numero))
                    Lista.Add(New CLS_FieldValues("SalarioDiarioIntegrado", CStr(.SalarioDiarioIntegrado), FieldType.Numero))
                    Lista.Add(New CLS_FieldValues("PeriodicidadPago", .PeriodicidadPago, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("MetodoDePago", .MetodoDePago, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("Banco", .Banco, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("CuentaBancaria", .CuentaBancaria, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("ClaveEntFed", .ClaveEntFed, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("AgrupadorSAT", .AgrupadorSAT, FieldType.Texto))
                    ' The Boolean is sent as the string "1" or "0" for the SiNo field type.
                    Lista.Add(New CLS_FieldValues("EstatusMigracionEspirit", CStr(IIf(.EstatusMigracionEspirit, 1, 0)), FieldType.SiNo))
                    Lista.Add(New CLS_FieldValues("CLAVE_EMPRESA", .CLAVE_EMPRESA, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("CLAVE_SUCURSAL", .CLAVE_SUCURSAL, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("CLAVE_DEPARTAMENTO", .CLAVE_DEPARTAMENTO, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("CLAVE_PUESTO", .CLAVE_PUESTO, FieldType.Texto))
                    Lista.Add(New CLS_FieldValues("CLAVE_CENTROC", .CLAVE_CENTROC, FieldType.Texto))
                End With
                ' Nothing is passed for the third argument; the connection string travels with the
                ' call instead of being held by the shared function.
                Result = DataLayer.Functions.InsertinBook(BookName, Lista, Nothing, ConnectionString)
            Else
                Throw New Exception("El objeto del empleado no puede ser nulo.")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("Error al guardar el empleado. {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Sends every column, not only the changed ones, so an entity built with just a few properties
    ''' set will overwrite the rest of the stored row with empty strings, zeros or defaults. The
    ''' list must stay in step with Insert.
    ''' </summary>
    Public Function Update(Employee As CLS_EmployeeInfo) As Integer
        Dim Result As Integer
        Try
            If Employee IsNot Nothing Then
                With Employee
                    Dim Lista As New List(Of CLS_FieldValues)
                    With Employee
                        Lista.Add(New CLS_FieldValues("RFC", .RFC, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("RazonSocial", .RazonSocial, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Nombre", .Nombre, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("RFCEmpresa", .RFCEmpresa, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("RegistroPatronal", .RegistroPatronal, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Curp", .Curp, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("NumEmpleado", .NumEmpleado, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("NumSeguridadSocial", .NumSeguridadSocial, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Departamento", .Departamento, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Puesto", .Puesto, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("RiesgoPuesto", .RiesgoPuesto, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("TipoRegimen", .TipoRegimen, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("TipoContrato", .TipoContrato, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("TipoJornada", .TipoJornada, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Sindicalizado", .Sindicalizado, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Antiguedad", .Antiguedad, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("FechaInicioRelLaboral", CStr(.FechaInicioRelLaboral), FieldType.Fecha))
                        Lista.Add(New CLS_FieldValues("SalarioBaseCotApor", CStr(.SalarioBaseCotApor), FieldType.Numero))
                        Lista.Add(New CLS_FieldValues("SalarioDiarioIntegrado", CStr(.SalarioDiarioIntegrado), FieldType.Numero))
                        Lista.Add(New CLS_FieldValues("PeriodicidadPago", .PeriodicidadPago, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("MetodoDePago", .MetodoDePago, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("Banco", .Banco, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("CuentaBancaria", .CuentaBancaria, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("ClaveEntFed", .ClaveEntFed, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("AgrupadorSAT", .AgrupadorSAT, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("EstatusMigracionEspirit", CStr(IIf(.EstatusMigracionEspirit, 1, 0)), FieldType.SiNo))
                        Lista.Add(New CLS_FieldValues("CLAVE_EMPRESA", .CLAVE_EMPRESA, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("CLAVE_SUCURSAL", .CLAVE_SUCURSAL, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("CLAVE_DEPARTAMENTO", .CLAVE_DEPARTAMENTO, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("CLAVE_PUESTO", .CLAVE_PUESTO, FieldType.Texto))
                        Lista.Add(New CLS_FieldValues("CLAVE_CENTROC", .CLAVE_CENTROC, FieldType.Texto))
                    End With
                    ' The target row is picked by the entity's Id widened to Long, so an entity
                    ' with an unset Id addresses whatever row has that default key. The integer
                    ' from UpdateinBook is returned as is.
                    Result = DataLayer.Functions.UpdateinBook(BookName, Lista, Nothing, CLng(.Id), ConnectionString)
                End With
            Else
                Throw New Exception("El objeto del empleado no puede ser nulo.")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("Error al guardar el empleado. {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Counts rows whose RFC matches, with the same quote doubling as the RFC lookup. Unlike the
    ''' lookups, it has no Try block and no empty-table branch, so any failure from CLS_MAESTRA or
    ''' SqlHelper reaches the caller unwrapped.
    ''' </summary>
    Public Function EmployeeExists(RFC As String) As Boolean
        Dim BookModel As New CLS_MAESTRA With {
            .ConnectionString = ConnectionString
        }
        Dim Table As String = BookModel.GetHeaderTableName(BookName)

        Dim Exists As Object = DataAccess.SqlHelper.ExecuteScalar(String.Format("SELECT COUNT(*) FROM {0} WHERE RFC = '{1}'", Table, Replace(RFC, "'", "''")), ConnectionString)
        ' Each guard protects the CInt conversion: a Nothing, DBNull or non-numeric scalar yields
        ' False. Any count above zero, including duplicates such as a count of 2, yields True.
        If Exists IsNot Nothing AndAlso Not IsDBNull(Exists) AndAlso IsNumeric(Exists) AndAlso CInt(Exists) > 0 Then
            Return True
        End If
        Return False
    End Function

End Class
End Namespace
