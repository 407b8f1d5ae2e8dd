' Maps rows of the system table to CLS_SystemInfo objects and writes them back through SQL text
' built at run time. The three GetEntityObject overloads share one path: the Id and Code lookups
' run a SELECT through SQL.SQLDisconectedSchema.ExecuteDatatable and hand the first row to the
' DataRow overload. Insert and Update take their SQL from GetInsertScript or GetUpdateScript,
' append a trailing query and read its single scalar. Every string value is embedded with
' apostrophes doubled. Every method reports a failure by printing it to the console and throwing a
' new Exception that carries the method name and the original message.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects

Namespace ABCP.DataLayer

    Public Class CLS_System

        ''' <summary>
        ''' Returns Nothing for a Nothing row instead of throwing. A DBNull text column becomes an
        ''' empty string through ToString before it is trimmed.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_SystemInfo
            Dim ReturnValue As CLS_SystemInfo = Nothing
            Try
                If Row IsNot Nothing Then
                    Dim SystemInfo As New CLS_SystemInfo
                    With SystemInfo

                        .Code = Row(CLS_SystemInfo.Attributes.Code).ToString.Trim

                        .Description = Row(CLS_SystemInfo.Attributes.Description).ToString.Trim

                        .WorkingPath = Row(CLS_SystemInfo.Attributes.WorkingPath).ToString.Trim

                        ' Unlike the three text columns, Id is assigned as the column's own value,
                        ' without ToString or Trim.
                        .Id = Row(CLS_SystemInfo.Attributes.Id)

                    End With
                    ReturnValue = SystemInfo
                End If

            Catch ex As Exception
                Dim ErrorText As String = String.Format("Error CLS_SystemInfo.GetEntityObject({0})", ex.Message)
                Console.WriteLine(ErrorText)
                ' Only the message survives into the new exception, so callers see a plain
                ' Exception whose text names this method.
                Throw New Exception(ErrorText)

            End Try
            Return ReturnValue
        End Function

        Public Function GetEntityObject(ByVal Id As Integer) As CLS_SystemInfo
            Dim ReturnValue As CLS_SystemInfo = Nothing
            Try
                ' The Id is placed unquoted, so Id 7 filters with the Id column equal to 7. Only
                ' the first returned row is mapped, and Nothing is returned when the table is
                ' Nothing or has no rows.
                Dim dt As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM " & CLS_SystemInfo.Attributes.EntityClass & " WHERE {0}={1}", CLS_SystemInfo.Attributes.Id, Id), PassConnectionString)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        ReturnValue = GetEntityObject(dt.Rows(0))

                    End If
                End If

            Catch ex As Exception
                Dim ErrorText As String = String.Format("Error CLS_SystemInfo.GetEntityObject({0})", ex.Message)
                Console.WriteLine(ErrorText)
                Throw New Exception(ErrorText)
            End Try
            Return ReturnValue
        End Function

        Public Function GetEntityObject(ByVal Code As String) As CLS_SystemInfo
            Dim ReturnValue As CLS_SystemInfo = Nothing
            Try
                ' Apostrophes in Code are doubled before the value is quoted, so a code of A'B is
                ' matched as 'A''B'.
                Dim dt As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM " & CLS_SystemInfo.Attributes.EntityClass & " WHERE {0}='{1}'", CLS_SystemInfo.Attributes.Code, Replace(Code, "'", "''")), PassConnectionString)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        ReturnValue = GetEntityObject(dt.Rows(0))

                    End If
                End If

            Catch ex As Exception
                Dim ErrorText As String = String.Format("Error CLS_SystemInfo.GetEntityObject({0})", ex.Message)
                Console.WriteLine(ErrorText)
                Throw New Exception(ErrorText)
            End Try
            Return ReturnValue
        End Function

        Public Function GetInsertScript(ByVal SystemInfo As CLS_SystemInfo) As String
            Dim ReturnValue As String
            Try
                If SystemInfo IsNot Nothing Then
                    Dim sb As New System.Text.StringBuilder
                    ' The insert runs only when no row already holds the same Code, so adding an
                    ' existing Code through this script adds no row. Id is left out of the column
                    ' list.
                    sb.AppendLine(String.Format("IF NOT EXISTS (SELECT {0} FROM " & CLS_SystemInfo.Attributes.EntityClass & " WHERE {0}='{1}')", CLS_SystemInfo.Attributes.Code, Replace(SystemInfo.Code, "'", "''")))
                    sb.AppendLine(String.Format("INSERT INTO " & CLS_SystemInfo.Attributes.EntityClass & " ({0},{1},{2})", CLS_SystemInfo.Attributes.Code, CLS_SystemInfo.Attributes.Description, CLS_SystemInfo.Attributes.WorkingPath))
                    ' The last line uses Append rather than AppendLine, so the script has no
                    ' trailing line break and Insert can join another statement after a semicolon.
                    sb.Append(String.Format("VALUES ('{0}','{1}','{2}')", Replace(SystemInfo.Code, "'", "''"), Replace(SystemInfo.Description, "'", "''"), Replace(SystemInfo.WorkingPath, "'", "''")))

                    ReturnValue = sb.ToString
                Else
                    Throw New Exception("Null SystemInfo object")
                End If
            Catch ex As Exception
                Dim ErrorText As String = String.Format("CLS_System.GetInsertScript({0})", ex.Message)
                Console.WriteLine(ErrorText)
                Throw New Exception(ErrorText)

            End Try
            Return ReturnValue
        End Function

        Public Function GetUpdateScript(ByVal SystemInfo As CLS_SystemInfo) As String
            Dim ReturnValue As String

            Try
                If SystemInfo IsNot Nothing Then

                    Dim sb As New StringBuilder
                    ' With Code X, Description D, WorkingPath P and Id 5, the built text sets the
                    ' Code column to 'X', Description to 'D' and WorkingPath to 'P', and filters
                    ' on Id equal to 5.
                    sb.Append(String.Format("UPDATE " & CLS_SystemInfo.Attributes.EntityClass & " SET {0}='{1}'", CLS_SystemInfo.Attributes.Code, Replace(SystemInfo.Code, "'", "''")))
                    sb.Append(String.Format(",{0}='{1}'", CLS_SystemInfo.Attributes.Description, Replace(SystemInfo.Description, "'", "''")))
                    sb.Append(String.Format(",{0}='{1}'", CLS_SystemInfo.Attributes.WorkingPath, Replace(SystemInfo.WorkingPath, "'", "''")))
                    ' Id is the only filter, so every listed column, Code included, is overwritten
                    ' on the row with that Id.
                    sb.Append(String.Format(" WHERE {0}={1}", CLS_SystemInfo.Attributes.Id, SystemInfo.Id))

                    ReturnValue = sb.ToString
                Else
                    Throw New Exception("Null SystemInfo object")
                End If
            Catch ex As Exception
                Dim ErrorText As String = String.Format("CLS_System.GetUpdateScript({0})", ex.Message)
                Console.WriteLine(ErrorText)
                Throw New Exception(ErrorText)

            End Try
            Return ReturnValue
        End Function

        Public Function Insert(ByVal SystemInfo As CLS_SystemInfo) As Integer
            Dim ReturnValue As Integer
            Try
                If SystemInfo IsNot Nothing Then
                    ' The insert script and the identity script run as one batch, and the scalar
                    ' that batch returns becomes the result.
                    Dim id As Integer = SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("{0};{1}", GetInsertScript(SystemInfo), EntityObjects.DataServices.SQLServerGetIdenttyScript), PassConnectionString)
                    ReturnValue = id

                Else
                    Throw New Exception("Null SystemInfo object")
                End If
            Catch ex As Exception
                Dim ErrorText As String = String.Format("CLS_Systeminfo.Insert({0})", ex.Message)
                Console.WriteLine(ErrorText)
                Throw New Exception(ErrorText)

            End Try
            Return ReturnValue
        End Function

        Public Function Update(ByVal SystemInfo As CLS_SystemInfo) As Integer
            Dim ReturnValue As Integer
            Try

                ' SELECT @@ROWCOUNT returns the number of rows the UPDATE touched, so the result
                ' is a row count (0 when no row has that Id), not an identifier. A Nothing
                ' argument fails inside GetUpdateScript, and the caller gets the message
                ' CLS_SystemInfo.Update(CLS_System.GetUpdateScript(Null SystemInfo object)).
                Dim id As Integer = SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("{0};{1}", GetUpdateScript(SystemInfo), "SELECT @@ROWCOUNT"), PassConnectionString)
                ReturnValue = id

            Catch ex As Exception
                Dim ErrorText As String = String.Format("CLS_SystemInfo.Update({0})", ex.Message)
                Console.WriteLine(ErrorText)
                Throw New Exception(ErrorText)

            End Try
            Return ReturnValue
        End Function

    End Class

End Namespace
