' Maps one row of TB_FILES_VIRTUAL_CONF onto a plain object and moves it to and from the database
' through SqlHelper, using the system connection string. Constructing with an Id calls Load, which
' copies the matching row into the properties. Insert and Update run SQL text that GetInsertScript
' and GetUpdateScript build from the current property values. FindBy is a query by example: each
' property of the sample that differs from a freshly constructed instance becomes an equality
' filter, and each matching row is then reloaded through the Id constructor.
Option Explicit On

Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports Oracle.ManagedDataAccess.Client
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports Microsoft.VisualBasic
Imports System.Data
Namespace eBOOK.DataLayer
    Public Class CLS_FileVirtualConf
#Region "---------- FIELDS ----------"
        ''' <summary>
        ''' Id holds the ID_TB_FILES_VIRTUAL_CONF key. The insert script never writes it; Load reads
        ''' it and the update script uses it in its WHERE clause.
        ''' </summary>
        Public Property Id As Integer
        Public Property Cve_Bloq As Integer
        Public Property Id_Doc As Integer
        ''' <summary>
        ''' Text properties start as empty strings rather than Nothing, so the Trim and ToUpper
        ''' calls in FindBy work on a new instance and blank text counts as "no filter".
        ''' </summary>
        Public Property Hoja_Trabajo As String = String.Empty
        Public Property Des_Bloq As String = String.Empty
        ''' <summary>
        ''' Ult_Import defaults to the moment of construction, so an object saved without setting it
        ''' records that time. FindBy never filters on this column.
        ''' </summary>
        Public Property Ult_Import As DateTime = Now
        Public Property Ult_Archivo As String = String.Empty
        Public Property Inc_Col As String = String.Empty
        Public Property Nom_Col As String = String.Empty
        Public Property Tip_Col As String = String.Empty
        Public Property Key_Col As String = String.Empty
        Public Property Org_Col As String = String.Empty
#End Region

#Region "------------ Constructors --------------"
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Constructor invocado cuando es necesario cargar los atributos de la clase
        ''' </summary>
        Sub New(ByVal Id As Integer)
            ' Fills the properties from the row with this key. When no row matches, the object
            ' keeps its defaults, including Id = 0.
            Load(Id)
        End Sub
#End Region

#Region "----------- FUNCTIONS -------------"

        ''' <summary>
        ''' Only the first returned row is used. Numeric and date columns are assigned only when not
        ''' DBNull, so a null leaves the default. Text columns go through ToString, which turns
        ''' DBNull into an empty string, and are then trimmed. Id is taken from the row itself, not
        ''' from the argument.
        ''' </summary>
        Private Sub Load(ByVal Id As Integer)
            Dim DatT As DataTable = Nothing
            Dim DatA As DataRow = Nothing
            Try
                DatT = SqlHelper.ExecuteDatatable("SELECT * FROM TB_FILES_VIRTUAL_CONF WHERE ID_TB_FILES_VIRTUAL_CONF= " & Id & "", [GLOBAL].CONFIG.SystemConnectionString)
                If DatT IsNot Nothing Then
                    If DatT.Rows.Count > 0 Then
                        DatA = DatT.Rows(0)
                        If Not IsDBNull(DatA("CVE_BLOQ")) Then
                            Cve_Bloq = DatA("CVE_BLOQ")
                        End If
                        Des_Bloq = DatA("DES_BLOQ").ToString.Trim
                        Hoja_Trabajo = DatA("HOJA_TRABAJO").ToString.Trim
                        If Not IsDBNull(DatA("ID_TB_FILES_VIRTUAL_CONF")) Then
                            Me.Id = CInt(DatA("ID_TB_FILES_VIRTUAL_CONF"))
                        End If
                        If Not IsDBNull(DatA("ID_DOCUMENTO")) Then
                            Id_Doc = CInt(DatA("ID_DOCUMENTO"))
                        End If
                        Inc_Col = DatA("INC_COL").ToString.Trim
                        Key_Col = DatA("KEY_COL").ToString.Trim
                        Nom_Col = DatA("NOM_COL").ToString.Trim
                        Org_Col = DatA("ORIGINATOR_COL").ToString.Trim
                        Tip_Col = DatA("TIP_COL").ToString.Trim
                        Ult_Archivo = DatA("ULT_ARCHIVO").ToString.Trim
                        If Not IsDBNull(DatA("ULT_IMPORT")) Then
                            Ult_Import = DatA("ULT_IMPORT")
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The original exception is replaced by a plain Exception whose message prefixes
                ' the original one, so callers see only Exception from here and the message text.
                Dim msg = "Hubo un error al ejecutar el Metodo Load de la Clase FileVirtualConf. " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the insert script and a second SELECT in the same batch. The returned scalar is
        ''' converted to Integer and handed back as the new row's key.
        ''' </summary>
        Function Insert() As Integer
            Dim X As Integer
            Try
                X = SqlHelper.ExecuteScalar(GetInsertScript() & "; SELECT @@IDENTITY", [GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg = "Hubo un error al ejecutar el Metodo Insert de la Clase FileVirtualConf. " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return X
        End Function

        ''' <summary>
        ''' Builds the INSERT text without the Id column, so the key is left to the database. Every
        ''' value, numbers included, is wrapped in single quotes, and embedded quotes in text are
        ''' doubled: Des_Bloq = Bloq 'A' becomes 'Bloq ''A'''. Ult_Import is written as text in
        ''' yyyy-MM-dd HH:mm:ss form.
        ''' </summary>
        Public Function GetInsertScript() As String
            Dim StrSQL As String
            Try
                StrSQL = "INSERT INTO TB_FILES_VIRTUAL_CONF (CVE_BLOQ, ID_DOCUMENTO, HOJA_TRABAJO, DES_BLOQ, ULT_IMPORT, ULT_ARCHIVO, INC_COL, NOM_COL, TIP_COL, KEY_COL, ORIGINATOR_COL ) VALUES " +
                    "('" + CStr(Cve_Bloq) + "'," +
                    "'" + CStr(Id_Doc) + "'," +
                    "'" + Replace(Hoja_Trabajo, "'", "''") + "'," +
                    "'" + Replace(Des_Bloq, "'", "''") + "'," +
                    "'" + Format(Ult_Import, "yyyy-MM-dd HH:mm:ss") + "'," +
                    "'" + Replace(Ult_Archivo, "'", "''") + "'," +
                    "'" + Replace(Inc_Col, "'", "''") + "'," +
                    "'" + Replace(Nom_Col, "'", "''") + "'," +
                    "'" + Replace(Tip_Col, "'", "''") + "'," +
                    "'" + Replace(Key_Col, "'", "''") + "'," +
                    "'" + Replace(Org_Col, "'", "''") + "')"
            Catch ex As Exception
                Dim msg = "Hubo un error al ejecutar el Metodo GetInsertScript de la Clase FileVirtualConf. " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return StrSQL
        End Function


        ''' <summary>
        ''' Builds an UPDATE that rewrites every column except the key from the current properties.
        ''' The WHERE clause uses the absolute value of Id, so Id = -7 targets row 7, and an object
        ''' never loaded targets key 0.
        ''' </summary>
        Public Function GetUpdateScript() As String
            Dim StrSQL As String
            Try
                ' Unlike the insert, numbers here are unquoted and text passes through SqlQuote.
                StrSQL = "UPDATE TB_FILES_VIRTUAL_CONF SET" +
                    " CVE_BLOQ = " + CStr(Cve_Bloq) + "," +
                    " ID_DOCUMENTO = " + CStr(Id_Doc) + "," +
                    " HOJA_TRABAJO = " + SqlQuote(Hoja_Trabajo) + "," +
                    " DES_BLOQ = " + SqlQuote(Des_Bloq) + "," +
                    " ULT_IMPORT = '" + Format(Ult_Import, "yyyy-MM-dd HH:mm:ss") + "'," +
                    " ULT_ARCHIVO = " + SqlQuote(Ult_Archivo) + "," +
                    " INC_COL = " + SqlQuote(Inc_Col) + "," +
                    " NOM_COL = " + SqlQuote(Nom_Col) + "," +
                    " TIP_COL = " + SqlQuote(Tip_Col) + "," +
                    " KEY_COL = " + SqlQuote(Key_Col) + "," +
                    " ORIGINATOR_COL = " + SqlQuote(Org_Col) +
                    " WHERE ID_TB_FILES_VIRTUAL_CONF = " + CStr(Math.Abs(Id)) + ""
            Catch ex As Exception
                Dim msg = "Hubo un error al ejecutar el Metodo GetUpdateScript de la Clase FileVirtualConf. " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return StrSQL
        End Function

        ''' <summary>
        ''' Runs the update script and a row-count query in one batch. The returned Integer is the
        ''' number of rows changed, so 0 tells the caller that no row had that key.
        ''' </summary>
        Public Function Update() As Integer
            Dim X As Integer
            Try
                X = SqlHelper.ExecuteScalar(GetUpdateScript() + "; SELECT @@ROWCOUNT", [GLOBAL].CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg = "Hubo un error al ejecutar el Metodo Update de la Clase FileVirtualConf. " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return X
        End Function

        ''' <summary>
        ''' Returns Nothing rather than an empty list when no row matches, so callers must check for
        ''' Nothing before iterating. A Nothing argument throws.
        ''' </summary>
        Public Shared Function FindBy(ByVal FileVirtualConf As CLS_FileVirtualConf) As List(Of CLS_FileVirtualConf)
            Dim ObjFileVirtualConf As CLS_FileVirtualConf
            Dim emptyFileVirtualConf As New CLS_FileVirtualConf
            Dim strWhere As String = String.Empty
            Dim DatT As DataTable = Nothing
            Dim Result As List(Of CLS_FileVirtualConf) = Nothing
            Try
                If Not FileVirtualConf Is Nothing Then
                    ObjFileVirtualConf = FileVirtualConf
                    ' Zero numeric properties and blank text properties equal the default instance
                    ' and add no filter. This means a search for Cve_Bloq = 0 or for an empty
                    ' column value is not possible. With no filters at all, every row in the table
                    ' is returned.
                    If ObjFileVirtualConf.Cve_Bloq = emptyFileVirtualConf.Cve_Bloq Then
                    Else
                        ' Both branches of this check append the same text. Each filter starts
                        ' with " AND", which is made valid by the " WHERE 1 = 1 " prefix added
                        ' once all filters are collected.
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND CVE_BLOQ = " + CStr(ObjFileVirtualConf.Cve_Bloq)
                        Else
                            strWhere = strWhere + " AND CVE_BLOQ = " + CStr(ObjFileVirtualConf.Cve_Bloq)
                        End If
                    End If
                    ' Text comparisons against the default are trimmed and case-insensitive, so
                    ' whitespace-only values count as unset. Des_Bloq and Hoja_Trabajo are also
                    ' trimmed before they are quoted into the filter.
                    If ObjFileVirtualConf.Des_Bloq.Trim.ToUpper = emptyFileVirtualConf.Des_Bloq.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND DES_BLOQ = " + SqlQuote(ObjFileVirtualConf.Des_Bloq.Trim) + ""
                        Else
                            strWhere = strWhere + " AND DES_BLOQ = " + SqlQuote(ObjFileVirtualConf.Des_Bloq.Trim) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Hoja_Trabajo.Trim.ToUpper = emptyFileVirtualConf.Hoja_Trabajo.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND HOJA_TRABAJO = " + SqlQuote(ObjFileVirtualConf.Hoja_Trabajo.Trim) + ""
                        Else
                            strWhere = strWhere + " AND HOJA_TRABAJO = " + SqlQuote(ObjFileVirtualConf.Hoja_Trabajo.Trim) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Id = emptyFileVirtualConf.Id Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND ID_TB_FILES_VIRTUAL_CONF = " + CStr(ObjFileVirtualConf.Id)
                        Else
                            strWhere = strWhere + " AND ID_TB_FILES_VIRTUAL_CONF = " + CStr(ObjFileVirtualConf.Id)
                        End If
                    End If
                    If ObjFileVirtualConf.Id_Doc = emptyFileVirtualConf.Id_Doc Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND ID_DOCUMENTO = " + CStr(ObjFileVirtualConf.Id_Doc)
                        Else
                            strWhere = strWhere + " AND ID_DOCUMENTO = " + CStr(ObjFileVirtualConf.Id_Doc)
                        End If
                    End If
                    ' From here on, the text filters quote the value untrimmed. A sample with
                    ' leading or trailing spaces therefore filters on that exact text, spaces
                    ' included.
                    If ObjFileVirtualConf.Inc_Col.Trim.ToUpper = emptyFileVirtualConf.Inc_Col.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND INC_COL = " + SqlQuote(ObjFileVirtualConf.Inc_Col) + ""
                        Else
                            strWhere = strWhere + " AND INC_COL = " + SqlQuote(ObjFileVirtualConf.Inc_Col) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Key_Col.Trim.ToUpper = emptyFileVirtualConf.Key_Col.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND KEY_COL = " + SqlQuote(ObjFileVirtualConf.Key_Col) + ""
                        Else
                            strWhere = strWhere + " AND KEY_COL = " + SqlQuote(ObjFileVirtualConf.Key_Col) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Nom_Col.Trim.ToUpper = emptyFileVirtualConf.Nom_Col.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND NOM_COL = " + SqlQuote(ObjFileVirtualConf.Nom_Col) + ""
                        Else
                            strWhere = strWhere + " AND NOM_COL = " + SqlQuote(ObjFileVirtualConf.Nom_Col) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Org_Col.Trim.ToUpper = emptyFileVirtualConf.Org_Col.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND ORIGINATOR_COL = " + SqlQuote(ObjFileVirtualConf.Org_Col) + ""
                        Else
                            strWhere = strWhere + " AND ORIGINATOR_COL = " + SqlQuote(ObjFileVirtualConf.Org_Col) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Tip_Col.Trim.ToUpper = emptyFileVirtualConf.Tip_Col.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND TIP_COL = " + SqlQuote(ObjFileVirtualConf.Tip_Col) + ""
                        Else
                            strWhere = strWhere + " AND TIP_COL = " + SqlQuote(ObjFileVirtualConf.Tip_Col) + ""
                        End If
                    End If
                    If ObjFileVirtualConf.Ult_Archivo.Trim.ToUpper = emptyFileVirtualConf.Ult_Archivo.Trim.ToUpper Then
                    Else
                        If strWhere.Trim = String.Empty Then
                            strWhere = strWhere + " AND ULT_ARCHIVO = " + SqlQuote(ObjFileVirtualConf.Ult_Archivo) + ""
                        Else
                            strWhere = strWhere + " AND ULT_ARCHIVO = " + SqlQuote(ObjFileVirtualConf.Ult_Archivo) + ""
                        End If
                    End If
                    ' Example: a sample with Cve_Bloq = 3 and Nom_Col = X produces " WHERE 1 = 1
                    ' AND CVE_BLOQ = 3 AND NOM_COL = " followed by X as quoted by SqlQuote. With
                    ' no filters, no WHERE clause is added.
                    If strWhere.Trim <> String.Empty Then
                        strWhere = " WHERE 1 = 1 " + strWhere
                    End If
                    DatT = SqlHelper.ExecuteDatatable("SELECT * FROM TB_FILES_VIRTUAL_CONF " & strWhere, [GLOBAL].CONFIG.SystemConnectionString)
                    If DatT IsNot Nothing AndAlso DatT.Rows.Count > 0 Then
                        Result = New List(Of CLS_FileVirtualConf)
                        ' Only the key of each row is used here. Every match is reread through the
                        ' Id constructor, so n matches cost n further queries, and rows with a
                        ' null key are skipped.
                        For Each drU As DataRow In DatT.Rows
                            If Not IsDBNull(drU("ID_TB_FILES_VIRTUAL_CONF")) Then
                                Result.Add(New CLS_FileVirtualConf(CInt(drU("ID_TB_FILES_VIRTUAL_CONF"))))
                            End If
                        Next
                    Else
                        ObjFileVirtualConf = Nothing
                    End If
                Else
                    ' A Nothing sample is rejected. The Catch below logs a prefixed message to the
                    ' console and throws this same exception on.
                    Throw New Exception(" Los datos del usuario a buscar no están definidos")
                End If
            Catch ex As Exception
                Console.WriteLine("Hubo un error al ejecutar el Metodo FindBy de la Clase FileVirtualConf. " & ex.Message)
                Throw ex
            End Try
            ' Result is still Nothing here when the query returned no rows or no table.
            Return Result
        End Function

#End Region
    End Class
End Namespace
