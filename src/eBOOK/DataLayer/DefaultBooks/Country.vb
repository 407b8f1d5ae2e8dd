' Maps one row of the country book's header table to an object holding an id, a name and an
' abbreviation, and reads, inserts, updates and searches those rows. Both data-taking constructors
' end in the DataRow overload of GetData, which alone copies columns into the fields. The table
' name is looked up again on every call through GetHeaderTableName, so each data method depends on
' a table having been assigned to the eCountry book. Writes go through the shared book functions
' as lists of field-value pairs, while FindBy builds its filter from whichever properties differ
' from a freshly constructed instance.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.PROCNASA.DataAccess

Namespace eBOOK.DataLayer.DefaultBooks

Public Class Country

    Public Const BookName = "eCountry"

    ''' <summary>
    ''' Column names used for reading rows, building field lists and writing filters; they are
    ''' shared and not read-only, so reassigning one affects every instance and every query.
    ''' </summary>
    Public Shared NameField As String = ("Name04")
    Public Shared AbbreviationField As String = ("Abbreviation04")

    ''' <summary>
    ''' Defaults are zero and empty strings; FindBy treats a property still at its default as "no
    ''' condition".
    ''' </summary>
    Protected m_Id As Int32
    Protected m_Name04 As String = String.Empty
    Protected m_Abbreviation04 As String = String.Empty

    Public Sub New()

        ' Do nothing

    End Sub
    ''' <summary>
    ''' If no table is assigned or no row has this id, the object silently keeps its defaults
    ''' instead of raising an error.
    ''' </summary>
    Public Sub New(ByVal Id As Int32)
        GetData(Id)
    End Sub
    Public Sub New(ByVal Row As DataRow)
        GetData(Row)
    End Sub
    Public Property Id() As Int32
        Get
            Return m_Id
        End Get
        Set(ByVal value As Int32)
            m_Id = value
        End Set
    End Property
    Public Property Name04() As String
        Get
            Return m_Name04
        End Get
        Set(ByVal value As String)
            m_Name04 = value
        End Set
    End Property
    Public Property Abbreviation04() As String
        Get
            Return m_Abbreviation04
        End Get
        Set(ByVal value As String)
            m_Abbreviation04 = value
        End Set
    End Property
    Protected Overridable Sub GetData(ByVal Id As Int32)

        Try

            ' A Nothing or blank table name returns without querying, leaving the fields at their
            ' defaults.
            Dim HeaderTable As String = GetHeaderTableName(ModEnums.DefaultBooks.eCountry)

            If HeaderTable Is Nothing Then
                Exit Sub
            End If

            If HeaderTable.Trim() <> String.Empty Then

                Dim DT As DataTable
                ' The id is formatted straight into the SQL text; being an Int32, it can only
                ' produce digits and a sign.
                DT = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * From {0} Where Id = {1}", HeaderTable, Id), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If DT Is Nothing Then
                    Exit Sub
                End If

                ' Only the first returned row is copied; any further rows with the same id are
                ' ignored.
                If DT.Rows.Count > 0 Then
                    GetData(DT.Rows(0))
                End If

            End If

        Catch ex As Exception
            Console.WriteLine("Country.GetData   " & ex.Message)
            Throw ex
        End Try

    End Sub
    Protected Overridable Sub GetData(ByVal Row As DataRow)

        Try

            If Row IsNot Nothing Then

                ' A DBNull id leaves the current value in place. Name and abbreviation go through
                ' ToString, so DBNull becomes an empty string, and both are trimmed. A missing
                ' column raises an error that the handler below rewraps.
                If Not IsDBNull(Row("Id")) Then Me.Id = Row("Id")
                Me.Name04 = Row(NameField).ToString.Trim
                Me.Abbreviation04 = Row(AbbreviationField).ToString.Trim

            Else
                ' This is caught by the method's own handler, so callers receive a new exception
                ' reading "Country.GetData  Row is empty" with the original stack trace lost.
                Throw New Exception("Row is empty")
            End If

        Catch ex As Exception
            Dim S As String = "Country.GetData  " & ex.Message
            Console.WriteLine(S)
            Throw New Exception(S)
        End Try

    End Sub
    ''' <summary>
    ''' The id is not sent, so the book function decides it. The name goes as text and the
    ''' abbreviation as a key-type field. InsertinBook's result is returned unchanged, and errors
    ''' are logged and rethrown.
    ''' </summary>
    Public Overridable Function Insert() As Int32

        Try

            Dim FieldValues As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) = New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

            FieldValues.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(Country.NameField, Me.Name04, FieldType.Texto))
            FieldValues.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(Country.AbbreviationField, Me.Abbreviation04, FieldType.Clave))

            Return Functions.InsertinBook(ModEnums.DefaultBooks.eCountry, FieldValues, Nothing)

        Catch ex As Exception
            Console.WriteLine("Country.Insert   " & ex.TargetSite.Name & " ---   " & ex.Message)
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Unlike Insert, this sends the Id field as well and passes m_Id to pick the row to change. It
    ''' never throws: any failure is logged and reported as -1.
    ''' </summary>
    Public Overridable Function Update() As Int32

        Try

            Dim FieldValues As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) = New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

            FieldValues.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Id", Id, FieldType.Numero))
            FieldValues.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(Country.NameField, Me.Name04, FieldType.Texto))
            FieldValues.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(Country.AbbreviationField, Me.Abbreviation04, FieldType.Clave))

            Return Functions.UpdateinBook(ModEnums.DefaultBooks.eCountry, FieldValues, Nothing, m_Id)

        Catch ex As Exception
            Console.WriteLine("Country.Update   " & ex.TargetSite.Name & " ---   " & ex.Message)
            ' Callers must check for -1, because no exception reaches them.
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Each property that differs from a default Country adds one condition, and the conditions are
    ''' joined with AND. Id must match exactly, while abbreviation and name are substring LIKE
    ''' matches with single quotes doubled. Example: Id 0, Abbreviation "", Name "ar" gives "Name04
    ''' Like '%ar%'", ordered by Name04.
    ''' </summary>
    Public Shared Function FindBy(ByVal Country As Country) As List(Of Country)

        Try

            If Country IsNot Nothing Then

                Dim HeaderTable As String = GetHeaderTableName(ModEnums.DefaultBooks.eCountry)

                If String.IsNullOrEmpty(HeaderTable) Then
                    Throw New Exception("No eCountry table specified. Please assign one with Book Configurator.")
                End If

                Dim sbQUERY As New System.Text.StringBuilder
                Dim Bq As Country = New Country
                Dim bP As Country = Country
                If bP.Id <> Bq.Id Then
                    If sbQUERY.ToString.Trim <> String.Empty Then sbQUERY.Append(" AND ")
                    sbQUERY.AppendFormat("{0}={1}", "Id", bP.Id)
                End If
                ' The comparison trims and upper-cases, so a whitespace-only value counts as
                ' unset, but the LIKE pattern uses the untrimmed value.
                If bP.Abbreviation04.Trim.ToUpper <> Bq.Abbreviation04.Trim.ToUpper Then
                    If sbQUERY.ToString.Trim <> String.Empty Then sbQUERY.Append(" AND ")
                    sbQUERY.AppendFormat("{0} Like '%{1}%'", AbbreviationField, bP.Abbreviation04.Replace("'", "''"))
                End If
                If bP.Name04.Trim.ToUpper <> Bq.Name04.Trim.ToUpper Then
                    If sbQUERY.ToString.Trim <> String.Empty Then sbQUERY.Append(" AND ")
                    sbQUERY.AppendFormat("{0} Like '%{1}%'", NameField, bP.Name04.Replace("'", "''"))
                End If

                bP = Nothing

                ' With no conditions, "1=2" matches nothing, so an all-default probe finds no rows
                ' instead of returning the whole table.
                If sbQUERY.ToString.Trim = String.Empty Then
                    sbQUERY.Append(" 1=2 ")
                Else
                    sbQUERY.Append("")
                End If

                Dim DT As DataTable = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * From {0} Where {1} Order By {2}", HeaderTable, sbQUERY.ToString, NameField), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                If DT IsNot Nothing Then
                    If DT.Rows.Count > 0 Then

                        Dim L As New List(Of Country)

                        Dim Row As DataRow
                        For Each Row In DT.Rows
                            ' Rows with a null Id are skipped, so a table whose every row lacks an
                            ' Id yields an empty list.
                            If Not IsDBNull(Row("Id")) Then
                                L.Add(New Country(Row))
                            End If
                        Next

                        Return L

                    End If
                End If
            End If

        Catch ex As Exception
            Console.WriteLine("Country.FindBy   " & ex.Message)
            Throw ex
        End Try

        ' Nothing is returned when the argument is Nothing, when no table comes back, or when the
        ' query returns no rows, so callers must test for Nothing as well as for an empty list.
        Return Nothing

    End Function
    ''' <summary>
    ''' Retrieves a DataTable for faster AG operation using only strings. Full CB data has to be taken
    ''' with FindBy function.
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSimpleHelpTable() As DataTable

        Try

            Dim HeaderTable As String

            HeaderTable = GetHeaderTableName(ModEnums.DefaultBooks.eCountry)

            If String.IsNullOrEmpty(HeaderTable) Then
                Throw New Exception("No eCountry table specified. Please assign one with Book Configurator.")
            End If

            ' Only the abbreviation and name columns are returned, ordered by name; no Id is
            ' included, so the rows cannot be turned into Country objects.
            Return SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT {0},{1} From {2} Order By {1}", AbbreviationField, NameField, HeaderTable), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim S As String = "Country.GetSimpleHelpTable   " & ex.Message
            Console.WriteLine(S)
            Throw New Exception(S)
        End Try

        Return Nothing

    End Function
    ''' <summary>
    ''' Works only while the book reports a last assigned document number of zero. In that case it
    ''' assembles a MERGE statement from the header table and the book id, runs it on the system
    ''' connection and returns SqlHelper.ExecuteNonQuery's result. Otherwise nothing runs and 0 is
    ''' returned.
    ''' </summary>
    Public Shared Function VerifyCountryData() As Int32

        Dim Result As Integer = 0

        Try

            Dim LastDocument As Integer = 0
            LastDocument = CLS_Book.GetLastAssignedDocumentNumber(ModEnums.DefaultBooks.eCountry)

            If LastDocument = 0 Then

                Dim sbMainSQL As New System.Text.StringBuilder

                Dim HeaderTable As String = GetHeaderTableName(ModEnums.DefaultBooks.eCountry)
                ' When no table name is assigned, nothing runs and Result stays 0.
                If HeaderTable IsNot Nothing AndAlso HeaderTable.Trim <> String.Empty Then

                    ' Prepare the MERGE sentence
                    Dim MERGESelectDocument_P As String = String.Format("SELECT {0},{1} FROM (" & CLS_Book.MinetraWrite(CStr((New CLS_Conf_Bloq).GetBookId(BookName))) & ") WHERE {2}={0} ", HeaderTable, CLS_Book.MinetraVariables(), NameField)
                    ' Add the MERGE statement to Select the information in the correct format.
                    sbMainSQL.AppendLine(String.Format("MERGE INTO {0} USING ({1}) u ON ({0}.{2}=u.{2})", MERGESelectDocument_P.ToString, LORVAVEX.PROCNASA.Funciones.sqlEscape("")))
                    sbMainSQL.AppendLine(String.Format("WHEN MATCHED THEN UPDATE SET {0}.{1}=u.{1}", HeaderTable))
                    sbMainSQL.AppendLine(String.Format("WHEN NOT MATCHED THEN INSERT ({0},CBID) VALUES ({1},{2})", HeaderTable, (New CLS_Conf_Bloq).GetBookId(BookName)))

                    Dim Sb As System.Text.StringBuilder
                    Sb = New System.Text.StringBuilder()
                    Sb.Append(sbMainSQL.ToString)
                    Sb.AppendLine(";")

                    Result = SqlHelper.ExecuteNonQuery(Sb.ToString, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                End If
            Else
                Result = 0
            End If

        Catch ex As Exception
            Dim S As String = String.Format("Country.VerifyCountryData   {0}", ex.Message)
            Console.WriteLine(S)
            ' Errors are rewrapped with the method name as a prefix, so the original exception
            ' type and stack trace are lost to callers.
            Throw New Exception(S)
        End Try

        Return Result

    End Function

End Class

End Namespace
