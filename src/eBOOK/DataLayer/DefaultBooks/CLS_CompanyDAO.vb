Option Strict On
Option Explicit On
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data

Namespace eBOOK.DataLayer.DefaultBooks
''' <summary>
''' Data access for the company profile kept in the eFact_CompanyInfo book. Only the first record
''' returned is read back, while inserts and updates go through the generic book functions.
''' </summary>
Public Class CLS_CompanyDAO
    ''' <summary>
    ''' This name resolves the header table and identifies the book for every insert and update.
    ''' </summary>
    Public Const BookName As String = "eFact_CompanyInfo"
#Region "METODOS PRIVADOS"
    ''' <summary>
    ''' Metodo privado encargado de armar el objeto de CLS_CompanyInfo
    ''' </summary>
    ''' <param name="dr">DataRow con un registro de la tabla del libro, eFact_CompanyInfo</param>
    ''' <returns>
    ''' Retorna el Objeto CLS_CompanyInfo que contiene los datos del registro proporcionado
    ''' </returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>03/08/2021 Creado</item>
    ''' </list>
    ''' </remarks>
    Private Function MakeEntityObject(dr As DataRow) As CLS_CompanyInfo
        Dim CompanyInfo As CLS_CompanyInfo = Nothing
        Try
            If dr IsNot Nothing Then
                Dim CompanyInfoReturned As New CLS_CompanyInfo
                With CompanyInfoReturned
                    ' DBNull.ToString() gives an empty string, so null text columns come back as
                    ' "" rather than Nothing. Every text field is trimmed.
                    .Calle = dr("Calle").ToString().Trim()
                    .CodigoPostal = dr("CodigoPostal").ToString().Trim()
                    .Colonia = dr("Colonia").ToString().Trim()
                    .Correo = dr("Correo").ToString().Trim()
                    .Estado = dr("Estado").ToString().Trim()
                    .Fax = dr("Fax").ToString().Trim()
                    ' Id is assigned only when the column holds a value. A DBNull Id leaves the
                    ' property as CLS_CompanyInfo initialises it.
                    If Not IsDBNull(dr("Id")) Then .Id = CInt(dr("Id"))
                    .Localidad = dr("Localidad").ToString().Trim()
                    .Municipio = dr("Municipio").ToString().Trim()
                    .NoExterior = dr("NoExterior").ToString().Trim()
                    .NoInterior = dr("NoInterior").ToString().Trim()
                    .NombreComercial = dr("NombreComercial").ToString().Trim()
                    .Pais = dr("Pais").ToString().Trim()
                    .RazonSocial = dr("RazonSocial").ToString().Trim()
                    .Referencia = dr("Referencia").ToString().Trim()
                    .RFC = dr("RFC").ToString().Trim()
                    .Telefono1 = dr("Telefono1").ToString().Trim()
                    .Telefono2 = dr("Telefono2").ToString().Trim()
                    .Web = dr("Web").ToString().Trim()
                End With
                CompanyInfo = CompanyInfoReturned
            End If

        Catch ex As Exception
            ' The new exception carries only the message. Callers never see the original exception
            ' type, inner exception or stack trace, only a plain Exception.
            Dim Message As String = $"Se presento un error. {ex.Message}"
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
        ' Nothing is returned only when the DataRow passed in is Nothing.
        Return CompanyInfo
    End Function
#End Region
#Region "METODOS PUBLICOS"

    ''' <summary>
    ''' Metodo encargado de obtener los datos del documento en el libro, si es que existe.
    ''' </summary>
    ''' <returns>
    ''' Retorna el Objeto CLS_CompanyInfo que contiene los datos del registro proporcionado o Nothing.
    ''' </returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>03/08/2021 Creado</item>
    ''' </list>
    ''' </remarks>
    Public Function GetEntityObject() As CLS_CompanyInfo
        Dim CompanyInfoReturned As CLS_CompanyInfo = Nothing
        Try
            Dim TableName As String = Functions.GetHeaderTableName(BookName)
            ' If the book has no header table, this returns Nothing without raising an error.
            ' GetDocumentNumber throws in the same case.
            If Not String.IsNullOrEmpty(TableName) Then
                Dim QueryBook As String =
                    $"SELECT * FROM {TableName} "
                Dim DTBook As DataTable = SqlHelper.ExecuteDatatable(QueryBook, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                ' A null table or one with no rows leaves the result as Nothing.
                If DTBook IsNot Nothing Then
                    If DTBook.Rows.Count > 0 Then
                        CompanyInfoReturned = MakeEntityObject(DTBook.Rows(0))
                    End If
                End If
            End If
        Catch ex As Exception
            Dim Message As String = $"Se presento un error. {ex.Message}"
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
        Return CompanyInfoReturned
    End Function

    ''' <summary>
    ''' Metodo encargado de insertar los datos del objeto en el libro de <see cref="BookName"/>
    ''' </summary>
    ''' <param name="CompanyInfo">Objeto CLS_CompanyInfo que contiene los datos a insertar en el libro <see cref="BookName"/></param>
    ''' <returns>
    ''' Retorna el último id generado.
    ''' </returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>03/08/2021 Creado</item>
    ''' </list>
    ''' </remarks>
    Public Function Insert(CompanyInfo As CLS_CompanyInfo) As Integer
        Dim DocumentNumberGenerated As Integer
        Try
            If CompanyInfo IsNot Nothing Then
                ''Declaramos la lista de valores a insertar en el libro
                Dim Values As New List(Of CLS_FieldValues)
                ''Declaramos el objeto de entrada
                With CompanyInfo
                    ' Each field name must match a column of the book, since MakeEntityObject
                    ' reads the same names back. Id is not in the list, so the book supplies it.
                    Values.Add(New CLS_FieldValues("Calle", .Calle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Colonia", .Colonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Fax", .Fax, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Localidad", .Localidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Municipio", .Municipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NoExterior", .NoExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NoInterior", .NoInterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NombreComercial", .NombreComercial, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("RazonSocial", .RazonSocial, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Referencia", .Referencia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("RFC", .RFC, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Telefono1", .Telefono1, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Telefono2", .Telefono2, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("CodigoPostal", .CodigoPostal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Estado", .Estado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Correo", .Correo, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Pais", .Pais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Web", .Web, ModEnums.FieldType.Texto))

                End With
                ' Returns whatever number InsertinBook reports for the new record.
                DocumentNumberGenerated = Functions.InsertinBook(BookName, Values, Nothing)
            Else
                ' This is raised inside the Try, so the Catch below rewraps it. Callers receive
                ' "Se presento un error. El objeto no puede ser nulo."
                Throw New Exception($"El objeto no puede ser nulo.")
            End If
        Catch ex As Exception
            Dim Message As String = $"Se presento un error. {ex.Message}"
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
        Return DocumentNumberGenerated
    End Function
    ''' <summary>
    ''' Metodo encargado de actualizar los datos del objeto en el libro de <see cref="BookName"/>
    ''' </summary>
    ''' <param name="CompanyInfo">Objeto CLS_CompanyInfo que contiene los datos a actualizar en el libro <see cref="BookName"/></param>
    ''' <returns>
    ''' Retorna el id modificado del registro.
    ''' </returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>03/08/2021 Creado</item>
    ''' </list>
    ''' </remarks>
    Public Function Update(CompanyInfo As CLS_CompanyInfo) As Integer
        Dim DocumentNumberGenerated As Integer
        Try
            If CompanyInfo IsNot Nothing Then
                ''Declaramos la lista de valores a actualizar en el libro
                Dim Values As New List(Of CLS_FieldValues)
                ''Declaramos el objeto de entrada
                With CompanyInfo
                    Values.Add(New CLS_FieldValues("Calle", .Calle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Colonia", .Colonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Fax", .Fax, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Localidad", .Localidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Municipio", .Municipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NoExterior", .NoExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NoInterior", .NoInterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NombreComercial", .NombreComercial, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("RazonSocial", .RazonSocial, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Referencia", .Referencia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("RFC", .RFC, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Telefono1", .Telefono1, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Telefono2", .Telefono2, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("CodigoPostal", .CodigoPostal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Estado", .Estado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Correo", .Correo, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Pais", .Pais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Web", .Web, ModEnums.FieldType.Texto))

                End With
                ' The record to change is chosen by CompanyInfo.Id alone, which is not among the
                ' values written. The field list must be kept identical to Insert.
                DocumentNumberGenerated = Functions.UpdateinBook(BookName, Values, Nothing, CompanyInfo.Id)
            Else
                Throw New Exception($"El objeto no puede ser nulo.")
            End If
        Catch ex As Exception
            Dim Message As String = $"Se presento un error. {ex.Message}"
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
        Return DocumentNumberGenerated
    End Function
    ''' <summary>
    ''' Obtener el último documento
    ''' </summary>
    ''' <returns>
    ''' Retorna el ultimo id insertado, o 0 (cero)
    ''' </returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>03/08/2021 Creado</item>
    ''' </list>
    ''' </remarks>
    Public Function GetDocumentNumber() As Integer
        Dim DocumentNumber As Integer
        Try
            Dim TableName As String = Functions.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(TableName) Then
                ' COALESCE turns the NULL that MAX returns on an empty table into 0. With Ids 1, 2
                ' and 5 this returns 5; with no rows it returns 0. This is the highest Id, not a
                ' count of records.
                DocumentNumber = CInt(SqlHelper.ExecuteScalar($"SELECT COALESCE(MAX(Id),0) AS Id FROM {TableName}", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString))
            Else
                ' The message names the book so the missing table can be traced.
                Throw New Exception($"No fue posible obtener el nombre de la tabla cabecera para el libro {BookName}, es posible que no exista.")
            End If
        Catch ex As Exception
            Console.WriteLine($"Ocurrió un error. {ex.Message}")
            ' This rethrows the caught exception itself rather than wrapping it as the other
            ' methods do. Throw ex restarts its stack trace at this line.
            Throw ex
        End Try
        Return DocumentNumber
    End Function
#End Region
End Class
End Namespace
