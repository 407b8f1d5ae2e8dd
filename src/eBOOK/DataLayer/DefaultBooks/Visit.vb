' Maps visit records between Visit objects and the header table that GetHeaderTableName resolves
' from the "eVisit" book name. Every load goes through GetData(DataRow), reached from the row
' constructor, from GetData(Id) and from FindBy for each returned row. Insert hands the IP and
' user columns to InsertinBook. FindBy filters only on properties that differ from a new Visit's
' defaults, so a default-valued property matches any value.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Namespace eBOOK.DataLayer.DefaultBooks
	Public Class Visit
		Public Const BookName As String = "eVisit"

		Public Property Id As Integer

		Public Property UserId07 As Integer
		Public Property IpAddress07 As String = String.Empty
		''' <summary>
		''' Shared column names used by GetData, Insert and FindBy alike, so changing one affects
		''' reading, writing and searching together.
		''' </summary>
		Public Shared UserField As String = "USER_ID07"
		Public Shared IPField As String = "IP_ADDRESS07"

		Public Sub New()
		End Sub

		Public Sub New(ByVal Row As DataRow)
			GetData(Row)
		End Sub

		Protected Overridable Sub GetData(ByVal Id As Integer)
			Try
				' A Nothing or blank table name skips the query, leaving the object at its
				' defaults without raising an error.
				Dim bookname As String = GetHeaderTableName(Visit.BookName)
				If bookname IsNot Nothing AndAlso bookname.Trim <> String.Empty Then
					Dim VisitTable As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} where {0}.VISIT_ID={1}", bookname, Id), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
					' Only the first matching row is loaded.
					If VisitTable IsNot Nothing AndAlso VisitTable.Rows.Count > 0 Then GetData(VisitTable.Rows(0))
				End If
			Catch ex As Exception
				Console.WriteLine("DefaultBooks.Visit.GetData(ByVal Id As Integer): " + ex.Message)
				Throw ex
			End Try
		End Sub

		Protected Overridable Sub GetData(ByVal Row As DataRow)
			Try
				If Row IsNot Nothing Then
					' A DBNull VISIT_ID leaves Id at its current value, which is 0 on a new
					' instance.
					If Not IsDBNull(Row.Item("VISIT_ID")) Then Me.Id = Row.Item("VISIT_ID")

					Me.IpAddress07 = Row.Item(IPField).ToString.Trim
					' The trimmed string is converted implicitly to Integer, so an empty or
					' non-numeric value throws and is rewrapped below.
					Me.UserId07 = Row.Item(UserField).ToString.Trim

				Else
					Throw New Exception("DefaultBooks.Visit.GetData(ByVal Row As DataRow):No se pasó la fila por parámetro.")
				End If
			Catch ex As Exception
				Dim Msg As String = "DefaultBooks.Visit.GetData(ByVal Row As DataRow): " + ex.Message
				Console.WriteLine(Msg)
				' The rethrown exception keeps only the combined message, not the original
				' exception object.
				Throw New Exception(Msg)
			End Try
		End Sub

		Public Overridable Function Insert() As Integer
			Try
				Dim fieldvalues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)
				fieldvalues.Add(New CLS_FieldValues(IPField, Me.IpAddress07, FieldType.Texto))
				fieldvalues.Add(New CLS_FieldValues(UserField, CStr(Me.UserId07), FieldType.Numero))
				Return InsertinBook(BookName, fieldvalues, Nothing)
			Catch ex As Exception
				Console.WriteLine(String.Format("DefaultBooks.Visit.Insert(): {0}.{1}", ex.Message, ex.TargetSite.Name))
				Throw ex
			End Try
		End Function

		Public Shared Function FindBy(Visit As Visit) As List(Of Visit)
			Dim sql As StringBuilder
			Dim Current As Visit
			Dim Row As Visit
			Dim dt As DataTable
			Dim lis As List(Of Visit) = Nothing
			Try
				If Visit IsNot Nothing Then
					Dim bookname As String = GetHeaderTableName(Visit.BookName)
					sql = New StringBuilder
					If bookname IsNot Nothing AndAlso bookname.Trim <> String.Empty Then
						Row = New Visit()
						Current = Visit

						' Defaults are Id 0, empty IP and UserId07 0. For example, a probe with
						' only UserId07 = 5 yields the filter " USER_ID07 = '5' AND  1=1".
						If Current.Id <> Row.Id Then
							If sql.ToString.Trim <> String.Empty Then sql.Append("AND ")
							sql.AppendFormat(" VISIT_ID = {0} ", Current.Id)
						End If

						' The comparison ignores case and surrounding spaces, but the query uses
						' the untrimmed value with single quotes doubled.
						If Current.IpAddress07.Trim.ToUpper <> Row.IpAddress07.Trim.ToUpper Then
							If sql.ToString.Trim <> String.Empty Then sql.Append("AND ")
							sql.AppendFormat(" {0} = '{1}' ", IPField, Current.IpAddress07.Replace("'", "''"))
						End If

						If Current.UserId07 <> Row.UserId07 Then
							If sql.ToString.Trim <> String.Empty Then sql.Append("AND ")
							sql.AppendFormat(" {0} = '{1}' ", UserField, Current.UserId07)
						End If

						Dim Dr As Visit = Nothing
						Current = Dr
						If sql.ToString.Trim <> String.Empty Then sql.Append("AND ")
						' Closes any trailing AND; with no criteria, the filter is just 1=1 and
						' every row is returned.
						sql.Append(" 1=1")
						dt = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} where {1}", bookname, sql), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

						' With no rows, the function returns Nothing, not an empty list.
						If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
							Dim visitlist As List(Of Visit) = New List(Of Visit)()
							For Each Rw As DataRow In dt.Rows
								' Rows whose VISIT_ID is DBNull are skipped.
								If Not IsDBNull(Rw.Item("VISIT_ID")) Then visitlist.Add(New Visit(Rw))
							Next
							lis = visitlist
						End If
					Else
						Throw New Exception("DefaultBooks.Visit.FindBy(Visit as Visit): No existe la tabla indexada.")
					End If
				Else
					Throw New Exception("DefaultBooks.Visit.FindBy(Visit as Visit): No se pasó el objeto por parámetro.")
				End If
			Catch ex As Exception
				Console.WriteLine("DefaultBooks.Visit.FindBy(Visit as Visit): " + ex.Message)
				Throw ex
			End Try
			Return lis
		End Function
	End Class
End Namespace
