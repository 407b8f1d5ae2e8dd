' Maps a branch record between a database table and a plain object. Each property is tied to a
' column through the name fields, and GetData fills the properties from a row, either fetched by
' ID or passed in. Insert and Update turn the properties back into column, value and type triples
' for the shared book helpers. No path fixes the table name here: each one resolves it from
' BookName through Functions.GetHeaderTableName and throws when none comes back. FindBy is a
' query-by-example search that compares a probe object against a default one. Every method logs
' failures to the console and throws a new Exception carrying a tag plus the inner message, so the
' original exception type and stack trace are lost.
Namespace eBOOK.DataLayer.DefaultBooks


    Public Class Sucursal

        ''' <summary>
        ''' Key the shared Functions helpers use to resolve the physical table and to route inserts
        ''' and updates, so changing it redirects every read and write in the class.
        ''' </summary>
        Public Const BookName As String = "eSucurOrders"

        ''' <summary>
        ''' These column names are Shared, writable fields rather than constants, so assigning one
        ''' at runtime changes the column that every instance reads, writes and searches. Several
        ''' names differ from their column text (DistrictField holds "LOCALITY", LocalityField holds
        ''' "SETTLEMENT", CityField holds "STATE"), so map columns by field and not by the string.
        ''' </summary>
        Public Shared StreetField As String = "STREET"
        Public Shared DistrictField As String = "LOCALITY"
        Public Shared PostalCodeField As String = "POSTAL_CODE"
        Public Shared EmailField As String = "EMAIL"
        Public Shared FaxField As String = "FAX"
        Public Shared LocalityField As String = "SETTLEMENT"
        Public Shared CityField As String = "STATE"
        Public Shared OutsideNumField As String = "NO_EXTERIOR"
        Public Shared InsideNumField As String = "NO_INTERIOR"
        Public Shared NameField As String = "SUCURSAL"
        Public Shared StateIdField As String = "IDESTADO"
        Public Shared Phone1Field As String = "PHONE_1"
        Public Shared Phone2Field As String = "PHONE_2"

        ''' <summary>
        ''' Leaves every string empty and every integer zero; FindBy builds one of these as the
        ''' baseline that means "no filter on this property".
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Queries the table at once and throws if the table name cannot be resolved or no row has
        ''' this ID. Because GetData is Overridable, a subclass override runs from here before the
        ''' subclass constructor body.
        ''' </summary>
        Sub New(ByVal Id As Integer)
            Me.GetData(Id)
        End Sub

        ''' <summary>
        ''' Fills the object from a row the caller already has, without a query; FindBy uses this
        ''' for each result row.
        ''' </summary>
        Sub New(ByVal Row As DataRow)
            Me.GetData(Row)
        End Sub
        ''' <summary>
        ''' Zero until loaded, and zero is also the FindBy baseline, so a probe with Id 0 adds no ID
        ''' clause; Update sends this value as both a field and the key.
        ''' </summary>
        Public Property Id As Integer

        Public Property RFC As String = String.Empty

        Public Property Nombre As String = String.Empty

        Public Property Calle As String = String.Empty

        Public Property CP As Integer

        Public Property NoExterior As String = String.Empty

        Public Property NoInterior As String = String.Empty

        Public Property Referencia As String = String.Empty

        Public Property Colonia As String = String.Empty
        Public Property Localidad As String = String.Empty
        Public Property Municipio As String = String.Empty
        Public Property IdEstado As Integer
        Public Property Estado As String = String.Empty
        Public Property Pais As String = String.Empty
        Public Property Telefono As String = String.Empty
        Public Property Telefono2 As String = String.Empty
        Public Property Fax As String = String.Empty
        Public Property Email As String = String.Empty

        ''' <summary>
        ''' Formats Resources.Queries.SelectId with the resolved table as {0} and the integer ID as
        ''' {1}, then hands the first row to the row overload. The exceptions thrown inside the Try
        ''' reach the Catch too, so a missing row surfaces as a wrapped message with the tag prefix.
        ''' </summary>
        Protected Overridable Sub GetData(ByVal Id As Integer)
            Try

                Dim Header As String = Functions.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(Header) Then
                    Dim dtData = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format(Resources.Queries.SelectId, Header, Id), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    If dtData IsNot Nothing AndAlso dtData.Rows.Count > 0 Then
                        ' If several rows share the ID, only the first is used.
                        Me.GetData(dtData.Rows(0))
                    Else
                        Throw New Exception("No se encontró información para el folio")
                    End If
                Else
                    Throw New Exception(String.Format(Resources.ExceptionMessages.NotGetTableName, BookName))
                End If
            Catch ex As Exception

                Console.WriteLine("Cliente.Sub GetData(ByVal Id As Integer)" & ex.Message)
                Throw New Exception("Cliente.Sub GetData(ByVal Id As Integer)" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Reads each column by name, and Row.Item throws when a column is missing from the row's
        ''' table. Any query that feeds this overload must therefore return every listed column plus
        ''' ID, or the load fails and is rethrown wrapped.
        ''' </summary>
        Protected Overridable Sub GetData(ByVal Row As DataRow)
            Try
                If Not Row Is Nothing Then

                    ' ToString on a DBNull cell yields an empty string, so null text columns
                    ' become "" rather than failing.
                    Me.Calle = Row.Item(StreetField).ToString.Trim
                    Me.Colonia = Row.Item(DistrictField).ToString.Trim
                    ' The trimmed text is implicitly converted to the Integer property. An empty
                    ' or non-numeric value cannot convert, so the whole load is rethrown as a
                    ' wrapped exception.
                    Me.CP = Row.Item(PostalCodeField).ToString.Trim
                    Me.Email = Row.Item(EmailField).ToString.Trim
                    Me.Fax = Row.Item(FaxField).ToString.Trim
                    ' The integer properties are guarded with IsDBNull, because assigning DBNull
                    ' to an Integer would throw. A null cell leaves the current value in place,
                    ' which is zero on a new object.
                    If Not IsDBNull(Row.Item("ID")) Then
                        Id = Row.Item("ID")
                    End If
                    If Not IsDBNull(Row(PostalCodeField)) Then
                        Estado = Row(PostalCodeField)
                    End If
                    If Not IsDBNull(Row(StateIdField)) Then
                        IdEstado = Row(StateIdField)
                    End If
                    Me.Localidad = Row.Item(LocalityField).ToString.Trim
                    Me.Municipio = Row.Item(CityField).ToString.Trim
                    Me.NoExterior = Row.Item(OutsideNumField).ToString.Trim
                    Me.NoInterior = Row.Item(InsideNumField).ToString.Trim
                    Me.Nombre = Row.Item(NameField).ToString.Trim
                    Me.Telefono = Row.Item(Phone1Field).ToString.Trim
                    Me.Telefono2 = Row.Item(Phone2Field).ToString.Trim

                Else
                    Throw New Exception("No esta definido el areglo con la información de la sucursal")
                End If
            Catch ex As Exception
                Console.WriteLine("Cliente.Sub GetData(ByVal Row As DataRow)" & ex.Message)
                Throw New Exception("Cliente.Sub GetData(ByVal Row As DataRow)" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds column, value and type triples for Functions.InsertinBook and returns whatever
        ''' that helper returns. ID is not in the list, and the third argument is passed as Nothing.
        ''' The FieldType on each triple tells the helper whether to format the value as text or as
        ''' a number.
        ''' </summary>
        Public Function Insert() As Integer

            Try
                Dim fields = New List(Of Common.DataLayer.CLS_FieldValues)
                fields.Add(New Common.DataLayer.CLS_FieldValues(StreetField, Me.Calle, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(DistrictField, Me.Colonia, ModEnums.FieldType.Texto))
                ' CP and IdEstado are the numeric entries, passed as integers with
                ' FieldType.Numero, so they are not treated as text.
                fields.Add(New Common.DataLayer.CLS_FieldValues(PostalCodeField, CP, ModEnums.FieldType.Numero))
                fields.Add(New Common.DataLayer.CLS_FieldValues(EmailField, Me.Email, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(StateIdField, Me.IdEstado, ModEnums.FieldType.Numero))
                fields.Add(New Common.DataLayer.CLS_FieldValues(FaxField, Me.Fax, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(LocalityField, Me.Localidad, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(CityField, Me.Municipio, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(OutsideNumField, Me.NoExterior, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(InsideNumField, Me.NoInterior, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(NameField, Me.Nombre, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(Phone1Field, Me.Telefono, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(Phone2Field, Me.Telefono2, ModEnums.FieldType.Texto))

                Return Functions.InsertinBook(BookName, fields, Nothing)
            Catch ex As Exception
                Console.WriteLine("Cliente.Insert() As Integer" + ex.Message)
                Throw New Exception("Cliente.Insert() As Integer" + ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Sends the same columns as Insert plus ID, and passes Me.Id as the key to
        ''' Functions.UpdateinBook. The object therefore needs an Id loaded through the ID or row
        ''' constructor, or set by the caller, before this call; a default object carries 0.
        ''' </summary>
        Public Function Update() As Integer
            Try
                Dim fields = New List(Of Common.DataLayer.CLS_FieldValues)
                fields.Add(New Common.DataLayer.CLS_FieldValues("ID", Me.Id, ModEnums.FieldType.Numero))
                fields.Add(New Common.DataLayer.CLS_FieldValues(StreetField, Me.Calle, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(DistrictField, Me.Colonia, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(PostalCodeField, CP, ModEnums.FieldType.Numero))
                fields.Add(New Common.DataLayer.CLS_FieldValues(EmailField, Me.Email, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(StateIdField, Me.IdEstado, ModEnums.FieldType.Numero))
                fields.Add(New Common.DataLayer.CLS_FieldValues(FaxField, Me.Fax, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(LocalityField, Me.Localidad, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(CityField, Me.Municipio, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(OutsideNumField, Me.NoExterior, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(InsideNumField, Me.NoInterior, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(NameField, Me.Nombre, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(Phone1Field, Me.Telefono, ModEnums.FieldType.Texto))
                fields.Add(New Common.DataLayer.CLS_FieldValues(Phone2Field, Me.Telefono2, ModEnums.FieldType.Texto))

                Return Functions.UpdateinBook(BookName, fields, Nothing, Me.Id)
            Catch ex As Exception
                Dim error_str As String = "Cliente.Update() As Integer" + ex.Message
                Console.WriteLine(error_str)
                Throw New Exception(error_str)
            End Try

        End Function

        ''' <summary>
        ''' Searches by example: every probe property that differs from a new Sucursal becomes one
        ''' AND-joined condition. A Nothing probe throws, and when no rows match the result is
        ''' Nothing rather than an empty list, so callers must check for it.
        ''' </summary>
        Public Shared Function FindBy(ByVal Sucursal As Sucursal) As List(Of Sucursal)
            Dim Lista As List(Of Sucursal) = Nothing
            Try
                If Not Sucursal Is Nothing Then

                    Dim Header As String = Functions.GetHeaderTableName(BookName)

                    If Not String.IsNullOrEmpty(Header) Then
                        Dim filters As New Text.StringBuilder

                        ' Text comparisons trim and upper-case both sides against empty defaults,
                        ' so a property holding only spaces counts as unset. For example, Calle =
                        ' "   " adds no street clause.
                        Dim temp As New Sucursal
                        Dim Tsuc As Sucursal = Sucursal

                        If Tsuc.Calle.Trim.ToUpper <> temp.Calle.ToUpper.Trim Then
                            ' This check puts " AND " before every clause except the first. With
                            ' Calle "Juarez" and Telefono "55", the filter becomes STREET LIKE
                            ' '%Juarez%' AND PHONE_1 LIKE '%55%', and then the active filter is
                            ' added.
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            ' Single quotes are doubled so the value stays inside its SQL literal,
                            ' turning O'Neil into 'O''Neil'. The value itself is not trimmed, so
                            ' inner and trailing spaces become part of the pattern.
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.StreetField, Tsuc.Calle.Replace("'", "''"))
                        End If

                        If Tsuc.Colonia.Trim.ToUpper <> temp.Colonia.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.DistrictField, Tsuc.Colonia.Replace("'", "''"))
                        End If

                        If Tsuc.CP <> temp.CP Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            ' The integer is formatted into a LIKE pattern, so a probe with CP
                            ' 6400 produces POSTAL_CODE LIKE '%6400%'.
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.PostalCodeField, Tsuc.CP)
                        End If

                        If Tsuc.Email.Trim.ToUpper <> temp.Email.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.EmailField, Tsuc.Email.Replace("'", "''"))
                        End If

                        If Tsuc.Fax.Trim.ToUpper <> temp.Fax.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.FaxField, Tsuc.Fax.Replace("'", "''"))
                        End If

                        If Tsuc.IdEstado <> temp.IdEstado Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.StateIdField, Tsuc.IdEstado)
                        End If

                        ' ID is matched by equality rather than LIKE, with the number written
                        ' inside quotes, for example ID = '42'.
                        If Tsuc.Id <> temp.Id Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("ID = '{0}' ", Tsuc.Id)
                        End If

                        If Tsuc.Localidad.Trim.ToUpper <> temp.Localidad.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.LocalityField, Tsuc.Localidad.Replace("'", "''"))
                        End If

                        If Tsuc.Municipio.Trim.ToUpper <> temp.Municipio.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.CityField, Tsuc.Municipio.Replace("'", "''"))
                        End If

                        If Tsuc.NoExterior.Trim.ToUpper <> temp.NoExterior.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.OutsideNumField, Tsuc.NoExterior.Replace("'", "''"))
                        End If

                        If Tsuc.NoInterior.Trim.ToUpper <> temp.NoInterior.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.InsideNumField, Tsuc.NoInterior.Replace("'", "''"))
                        End If

                        If Tsuc.Nombre.Trim.ToUpper <> temp.Nombre.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.NameField, Tsuc.Nombre.Replace("'", "''"))
                        End If

                        If Tsuc.Pais.Trim.ToUpper <> temp.Pais.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.CityField, Tsuc.Municipio.Replace("'", "''"))
                        End If

                        If Tsuc.Telefono.Trim.ToUpper <> temp.Telefono.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.Phone1Field, Tsuc.Telefono.Replace("'", "''"))
                        End If

                        If Tsuc.Telefono2.Trim.ToUpper <> temp.Telefono2.ToUpper.Trim Then
                            If filters.ToString.Trim <> String.Empty Then
                                filters.Append(" AND ")
                            End If
                            filters.AppendFormat("{0} LIKE '%{1}%' ", Sucursal.Phone2Field, Tsuc.Telefono2.Replace("'", "''"))
                        End If

                        ' Clears only the local reference; the caller's probe object is not
                        ' changed.
                        Tsuc = Nothing

                        ' Resources.Queries.ActiveFilter is always appended. A probe with no
                        ' changed properties therefore produces a query with only the active
                        ' filter, which returns every row that passes it.
                        If filters.ToString.Trim <> String.Empty Then filters.Append(" AND ")

                        filters.Append(Resources.Queries.ActiveFilter)

                        ' Resources.Queries.SelectWhere takes the resolved table as {0} and the
                        ' assembled condition text as {1}.
                        Dim dtData = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format(Resources.Queries.SelectWhere, Header, filters.ToString()), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                        If dtData IsNot Nothing AndAlso dtData.Rows.Count > 0 Then
                            Dim _lista As New List(Of Sucursal)
                            For Each Row As DataRow In dtData.Rows
                                ' Rows with a null ID are skipped. Every other row goes through
                                ' the row constructor, so one row that fails to convert aborts the
                                ' whole search with a wrapped exception.
                                If Not IsDBNull(Row("ID")) Then
                                    _lista.Add(New Sucursal(Row))
                                End If
                            Next
                            Lista = _lista
                        End If
                    Else
                        Throw New Exception(String.Format(Resources.ExceptionMessages.NotGetTableName, BookName))
                    End If
                Else
                    Throw New Exception("No está definida la sucursal para buscar")
                End If
            Catch ex As Exception
                Dim str_ex = "Producto FindBy As List(Of Producto)" + ex.Message
                Console.WriteLine(str_ex)
                Throw New Exception(str_ex)
            End Try
            ' Still Nothing when the query returned no rows or no data table.
            Return Lista
        End Function


    End Class

End Namespace
