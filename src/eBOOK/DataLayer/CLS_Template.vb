Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Templates
Imports LORVAVEX.PROCNASA.BusinessLayer

Namespace eBook.DataLayer
''' -----------------------------------------------------------------------------
''' Project	 : MINETRA_eBOOK
''' Class	 : CLS_Template
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Clase que hereda de la clase generada por el generador de objetos para tener 
''' las funciones necesarias para utiliar las plantillas
''' </summary>
''' -----------------------------------------------------------------------------
    Partial Public Class CLS_Template
        Inherits CLS_CONF_DOC

#Region "Functions"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Procedimiento que prepara el query para insertar las tablas de Contenido
        ''' por el momento Reporte y tabla detalle
        ''' </summary>
        ''' -----------------------------------------------------------------------------
        Public Function CheckRelatedBookStruct() As Integer
            Return Me.CheckRelatedBookStruct(CONFIG.SystemConnectionString)
        End Function

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Procedimiento que prepara el query para insertar las tablas de Contenido
        ''' por el momento Reporte y tabla detalle
        ''' </summary>
        ''' <param name="ConnString">Cadena de conexión que se utilizara para conectarse a la base de datos</param>
        ''' -----------------------------------------------------------------------------
        Public Function CheckRelatedBookStruct(ByVal ConnString As String) As Integer
            Try
                ' Builds one batch with two INSERT...SELECT statements and a PRINT between them.
                ' The value of m_cve_doc is used twice: as a bracketed table name ([X_tit] and
                ' [X]) and as a quoted literal. For example, with m_cve_doc = "ABC", the batch
                ' writes to [ABC_tit] and [ABC] and uses 'ABC_kktt3' as cve_tit. So m_cve_doc must
                ' form valid table names. Each source row that matches the filters adds one row to
                ' the target, so two matching languages give two subtitle rows.
                Dim sqlQuery As String = _
"insert into [" & m_cve_doc & "_tit](cve_subtit,desc_subtit,idioma,cve_tit,cve_doc,formato_num ) " & _
"select 'KISEG_SUMARIO' as cve_subtit, 'Lista de Cuadros Insertos en ese Bloque' as desc_subtit," & _
"       software_licenses.internationalization.language as idioma, '" & m_cve_doc & "_kktt3' as cve_tit," & _
"       '" & m_cve_doc & "' as cve_doc, 5 as formato_num " & _
"from software_licenses.internationalization " & _
"WHERE cve_subtit IN('KISEG_SUMARIO') " & _
"AND cve_tit IN('ETIQUETAS_BASICAS','" & m_cve_doc & "_kktt3') " & _
"AND cve_doc IN('LTEXT_KI_TOOLS','" & m_cve_doc & "') " & _
"PRINT '+INSERTA TITULO Y SUBTITULO kktt3 SUMARIO BASE DE DATOS SI EXISTE'; " & _
"insert into [" & m_cve_doc & "](cve_tit,cve_doc,desc_tit,posicion,formato_num) " & _
"select software_licenses.internationalization.cve_tit, '" & m_cve_doc & "' as cve_doc, software_licenses.internationalization.description as " & _
"desc_tit,software_licenses.internationalization.position as posicion, 4 as formato_num from software_licenses.internationalization " & _
"WHERE cve_tit IN('" & m_cve_doc & "_kktt3') " & _
"AND cve_doc IN('LTEXT_KI_TOOLS','" & m_cve_doc & "') " & _
"ORDER BY position;"
                ' The whole batch is sent in one ExecuteNonQuery call, and the helper's return
                ' value is passed straight back to the caller. If the first insert fails, the
                ' second one is not run in a separate call.
                Dim retorno As Integer = DataAccess.SqlHelper.ExecuteNonQuery(sqlQuery, ConnString)
                Return retorno
            Catch ex As Exception
                ' Both the console line and the new exception keep only ex.Message. Callers see a
                ' plain Exception, not the original exception type or stack trace.
                Console.WriteLine(String.Format("Error al insentar tablas tit,subtit y detalle. ERROR [{0}]", ex.Message))
                Throw New Exception(String.Format("Error al insentar tablas tit,subtit y detalle. ERROR [{0}]", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Uses CONFIG.SystemConnectionString and calls the two-argument overload, which runs the
        ''' update scripts without the byCheckaModule flag.
        ''' </summary>
        Public Function VerifyTemplateFields(ByVal Fields As ArrayList) As Integer
            Return Me.VerifyTemplateFields(CONFIG.SystemConnectionString, Fields)
        End Function
        ''' <summary>
        ''' Goes through a mixed ArrayList and turns each item it recognises into SQL text in a
        ''' StringBuilder. It then runs all of that text in one database call and returns the
        ''' helper's result. Items it does not recognise add nothing to the script.
        ''' </summary>
        Public Function VerifyTemplateFields(ByVal ConnString As String, ByVal Fields As ArrayList) As Integer
            ' The variable is declared outside the Try so the Catch block can log it and write it
            ' to a file. It only gets a value after the loop finishes, so an error raised while
            ' the script is being built leaves it empty.
            Dim script As String = String.Empty
            Try
                ' If Fields is Nothing or has no items, the method skips all building and
                ' execution and returns 0 at the end.
                If Not Fields Is Nothing AndAlso Fields.Count > 0 Then
                    Dim sbInsertScript As New StringBuilder
                    Dim myObject As Object
                    Dim myTemplateFieldInfo As CLS_TemplateFieldInfo
                    For Each myObject In Fields
                        ' The type is checked for an exact match with GetType, not TypeOf. A
                        ' subclass of CLS_TemplateFieldInfo does not take this branch and is
                        ' tested in the Else branch instead.
                        If GetType(CLS_TemplateFieldInfo).Equals(myObject.GetType()) Then
                            myTemplateFieldInfo = myObject
                            'Inserta el campo a insertar
                            Dim fieldType As String = myTemplateFieldInfo.FieldType.Trim().ToUpper()
                            ' The field type is trimmed and upper-cased before the test, so values
                            ' such as " container " or "Container" match. Every other field type
                            ' adds nothing to the script.
                            If fieldType = "CONTAINER" Then
                                ' A new CLS_DOC_CVE02 is created for each container field and
                                ' given the same connection string. It produces the insert and
                                ' update text for the field object itself.
                                Dim GRL01 As New CLS_DOC_CVE02
                                GRL01.ConnectionString = ConnString
                                ' The header text comes from GetString with a fixed key and is
                                ' filled by String.Format. The three arguments, in order, are
                                ' TemplateId, SectionType and FieldName.
                                sbInsertScript.AppendLine(String.Format(GetString("DataReport_CLS_CVE02.INSERTSCRIPTTEMPLATE"), myTemplateFieldInfo.TemplateId, myTemplateFieldInfo.SectionType, myTemplateFieldInfo.FieldName))
                                sbInsertScript.AppendLine(GRL01.GetInsertScript(myObject))
                                ' A blank line separates the insert text from the update text for
                                ' the same field.
                                sbInsertScript.AppendLine("")
                                sbInsertScript.AppendLine(GRL01.GetUpdateScript(myObject))
                            End If
                            ''
                            ''Reset the object
                            myTemplateFieldInfo = Nothing
                        Else
                            ' Only the direct base type is compared. An object that derives from
                            ' CLS_BaseTemplateField through an intermediate class, or any other
                            ' kind of object, is skipped without any message.
                            If GetType(CLS_BaseTemplateField).Equals(myObject.GetType().BaseType) Then
                                Dim myLayer As CLS_BaseTemplateField
                                myLayer = myObject
                                ' The item's Cve_Doc is overwritten with this template's Cve_Doc.
                                ' This changes the caller's objects in the list, not copies of
                                ' them.
                                myLayer.Cve_Doc = Cve_Doc
                                ' The item only adds text when Cve_Doc is positive, Nombre is not
                                ' blank and Tipo_Sec is not empty. In VB, comparing a string with
                                ' = treats Nothing as "", so a Tipo_Sec of Nothing is skipped too.
                                ' A template with Cve_Doc 0 adds nothing for these items.
                                If myLayer.Cve_Doc > 0 _
                                    AndAlso Not myLayer.Nombre Is Nothing _
                                    AndAlso myLayer.Nombre.Trim <> String.Empty _
                                    AndAlso myLayer.Tipo_Sec <> String.Empty Then
                                    ' Two concrete types are handled here. Any other class that
                                    ' derives directly from the base passes the guard but still
                                    ' adds no text.
                                    If GetType(CLS_DOC_GRL01).Equals(myObject.GetType()) Then
                                        ' The section follows the same layout as container fields:
                                        ' a formatted header, the insert text, a blank line, then
                                        ' the update text. The header is filled with Cve_Doc,
                                        ' Tipo_Sec and Nombre in that order.
                                        sbInsertScript.AppendLine(String.Format(GetString("DataReport_CLS_GRL01.INSERTAR_SQLQUERY"), myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre))
                                        sbInsertScript.AppendLine(CType(myObject, CLS_DOC_GRL01).GetInsertScript)
                                        sbInsertScript.AppendLine("")
                                        sbInsertScript.AppendLine(CType(myObject, CLS_DOC_GRL01).GetUpdateScript(myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre))
                                    ElseIf GetType(CLS_Doc_Num03).Equals(myObject.GetType()) Then
                                        ' Same layout as above, using the Num03 header key and
                                        ' that class's insert and update scripts.
                                        sbInsertScript.AppendLine(String.Format(GetString("DataReport_CLS_Num03.INSERTAR_SQLQUERY"), myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre))
                                        sbInsertScript.AppendLine(CType(myObject, CLS_Doc_Num03).GetInsertScript)
                                        sbInsertScript.AppendLine("")
                                        sbInsertScript.AppendLine(CType(myObject, CLS_Doc_Num03).GetUpdateScript(myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre))
                                    End If
                                End If
                                'reset Object
                                myLayer = Nothing
                            End If
                        End If
                    Next
                    ' The script is captured only after every item has been processed. The next
                    ' line runs it as one batch, so all recognised items succeed or fail as one
                    ' database call.
                    script = sbInsertScript.ToString

                    'Ejecuta el query 
                    Dim rdoInsert As Int32 = DataAccess.SqlHelper.ExecuteNonQuery(sbInsertScript.ToString, ConnString)
                    ' The helper's result for the whole batch is returned, not a count per item.
                    Return rdoInsert
                End If
            Catch ex As Exception
                ' The error message appends the full script after a line break, so the console
                ' output shows exactly which SQL text was being run.
                Dim msgEx As String = String.Format("Error al insentar tablas adicionales. ERROR [{0}] {1}{2}", ex.Message, vbCrLf, script)
                ' The script is saved to a fixed file name before the exception is rethrown, so
                ' the failing batch can be opened and inspected.
                BusinessLayer.CLS_FileAccess.WriteTextFile("VerifyTemplateFields.sql", script)
                Console.WriteLine(msgEx)
                Throw New Exception(msgEx)
            End Try
            ' This line is reached only when Fields was Nothing or empty, because the other path
            ' returns inside the Try or throws.
            Return 0
        End Function
        ''' <summary>
        ''' Works the same way as the two-argument overload, except that byCheckaModule is passed to
        ''' every GetUpdateScript call. The headers and insert text are the same, so a change to one
        ''' overload's loop usually needs the same change in the other.
        ''' </summary>
        Public Function VerifyTemplateFields(ByVal ConnString As String, ByVal Fields As ArrayList, ByVal byCheckaModule As Boolean) As Integer
            ' As in the other overload, this is filled only after the loop, so an error while
            ' building leaves an empty script for the log and the file.
            Dim script As String = String.Empty
            Try
                ' Nothing or an empty list means no database call, and the method returns 0.
                If Not Fields Is Nothing AndAlso Fields.Count > 0 Then
                    Dim sbInsertScript As New StringBuilder
                    Dim myObject As Object
                    Dim myTemplateFieldInfo As CLS_TemplateFieldInfo
                    For Each myObject In Fields
                        ' An exact type match is required here as well; subclasses go to the
                        ' base-type test below.
                        If GetType(CLS_TemplateFieldInfo).Equals(myObject.GetType()) Then
                            myTemplateFieldInfo = myObject
                            'Inserta el campo a insertar
                            Dim fieldType As String = myTemplateFieldInfo.FieldType.Trim().ToUpper()
                            ' Only fields whose trimmed, upper-cased type is "CONTAINER" add text.
                            If fieldType = "CONTAINER" Then
                                Dim GRL01 As New CLS_DOC_CVE02
                                GRL01.ConnectionString = ConnString
                                sbInsertScript.AppendLine(String.Format(GetString("DataReport_CLS_CVE02.INSERTSCRIPTTEMPLATE"), myTemplateFieldInfo.TemplateId, myTemplateFieldInfo.SectionType, myTemplateFieldInfo.FieldName))
                                sbInsertScript.AppendLine(GRL01.GetInsertScript(myObject))
                                sbInsertScript.AppendLine("")
                                ' This is the only difference from the two-argument version on
                                ' this path: the flag reaches the update script for container
                                ' fields.
                                sbInsertScript.AppendLine(GRL01.GetUpdateScript(myObject, byCheckaModule))
                            End If
                            ''
                            ''Reset the object
                            myTemplateFieldInfo = Nothing
                        Else
                            ' Only objects whose direct base type is CLS_BaseTemplateField are
                            ' considered.
                            If GetType(CLS_BaseTemplateField).Equals(myObject.GetType().BaseType) Then
                                Dim myLayer As CLS_BaseTemplateField
                                myLayer = myObject
                                ' The template's Cve_Doc is copied onto the caller's object before
                                ' the guard checks it.
                                myLayer.Cve_Doc = Cve_Doc
                                ' Same guard as the other overload: a positive Cve_Doc, a
                                ' non-blank Nombre and a non-empty Tipo_Sec.
                                If myLayer.Cve_Doc > 0 _
                                    AndAlso Not myLayer.Nombre Is Nothing _
                                    AndAlso myLayer.Nombre.Trim <> String.Empty _
                                    AndAlso myLayer.Tipo_Sec <> String.Empty Then
                                    If GetType(CLS_DOC_GRL01).Equals(myObject.GetType()) Then
                                        sbInsertScript.AppendLine(String.Format(GetString("DataReport_CLS_GRL01.INSERTAR_SQLQUERY"), myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre))
                                        sbInsertScript.AppendLine(CType(myObject, CLS_DOC_GRL01).GetInsertScript)
                                        sbInsertScript.AppendLine("")
                                        ' The flag is passed as a fourth argument after the same
                                        ' key values used in the header.
                                        sbInsertScript.AppendLine(CType(myObject, CLS_DOC_GRL01).GetUpdateScript(myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre, byCheckaModule))
                                    ElseIf GetType(CLS_Doc_Num03).Equals(myObject.GetType()) Then
                                        sbInsertScript.AppendLine(String.Format(GetString("DataReport_CLS_Num03.INSERTAR_SQLQUERY"), myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre))
                                        sbInsertScript.AppendLine(CType(myObject, CLS_Doc_Num03).GetInsertScript)
                                        sbInsertScript.AppendLine("")
                                        ' The Num03 update script also receives the flag. Its
                                        ' insert text is produced exactly as in the other
                                        ' overload.
                                        sbInsertScript.AppendLine(CType(myObject, CLS_Doc_Num03).GetUpdateScript(myLayer.Cve_Doc, myLayer.Tipo_Sec, myLayer.Nombre, byCheckaModule))
                                    End If
                                End If
                                'reset Object
                                myLayer = Nothing
                            End If
                        End If
                    Next
                    ' The text is kept so the Catch block can write it to the console and to
                    ' VerifyTemplateFields.sql if execution fails.
                    script = sbInsertScript.ToString

                    'Ejecuta el query 
                    Dim rdoInsert As Int32 = DataAccess.SqlHelper.ExecuteNonQuery(sbInsertScript.ToString, ConnString)
                    ' The whole script was run in one call, and the helper's result is returned as
                    ' is.
                    Return rdoInsert
                End If
            Catch ex As Exception
                Dim msgEx As String = String.Format("Error al insentar tablas adicionales. ERROR [{0}] {1}{2}", ex.Message, vbCrLf, script)
                BusinessLayer.CLS_FileAccess.WriteTextFile("VerifyTemplateFields.sql", script)
                Console.WriteLine(msgEx)
                Throw New Exception(msgEx)
            End Try
            ' Reached only when Fields was Nothing or empty.
            Return 0
        End Function
        ''' <summary>
        ''' Always uses CONFIG.SystemConnectionString; there is no overload that takes a connection
        ''' string. Only BLOQUE rows at level 1 for the given component are considered.
        ''' </summary>
        Public Function GetLastLetter(ByVal TemplateId As Integer) As String
            Try
                ' TemplateId is formatted inside quotes, so Componente_Id is compared against a
                ' string literal such as '12' rather than the number 12.
                Dim Query As String = String.Format("SELECT MAX(BLOQUE.Secuencia) FROM BLOQUE WHERE Componente_Id = '{0}' AND NIVEL = 1", TemplateId)
                ' The scalar returned by the helper is converted implicitly to String when it is
                ' assigned, and is passed back without further checks.
                Dim result As String = DataAccess.SqlHelper.ExecuteScalar(Query, CONFIG.SystemConnectionString)
                Return result
            Catch ex As Exception
                Console.WriteLine(String.Format("Error al obtener la secuencia[{0}]", ex.Message))
                Throw New Exception(String.Format("Error al obtener la secuencia[{0}]", ex.Message))
            End Try
        End Function

#End Region

#Region "Related Functions"

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Regresa un arreglo de CLS_Template en base al filtro pasado como parámetros
        ''' </summary>
        ''' <param name="Template">CLS_Template que se utilizara como filtro para la consulta</param>
        ''' <returns>Arreglo de CLS_Template</returns>
        ''' -----------------------------------------------------------------------------
        Public Shared Function FindBy(ByVal Template As CLS_Template) As CLS_Template()
            ' strWhere collects the AND-joined conditions. A property becomes a filter only when
            ' its value differs from the same property on a newly constructed CLS_Template, so a
            ' value equal to that default cannot be searched for.
            Dim strWhere As String = String.Empty
            Try
                ' A Nothing template raises an exception with the "FindByNullTemplate" text. The
                ' Catch block below then wraps that text in the general search error.
                If Not Template Is Nothing Then
                    Dim TemplateDefault As New CLS_Template
                    Dim Row As DataRow

                    'Alto_Pnlenc
                    If Not Template.Alto_Pnlenc = TemplateDefault.Alto_Pnlenc Then
                        ' Each block uses the same pattern: the first condition is added without a
                        ' prefix and later ones start with AND. For example, setting Cve_Bloq and
                        ' Cve_Doc gives " CONF_DOC.Cve_Bloq = 3 AND CONF_DOC.Cve_Doc = 7".
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Alto_Pnlenc = " & Template.Alto_Pnlenc
                        Else
                            strWhere &= " AND CONF_DOC.Alto_Pnlenc = " & Template.Alto_Pnlenc
                        End If
                    End If

                    'Common_Template
                    If Not Template.Common_Template = TemplateDefault.Common_Template Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Common_Template = " & Template.Common_Template
                        Else
                            strWhere &= " AND CONF_DOC.Common_Template = " & Template.Common_Template
                        End If
                    End If

                    'Cve_Bloq
                    If Not Template.Cve_Bloq = TemplateDefault.Cve_Bloq Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Cve_Bloq = " & Template.Cve_Bloq
                        Else
                            strWhere &= " AND CONF_DOC.Cve_Bloq = " & Template.Cve_Bloq
                        End If
                    End If

                    'Cve_Doc
                    If Not Template.Cve_Doc = TemplateDefault.Cve_Doc Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Cve_Doc = " & Template.Cve_Doc
                        Else
                            strWhere &= " AND CONF_DOC.Cve_Doc = " & Template.Cve_Doc
                        End If
                    End If

                    'Desc_Doc
                    If Not Template.Desc_Doc.Trim.ToUpper = TemplateDefault.Desc_Doc.Trim.ToUpper Then
                        ' The check above compares trimmed, upper-cased values, but the filter
                        ' uses the original text with single quotes doubled. For example, " "
                        ' against an empty default is treated as unchanged and adds no filter.
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Desc_Doc = '" & Template.Desc_Doc.Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Desc_Doc = '" & Template.Desc_Doc.Replace("'", "''") & "'"
                        End If
                    End If

                    'Estatus
                    If strWhere.Trim = String.Empty Then
                        ' Estatus is added without comparing it to the default, so every query
                        ' built here filters by status.
                        strWhere &= " CONF_DOC.Estatus = '" & CStr(Template.Estatus).Replace("'", "''") & "'"
                    Else
                        strWhere &= " AND CONF_DOC.Estatus = '" & CStr(Template.Estatus).Replace("'", "''") & "'"
                    End If

                    'PlantillaPadre
                    If Not Template.PlantillaPadre = TemplateDefault.PlantillaPadre Then
                        If strWhere.Trim = String.Empty Then
                            ' The property is PlantillaPadre, but the column written into the SQL
                            ' is Plantilla_Padre.
                            strWhere &= " CONF_DOC.Plantilla_Padre = " & Template.PlantillaPadre
                        Else
                            strWhere &= " AND CONF_DOC.Plantilla_Padre = " & Template.PlantillaPadre
                        End If
                    End If

                    'Reporte
                    If Not Template.Reporte.Trim.ToUpper = TemplateDefault.Reporte.Trim.ToUpper Then
                        If strWhere.Trim = String.Empty Then
                            ' As with Desc_Doc, the change is detected case-insensitively, while
                            ' the value itself is embedded exactly as given, with single quotes
                            ' doubled.
                            strWhere &= " CONF_DOC.Reporte = '" & Template.Reporte.Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Reporte = '" & Template.Reporte.Replace("'", "''") & "'"
                        End If
                    End If

                    'Tipo_Doc
                    If Not Template.Tipo_Doc = TemplateDefault.Tipo_Doc Then
                        If strWhere.Trim = String.Empty Then
                            ' CInt writes Tipo_Doc into the SQL as a number without quotes.
                            strWhere &= " CONF_DOC.Tipo_Doc = " & CInt(Template.Tipo_Doc)
                        Else
                            strWhere &= " AND CONF_DOC.Tipo_Doc = " & CInt(Template.Tipo_Doc)
                        End If
                    End If

                    'Ult_Acc
                    If Not Template.Ult_Acc = TemplateDefault.Ult_Acc Then
                        If strWhere.Trim = String.Empty Then
                            ' Ult_Acc is turned into text with CStr, and that text is quoted and
                            ' has its single quotes doubled.
                            strWhere &= " CONF_DOC.Ult_Acc = '" & CStr(Template.Ult_Acc).Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Ult_Acc = '" & CStr(Template.Ult_Acc).Replace("'", "''") & "'"
                        End If
                    End If

                    'Ult_Pasw
                    If Not Template.Ult_Pasw.Trim.ToUpper = TemplateDefault.Ult_Pasw.Trim.ToUpper Then
                        If strWhere.Trim = String.Empty Then
                            ' Ult_Pasw follows the same rule: a trimmed, case-insensitive check
                            ' for change, then the untrimmed value inside quotes.
                            strWhere &= " CONF_DOC.Ult_Pasw = '" & Template.Ult_Pasw.Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Ult_Pasw = '" & Template.Ult_Pasw.Replace("'", "''") & "'"
                        End If
                    End If

                    'Version
                    If String.Compare(Template.Version, TemplateDefault.Version, True) <> 0 Then
                        ' Version is compared with the default ignoring case and goes through
                        ' sqlEscape rather than Replace before it is embedded.
                        If strWhere.Trim = String.Empty Then
                            strWhere &= String.Format(" CONF_DOC.version = '{0}'", sqlEscape(Template.Version))
                        Else
                            strWhere &= String.Format(" AND CONF_DOC.version = '{0}'", sqlEscape(Template.Version))
                        End If
                    End If


                    ' The collected conditions are joined into one WHERE clause with no brackets
                    ' around them.
                    If strWhere.Trim <> String.Empty Then
                        strWhere = String.Format(" WHERE {0}", strWhere)
                    Else
                        ' When no condition was collected, the WHERE text comes from GetString.
                        strWhere = GetString("DataLayer_CL_CONF_DOC.WHERE")
                    End If
                    ' The base SELECT text comes from GetString and the WHERE text is appended
                    ' straight after it. So that text must end where a WHERE clause can follow.
                    Dim sqlQuery As String = GetString("DataLayer_CL_CONF_DOC.SELECT")
                    sqlQuery &= strWhere
                    Dim dtGet As DataTable = DataAccess.SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)
                    If Not dtGet Is Nothing AndAlso dtGet.Rows.Count > 0 Then
                        ' Starts as a zero-length array and grows by one slot per row. ReDim
                        ' Preserve copies the array each time, so n rows cause n copies.
                        Dim arr(-1) As CLS_Template
                        For Each Row In dtGet.Rows
                            ReDim Preserve arr(arr.Length)
                            ' Only the Cve_Doc column of each row is read. Each result is built
                            ' with the Integer constructor rather than from the other columns
                            ' already returned.
                            arr(arr.Length - 1) = New CLS_Template(CType(Row("Cve_Doc"), Integer))
                        Next
                        ' Assigning to the function name sets the return value, which the function
                        ' returns when it ends.
                        FindBy = arr
                    Else
                        ' When no rows match, the method returns Nothing, not an empty array, so
                        ' callers must check for Nothing before looping.
                        FindBy = Nothing
                    End If
                Else
                    Throw New Exception(GetString("FindByNullTemplate"))
                End If
            Catch ex As Exception
                ' Every error, including a Nothing template, reaches the caller as a new Exception
                ' that has only this message and the original message text.
                Dim msgEx As String = String.Format("Error al buscar plantillas. ERROR [{0}]", ex.Message)
                Console.WriteLine(msgEx)
                Throw New Exception(msgEx)
            End Try
        End Function
        '
        '
        Public Shared Function SimpleHelp_FindBy(ByVal Template As CLS_Template) As CLS_Template()
            ' Builds its filter exactly as FindBy does, except that the conditions are wrapped in
            ' brackets. It asks only for the distinct Cve_Doc and Desc_Doc columns and returns
            ' templates with just those two values set. Errors and a Nothing argument are logged,
            ' not thrown.
            Dim strWhere As String = String.Empty
            Try
                If Not Template Is Nothing Then
                    ' This newly constructed template supplies the default values; a property
                    ' equal to its default is left out of the filter.
                    Dim TemplateDefault As New CLS_Template
                    Dim Row As DataRow

                    'Alto_Pnlenc
                    If Not Template.Alto_Pnlenc = TemplateDefault.Alto_Pnlenc Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Alto_Pnlenc = " & Template.Alto_Pnlenc
                        Else
                            strWhere &= " AND CONF_DOC.Alto_Pnlenc = " & Template.Alto_Pnlenc
                        End If
                    End If

                    'Common_Template
                    If Not Template.Common_Template = TemplateDefault.Common_Template Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Common_Template = " & Template.Common_Template
                        Else
                            strWhere &= " AND CONF_DOC.Common_Template = " & Template.Common_Template
                        End If
                    End If

                    'Cve_Bloq
                    If Not Template.Cve_Bloq = TemplateDefault.Cve_Bloq Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Cve_Bloq = " & Template.Cve_Bloq
                        Else
                            strWhere &= " AND CONF_DOC.Cve_Bloq = " & Template.Cve_Bloq
                        End If
                    End If

                    'Cve_Doc
                    If Not Template.Cve_Doc = TemplateDefault.Cve_Doc Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Cve_Doc = " & Template.Cve_Doc
                        Else
                            strWhere &= " AND CONF_DOC.Cve_Doc = " & Template.Cve_Doc
                        End If
                    End If

                    'Desc_Doc
                    If Not Template.Desc_Doc.Trim.ToUpper = TemplateDefault.Desc_Doc.Trim.ToUpper Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Desc_Doc = '" & Template.Desc_Doc.Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Desc_Doc = '" & Template.Desc_Doc.Replace("'", "''") & "'"
                        End If
                    End If

                    'Estatus
                    If strWhere.Trim = String.Empty Then
                        ' Estatus is always added, as in FindBy, so results are always limited to
                        ' the given status.
                        strWhere &= " CONF_DOC.Estatus = '" & CStr(Template.Estatus).Replace("'", "''") & "'"
                    Else
                        strWhere &= " AND CONF_DOC.Estatus = '" & CStr(Template.Estatus).Replace("'", "''") & "'"
                    End If

                    'PlantillaPadre
                    If Not Template.PlantillaPadre = TemplateDefault.PlantillaPadre Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Plantilla_Padre = " & Template.PlantillaPadre
                        Else
                            strWhere &= " AND CONF_DOC.Plantilla_Padre = " & Template.PlantillaPadre
                        End If
                    End If

                    'Reporte
                    If Not Template.Reporte.Trim.ToUpper = TemplateDefault.Reporte.Trim.ToUpper Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Reporte = '" & Template.Reporte.Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Reporte = '" & Template.Reporte.Replace("'", "''") & "'"
                        End If
                    End If

                    'Tipo_Doc
                    If Not Template.Tipo_Doc = TemplateDefault.Tipo_Doc Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Tipo_Doc = " & CInt(Template.Tipo_Doc)
                        Else
                            strWhere &= " AND CONF_DOC.Tipo_Doc = " & CInt(Template.Tipo_Doc)
                        End If
                    End If

                    'Ult_Acc
                    If Not Template.Ult_Acc = TemplateDefault.Ult_Acc Then
                        If strWhere.Trim = String.Empty Then
                            ' String.Format and ToString are used here instead of CStr. The value
                            ' is still quoted and has its single quotes doubled.
                            strWhere &= String.Format(" CONF_DOC.Ult_Acc = '{0}'", Template.Ult_Acc.ToString().Replace("'", "''"))
                        Else
                            strWhere &= String.Format(" AND CONF_DOC.Ult_Acc = '{0}'", Template.Ult_Acc.ToString().Replace("'", "''"))
                        End If
                    End If

                    'Version
                    If String.Compare(Template.Version, TemplateDefault.Version, True) <> 0 Then
                        If strWhere.Trim = String.Empty Then
                            ' Version is checked before Ult_Pasw here. The order only changes the
                            ' SQL text, not which rows match.
                            strWhere &= String.Format(" CONF_DOC.version = '{0}'", sqlEscape(Template.Version))
                        Else
                            strWhere &= String.Format(" AND CONF_DOC.version = '{0}'", sqlEscape(Template.Version))
                        End If
                    End If

                    'Ult_Pasw
                    If Not Template.Ult_Pasw.Trim.ToUpper = TemplateDefault.Ult_Pasw.Trim.ToUpper Then
                        If strWhere.Trim = String.Empty Then
                            strWhere &= " CONF_DOC.Ult_Pasw = '" & Template.Ult_Pasw.Replace("'", "''") & "'"
                        Else
                            strWhere &= " AND CONF_DOC.Ult_Pasw = '" & Template.Ult_Pasw.Replace("'", "''") & "'"
                        End If
                    End If

                    If strWhere.Trim <> String.Empty Then
                        ' The brackets group all the AND conditions as one expression inside
                        ' WHERE.
                        strWhere = " WHERE (" & strWhere & ")"
                    Else
                        strWhere = GetString("DataLayer_CL_CONF_DOC.WHERE")
                    End If
                    ' Distincts para templates
                    Dim sqlQuery As String = GetString("DataLayer_CL_CONF_DOC.SELECT").Replace("SELECT CONF_DOC.*", "SELECT DISTINCT CONF_DOC.Cve_Doc AS [Cve_Doc], CONF_DOC.Desc_Doc AS [Desc_Doc]")
                    ' The WHERE text or its default is appended after the changed SELECT.
                    sqlQuery &= strWhere
                    '
                    Dim dtGet As DataTable = DataAccess.SqlHelper.ExecuteDatatable(sqlQuery, CONFIG.SystemConnectionString)
                    If Not dtGet Is Nothing AndAlso dtGet.Rows.Count > 0 Then
                        Dim arr(-1) As CLS_Template
                        For Each Row In dtGet.Rows
                            ' The result array grows one slot per row, the same way as in FindBy.
                            ReDim Preserve arr(arr.Length)
                            ' Uses the parameterless constructor and then sets only Cve_Doc and
                            ' Desc_Doc, so every other property keeps its default value.
                            arr(arr.Length - 1) = New CLS_Template()
                            arr(arr.Length - 1).Cve_Doc = CInt(Row("Cve_Doc"))
                            ' The description is trimmed. ToString on a DBNull value gives an
                            ' empty string here.
                            arr(arr.Length - 1).Desc_Doc = Row("Desc_Doc").ToString.Trim
                            '
                        Next
                        SimpleHelp_FindBy = arr
                    Else
                        ' No matching rows returns Nothing rather than an empty array.
                        SimpleHelp_FindBy = Nothing
                    End If
                Else
                    ' A Nothing template is only logged. No return value is set, so the function
                    ' returns Nothing.
                    Console.WriteLine(GetString("FindByNullTemplate"))
                End If
            Catch ex As Exception
                ' The exception is logged with the failing method's name and then swallowed, so
                ' the function returns Nothing. Callers get the same result for an error as for no
                ' match.
                Console.WriteLine(String.Format("Error en {0}[{1}]", ex.TargetSite.Name, ex.Message))
            End Try
        End Function

#End Region

    End Class
End Namespace
