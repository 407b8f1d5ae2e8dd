Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer.DefaultBooks
    ''' <summary>
    ''' Data access for product records stored in a book whose physical table is looked up by name
    ''' at run time. Readers build SQL text against that table and turn each row into a
    ''' CLS_ProductInfo through the protected row mapper. Writers hand a list of CLS_FieldValues to
    ''' InsertinBook or UpdateinBook instead of writing SQL here.
    ''' </summary>
    Public Class CLS_ProductDAO
        ''' <summary>
        ''' Book key used to resolve the product table name. Insert, Update and both FindBy
        ''' overloads pass the literal "eProduct" instead of this constant, so changing it alone
        ''' would split lookups from writes.
        ''' </summary>
        Public Const BookName As String = "eProduct"


        ''' <summary>
        ''' Every call that opens its own connection reads this property, so it must be set before
        ''' any of them run. FindBy with a transaction and CreateIndexProductosNUM_DOCAndClave get
        ''' their connection another way.
        ''' </summary>
        Public Property ConnectionString As String
        Public Sub New()
            ' Copies the system connection string only when a configuration exists and the string
            ' is non-empty. Otherwise ConnectionString stays Nothing until a caller assigns it.
            If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
            End If

        End Sub
        ''' <summary>
        ''' Loads one product by numeric Id. It returns Nothing when no row matches and throws when
        ''' the book has no table. When the Id matches several rows, only the first row is mapped.
        ''' </summary>
        Public Overridable Function GetEntityObject(Id As Long) As CLS_ProductInfo
            Dim result As CLS_ProductInfo = Nothing

            'Obtener el nombre de la tabla del Diseñador FORMS
            Dim designer As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            ' The table name changes with the form designer's setup, so it is resolved on every
            ' call rather than cached.
            Dim t As String = designer.GetHeaderTableName(BookName)

            Dim table As DataTable = Nothing
            ' Select Case on a Boolean acts as an If/Else. The True branch queries, and the Else
            ' branch throws.
            Select Case Not String.IsNullOrEmpty(t)
                Case True
                    ' Id is a Long, so it is formatted straight into the SQL as a number. For
                    ' example, table T and Id 42 give "SELECT * FROM T WHERE ID = 42;", where ID
                    ' is the column constant.
                    Dim sql As String = String.Format("SELECT * FROM {0} WHERE ID = {1};", t, Id)

                    table = SqlHelper.ExecuteDatatable(sql, ConnectionString)

                    ' A missing table object and an empty result both leave result as Nothing, so
                    ' callers must check for Nothing and not expect an exception.
                    If (table IsNot Nothing AndAlso table.Rows.Count > 0) Then
                        result = GetEntityObject(table.Rows(0))
                    End If
                Case Else
                    ' The only exception raised here is for a missing table. A matching row that
                    ' is not found is not an error.
                    Throw New Exception(String.Format("No existe la Tabla relacionada al Libro {0}", BookName))
            End Select
            Return result
        End Function
        ''' <summary>
        ''' Loads one product by its code column instead of by Id. It follows the same flow as the
        ''' Id overload: resolve the table, query, then map the first row or return Nothing.
        ''' </summary>
        Public Overridable Function GetEntityObject(Clave As String) As CLS_ProductInfo
            Dim result As CLS_ProductInfo = Nothing

            'Obtener el nombre de la tabla del Diseñador FORMS
            Dim designer As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim t As String = designer.GetHeaderTableName(BookName)

            Dim table As DataTable = Nothing
            Select Case Not String.IsNullOrEmpty(t)
                Case True
                    ' A Nothing code is turned into an empty string before escaping, so the query
                    ' looks for a blank code and does not fail. The value is wrapped in single
                    ' quotes after passing through Funciones.sqlEscape.
                    Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} = '{2}';", t, CODE, Funciones.sqlEscape(If(Clave, String.Empty)))

                    table = SqlHelper.ExecuteDatatable(sql, ConnectionString)

                    ' When several products share the same code, only the first row the database
                    ' returns is mapped.
                    If (table IsNot Nothing AndAlso table.Rows.Count > 0) Then
                        result = GetEntityObject(table.Rows(0))
                    End If
                Case Else
                    Throw New Exception(String.Format("No existe la Tabla relacionada al Libro {0}", BookName))
            End Select
            Return result
        End Function
        ''' <summary>
        ''' Turns one result row into a CLS_ProductInfo. Every reader in this class goes through
        ''' this method, so an override changes the mapping for all of them. A Nothing row raises an
        ''' exception instead of returning Nothing.
        ''' </summary>
        Protected Overridable Function GetEntityObject(Row As DataRow) As CLS_ProductInfo
            Dim result As CLS_ProductInfo = Nothing
            Select Case Row IsNot Nothing
                Case True
                    result = New CLS_ProductInfo

                    With result
                        ' Numeric and flag columns are copied only when they are not DBNull. A
                        ' null column therefore leaves the property at whatever value a new
                        ' CLS_ProductInfo starts with.
                        If Not IsDBNull(Row(ID)) Then .Id = Row(ID)
                        If Not IsDBNull(Row(CATEGORY_ID)) Then .CategoryId = Row(CATEGORY_ID)
                        ' Text columns skip the DBNull check because DBNull.ToString returns an
                        ' empty string. A null code therefore becomes "", and surrounding spaces
                        ' are trimmed.
                        .Code = Row(CODE).ToString.Trim
                        .Description = Row(DESCRIPTION).ToString.Trim
                        If Not IsDBNull(Row(TAX)) Then .Tax = Row(TAX)
                        .Name = Row(NAME).ToString.Trim
                        If Not IsDBNull(Row(PRICE)) Then .Price = Row(PRICE)
                        If Not IsDBNull(Row(CURRENCY_ID)) Then .CurrencyId = Row(CURRENCY_ID)
                        .BarCode = Row(BAR_CODE).ToString.Trim
                        .MeasureUnit = Row(MEASURE_UNIT).ToString.Trim
                        .AccountNumber = Row(ACCOUNT_NUMBER).ToString.Trim
                        ' Visual Basic identifiers are case-insensitive, so Factor_Conversion here
                        ' and FACTOR_CONVERSION in Insert name the same constant. The same holds
                        ' for Precio_max and Precio_Max.
                        .FactorConversion = Row(Factor_Conversion).ToString.Trim
                        .ClaveIngrediente = Row(CLAVE_INGREDIENTE).ToString.Trim
                        If Not IsDBNull(Row(PRECIO_MIN)) Then .PrecioMinimo = Row(PRECIO_MIN)
                        If Not IsDBNull(Row(Precio_max)) Then .PrecioMaximo = Row(Precio_max)
                        If Not IsDBNull(Row(IEPS_PROD)) Then .IEPS = Row(IEPS_PROD)
                        If Not IsDBNull(Row(AfectaExist)) Then .AfectaExistencia = Row(AfectaExist)
                        .ClaveProdServ = Row(CLAVE_PROD_SERV).ToString.Trim
                        .ClaveUnidad = Row(CLAVE_UNIDAD).ToString.Trim
                        If Not IsDBNull(Row(DESCUENTO)) Then .Descuento = Row(DESCUENTO)
                        If Not IsDBNull(Row(VALIDA_CTA_CONTABLE)) Then .ValidaCtaContable = Row(VALIDA_CTA_CONTABLE)
                    End With

                Case Else
                    Throw New Exception("No se ha proporcionado el objeto para la representación de la Entidad")
            End Select
            Return result
        End Function
        ''' <summary>
        ''' Adds a new product by building a column-value list and passing it to InsertinBook. The
        ''' integer InsertinBook returns is passed back unchanged. A Nothing product throws before
        ''' anything is written.
        ''' </summary>
        Public Overridable Function Insert(Product As CLS_ProductInfo) As Integer
            Dim result As Integer

            Select Case Product IsNot Nothing
                Case True
                    ' Each entry pairs a column constant with the entity value and a FieldType.
                    ' The FieldType tells the book layer how to treat the value. Id is left out
                    ' because the insert does not supply it.
                    Dim values As New List(Of CLS_FieldValues)
                    With Product
                        values.Add(New CLS_FieldValues(NAME, .[Name], FieldType.Texto))
                        ' Code is the only column tagged FieldType.Clave in both Insert and
                        ' Update. Every other column is Texto, Numero or SiNo.
                        values.Add(New CLS_FieldValues(CODE, .Code, FieldType.Clave))
                        values.Add(New CLS_FieldValues(CATEGORY_ID, .CategoryId, FieldType.Numero))
                        values.Add(New CLS_FieldValues(DESCRIPTION, .Description, FieldType.Texto))
                        values.Add(New CLS_FieldValues(PRICE, .Price, FieldType.Numero))
                        values.Add(New CLS_FieldValues(TAX, .Tax, FieldType.Numero))
                        values.Add(New CLS_FieldValues(CURRENCY_ID, .CurrencyId, FieldType.Numero))
                        values.Add(New CLS_FieldValues(ACCOUNT_NUMBER, .AccountNumber, FieldType.Texto))
                        values.Add(New CLS_FieldValues(BAR_CODE, .BarCode, FieldType.Texto))
                        values.Add(New CLS_FieldValues(MEASURE_UNIT, .MeasureUnit, FieldType.Texto))
                        values.Add(New CLS_FieldValues(FACTOR_CONVERSION, .FactorConversion, FieldType.Texto))
                        values.Add(New CLS_FieldValues(CLAVE_INGREDIENTE, .ClaveIngrediente, FieldType.Texto))
                        values.Add(New CLS_FieldValues(PRECIO_MIN, .PrecioMinimo, FieldType.Numero))
                        values.Add(New CLS_FieldValues(Precio_max, .PrecioMaximo, FieldType.Numero))
                        values.Add(New CLS_FieldValues(IEPS_PROD, .IEPS, FieldType.Numero))
                        values.Add(New CLS_FieldValues(AfectaExist, .AfectaExistencia, FieldType.Texto))
                        values.Add(New CLS_FieldValues(CLAVE_PROD_SERV, .ClaveProdServ, FieldType.Texto))
                        values.Add(New CLS_FieldValues(CLAVE_UNIDAD, .ClaveUnidad, FieldType.Texto))
                        values.Add(New CLS_FieldValues(DESCUENTO, .Descuento, FieldType.Texto))
                        ' ValidaCtaContable is the only column passed as FieldType.SiNo.
                        values.Add(New CLS_FieldValues(VALIDA_CTA_CONTABLE, .ValidaCtaContable, FieldType.SiNo))

                    End With

                    ' The third argument is Nothing here, and also in UpdateinBook below.
                    result = InsertinBook("eProduct", values, Nothing, ConnectionString)
                Case Else
                    Throw New Exception("No se ha proporcionado el objeto para la representación de la Entidad Compra")
            End Select
            Return result
        End Function
        ''' <summary>
        ''' Writes every mapped column of an existing product back through UpdateinBook. Unlike
        ''' Insert, it has no null guard of its own. Any failure, including a Nothing product, ends
        ''' in the Catch block below.
        ''' </summary>
        Public Overridable Function Update(Product As CLS_ProductInfo) As Integer
            Dim result As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Product
                    ' Id is included in the value list and also passed separately as the key
                    ' argument to UpdateinBook.
                    values.Add(New CLS_FieldValues(ID, .Id, FieldType.Numero))
                    values.Add(New CLS_FieldValues(NAME, .[Name], FieldType.Texto))
                    values.Add(New CLS_FieldValues(CODE, .Code, FieldType.Clave))
                    values.Add(New CLS_FieldValues(CATEGORY_ID, .CategoryId, FieldType.Numero))
                    values.Add(New CLS_FieldValues(DESCRIPTION, .Description, FieldType.Texto))
                    values.Add(New CLS_FieldValues(PRICE, .Price, FieldType.Numero))
                    values.Add(New CLS_FieldValues(TAX, .Tax, FieldType.Numero))
                    values.Add(New CLS_FieldValues(CURRENCY_ID, .CurrencyId, FieldType.Numero))
                    values.Add(New CLS_FieldValues(ACCOUNT_NUMBER, .AccountNumber, FieldType.Texto))
                    values.Add(New CLS_FieldValues(BAR_CODE, .BarCode, FieldType.Texto))
                    values.Add(New CLS_FieldValues(MEASURE_UNIT, .MeasureUnit, FieldType.Texto))
                    values.Add(New CLS_FieldValues(FACTOR_CONVERSION, .FactorConversion, FieldType.Texto))
                    values.Add(New CLS_FieldValues(CLAVE_INGREDIENTE, .ClaveIngrediente, FieldType.Texto))
                    values.Add(New CLS_FieldValues(PRECIO_MIN, .PrecioMinimo, FieldType.Numero))
                    values.Add(New CLS_FieldValues(Precio_max, .PrecioMaximo, FieldType.Numero))
                    values.Add(New CLS_FieldValues(IEPS_PROD, .IEPS, FieldType.Numero))
                    values.Add(New CLS_FieldValues(AfectaExist, .AfectaExistencia, FieldType.Texto))
                    values.Add(New CLS_FieldValues(CLAVE_PROD_SERV, .ClaveProdServ, FieldType.Texto))
                    values.Add(New CLS_FieldValues(CLAVE_UNIDAD, .ClaveUnidad, FieldType.Texto))
                    values.Add(New CLS_FieldValues(DESCUENTO, .Descuento, FieldType.Texto))
                    values.Add(New CLS_FieldValues(VALIDA_CTA_CONTABLE, .ValidaCtaContable, FieldType.SiNo))
                End With

                ' The key is the absolute value of Id, so a product whose Id is -7 updates record
                ' 7.
                result = UpdateinBook("eProduct", values, Nothing, Math.Abs(Product.Id), ConnectionString)
            Catch ex As Exception
                ' The new exception keeps only the original message text, prefixed with the
                ' Spanish failure notice. It is written to the console and then thrown to the
                ' caller.
                Dim message As String = String.Format("La actualización de la tabla Maestra  Producto FALLÓ. {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Query-by-example search. Each property of the given product that differs from a fresh
        ''' CLS_ProductInfo becomes an equality condition. The conditions are joined with AND, and
        ''' the matching rows are returned ordered by name.
        ''' </summary>
        Public Function FindBy(Product As CLS_ProductInfo) As List(Of CLS_ProductInfo)

            Dim result As List(Of CLS_ProductInfo) = Nothing

            ' A Nothing product skips the search and returns Nothing, with no exception raised.
            Select Case Product IsNot Nothing
                Case True
                    'Obtener el nombre de la "" o Entidad principal
                    Dim headerName As String = GetHeaderTableName("eProduct", ConnectionString)

                    Select Case Not String.IsNullOrEmpty(headerName)
                        Case True
                            ' A new instance serves as the baseline. A property filters only when
                            ' its value differs from the one a fresh instance holds, so a search
                            ' for that default value cannot be expressed.
                            Dim buscarEn As New CLS_ProductInfo '++ Para saber el tipo de registro a buscar
                            ' Each condition is wrapped in parentheses and appended in the order
                            ' the properties are checked below.
                            Dim parameters As New Text.StringBuilder '++ Expresión booleana o sql para incluirse en el parámetro "WHERE"

                            'Determinar los campos con información del ENTITY que se incluirán en la expresión booleana
                            With Product
                                ' Numeric properties are compared with <> and written into the SQL
                                ' without quotes.
                                If .Id <> buscarEn.Id Then
                                    ' This guard puts " AND " before every condition except the
                                    ' first one.
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("(" & ID & " = {0})", .Id)
                                End If
                                If .CategoryId <> buscarEn.CategoryId Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", CATEGORY_ID, .CategoryId)
                                End If
                                ' String properties are compared case-insensitively against the
                                ' baseline. A code that differs only in letter case from the
                                ' default therefore adds no filter.
                                If String.Compare(.Code, buscarEn.Code, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", CODE, Funciones.sqlEscape(.Code))
                                End If
                                If .CurrencyId <> buscarEn.CurrencyId Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", CURRENCY_ID, .CurrencyId)
                                End If
                                If String.Compare(.Description, buscarEn.Description, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", DESCRIPTION, Funciones.sqlEscape(.Description))
                                End If
                                If String.Compare(.Name, buscarEn.Name, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", NAME, Funciones.sqlEscape(.Name))
                                End If
                                ' For example, Price 12.5 on the second condition added appends "
                                ' AND (PRICE = 12.5)", where PRICE is the column constant.
                                If .Price <> buscarEn.Price Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", PRICE, .Price)
                                End If
                                If .Tax <> buscarEn.Tax Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", TAX, .Tax)
                                End If
                                If String.Compare(.AccountNumber, buscarEn.AccountNumber, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", ACCOUNT_NUMBER, Funciones.sqlEscape(.AccountNumber))
                                End If
                                If String.Compare(.BarCode, buscarEn.BarCode, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", BAR_CODE, Funciones.sqlEscape(.BarCode))
                                End If
                                If String.Compare(.MeasureUnit, buscarEn.MeasureUnit, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", MEASURE_UNIT, Funciones.sqlEscape(.MeasureUnit))
                                End If
                                If String.Compare(.FactorConversion, buscarEn.FactorConversion, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", Factor_Conversion, Funciones.sqlEscape(.FactorConversion))
                                End If
                                If String.Compare(.ClaveIngrediente, buscarEn.ClaveIngrediente, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", CLAVE_INGREDIENTE, Funciones.sqlEscape(.ClaveIngrediente))
                                End If
                                If String.Compare(.RFCProveedor, buscarEn.RFCProveedor, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", PROVEEDOR, Funciones.sqlEscape(.RFCProveedor))
                                End If
                                If String.Compare(.RazonSocialProveedor, buscarEn.RazonSocialProveedor, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", NAME_PROVEEDOR, Funciones.sqlEscape(.RazonSocialProveedor))
                                End If
                                If .PrecioMinimo <> buscarEn.PrecioMinimo Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", PRECIO_MIN, .PrecioMinimo)
                                End If
                                If .PrecioMaximo <> buscarEn.PrecioMaximo Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", Precio_Max, .PrecioMaximo)
                                End If
                                If .IEPS <> buscarEn.IEPS Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", IEPS_PROD, .IEPS)
                                End If
                                If .AfectaExistencia <> buscarEn.AfectaExistencia Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", AfectaExist, .AfectaExistencia)
                                End If
                            End With

                            ' The fixed condition is always appended so the WHERE clause is never
                            ' empty. With no properties set, the clause is just " (1 = 1) " and
                            ' every product row is returned.
                            If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                            parameters.Append(" (1 = 1) ")

                            ' Worked example: a product with Code "A1" and CategoryId 3 gives
                            ' "SELECT * FROM T WHERE (CATEGORY_ID = 3) AND (CODE = 'A1') AND  (1 =
                            ' 1)  ORDER BY NAME;". CategoryId comes first because it is checked
                            ' before Code.
                            Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2};", headerName, parameters, NAME)
                            Dim table As DataTable = SqlHelper.ExecuteDatatable(sql, ConnectionString)

                            ' When nothing matches, the method returns Nothing rather than an
                            ' empty list. Callers must check for Nothing before iterating.
                            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                                Dim companys As New List(Of CLS_ProductInfo)
                                For Each row As DataRow In table.Rows
                                    companys.Add(GetEntityObject(row))
                                Next
                                result = companys
                            End If
                        Case Else
                            Throw New Exception("No se ha definido el libro de 'Producto'.")
                    End Select
                Case Else
                    '++ Terminan las validaciones del envio del parámetro del ENTITY
            End Select

            Return result
        End Function
        ''' <summary>
        ''' Same query-by-example search as the overload above, but both the table-name lookup and
        ''' the SELECT run through the caller's transaction object. The reads therefore happen
        ''' inside that transaction.
        ''' </summary>
        Public Function FindBy(Product As CLS_ProductInfo, Transaction As CLS_SqlCommandWithTransaction) As List(Of CLS_ProductInfo)

            Dim result As List(Of CLS_ProductInfo) = Nothing

            Select Case Product IsNot Nothing
                Case True
                    'Obtener el nombre de la "" o Entidad principal
                    Dim designer As New CLS_MAESTRA
                    ' No connection string is set on this CLS_MAESTRA. The table name comes
                    ' through the Transaction argument instead.
                    Dim headerName As String = designer.GetHeaderTableName("eProduct", Transaction)

                    Select Case Not String.IsNullOrEmpty(headerName)
                        Case True
                            Dim buscarEn As New CLS_ProductInfo '++ Para saber el tipo de registro a buscar
                            Dim parameters As New Text.StringBuilder '++ Expresión booleana o sql para incluirse en el parámetro "WHERE"

                            'Determinar los campos con información del ENTITY que se incluirán en la expresión booleana
                            With Product
                                If .Id <> buscarEn.Id Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("(" & ID & " = {0})", .Id)
                                End If
                                If .CategoryId <> buscarEn.CategoryId Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", CATEGORY_ID, .CategoryId)
                                End If
                                If String.Compare(.Code, buscarEn.Code, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", CODE, Funciones.sqlEscape(.Code))
                                End If
                                If .CurrencyId <> buscarEn.CurrencyId Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", CURRENCY_ID, .CurrencyId)
                                End If
                                If String.Compare(.Description, buscarEn.Description, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", DESCRIPTION, Funciones.sqlEscape(.Description))
                                End If
                                If String.Compare(.Name, buscarEn.Name, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", NAME, Funciones.sqlEscape(.Name))
                                End If
                                If .Price <> buscarEn.Price Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", PRICE, .Price)
                                End If
                                If .Tax <> buscarEn.Tax Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", TAX, .Tax)
                                End If
                                If String.Compare(.AccountNumber, buscarEn.AccountNumber, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", ACCOUNT_NUMBER, Funciones.sqlEscape(.AccountNumber))
                                End If
                                If String.Compare(.BarCode, buscarEn.BarCode, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", BAR_CODE, Funciones.sqlEscape(.BarCode))
                                End If
                                If String.Compare(.MeasureUnit, buscarEn.MeasureUnit, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", MEASURE_UNIT, Funciones.sqlEscape(.MeasureUnit))
                                End If
                                If String.Compare(.FactorConversion, buscarEn.FactorConversion, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", Factor_Conversion, Funciones.sqlEscape(.FactorConversion))
                                End If
                                If String.Compare(.ClaveIngrediente, buscarEn.ClaveIngrediente, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", CLAVE_INGREDIENTE, Funciones.sqlEscape(.ClaveIngrediente))
                                End If
                                If String.Compare(.RFCProveedor, buscarEn.RFCProveedor, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", PROVEEDOR, Funciones.sqlEscape(.RFCProveedor))
                                End If
                                If String.Compare(.RazonSocialProveedor, buscarEn.RazonSocialProveedor, True) <> 0 Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = '{1}')", NAME_PROVEEDOR, Funciones.sqlEscape(.RazonSocialProveedor))
                                End If
                                If .PrecioMinimo <> buscarEn.PrecioMinimo Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", PRECIO_MIN, .PrecioMinimo)
                                End If
                                If .PrecioMaximo <> buscarEn.PrecioMaximo Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", Precio_Max, .PrecioMaximo)
                                End If
                                If .IEPS <> buscarEn.IEPS Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", IEPS_PROD, .IEPS)
                                End If
                                If .AfectaExistencia <> buscarEn.AfectaExistencia Then
                                    If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                                    parameters.AppendFormat("({0} = {1})", AfectaExist, .AfectaExistencia)
                                End If
                            End With

                            If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                            parameters.Append(" (1 = 1) ")

                            Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2};", headerName, parameters, NAME)
                            ' The query runs through the transaction wrapper instead of SqlHelper,
                            ' so this object's ConnectionString is not used here.
                            Dim table As DataTable = Transaction.ExecuteDatable(sql)

                            ' As in the other overload, an empty result returns Nothing. Each row
                            ' still goes through the overridable row mapper.
                            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                                Dim companys As New List(Of CLS_ProductInfo)
                                For Each row As DataRow In table.Rows
                                    companys.Add(GetEntityObject(row))
                                Next
                                result = companys
                            End If
                        Case Else

                            Throw New Exception("No se ha definido el libro de 'Producto'.")
                    End Select
                Case Else
                    '++ Terminan las validaciones del envio del parámetro del ENTITY
            End Select

            Return result
        End Function
        ''' <summary>
        ''' Builds a list of id, name and code drawn from two sources. The first source is the
        ''' "eProductList" table. The second is the product table joined to the purchase-detail
        ''' table on Id. Returns Nothing when the combined query yields no rows.
        ''' </summary>
        Public Function GetReport() As DataTable
            Dim result As DataTable = Nothing
            Dim productName As String = GetHeaderTableName(BookName)
            Dim prcName As String = GetHeaderTableName("ePurchases")
            Dim thisName As String = GetHeaderTableName("ePurchaseDetails")
            If Not String.IsNullOrEmpty(productName) Then
                ' UNION removes duplicate rows, so a product present in both sources with the same
                ' Id, name and code appears once. The whole result is ordered by the name column.
                Dim sql As String = String.Format("SELECT Id AS Id, {1}, {2} FROM {0} ", "eProductList", NAME, CODE) &
                                     String.Format(" UNION (SELECT {0}.Id AS Id, {0}.{1}, {0}.{2} FROM {0} INNER JOIN " & thisName & " ON ({0}.Id = " & thisName & ".Id)) ORDER BY {1};", productName, NAME, CODE)
                Dim t As DataTable = SqlHelper.ExecuteDatatable(sql, ConnectionString)
                ' An empty result is turned into Nothing, so callers never receive a DataTable
                ' with zero rows from this method.
                If t IsNot Nothing AndAlso t.Rows.Count > 0 Then
                    result = t
                End If
            Else
                Throw New Exception("No se ha definido el libro de 'Producto'.")
            End If
            Return result
        End Function
        ''' <summary>
        ''' Returns a lookup table of all products with columns aliased as Clave (the Id),
        ''' Clave_Producto (the code), Descripcion (the name) and costo (the price).
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Dim result As DataTable = Nothing
            Dim prductoHeaderName As String = GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(prductoHeaderName) Then
                Dim sql As String = String.Format("SELECT Id as Clave,{0} as Clave_Producto, {1} AS Descripcion,{2} as costo FROM {3} ", CODE, NAME, PRICE, prductoHeaderName)

                ' There is no WHERE or ORDER BY, so the row order is whatever the database
                ' returns. Unlike GetReport, an empty result comes back as the table itself, not
                ' as Nothing.
                result = SqlHelper.ExecuteDatatable(sql, ConnectionString)

            Else
                Throw New Exception(String.Format("No existe la Tabla relacionada al Libro {0}", BookName))

            End If

            Return result
        End Function
        ''' <summary>
        ''' Finds which of the given codes exist in the product table. It always returns a list,
        ''' never Nothing. The list is empty when CodeList is Nothing or nothing matches.
        ''' </summary>
        Public Function FindByCodes(CodeList As List(Of String)) As List(Of CLS_ProductInfo)
            Dim result As New List(Of CLS_ProductInfo)

            Select Case CodeList IsNot Nothing
                Case True
                    'Obtener el nombre de la tabla del Diseñador FORMS
                    Dim headerName As String = GetHeaderTableName(BookName, ConnectionString)

                    Select Case Not String.IsNullOrEmpty(headerName)
                        Case True
                            Dim buscarEn As New CLS_ProductInfo
                            '++ Para saber el tipo de registro a buscar
                            Dim parameters As New Text.StringBuilder() '++ Expresión booleana o sql para incluirse en el parámetro "WHERE"

                            Dim sCodes As String = String.Empty
                            ' Each code is escaped, quoted and joined with commas. For example,
                            ' {"A","B"} becomes 'A','B', and that text is placed inside the IN
                            ' clause below.
                            For Each codeValue As String In CodeList
                                Dim sql As String = String.Format("'{0}'", Funciones.sqlEscape(codeValue))
                                sCodes += If(String.IsNullOrEmpty(sCodes), sql, "," + sql)
                            Next
                            ' An empty CodeList leaves sCodes empty. The IN clause is then
                            ' skipped, and only the (1 = 1) condition remains, so every product
                            ' row is selected.
                            If Not String.IsNullOrEmpty(sCodes) Then
                                parameters.AppendFormat("{0} IN ({1})", CODE, sCodes)
                            End If

                            If parameters.ToString.Trim <> String.Empty Then parameters.Append(" AND ")
                            parameters.Append(" (1 = 1) ")

                            ' Results are ordered by the code column, not by name as in FindBy.
                            Dim sql2 As String = String.Format("SELECT * FROM {0} WHERE {1} ORDER BY {2};", headerName, parameters, CODE)
                            Dim table As DataTable = SqlHelper.ExecuteDatatable(sql2, ConnectionString)

                            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                                For Each row As DataRow In table.Rows
                                    ' Only Code is filled on each returned object. Callers needing
                                    ' other fields must load them with GetEntityObject(Clave) or
                                    ' FindBy.
                                    result.Add(New CLS_ProductInfo With {.Code = row(CODE)})
                                Next
                            End If
                        Case Else
                            Throw New Exception("No se ha definido el libro de 'Producto'.")
                    End Select
                Case Else
                    '++ Terminan las validaciones del envio del parámetro del ENTITY
            End Select

            Return result
        End Function

        ''' <summary>
        ''' The ConnectionString parameter hides the class property of the same name. Inside this
        ''' method, the SqlHelper call and the designer both use the passed value.
        ''' </summary>
        Public Function CreateIndexProductosNUM_DOCAndClave(ConnectionString As String) As Boolean
            Try
                Dim designer As New CLS_MAESTRA()
                designer.ConnectionString = ConnectionString
                ' If no table is defined for the book, Exit Try jumps past Return True. The
                ' function then ends returning the default Boolean value, False.
                Dim t = GetHeaderTableName(BookName)
                Dim e As New CLS_ProductInfo()
                If String.IsNullOrEmpty(t) Then Exit Try

                Dim sqlCmd As New Text.StringBuilder()
                ' Both CREATE INDEX statements go into one batch. The first indexes ID, and the
                ' second is a composite index on ID and the code column.
                sqlCmd.AppendLine(String.Format("CREATE INDEX IDX_IDDOCUMENTO ON {0}(ID);", t))
                sqlCmd.AppendLine(String.Format("CREATE INDEX IDX_CODE ON {0}({1},{2});", t, ID.ToString, CODE.ToString))
                ' Both statements run in a single ExecuteNonQuery call. The 900 is passed as the
                ' third argument to SqlHelper.
                SqlHelper.ExecuteNonQuery(sqlCmd.ToString(), ConnectionString, 900)
                Return True
            Catch ex As Exception
                ' Any failure, including an error because the index already exists, is reported
                ' with one generic message naming the book. The original error text is not
                ' included.
                Throw New Exception(String.Format("No se crearon los indices de la tabla principal del libro {0}", BookName))
            End Try
        End Function
    End Class
End Namespace
