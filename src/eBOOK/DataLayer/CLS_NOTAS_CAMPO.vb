Imports System.Data
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports Funciones = LORVAVEX.MINETRA.CoreFoundation.eBOOK.QuotingFunciones


Namespace eBook.DataLayer

    ''' <summary>
    ''' Maps one row of LORVAVEX.CAT_NOTAS_CAMPO onto private fields. Insert, Update and Delete
    ''' write the current field values through SqlHelper to the system connection. The Id
    ''' constructor fills the fields from the row with that Id. findBy turns the properties set on a
    ''' sample instance into a filtered query.
    ''' </summary>
    Public Class CLS_NOTAS_CAMPO

#Region "---------------Atributos--------------"
		Private _Id As Integer
		Private _Cve_Bloq As Integer
		Private _Num_Doc As Integer
		Private _Campo As String = String.Empty
		''' <summary>
		''' findBy treats whatever value this initializer leaves in the field as "not set", because
		''' it compares against the Tipo_Sec of a fresh instance.
		''' </summary>
		Private _Tipo_Sec As Char = ""
		Private _Renglon As Integer
		Private _Nota As String = String.Empty
#End Region


#Region "Constructores"
		Public Sub New()
		End Sub

		''' <summary>
		''' Loads by Id through Load_CLS_NOTAS_CAMPO. If no row has that Id, every field keeps its
		''' default. A query error is rethrown, so construction fails.
		''' </summary>
		Public Sub New(ByVal Id As Integer)
			Me.Load_CLS_NOTAS_CAMPO(Id)
		End Sub

#End Region

#Region "-----------------Propiedades-------------"

        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set(ByVal value As Integer)
                Me._Id = value
            End Set
        End Property

        Public Property Cve_Bloq() As Integer
            Get
                Return Me._Cve_Bloq
            End Get
            Set(ByVal value As Integer)
                Me._Cve_Bloq = value
            End Set
        End Property

        Public Property Num_Doc() As Integer
            Get
                Return Me._Num_Doc
            End Get
            Set(ByVal value As Integer)
                Me._Num_Doc = value
            End Set
        End Property

        Public Property Campo() As String
            Get
                Return Me._Campo
            End Get
            Set(ByVal value As String)
                Me._Campo = value
            End Set
        End Property

        Public Property Tipo_Sec() As Char
            Get
                Return Me._Tipo_Sec
            End Get
            Set(ByVal value As Char)
                Me._Tipo_Sec = value
            End Set
        End Property

        Public Property Renglon() As Integer
            Get
                Return Me._Renglon
            End Get
            Set(ByVal value As Integer)
                Me._Renglon = value
            End Set
        End Property

        Public Property Nota() As String
            Get
                Return Me._Nota
            End Get
            Set(ByVal value As String)
                Me._Nota = value
            End Set
        End Property

#End Region

#Region "___________________Metodos________________"
        Public Function Insert() As Integer
			Try

                Return SqlHelper.ExecuteScalar("INSERT INTO LORVAVEX.CAT_NOTAS_CAMPO(Cve_Bloq, Num_Doc, Campo, Tipo_Sec, Renglon, Nota) " & _
                                               "VALUES (" & _Cve_Bloq & ", " & _
                                               Num_Doc & ", " & _
                                               Funciones.sqlEscape(_Campo) & ", " & _
                                               Funciones.sqlEscape(CStr(_Tipo_Sec)) & ", " & _
                                               _Renglon & ", " & _
                                               Funciones.sqlEscape(_Nota) & ") " & _
                                               "SELECT @@identity FROM LORVAVEX.CAT_NOTAS_CAMPO", [GLOBAL].CONFIG.SystemConnectionString)

			Catch ex As Exception
				System.Console.WriteLine("Error: " & ex.TargetSite.Name & vbCrLf & ex.Message)
				Return -1
			End Try
		End Function

		''' <summary>
		''' Changes only the Renglon and Nota columns of the row whose Id equals _Id; the other
		''' columns are not written. The result is the scalar from the trailing SELECT, or -1 after
		''' an exception.
		''' </summary>
		Public Function Update() As Integer
			Try

				Return SqlHelper.ExecuteScalar("UPDATE LORVAVEX.CAT_NOTAS_CAMPO SET Renglon = " & _Renglon & ", " & _
				"Nota = " & Funciones.sqlEscape(_Nota) & " " & _
				"WHERE Id = " & Me._Id & " SELECT @@ROWCOUNT FROM LORVAVEX.CAT_NOTAS_CAMPO", [GLOBAL].CONFIG.SystemConnectionString)
			Catch ex As Exception
				System.Console.WriteLine("Error: " & ex.TargetSite.Name & vbCrLf & ex.Message)
				Return -1
			End Try
		End Function

		Public Function Delete() As Integer
			Try

				Return SqlHelper.ExecuteScalar("DELETE FROM LORVAVEX.CAT_NOTAS_CAMPO WHERE Id = " & Me._Id & " SELECT @@ROWCOUNT", [GLOBAL].CONFIG.SystemConnectionString)

			Catch ex As Exception
				System.Console.WriteLine("Error: " & ex.TargetSite.Name & vbCrLf & ex.Message)
				Return -1
			End Try
		End Function

		''' <summary>
		''' Reads the first row returned. Numeric columns are assigned only when not DBNull, so a
		''' null column leaves the field's previous value.
		''' </summary>
		Private Sub Load_CLS_NOTAS_CAMPO(ByVal Index As Integer)
			Try
				Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM LORVAVEX.CAT_NOTAS_CAMPO WHERE Id = " & _
				Index, [GLOBAL].CONFIG.SystemConnectionString)

				If Not dt Is Nothing Then
					If dt.Rows.Count > 0 Then

						If Not IsDBNull(dt.Rows(0).Item("Id")) Then
							Me._Id = CType(dt.Rows(0).Item("Id"), Integer)
						End If
						If Not IsDBNull(dt.Rows(0).Item("Cve_Bloq")) Then
							Me._Cve_Bloq = CType(dt.Rows(0).Item("Cve_Bloq"), Integer)
						End If
						If Not IsDBNull(dt.Rows(0).Item("Num_Doc")) Then
							Me._Num_Doc = CType(dt.Rows(0).Item("Num_Doc"), Integer)
						End If

						' A DBNull converts through ToString to empty text, so these string fields
						' become empty instead of failing.
						Me._Campo = dt.Rows(0).Item("Campo").ToString.Trim
						' The trimmed text is assigned to a Char field, which keeps its first
						' character.
						Me._Tipo_Sec = dt.Rows(0).Item("Tipo_Sec").ToString.Trim
						If Not IsDBNull(dt.Rows(0).Item("Renglon")) Then
							Me._Renglon = CType(dt.Rows(0).Item("Renglon"), Integer)
						End If
						Me._Nota = dt.Rows(0).Item("Nota").ToString.Trim
					End If
				End If
			Catch ex As Exception
				System.Console.WriteLine("Error: " & ex.TargetSite.Name & vbCrLf & ex.Message)
				' Rethrows after logging, unlike the write methods, which return -1.
				Throw
			End Try
		End Sub

#Region "Metodo de Busqueda"
		''' <summary>
		''' Query by example. Each property of NotaCampo that differs from a freshly constructed
		''' instance adds one equality condition, and the conditions are joined with AND. A property
		''' left at its default, such as Id 0, can therefore never be searched for. Returns Nothing,
		''' not an empty array, when NotaCampo is Nothing, when no row matches, or after any
		''' exception.
		''' </summary>
		Public Shared Function findBy(ByVal NotaCampo As CLS_NOTAS_CAMPO) As CLS_NOTAS_CAMPO()
			Dim Where As String = String.Empty
			Dim Lista() As CLS_NOTAS_CAMPO = Nothing

			Try
				If Not NotaCampo Is Nothing Then
                    ' The new instance supplies the default values each property is compared
                    ' against.
                    With New CLS_NOTAS_CAMPO

                        ' Campo counts as set only if it differs after trimming and ignoring case,
                        ' and the SQL side trims too. A Nothing Campo makes Trim throw, and the
                        ' Catch turns that into a Nothing result.
                        If NotaCampo.Campo.Trim.ToUpper <> .Campo.Trim.ToUpper Then
                            ' The first condition added has no AND; later ones get one. Conditions
                            ' appear in code order: Campo, Cve_Bloq, Id, Nota, Num_Doc, Renglon,
                            ' Tipo_Sec. Example: Cve_Bloq 5 and Renglon 2 give " WHERE  Cve_Bloq =
                            ' 5 AND Renglon = 2".
                            If Where.Trim = String.Empty Then
                                Where = Where & " TRIM(Campo) = " & Funciones.sqlEscape(NotaCampo.Campo)
                            Else
                                Where = Where & " AND TRIM(Campo) = " & Funciones.sqlEscape(NotaCampo.Campo)
                            End If
                        End If

                        If NotaCampo.Cve_Bloq <> .Cve_Bloq Then
                            If Where.Trim = String.Empty Then
                                Where = Where & " Cve_Bloq = " & NotaCampo.Cve_Bloq
                            Else
                                Where = Where & " AND Cve_Bloq = " & NotaCampo.Cve_Bloq
                            End If
                        End If

                        If NotaCampo.Id <> .Id Then
                            If Where.Trim = String.Empty Then
                                Where = Where & " Id = " & NotaCampo.Id
                            Else
                                Where = Where & " AND Id = " & NotaCampo.Id
                            End If
                        End If

                        ' Unlike Campo, Nota is compared as it stands, with no trimming or case
                        ' folding.
                        If NotaCampo.Nota <> .Nota Then
                            If Where.Trim = String.Empty Then
                                Where = Where & " Nota = " & Funciones.sqlEscape(NotaCampo.Nota)
                            Else
                                Where = Where & " AND Nota = " & Funciones.sqlEscape(NotaCampo.Nota)
                            End If
                        End If

                        If NotaCampo.Num_Doc <> .Num_Doc Then
                            If Where.Trim = String.Empty Then
                                Where = Where & " Num_Doc = " & NotaCampo.Num_Doc
                            Else
                                Where = Where & " AND Num_Doc = " & NotaCampo.Num_Doc
                            End If
                        End If

                        If NotaCampo.Renglon <> .Renglon Then
                            If Where.Trim = String.Empty Then
                                Where = Where & " Renglon = " & NotaCampo.Renglon
                            Else
                                Where = Where & " AND Renglon = " & NotaCampo.Renglon
                            End If
                        End If

                        If NotaCampo.Tipo_Sec <> .Tipo_Sec Then
                            If Where.Trim = String.Empty Then
                                Where = Where & " Tipo_Sec = " & Funciones.sqlEscape(CStr(NotaCampo.Tipo_Sec))
                            Else
                                Where = Where & " AND Tipo_Sec = " & Funciones.sqlEscape(CStr(NotaCampo.Tipo_Sec))
                            End If
                        End If

                        ' With no set property, no WHERE is added and every row in the table is
                        ' returned.
                        If Where.Trim <> String.Empty Then
                            Where = " WHERE " & Where
                        End If
                    End With

                    Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM LORVAVEX.CAT_NOTAS_CAMPO" & Where, _
						[GLOBAL].CONFIG.SystemConnectionString)

					If Not dt Is Nothing Then
						If dt.Rows.Count > 0 Then
							' Starts from an empty array and grows it by one element per row.
							ReDim Lista(-1)
							For Each dr As DataRow In dt.Rows
								ReDim Preserve Lista(Lista.Length)
								' Each match is rebuilt through the Id constructor, so a result of
								' N rows costs N more queries. If a row is deleted between the two
								' queries, the element keeps default values.
								Lista(Lista.Length - 1) = New CLS_NOTAS_CAMPO(CType(dr("Id"), Integer))
							Next
							Return Lista
						End If
					End If
				Else
					' A Nothing sample is only logged and falls through to the Nothing return
					' below.
					System.Console.WriteLine("parametros invalidos")
				End If
			Catch ex As Exception
				' Errors are swallowed here, so callers cannot tell a failed query from an empty
				' result.
				System.Console.WriteLine("Error: " & ex.TargetSite.Name & vbCrLf & ex.Message)
			End Try
			Return Nothing

		End Function
#End Region
#End Region

	End Class

End Namespace
