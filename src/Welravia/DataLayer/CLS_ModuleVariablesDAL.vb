' Maps MODULE_VARIABLES rows to and from CLS_ModuleVariablesInfo objects. Creating an instance
' immediately runs Load, which overwrites the passed object's fields with the matching stored row,
' so the constructor also works as a lookup. Insert, Update and Delete each run one statement
' through SqlHelper.ExecuteScalar and report failure as -1 after writing to the console. findBy
' turns the non-default fields of a sample object into an AND-joined filter and returns the
' matching rows as a new array.
Imports System
Imports System.Data
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects

Namespace Welravia.DataLayer

	''' <summary>
	''' Reads and writes MODULE_VARIABLES rows, identified by the pair MODULE_NAME and
	''' VARIABLE_NAME. Insert, Update, Delete, Load and findBy always use the global Welravia
	''' connection. Only the GetSimpleHelpTable overloads use ConnectionString, which the
	''' constructor never sets.
	''' </summary>
	Public Class CLS_ModuleVariablesDAL

		Public Property ConnectionString As String

		Public Sub New(ByVal ModuleVariablesInfo As CLS_ModuleVariablesInfo)
			Load(ModuleVariablesInfo)
		End Sub

		''' <summary>
		''' Returns whatever scalar the helper yields for the INSERT; any exception is caught,
		''' written to the console and turned into -1, so callers check for -1 instead of catching.
		''' </summary>
		Public Function Insert(ByVal ModuleVariablesInfo As CLS_ModuleVariablesInfo) As Integer
			Dim Result As Integer
			Try
				Result = SqlHelper.ExecuteScalar("INSERT INTO MODULE_VARIABLES(MODULE_NAME,VARIABLE_NAME,DESCRIPTION,TYPE,CREATE_DATE,MODE) VALUES (" & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.ModuleName)) & "," & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.VariableName)) & "," & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.Description)) & "," & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.Type)) & "," & Quoted(ModuleVariablesInfo.CreateDate) & "," & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.Mode)) & ")", [GLOBAL].CONFIG.WelraviaConnectionString)
				Return Result
			Catch ex As Exception
				Console.WriteLine("Error on " & ex.TargetSite.Name & " => " & ex.Message)
				Return -1
			End Try
		End Function

		''' <summary>
		''' The WHERE clause uses the same ModuleName and VariableName that SET writes, so this
		''' changes the other columns but never moves a row to a new key; when no row matches,
		''' nothing changes.
		''' </summary>
		Public Function Update(ByVal ModuleVariablesInfo As CLS_ModuleVariablesInfo) As Integer
			Dim Result As Integer
			Try
				Result = SqlHelper.ExecuteScalar("UPDATE MODULE_VARIABLES SET MODULE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.ModuleName)) & ",VARIABLE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.VariableName)) & ",DESCRIPTION= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.Description)) & ",TYPE= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.Type)) & ",CREATE_DATE= " & Quoted(ModuleVariablesInfo.CreateDate) & ", MODE=" & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.Mode)) & " WHERE MODULE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.ModuleName)) & " AND VARIABLE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.VariableName)) & "", [GLOBAL].CONFIG.WelraviaConnectionString)
				Return Result
			Catch ex As Exception
				Console.WriteLine("Error on " & ex.TargetSite.Name & " => " & ex.Message)
				Return -1
			End Try
		End Function

		Public Function Delete(ByVal ModuleVarianlesInfo As CLS_ModuleVariablesInfo) As Integer
			Dim Result As Integer
			Try
				' The appended SELECT @@ROWCOUNT makes the scalar the number of rows deleted, for
				' example 1 for an existing key and 0 for none, while -1 signals an error.
				Result = SqlHelper.ExecuteScalar("DELETE FROM MODULE_VARIABLES WHERE MODULE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVarianlesInfo.ModuleName)) & " AND VARIABLE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVarianlesInfo.VariableName)) & "; SELECT @@ROWCOUNT", [GLOBAL].CONFIG.WelraviaConnectionString)
				Return Result
			Catch ex As Exception
				Console.WriteLine("Error on " & ex.TargetSite.Name & " => " & ex.Message)
				Return -1
			End Try
		End Function

		''' <summary>
		''' Both overloads write a failure to the console and rethrow it, unlike the other methods,
		''' which return -1 or Nothing.
		''' </summary>
		Public Function GetSimpleHelpTable() As Data.DataTable
			Dim Result As DataTable = Nothing
			Try
				Result = SqlHelper.ExecuteDatatable("SELECT * FROM MODULE_VARIABLES", ConnectionString)
				Return Result
			Catch ex As Exception
				Console.WriteLine("Database error: " & ex.Message)
				Throw ex
			End Try
		End Function

		Public Function GetSimpleHelpTable(ByVal OptionType As String) As Data.DataTable
			Dim Result As DataTable = Nothing
			Try
				' Doubling single quotes keeps OptionType inside its literal, and the 1=1 term
				' lets the condition begin with AND.
				Result = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM MODULE_VARIABLES WHERE 1=1 AND TIPO='{0}'", Replace(OptionType, "'", "''")), ConnectionString)
				Return Result
			Catch ex As Exception
				Console.WriteLine("Database error: " & ex.Message)
				Throw ex
			End Try
		End Function


		''' <summary>
		''' Fills the given object in place from the first matching row only. With no row or a query
		''' error, every field keeps its earlier value; errors are written to the console and never
		''' reach the constructor's caller.
		''' </summary>
		Private Sub Load(ByVal ModuleVariablesInfo As CLS_ModuleVariablesInfo)
			Dim Table As DataTable
			Try
				Table = SqlHelper.ExecuteDatatable("SELECT * FROM MODULE_VARIABLES WHERE MODULE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.ModuleName)) & " AND VARIABLE_NAME= " & Quoted(Funciones.sqlEscape(ModuleVariablesInfo.VariableName)) & "", [GLOBAL].CONFIG.WelraviaConnectionString)
				If Not Table Is Nothing Then
					If Table.Rows.Count > 0 Then
						With ModuleVariablesInfo
							.ModuleName = Table.Rows(0)("MODULE_NAME").ToString.Trim()
							.VariableName = Table.Rows(0)("VARIABLE_NAME").ToString.Trim()
							.Description = Table.Rows(0)("DESCRIPTION").ToString.Trim()
							.Type = Table.Rows(0)("TYPE").ToString.Trim()
							If IsDBNull(Table.Rows(0)("CREATE_DATE")) = False Then
								.CreateDate = Table.Rows(0)("CREATE_DATE")
							End If
							.Mode = Table.Rows(0)("MODE").ToString.Trim()
						End With
					End If
				End If
			Catch ex As Exception
				Dim ErrorMessage As String
				ErrorMessage = "Error on " & ex.TargetSite.Name & " => " & ex.Message
				Console.WriteLine(ErrorMessage)
				Return
			End Try
		End Sub

		''' <summary>
		''' Returns Nothing when Var is Nothing, when no row matches or when anything throws;
		''' otherwise it returns one new object per row, in ORDER BY 1 order.
		''' </summary>
		Public Function findBy(ByVal Var As CLS_ModuleVariablesInfo) As CLS_ModuleVariablesInfo()
			Dim DefaultVar As CLS_ModuleVariablesInfo
			Dim Where As String = String.Empty
			Dim Result As CLS_ModuleVariablesInfo() = Nothing
			Try
				If Not Var Is Nothing Then
					' A field filters only when it differs from a freshly built object, with
					' strings compared after trimming and upper-casing, so a field left at its
					' default never filters. For example, with only ModuleName changed to SALES
					' the clause is " WHERE  MODULE_NAME = 'SALES' ", and with nothing changed
					' there is no WHERE and every row comes back.
					DefaultVar = New CLS_ModuleVariablesInfo
					' CreateDate is compared as a value and enters the quoted literal through the
					' default date-to-string conversion.
					If Var.CreateDate <> DefaultVar.CreateDate Then
						If Where.Trim = String.Empty Then
							Where &= " CREATE_DATE = '" & Var.CreateDate & "' "
						Else
							Where &= " AND CREATE_DATE = '" & Var.CreateDate & "' "
						End If
					End If
					' module name 
					If Var.ModuleName.Trim().ToUpper() <> DefaultVar.ModuleName.Trim().ToUpper() Then
						If Where.Trim = String.Empty Then
							Where &= " MODULE_NAME = '" & Replace(Var.ModuleName, "'", "''") & "' "
						Else
							Where &= " AND MODULE_NAME = '" & Replace(Var.ModuleName, "'", "''") & "' "
						End If
					End If
					If Var.Description.Trim().ToUpper() <> DefaultVar.Description.Trim().ToUpper() Then
						If Where.Trim = String.Empty Then
							Where &= " DESCRIPTION = '" & Replace(Var.Description, "'", "''") & "' "
						Else
							Where &= " AND DESCRIPTION = '" & Replace(Var.Description, "'", "''") & "' "
						End If
					End If
					If Var.Mode.Trim.ToUpper() <> DefaultVar.Mode.Trim.ToUpper() Then
						If Where.Trim = String.Empty Then
							Where &= " MODE = '" & Replace(Var.Mode, "'", "''") & "' "
						Else
							Where &= " AND MODE = '" & Replace(Var.Mode, "'", "''") & "' "
						End If
					End If
					If Var.VariableName.Trim.ToUpper() <> DefaultVar.VariableName.Trim.ToUpper() Then
						If Where.Trim = String.Empty Then
							Where &= " VARIABLE_NAME = '" & Replace(Var.VariableName, "'", "''") & "' "
						Else
							Where &= " AND VARIABLE_NAME = '" & Replace(Var.VariableName, "'", "''") & "' "
						End If
					End If
					If Var.Type.Trim.ToUpper() <> DefaultVar.Type.Trim().ToUpper() Then
						If Where.Trim = String.Empty Then
							Where &= " TYPE = '" & Replace(Var.Type, "'", "''") & "' "
						Else
							Where &= " AND TYPE = '" & Replace(Var.Type, "'", "''") & "' "
						End If
					End If
					If Where.Trim <> String.Empty Then
						Where = " WHERE " & Where
					End If
					Dim Table As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM MODULE_VARIABLES" & Where & " ORDER BY 1 ASC", [GLOBAL].CONFIG.WelraviaConnectionString)
					If Not Table Is Nothing Then
						If Table.Rows.Count > 0 Then
							' ReDim Result(-1) creates an empty array, and each row grows it by
							' one: length 0 becomes upper bound 0, that is length 1, and the new
							' last slot receives the row.
							ReDim Result(-1)
							For Each Row As DataRow In Table.Rows
								ReDim Preserve Result(Result.Length)
								Result(Result.Length - 1) = New CLS_ModuleVariablesInfo
								With Result(Result.Length - 1)
									.ModuleName = Row("MODULE_NAME").ToString.Trim()
									.VariableName = Row("VARIABLE_NAME").ToString.Trim()
									.Description = Row("DESCRIPTION").ToString.Trim()
									.Type = Row("TYPE").ToString.Trim()
									' A null CREATE_DATE leaves the new object's default date in
									' place.
									If IsDBNull(Row("CREATE_DATE")) = False Then
										.CreateDate = Row("CREATE_DATE")
									End If
									.Mode = Row("MODE").ToString.Trim()
								End With
							Next
						End If
					End If
				Else
					Console.WriteLine("For search you need to provide a setting object")
				End If
			Catch ex As Exception
				Console.WriteLine("Error on " & ex.TargetSite.Name & " => " & ex.Message)
			End Try
			Return Result
		End Function
	End Class
End Namespace
