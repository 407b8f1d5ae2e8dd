' Represents one book global variable row (id, owning book id, field name) and reads, inserts,
' deletes and searches such rows over the system connection string in [GLOBAL].CONFIG, in a table
' whose name is looked up at run time. The id constructor calls LoadData, which calls getInfo,
' which calls FindTable for the table name before querying by id. insert and Delete first run a
' lookup query and need a non-blank login and user id from its first row before issuing their
' statement; each failure path logs a message and yields -1. findBy turns the fields of a sample
' object that differ from a fresh default into a filter and returns one loaded object per matching
' row, or Nothing.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.PROCNASA.LogicBook
Imports SpreadsheetGear


Namespace eBOOK.DataLayer
Public Class CLS_BOOK_GLOBALVARS

    Public Const bookName_ As String = "Book_GlobalVars_Sist"
    Private _id As Integer
    Private _idbook As Integer
    ''' <summary>
    ''' Starts empty, so a default-constructed object has an empty Book_Field; findBy relies on that
    ''' default to tell which filter fields were set.
    ''' </summary>
    Private _namefield As String = String.Empty

    ''' <summary>
    ''' Leaves Id and BOOK_Id at 0 and Book_Field empty, the values findBy treats as meaning no
    ''' filter.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fills the fields from the stored row with this id; if no row is found the defaults stay and
    ''' a message box is shown.
    ''' </summary>
    Public Sub New(ByVal id As Integer)
        Me.LoadData(id)
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Hidden from designers and data binding and shown read-only in a property grid, while the
    ''' setter stays public so a caller can set it on a findBy sample.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Datos"), _
     System.ComponentModel.DescriptionAttribute("Indicates the Id of the variable."), _
      System.ComponentModel.Browsable(False), _
      System.ComponentModel.Bindable(False), _
      System.ComponentModel.DesignOnly(False), _
      System.ComponentModel.ReadOnly(True)> _
   Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
#End Region

#Region "Properties"
    <System.ComponentModel.CategoryAttribute("Datos"), _
     System.ComponentModel.DescriptionAttribute("Indicates the book where the variable is located."), _
       System.ComponentModel.Browsable(False), _
       System.ComponentModel.Bindable(False), _
       System.ComponentModel.DesignOnly(False), _
       System.ComponentModel.ReadOnly(True)> _
    Public Property BOOK_Id() As Integer
        Get
            Return (_idbook)
        End Get
        Set(ByVal value As Integer)
            _idbook = value
        End Set
    End Property
#End Region

#Region "Properties"
    <System.ComponentModel.CategoryAttribute("Datos"), _
    System.ComponentModel.DescriptionAttribute("Indicates the name of the variable."), _
      System.ComponentModel.Browsable(False), _
      System.ComponentModel.Bindable(False), _
      System.ComponentModel.DesignOnly(False), _
      System.ComponentModel.ReadOnly(True)> _
    Public Property Book_Field() As String
        Get
            Return (_namefield)
        End Get
        Set(ByVal value As String)
            _namefield = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Adds a row from this object's BOOK_Id and Book_Field and returns whatever the statement's
    ''' scalar result converts to as an Integer, or -1 on any failure; Id is neither sent nor
    ''' updated here.
    ''' </summary>
    Public Function insert() As Integer
        Dim dtbl As DataTable
        Dim cadSql As String
        Dim idRegistro As Integer
        Dim login As String = String.Empty
        Dim id_user As String = String.Empty
        Dim initial As String = String.Empty
        Try
            ' A loaded configuration and a non-blank system connection string are both required;
            ' otherwise the result is -1.
            If Not [GLOBAL].CONFIG Is Nothing Then
                If [GLOBAL].CONFIG.SystemConnectionString.Trim <> String.Empty Then
                    ' The first row of this lookup supplies a login and a user id; both must be
                    ' non-blank for the insert to go ahead.
                    cadSql = p.a(-941410593)
                    dtbl = SqlHelper.ExecuteDatatable(cadSql, [GLOBAL].CONFIG.SystemConnectionString)

                    If Not dtbl Is Nothing Then
                        If dtbl.Rows.Count > 0 Then
                            login = dtbl.Rows(0)(p.a(-941410429)).ToString.Trim
                            id_user = dtbl.Rows(0)(p.a(-941410403)).ToString.Trim
                            ' Initials are taken only when a current user with a non-blank login
                            ' exists; otherwise an empty string goes into the statement.
                            If Not [GLOBAL].gUsuario Is Nothing Then
                                If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then
                                    initial = [GLOBAL].gUsuario.Iniciales
                                End If
                            End If
                            If login.Trim <> String.Empty AndAlso id_user.Trim <> String.Empty Then

                                cadSql = p.a(-941410321)
                                ' The name is cut to its first 50 characters with Mid and escaped
                                ' before it is joined in, so a 70-character name is stored as its
                                ' first 50.
                                cadSql = cadSql + p.a(-941411156) + login + p.a(-941411151) + initial + p.a(-941388318) + CStr(_idbook) + p.a(-941388396) + ModFunciones.sqlEscape(Mid(_namefield, 1, 50)) + p.a(-941411027)
                                cadSql = cadSql + p.a(-941411048)
                                cadSql = cadSql + p.a(-941410898)
                                ' The assembled text is enclosed between two more fragments and
                                ' the whole batch runs as one scalar call.
                                cadSql = p.a(-941410933) + cadSql + p.a(-941410913)

                                idRegistro = SqlHelper.ExecuteScalar(cadSql, [GLOBAL].CONFIG.SystemConnectionString)
                            Else
                                Console.WriteLine(p.a(-941410836))
                                idRegistro = -1
                            End If
                        Else
                            Console.WriteLine(p.a(-941410836))
                            idRegistro = -1
                        End If
                    Else
                        Console.WriteLine(p.a(-941410836))
                        idRegistro = -1
                    End If
                Else
                    Console.WriteLine(p.a(-941413846))
                    idRegistro = -1
                End If
            Else
                Console.WriteLine(p.a(-941413846))
                idRegistro = -1
            End If
        Catch ex As Exception
            ' Any exception is logged with the name of the throwing method and turns into -1.
            Console.WriteLine(p.a(-941413859) + ex.TargetSite.Name + p.a(-941380191) + ex.Message, p.a(-941367603), MessageBoxButtons.OK, MessageBoxIcon.Error)
            idRegistro = -1
        End Try
        Return idRegistro
    End Function

    ''' <summary>
    ''' Removes the row with this object's Id under the same preconditions as insert, returning the
    ''' scalar result or -1.
    ''' </summary>
    Public Function Delete() As Integer
        Dim dtbl As DataTable
        Dim cadSql As String = String.Empty
        Dim id_user As String = String.Empty
        Dim iniciales As String = String.Empty

        Try
            If Not [GLOBAL].CONFIG Is Nothing Then
                If [GLOBAL].CONFIG.SystemConnectionString.Trim <> String.Empty Then

                    dtbl = SqlHelper.ExecuteDatatable(p.a(-941410593), [GLOBAL].CONFIG.SystemConnectionString)
                    If Not dtbl Is Nothing Then
                        If dtbl.Rows.Count > 0 Then
                            ' cadSql holds the login from the lookup row here, not a query; it is
                            ' placed inside the delete statement below.
                            cadSql = dtbl.Rows(0)(p.a(-941410429)).ToString.Trim
                            id_user = dtbl.Rows(0)(p.a(-941410403)).ToString.Trim
                            If Not [GLOBAL].gUsuario Is Nothing Then
                                If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then
                                    iniciales = [GLOBAL].gUsuario.Iniciales
                                End If
                            End If
                            If cadSql.Trim <> String.Empty AndAlso id_user.Trim <> String.Empty Then
                                ' Only _id picks the row, so an object made with New() and never
                                ' given an Id targets id 0.
                                Delete = SqlHelper.ExecuteScalar(p.a(-941413817) & cadSql & p.a(-941413807) & CStr(_id), [GLOBAL].CONFIG.SystemConnectionString)
                            Else
                                Console.WriteLine(p.a(-941410836))
                                Delete = -1
                            End If
                        Else
                            Console.WriteLine(p.a(-941410836))
                            Delete = -1
                        End If
                    Else
                        Console.WriteLine(p.a(-941410836))
                        Delete = -1
                    End If
                Else
                    Console.WriteLine(p.a(-941413846))
                    Delete = -1
                End If
            Else
                Console.WriteLine(p.a(-941413846))
                Delete = -1
            End If
        Catch ex As Exception
            Console.WriteLine(p.a(-941413859) + ex.TargetSite.Name + p.a(-941380191) + ex.Message, p.a(-941367603), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Copies the first row from getInfo into the fields; a null id or book id column leaves that
    ''' field unchanged, while the name goes through ToString, so a null name becomes an empty
    ''' string.
    ''' </summary>
    Private Sub LoadData(ByVal id As Integer)
        Dim DATA As DataTable
        Try
            DATA = getInfo(id)

            If Not DATA Is Nothing Then
                If DATA.Rows.Count > 0 Then
                    If Not IsDBNull(DATA.Rows(0)(p.a(-941370214))) Then Me._id = DATA.Rows(0)(p.a(-941370214))
                    If Not IsDBNull(DATA.Rows(0)(p.a(-941413734))) Then Me._idbook = DATA.Rows(0)(p.a(-941413734))
                    Me._namefield = DATA.Rows(0)(p.a(-941413740)).ToString.Trim
                Else
                    ' No matching row: a message box is shown and the defaults stay in place.
                    MessageBox.Show(p.a(-941413637))
                End If
            Else
                MessageBox.Show(p.a(-941413637))
            End If
        Catch ex As Exception
            ' Exceptions such as a missing column show a message box instead of propagating, so
            ' the constructor still completes.
            MessageBox.Show(p.a(-941413582) + ex.TargetSite.Name + p.a(-941380191) + ex.Message, p.a(-941367603), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Joins the table name from FindTable and the id as text into one query (id 5 becomes the text
    ''' 5); if FindTable returns an empty string the query is still sent, and any exception,
    ''' including a missing configuration, yields Nothing.
    ''' </summary>
    Private Function getInfo(ByVal id As Integer) As DataTable
        Try
            Dim table As String = FindTable()
            Dim query As String = p.a(-941408930) & table & p.a(-941408863) & CStr(id) & p.a(-941413507)
            Dim dtbl As DataTable = SqlHelper.ExecuteDatatable(query, [GLOBAL].CONFIG.SystemConnectionString)
            Return dtbl
        Catch ex As Exception
            Console.WriteLine(p.a(-941413557) + ex.TargetSite.Name + p.a(-941380191) + ex.Message)
            getInfo = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs a fixed query and returns the trimmed value of the first row's column, the same column
    ''' insert and Delete read as the login; it returns an empty string when the configuration or
    ''' connection string is missing, no row comes back, or an exception occurs, and it queries
    ''' again on every call.
    ''' </summary>
    Private Shared Function FindTable() As String
        Dim dtbl As DataTable
        Try
            If Not [GLOBAL].CONFIG Is Nothing Then
                If [GLOBAL].CONFIG.SystemConnectionString <> String.Empty Then
                    Dim cadSql As String = p.a(-941413450)
                    dtbl = SqlHelper.ExecuteDatatable(cadSql, [GLOBAL].CONFIG.SystemConnectionString)
                    If Not dtbl Is Nothing Then
                        If dtbl.Rows.Count > 0 Then
                            Return dtbl.Rows(0)(p.a(-941410429)).ToString.Trim
                        End If
                    End If
                    Return String.Empty
                Else
                    Console.WriteLine(p.a(-941414291))
                    Return String.Empty
                End If
            Else
                Console.WriteLine(p.a(-941414291))
                Return String.Empty
            End If
        Catch ex As Exception
            Console.WriteLine(p.a(-941414214) + ex.TargetSite.Name + p.a(-941380191) + ex.Message)
            Return String.Empty
        End Try
    End Function
#Region "Metodos Shared"
    ''' <summary>
    ''' Each of Book_Field, BOOK_Id and Id that differs from a fresh default adds one condition,
    ''' with a different joining fragment once a condition already exists; for example a sample with
    ''' only BOOK_Id = 3 gives a single book id condition.
    ''' </summary>
    Public Shared Function findBy(ByVal GlobalVar As CLS_BOOK_GLOBALVARS) As CLS_BOOK_GLOBALVARS()
        ' Inicializa el arreglo a nothing para ver si hay resultados 
        findBy = Nothing

        Dim result() As CLS_BOOK_GLOBALVARS
        Dim cadConsult As String = String.Empty
        Try
            If Not GlobalVar Is Nothing Then
                Dim templateVari As CLS_BOOK_GLOBALVARS = New CLS_BOOK_GLOBALVARS()

                ' The comparison trims and ignores case, so a name made only of spaces counts as
                ' unset.
                If GlobalVar.Book_Field.Trim.ToUpper <> templateVari.Book_Field.Trim.ToUpper Then
                    If cadConsult.Trim = String.Empty Then
                        cadConsult = cadConsult & p.a(-941414149) & ModFunciones.sqlEscape(GlobalVar.Book_Field) & p.a(-941382651)
                    Else
                        cadConsult = cadConsult & p.a(-941414194) & ModFunciones.sqlEscape(GlobalVar.Book_Field) & p.a(-941382651)
                    End If
                End If

                ' A book id of 0 cannot be searched for, since 0 is the default and means no
                ' filter.
                If GlobalVar.BOOK_Id <> templateVari.BOOK_Id Then
                    If cadConsult.Trim = String.Empty Then
                        cadConsult = cadConsult & p.a(-941414188) & GlobalVar.BOOK_Id
                    Else
                        cadConsult = cadConsult & p.a(-941414085) & GlobalVar.BOOK_Id
                    End If
                End If

                If GlobalVar.Id <> templateVari.Id Then
                    If cadConsult.Trim = String.Empty Then
                        cadConsult = cadConsult & p.a(-941412086) & GlobalVar.Id
                    Else
                        cadConsult = cadConsult & p.a(-941412071) & GlobalVar.Id
                    End If
                End If

                ' With at least one condition the clause is wrapped in fixed fragments; with none
                ' a separate fixed clause is used, so an all-default sample still runs a query.
                If cadConsult.Trim <> String.Empty Then
                    cadConsult = p.a(-941382207) & cadConsult & p.a(-941414131)
                Else
                    cadConsult = p.a(-941412025)
                End If

                ' Obtiene el Nombre de la tabla
                Dim table As String = FindTable()

                ' An empty table name stops the search with a console message and the result stays
                ' Nothing.
                If (Not table Is Nothing) AndAlso (table.Trim <> String.Empty) Then
                    Dim dtbl As DataTable = SqlHelper.ExecuteDatatable(p.a(-941414122) & table & p.a(-941414029) & cadConsult & p.a(-941414069), [GLOBAL].CONFIG.SystemConnectionString)
                    If Not dtbl Is Nothing AndAlso dtbl.Rows.Count > 0 Then
                        ' ReDim result(-1) makes a zero-length array and each row grows it by one
                        ' with Preserve, so three rows give lengths 1, 2, 3 and fill indexes 0, 1,
                        ' 2.
                        ReDim result(-1)
                        For Each row As DataRow In dtbl.Rows
                            ReDim Preserve result(result.Length)
                            ' Each element comes from the row's id through the id constructor, so
                            ' every match costs one more lookup of the table name and one more
                            ' query through LoadData.
                            result(result.Length - 1) = New CLS_BOOK_GLOBALVARS(row(p.a(-941370214)))
                        Next
                        ' The result is set only when rows came back, so no match returns Nothing,
                        ' not an empty array.
                        findBy = result
                    End If
                Else
                    Console.WriteLine(p.a(-941414062))
                End If
            Else
                Console.WriteLine(p.a(-941413913))
            End If
        Catch ex As Exception
            Console.WriteLine(p.a(-941412812) + ex.TargetSite.Name + p.a(-941380191) + ex.Message)
            findBy = Nothing
        End Try
    End Function
#End Region

End Class
End Namespace
