' Maps hotel configuration records kept in the CRM_Hotels book to CLS_HotelInfo objects and back.
' Insert and Update turn an entity into a list of field, value and type entries and hand it to the
' eBOOK book functions. FindBy builds a WHERE clause against the book's header table and converts
' each returned row through GetEntityObject. GetSimpleHelpTable reads only the name and
' description columns. Every method writes any failure message to the console and rethrows it as a
' plain Exception that carries only that message.
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.CustomConverters
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Text

Namespace CRM.DataLayer
Public Class CLS_HotelDAL


	''' <summary>
	''' Key passed to the eBOOK functions, which resolve it to the physical header table through
	''' GetHeaderTableName.
	''' </summary>
	Public Const BookName As String = "CRM_Hotels"

	''' <summary>
	''' Column names shared by GetEntityObject, Insert, Update and FindBy, so renaming one constant
	''' changes reading, writing and searching together; the stats type lives in the column TypTab.
	''' </summary>
	Public Const CodeField As String = "Code"
	Public Const NameField As String = "Name"
	Public Const DescriptionField As String = "Description"
	Public Const ServerField As String = "Server"
	Public Const PortField As String = "Port"
	Public Const StatsTypeField As String = "TypTab"
	Public Const EmailHotelAdminField As String = "EmailHotelAdmin"


	''' <summary>
	''' Returns Nothing for a Nothing row. Text columns are trimmed, and a DBNull there becomes an
	''' empty string through ToString. Id and Port keep their defaults when DBNull. The row must
	''' carry every column named here, or the lookup error is rethrown.
	''' </summary>
	Public Shared Function GetEntityObject(ByVal Row As DataRow) As CLS_HotelInfo
		Dim Entity As CLS_HotelInfo = Nothing
		Try
			If (Row IsNot Nothing) Then
				Dim ObjectEntity As New CLS_HotelInfo
				With ObjectEntity
					.Code = Row(CodeField).ToString().Trim()
					.Description = Row(DescriptionField).ToString().Trim()
					If (Not IsDBNull(Row(NameOf(CLS_HotelInfo.Id)))) Then
						.Id = CLng(Row(NameOf(CLS_HotelInfo.Id)))
					End If

					.Name = Row(NameField).ToString().Trim()

					If (Not IsDBNull(Row(PortField))) Then
						.Port = CInt(Row(PortField))
					End If

					If (Not String.IsNullOrEmpty(Row(StatsTypeField).ToString().Trim())) Then
						' Converting the column value to Char keeps only its first character, so a
						' stored "AB" yields 'A'.
						.StatType = CType(Row(StatsTypeField), System.Char)
					End If

					.Server = Row(ServerField).ToString().Trim()
					.EmailHotelAdministrator = Row(EmailHotelAdminField).ToString().Trim()
				End With
				Entity = ObjectEntity
			End If
		Catch ex As Exception
			Dim errormsg = $"{ex.Message}"
			Console.WriteLine(errormsg)
			Throw New Exception(errormsg)
		End Try
		Return Entity
	End Function

	''' <summary>
	''' Code is sent as the key field; Port and StatType are sent as text. Id is not part of the
	''' list. The returned integer is whatever InsertinBook reports.
	''' </summary>
	Public Shared Function Insert(ByVal HotelConfig As CLS_HotelInfo) As Integer
		Dim Result As Integer
		Dim ListOfValues As List(Of CLS_FieldValues)
		Dim HalfEntity As CLS_HotelInfo
		Try
			If (HotelConfig IsNot Nothing) Then
				ListOfValues = New List(Of CLS_FieldValues)

				HalfEntity = HotelConfig
				With HalfEntity
					ListOfValues.Add(New CLS_FieldValues(CodeField, .Code, ModEnums.FieldType.Clave))
					ListOfValues.Add(New CLS_FieldValues(NameField, .Name, ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(DescriptionField, .Description, ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(ServerField, .Server, ModEnums.FieldType.Texto))
					' An unset Port is sent as "0".
					ListOfValues.Add(New CLS_FieldValues(PortField, CStr(.Port), ModEnums.FieldType.Numero))
					ListOfValues.Add(New CLS_FieldValues(StatsTypeField, CStr(.StatType), ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(EmailHotelAdminField, .EmailHotelAdministrator, ModEnums.FieldType.Texto))
				End With
				Result = eBOOK.DataLayer.Functions.InsertinBook(BookName, ListOfValues, Nothing)
			Else
				Throw New Exception($"El objeto HotelConfig es invalido")
			End If
		Catch ex As Exception
			Dim errormsg = $"{ex.Message}"
			Console.WriteLine(errormsg)
			Throw New Exception(errormsg)
		End Try
		Return Result
	End Function


	''' <summary>
	''' Requires a non-zero Id. Id goes both into the field list and into the separate argument that
	''' UpdateinBook receives.
	''' </summary>
	Public Shared Function Update(ByVal HotelConfig As CLS_HotelInfo) As Integer
		Dim Result As Integer
		Dim ListOfValues As List(Of CLS_FieldValues)
		Dim HalfEntity As CLS_HotelInfo
		Try
			If (HotelConfig IsNot Nothing AndAlso
				HotelConfig.Id <> 0) Then
				ListOfValues = New List(Of CLS_FieldValues)
				HalfEntity = HotelConfig
				With HalfEntity
					ListOfValues.Add(New CLS_FieldValues(NameOf(CLS_HotelInfo.Id), CStr(.Id), ModEnums.FieldType.Numero))
					ListOfValues.Add(New CLS_FieldValues(CodeField, .Code, ModEnums.FieldType.Clave))
					ListOfValues.Add(New CLS_FieldValues(NameField, .Name, ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(DescriptionField, .Description, ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(ServerField, .Server, ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(PortField, CStr(.Port), ModEnums.FieldType.Numero))
					ListOfValues.Add(New CLS_FieldValues(StatsTypeField, CStr(.StatType), ModEnums.FieldType.Texto))
					ListOfValues.Add(New CLS_FieldValues(EmailHotelAdminField, .EmailHotelAdministrator, ModEnums.FieldType.Texto))
				End With
				Result = eBOOK.DataLayer.Functions.UpdateinBook(BookName, ListOfValues, Nothing, HotelConfig.Id)
			Else
				Throw New Exception($"El objeto HotelConfig es invalido")
			End If
		Catch ex As Exception
			Dim errormsg = $"{ex.Message}"
			Console.WriteLine(errormsg)
			Throw New Exception(errormsg)
		End Try
		Return Result
	End Function


	Public Shared Function FindBy(ByVal HotelConfig As CLS_HotelInfo) As List(Of CLS_HotelInfo)
		Dim result As List(Of CLS_HotelInfo) = Nothing
		Try
			If HotelConfig IsNot Nothing Then
				Dim ObjectEntity As New CLS_HotelInfo
				Dim SQLqueryBuilder As New StringBuilder()
				Dim Parameters As New List(Of SqlParameter)
				Dim tmp As CLS_HotelInfo
				Dim Values As CLS_HotelInfo
				Values = HotelConfig
				tmp = ObjectEntity

				If Values.Code = tmp.Code Then
					'No se incluye criterio, Hay que buscar con todos lo objetos
				Else
					' The builder is still empty at this first check, so no AND is added; every
					' block repeats the check so that any subset of criteria joins correctly.
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @Code + '%'", CodeField))
					Parameters.Add(New SqlParameter("@Code", If(Values.Code, String.Empty)))
				End If

				If Values.Description <> tmp.Description Then
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @Description + '%'", DescriptionField))
					Parameters.Add(New SqlParameter("@Description", If(Values.Description, String.Empty)))
				End If

				If (Values.Id <> tmp.Id) Then
					If (Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim())) Then
						SQLqueryBuilder.Append(" AND ")
					End If

					' Id is written into the SQL text as a number rather than passed as a
					' parameter.
					SQLqueryBuilder.Append(String.Format(NameOf(CLS_HotelInfo.Id) & " = {0}", Values.Id))
				End If

				If Values.Name <> tmp.Name Then
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @Name + '%'", NameField))
					Parameters.Add(New SqlParameter("@Name", If(Values.Name, String.Empty)))
				End If

				If Values.Port <> tmp.Port Then
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					' Port and StatType are matched as text with LIKE, so Port 80 also matches
					' 8080 or 1800.
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @Port + '%'", PortField))
					Parameters.Add(New SqlParameter("@Port", CStr(Values.Port)))
				End If

				If Values.StatType <> tmp.StatType Then
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @StatType + '%'", StatsTypeField))
					Parameters.Add(New SqlParameter("@StatType", CStr(Values.StatType)))
				End If


				' Server and email are trimmed and compared without case, so a value that differs
				' from the default only in case or whitespace adds no criterion. Both the search
				' object and the default object must hold non-Nothing strings here for Trim to
				' succeed.
				If Values.Server.Trim().ToUpper() <> tmp.Server.Trim().ToUpper() Then
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @Server + '%'", ServerField))
					Parameters.Add(New SqlParameter("@Server", If(Values.Server, String.Empty)))
				End If

				If Values.EmailHotelAdministrator.Trim().ToUpper() <> tmp.EmailHotelAdministrator.Trim().ToUpper() Then
					If Not String.IsNullOrEmpty(SQLqueryBuilder.ToString().Trim()) Then SQLqueryBuilder.Append(" AND ")
					SQLqueryBuilder.Append(String.Format("{0} LIKE '%' + @EmailHotelAdmin + '%'", EmailHotelAdminField))
					Parameters.Add(New SqlParameter("@EmailHotelAdmin", If(Values.EmailHotelAdministrator, String.Empty)))
				End If

				' Adds AND only after existing criteria, so DTELEMIN=0 always closes the clause
				' and is the whole clause when nothing else was set.
				If String.IsNullOrEmpty(SQLqueryBuilder.ToString()) = False Then
					SQLqueryBuilder.Append(" AND ")
				End If

				SQLqueryBuilder.Append("DTELEMIN=0 ")
				Dim Tabla As New DataTable()
				' SELECT * must return every column GetEntityObject reads for the conversion loop
				' below to work.
				Using Connection As New SqlConnection(CONFIG.SystemConnectionString)
					Using Command As New SqlCommand(String.Format(
													"Select * from {0} where {1}",
													eBOOK.DataLayer.Functions.GetHeaderTableName(BookName),
													SQLqueryBuilder.ToString()), Connection)
						Command.Parameters.AddRange(Parameters.ToArray())
						Using Adapter As New SqlDataAdapter(Command)
							Adapter.Fill(Tabla)
						End Using
					End Using
				End Using
				' With zero rows, result stays Nothing.
				If Tabla IsNot Nothing AndAlso Tabla.Rows.Count > 0 Then
					Dim ListofEntities As New List(Of CLS_HotelInfo)
					Dim row As DataRow
					For Each row In Tabla.Rows
						ListofEntities.Add(GetEntityObject(row))
					Next
					result = ListofEntities
				End If
			Else
				Throw New Exception($"El objeto HotelConfig es invalido")
			End If
		Catch ex As Exception
			Dim errormsg = $"{ex.Message}"
			Console.WriteLine(errormsg)
			Throw New Exception(errormsg)
		End Try
		Return result
	End Function

	''' <summary>
	''' Fails early with a message when the book name does not resolve to a table. Otherwise it
	''' returns Name and Description for every row, with no DTELEMIN filter.
	''' </summary>
	Public Shared Function GetSimpleHelpTable() As DataTable
		Dim Result As DataTable
		Dim TableHeaderName As String 'header table
		Try
			TableHeaderName = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)
			If String.IsNullOrEmpty(TableHeaderName) Then Throw New Exception($"El libro con nombre: {BookName} no existe, validar el nombre")
			Result = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select {0}, " & DescriptionField & " from {1}", NameField, TableHeaderName), CONFIG.SystemConnectionString)
		Catch ex As Exception
			Dim errormsg = $"{ex.Message}"
			Console.WriteLine(errormsg)
			Throw New Exception(errormsg)
		End Try
		Return Result
	End Function

End Class
End Namespace
