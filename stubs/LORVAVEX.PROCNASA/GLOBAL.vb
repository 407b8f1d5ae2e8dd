' Stand-in for the maker's PROCNASA library: the [GLOBAL] module, the process-wide state the
' project reads (CONFIG, CONFIG_CORP, gUsuario and flags), the XML string lookup and the caller-name
' helper. The host application (or a test) sets CONFIG, CONFIG_CORP and gUsuario.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml

Public Module [GLOBAL]

    ''' <summary>Connection strings and settings of the running project; Nothing until the host sets it.</summary>
    Public CONFIG As BusinessLayer.CLS_Config99

    ''' <summary>Settings of the corporate (DbMinetra) database; Nothing until the host sets it.</summary>
    Public CONFIG_CORP As BusinessLayer.CLS_ConfigCorp

    ''' <summary>The signed-in user; Nothing until the host sets it.</summary>
    Public gUsuario As Classes.CLS_USUARIO

    ''' <summary>When True the lock table is read from DbMinetra instead of the Pass database.</summary>
    Public LoadFromDbMinetra As Boolean

    ''' <summary>Joins two conditions of a WHERE clause.</summary>
    Public Const SQL_AND As String = " AND "

    ''' <summary>Caption of warning message boxes.</summary>
    Public Const Riesgo As String = "Riesgo"

    ''' <summary>File, next to the running application, that ReadXmlStringLine reads.</summary>
    Private Const XmlStringLinesFile As String = "XmlStringLines.xml"

    ''' <summary>CONFIG.SystemConnectionString, for code that reads it bare through an import of this module.</summary>
    Public ReadOnly Property SystemConnectionString As String
        Get
            If CONFIG Is Nothing Then Return Nothing
            Return CONFIG.SystemConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Reads one text from XmlStringLines.xml in the application's base directory:
    ''' &lt;XmlStringLines&gt;&lt;module name="m"&gt;&lt;section name="s"&gt;&lt;line key="k"&gt;text&lt;/line&gt;...
    ''' The text is returned exactly as written (no trimming), so leading and trailing blanks of
    ''' SQL fragments survive. A missing file, module, section or key throws.
    ''' </summary>
    Public Function ReadXmlStringLine(ByVal [Module] As String, ByVal Section As String, ByVal Key As String) As String
        Dim path As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, XmlStringLinesFile)
        If Not File.Exists(path) Then
            Throw New FileNotFoundException(String.Format("No se encontró el archivo {0}", path), path)
        End If
        Dim doc As New XmlDocument()
        doc.Load(path)
        For Each moduleNode As XmlElement In doc.DocumentElement.SelectNodes("module")
            If moduleNode.GetAttribute("name") <> [Module] Then Continue For
            For Each sectionNode As XmlElement In moduleNode.SelectNodes("section")
                If sectionNode.GetAttribute("name") <> Section Then Continue For
                For Each lineNode As XmlElement In sectionNode.SelectNodes("line")
                    If lineNode.GetAttribute("key") = Key Then
                        Return lineNode.InnerText
                    End If
                Next
            Next
        Next
        Throw New KeyNotFoundException(String.Format("{0}: no existe la línea {1}/{2}/{3}", XmlStringLinesFile, [Module], Section, Key))
    End Function

    ''' <summary>
    ''' Name of the class whose method called this function: the section under which that class
    ''' keeps its lines in XmlStringLines.xml.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function GetCurrentMethod() As String
        Dim caller = New StackFrame(1, False).GetMethod()
        If caller Is Nothing OrElse caller.DeclaringType Is Nothing Then Return String.Empty
        Return caller.DeclaringType.Name
    End Function

End Module
