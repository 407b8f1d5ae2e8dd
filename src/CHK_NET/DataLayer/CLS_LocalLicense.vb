Imports System.Globalization
Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects.CLS_LicenseInfo

Namespace CHK_NET.DataLayer
	''' <summary>
	''' Keeps the local license in DBMINETRA_CLIENT_INFO on the system connection. Every column
	''' there is stored as text from BusinessLayer.CLS_Encryption.Encrypt and read back through
	''' Decrypt. SaveDbMinetraLocal instead writes unencrypted values to dbminetra_local on the
	''' corporate connection.
	''' </summary>
	Public Class CLS_LocalLicense
		Public Function GetEntityObject() As EntityObjects.CLS_LocalLicenseInfo
			GetEntityObject = Nothing
			Try


				' All rows are fetched but only the first is mapped, so the table is treated as
				' holding one license record, which Save maintains.
				Dim dtUno As DataTable = SqlHelper.ExecuteDatatable("SELECT *  FROM DBMINETRA_CLIENT_INFO", [GLOBAL].CONFIG.SystemConnectionString)

				' A null table or an empty one both yield Nothing without an exception, the latter
				' because the function value was preset to Nothing.
				If dtUno Is Nothing Then Return Nothing

				If dtUno.Rows.Count > 0 Then
					GetEntityObject = QueryEntity(dtUno.Rows(0))

				End If
			Catch ex As Exception
				' Only the message survives the rethrow, so a failure inside QueryEntity arrives
				' here with both method prefixes nested in one text and the original exception
				' type lost.
				Dim ErrMsg As String = String.Format("clases_datos/CLS_LocalLicense.GetEntityObject() - Error: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

		''' <summary>
		''' Builds an entity by decrypting every column of the row; a null row gives Nothing.
		''' </summary>
		Private Function QueryEntity(row As DataRow) As EntityObjects.CLS_LocalLicenseInfo
			QueryEntity = Nothing

			Try

				If row IsNot Nothing Then
					Dim localLicenseInfo As New EntityObjects.CLS_LocalLicenseInfo

					With localLicenseInfo
						.ClientId = BusinessLayer.CLS_Encryption.Decrypt(row("CLIENT_ID").ToString)
						.ClientType = BusinessLayer.CLS_Encryption.Decrypt(row("CLIENT_TYPE").ToString)
						' The decrypted text must match "yyyy/MM/dd HH:mm:ss" exactly, the pattern
						' DateToStr writes, or ParseExact throws and the whole read fails.
						.ExpirationDate = StrToDate(BusinessLayer.CLS_Encryption.Decrypt(row("EXPIRATION_DATE").ToString))
						.LastVerification = StrToDate(BusinessLayer.CLS_Encryption.Decrypt(row("LAST_VERIFICATION").ToString))
						Try
							' IS_LIBRARY is the only column whose failure is swallowed, leaving
							' IsLibrary at its default. Writers store Encrypt of 1 or 0, so
							' CBool("1") gives True and CBool("0") gives False.
							.IsLibrary = CBool(BusinessLayer.CLS_Encryption.Decrypt(row("IS_LIBRARY").ToString))
						Catch ex As Exception
						End Try

						.LicenseCode = BusinessLayer.CLS_Encryption.Decrypt(row("LICENSE_CODE").ToString)
						.LicenseId = BusinessLayer.CLS_Encryption.Decrypt(row("LICENSE_ID").ToString)
						.LicenseStatus = BusinessLayer.CLS_Encryption.Decrypt(row("LICENSE_STATUS").ToString)
						.LicenseType = BusinessLayer.CLS_Encryption.Decrypt(row("LICENSE_TYPE").ToString)
						.MaxProjects = BusinessLayer.CLS_Encryption.Decrypt(row("MAX_PROJECTS").ToString)
						.MaxUsers = BusinessLayer.CLS_Encryption.Decrypt(row("MAX_USERS").ToString)
						.ProductVersion = BusinessLayer.CLS_Encryption.Decrypt(row("PROD_VERSION").ToString)
						.ProjectId = BusinessLayer.CLS_Encryption.Decrypt(row("PROJECT_ID").ToString)
						.ProjectName = BusinessLayer.CLS_Encryption.Decrypt(row("PROJECT_NAME").ToString)
					End With
					QueryEntity = localLicenseInfo
				End If
			Catch ex As Exception
				Dim ErrMsg As String = String.Format("clases_datos/CLS_LocalLicense.QueryEntity() - Error: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

		Private Function DateToStr(Value As DateTime) As String
			' Format(#3/5/2024 14:07:09#, ...) gives "2024/03/05 14:07:09". The "/" is the current
			' culture's date separator, as in StrToDate, so the round trip holds only when writer
			' and reader share that separator.
			DateToStr = Format(Value, "yyyy/MM/dd HH:mm:ss")
		End Function

		Private Function StrToDate(Value As String) As DateTime
			StrToDate = DateTime.ParseExact(Value, "yyyy/MM/dd HH:mm:ss", CultureInfo.CurrentCulture)
		End Function

		''' <summary>
		''' Builds the INSERT text for the entity rather than checking it, and returns an empty
		''' string for a null entity. The 14 column names and the 14 values below must stay in the
		''' same order, since they are paired only by position.
		''' </summary>
		Private Function ValidEntity(LicenseInfo As EntityObjects.CLS_LocalLicenseInfo) As String
			ValidEntity = String.Empty
			Try
				If LicenseInfo IsNot Nothing Then
					Dim sSQL As New StringBuilder

					With LicenseInfo
						sSQL.AppendLine(String.Format("INSERT INTO DBMINETRA_CLIENT_INFO({0}, {1}, {2},", "CLIENT_ID", "CLIENT_TYPE", "EXPIRATION_DATE"))
						sSQL.AppendLine(String.Format("{0}, {1}, {2},", "IS_LIBRARY", "LAST_VERIFICATION", "LICENSE_CODE"))
						sSQL.AppendLine(String.Format("{0}, {1}, {2},", "LICENSE_ID", "LICENSE_STATUS", "LICENSE_TYPE"))
						sSQL.AppendLine(String.Format("{0}, {1}, {2},", "MAX_PROJECTS", "MAX_USERS", "PROD_VERSION"))
						sSQL.AppendLine(String.Format("{0}, {1})", "PROJECT_ID", "PROJECT_NAME"))
						' Each value is encrypted and placed between single quotes. Dates pass
						' through DateToStr first so QueryEntity can parse them back after
						' decryption.
						sSQL.AppendLine(String.Format("VALUES('{0}', '{1}', '{2}',", BusinessLayer.CLS_Encryption.Encrypt(.ClientId), BusinessLayer.CLS_Encryption.Encrypt(.ClientType), BusinessLayer.CLS_Encryption.Encrypt(DateToStr(.ExpirationDate))))
						' IIf yields the Object 1 or 0, which becomes the IS_LIBRARY text that
						' CBool reads in QueryEntity.
						sSQL.AppendLine(String.Format("'{0}', '{1}', '{2}',", BusinessLayer.CLS_Encryption.Encrypt(IIf(.IsLibrary, 1, 0)), BusinessLayer.CLS_Encryption.Encrypt(DateToStr(.LastVerification)), BusinessLayer.CLS_Encryption.Encrypt(.LicenseCode)))
						sSQL.AppendLine(String.Format("'{0}', '{1}', '{2}',", BusinessLayer.CLS_Encryption.Encrypt(.LicenseId), BusinessLayer.CLS_Encryption.Encrypt(.LicenseStatus), BusinessLayer.CLS_Encryption.Encrypt(.LicenseType)))
						sSQL.AppendLine(String.Format("'{0}', '{1}', '{2}',", BusinessLayer.CLS_Encryption.Encrypt(.MaxProjects), BusinessLayer.CLS_Encryption.Encrypt(.MaxUsers), BusinessLayer.CLS_Encryption.Encrypt(.ProductVersion)))
						sSQL.AppendLine(String.Format("'{0}', '{1}')", BusinessLayer.CLS_Encryption.Encrypt(.ProjectId), BusinessLayer.CLS_Encryption.Encrypt(.ProjectName)))
						' The trailing empty line lets Save append this text after its DELETE
						' statement as a separate line.
						sSQL.AppendLine("")
						ValidEntity = sSQL.ToString
					End With

				End If
			Catch ex As Exception
				Dim ErrMsg As String = String.Format("clases_datos/CLS_LocalLicense.ValidEntity() - Error: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

		''' <summary>
		''' Runs the statement from ValidEntity and returns 1 once it has executed, ignoring the
		''' scalar result. For a null entity nothing runs and the Integer default 0 is returned.
		''' </summary>
		Public Function Insert(LocalLicenseInfo As EntityObjects.CLS_LocalLicenseInfo) As Integer
			Try
				If LocalLicenseInfo IsNot Nothing Then
					Dim sSQL As New StringBuilder
					With LocalLicenseInfo
						sSQL.Append(ValidEntity(LocalLicenseInfo))
						SqlHelper.ExecuteScalar(sSQL.ToString, [GLOBAL].CONFIG.SystemConnectionString)
						Insert = 1
					End With
				End If
			Catch ex As Exception
				Dim ErrMsg As String = String.Format("clases_datos/CLS_LocalLicense.Insert() - Error: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

		Public Function Update(LocalLicenseInfo As EntityObjects.CLS_LocalLicenseInfo) As Integer
			Try
				If LocalLicenseInfo IsNot Nothing Then
					Dim sSQL As New StringBuilder
					With LocalLicenseInfo
						' Every column, CLIENT_ID included, is rewritten. The WHERE clause
						' compares against the encrypted ClientId, so a row is found only when
						' Encrypt gives the same text for that id as when it was stored.
						sSQL.AppendLine(String.Format("UPDATE DBMINETRA_CLIENT_INFO SET {0} = '{1}',", "CLIENT_ID", BusinessLayer.CLS_Encryption.Encrypt(.ClientId)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "CLIENT_TYPE", BusinessLayer.CLS_Encryption.Encrypt(.ClientType)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "EXPIRATION_DATE", BusinessLayer.CLS_Encryption.Encrypt((DateToStr(.ExpirationDate)))))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "IS_LIBRARY", BusinessLayer.CLS_Encryption.Encrypt(IIf(.IsLibrary, 1, 0))))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "LAST_VERIFICATION", BusinessLayer.CLS_Encryption.Encrypt(DateToStr(.LastVerification))))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "LICENSE_CODE", BusinessLayer.CLS_Encryption.Encrypt(.LicenseCode)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "LICENSE_ID", BusinessLayer.CLS_Encryption.Encrypt(.LicenseId)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "LICENSE_STATUS", BusinessLayer.CLS_Encryption.Encrypt(.LicenseStatus)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "LICENSE_TYPE", BusinessLayer.CLS_Encryption.Encrypt(.LicenseType)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "MAX_PROJECTS", BusinessLayer.CLS_Encryption.Encrypt(.MaxProjects)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "MAX_USERS", BusinessLayer.CLS_Encryption.Encrypt(.MaxUsers)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "PROD_VERSION", BusinessLayer.CLS_Encryption.Encrypt(.ProductVersion)))
						sSQL.AppendLine(String.Format("{0} = '{1}',", "PROJECT_ID", BusinessLayer.CLS_Encryption.Encrypt(.ProjectId)))
						sSQL.AppendLine(String.Format("{0} = '{1}'", "PROJECT_NAME", BusinessLayer.CLS_Encryption.Encrypt(.ProjectName)))
						sSQL.AppendLine(String.Format("WHERE {0} = '{1}'", "CLIENT_ID", BusinessLayer.CLS_Encryption.Encrypt(.ClientId)))
						' With SELECT @@ROWCOUNT appended, the batch's scalar is the number of
						' rows the UPDATE changed, so 0 means no stored row matched the client id.
						sSQL.AppendLine("SELECT @@ROWCOUNT")
						Update = SqlHelper.ExecuteScalar(sSQL.ToString, [GLOBAL].CONFIG.SystemConnectionString)
					End With
				End If
			Catch ex As Exception
				Dim ErrMsg As String = String.Format("clases_datos/CLS_LocalLicense.Update() - Error: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

		''' <summary>
		''' Deletes every row and inserts the entity in one batch, keeping the single-row layout
		''' that GetEntityObject reads. The result is ProjectId converted to Integer, not a row
		''' count. A null entity gives an empty insert text, so the delete alone runs and reading
		''' ProjectId then raises the Save error.
		''' </summary>
		Public Function Save(LocalLicenseInfo As EntityObjects.CLS_LocalLicenseInfo) As Integer
			Try
				Dim builder As New StringBuilder("DELETE FROM DBMINETRA_CLIENT_INFO;")

				builder.AppendLine()
				builder.AppendLine(ValidEntity(LocalLicenseInfo))
				SqlHelper.ExecuteScalar(builder.ToString, [GLOBAL].CONFIG.SystemConnectionString)
				Return LocalLicenseInfo.ProjectId
			Catch ex As Exception
				Dim ErrMsg As String = String.Format("clases_datos/CLS_LocalLicense.Save() - Error: {0}", ex.Message)
				Console.WriteLine(ErrMsg)
				Throw New Exception(ErrMsg)
			End Try
		End Function

		Public Function SaveDbMinetraLocal(LicenseInfo As EntityObjects.CLS_LicenseInfo) As Integer
			Try
				Dim sSQL As New StringBuilder

				' The serial key is escaped by doubling single quotes. The same escaped key is
				' used by the delete and the insert, so saving a key again replaces its earlier
				' row instead of adding another.
				sSQL.AppendFormat("DELETE FROM dbminetra_local WHERE clientid = '{0}';", Replace(LicenseInfo.SerialKey, "'", "''"))
				sSQL.Append("INSERT INTO dbminetra_local ( project_id, clientid, maxprojects, maxusers, expirationdate ) ")
				sSQL.Append("VALUES (")
				' project_id is written as the constant 0 for every row.
				sSQL.Append(" 0,")
				sSQL.AppendFormat(" '{0}',", Replace(LicenseInfo.SerialKey, "'", "''"))
				' The maxima are written as quoted text, leaving any conversion to the column
				' types of dbminetra_local.
				sSQL.AppendFormat(" '{0}',", LicenseInfo.MaximumProjects)
				sSQL.AppendFormat(" '{0}',", LicenseInfo.MaximumUsers)
				Dim dtTime As DateTime
				dtTime = LicenseInfo.ExpirationDate
				' This table takes a dash-separated, unencrypted date, unlike the slash pattern
				' and encryption used for DBMINETRA_CLIENT_INFO.
				sSQL.AppendFormat(" '{0}'", dtTime.ToString("yyyy-MM-dd HH:mm:ss"))
				sSQL.Append(" );")

				Return SqlHelper.ExecuteScalar(sSQL.ToString, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)
			Catch ex As Exception
				' Unlike the other methods, this one writes no console message before rethrowing.
				Throw New Exception(String.Format("clases_datos/CLS_LocalLicense.SaveDbMinetraLocal() - Error: {0}", ex.Message))
			End Try
		End Function

	End Class
End Namespace
