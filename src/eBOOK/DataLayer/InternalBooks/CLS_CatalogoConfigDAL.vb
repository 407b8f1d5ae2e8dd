' Reads and writes the "iCatalogoConfig" book. The constructor resolves the physical table name
' through CLS_MAESTRA and takes the connection string from CONFIG. The query, delete and
' code-check methods build SQL text against that resolved table, and every single-row lookup maps
' its first result row through the DataRow overload of GetEntityObject. Insert and Update work
' differently: they pass the book name and a field list to InsertinBook and UpdateinBook instead
' of writing SQL themselves. Most methods write an exception's message to the console and rethrow
' it as a plain Exception carrying only that message.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.ModEnums

Namespace eBook.DataLayer.InternalBooks

Public Class CLS_CatalogoConfigDAL

#Region "Constants"

    ''' <summary>
    ''' The same name is used to look up the table in the constructor and to address the book in
    ''' Insert and Update, so both paths reach the same data.
    ''' </summary>
    Public Const BookName As String = "iCatalogoConfig"

#End Region

#Region "Variables"

    ''' <summary>
    ''' Variable con el nombre de la tabla del libro
    ''' </summary>
    ''' <remarks>Esta variable se usa en las consultas a la BD</remarks>
    ''' <history>
    ''' Creado 09-05-2018
    ''' </history>
    Private _TableHeader As String = [String].Empty

#End Region

#Region "Constructors"

    Public Sub New()
        ' If CONFIG is Nothing or has no connection string, neither the connection string nor the
        ' table name is set, so the ConnectionString property must be assigned before any call.
        If Not CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                _ConnectionString = CONFIG.SystemConnectionString
                Dim vClsMaestraDAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.CLS_MAESTRA
                ' The table name is resolved once here; assigning ConnectionString later does not
                ' resolve it again.
                _TableHeader = vClsMaestraDAL.GetHeaderTableName(BookName)
            End If
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Cadena de conexion a la BD
    ''' </summary>
    Private _ConnectionString As String
    ''' <summary>
    ''' Insert and Update read the backing field directly while the other methods read this
    ''' property, but both see the same value.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return Me._ConnectionString
        End Get
        Set(ByVal value As String)
            Me._ConnectionString = value
        End Set
    End Property

#End Region

#Region "Methods"

#Region "Queries"

    ''' <summary>
    ''' <para>Creado 15-05-2018</para>
    ''' </summary>
    ''' <returns> Objeto del tipo CLS_CatalogoConfigInfo </returns>
    Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CatalogoConfigInfo
        Try
            Dim EntityObject As New CLS_CatalogoConfigInfo
            ' A Nothing row yields an entity with default property values, not Nothing.
            If Not Row Is Nothing Then
                With EntityObject
                    ' Each column is checked for DBNull so that a null leaves the property at its
                    ' default. A column missing from the row makes the indexer throw, which is
                    ' rethrown below.
                    If Not IsDBNull(Row("Id")) Then
                        .Id = CType(Row("Id"), Int32)
                    End If

                    If Not IsDBNull(Row("Code")) Then
                        .Code = CType(Row("Code"), String)
                    End If

                    If Not IsDBNull(Row("Name")) Then
                        .Name = CType(Row("Name"), String)
                    End If

                    If Not IsDBNull(Row("Description")) Then
                        .Description = CType(Row("Description"), String)
                    End If

                    If Not IsDBNull(Row("IdCatalog")) Then
                        .IdCatalog = CType(Row("IdCatalog"), Int32)
                    End If

                    If Not IsDBNull(Row("IdTreeConfig")) Then
                        .IdTreeConfig = CType(Row("IdTreeConfig"), Int32)
                    End If

                End With
            End If
            Return EntityObject
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ' Callers receive a plain Exception with the same message, not the original exception
            ' type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Retorna todos los objetos de la tabla
    ''' </summary>
    ''' <returns> Objeto del tipo DataTable </returns>
    Public Function GetEntityObject() As DataTable
        Try
            ' Because this uses select *, the column names must match those read by the DataRow
            ' overload above.
            Dim DtRes As DataTable = SqlHelper.ExecuteDatatable(String.Format("" _
                                                              & "select * " _
                                                              & "From {0}", _TableHeader), ConnectionString)
            Return DtRes
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <param name="Code"> Codigo del catalogo</param>
    ''' <summary>
    ''' Retorna un objeto del tipo CLS_CatalogoConfigInfo
    ''' </summary>
    ''' <returns> Objeto del tipo CLS_CatalogoConfigInfo</returns>
    Public Function GetEntityObject(ByVal Code As String) As CLS_CatalogoConfigInfo
        Dim Resultado As CLS_CatalogoConfigInfo = Nothing
        Try
            Dim DtRes As DataTable = SqlHelper.ExecuteDatatable(String.Format("" _
                                                                 & "Select * From {0} " _
                                                                 & "Where {1} = '{2}'", _TableHeader, "Code", If(Code, String.Empty).Replace("'", "''")), ConnectionString)
            If Not DtRes Is Nothing Then
                If DtRes.Rows.Count > 0 Then
                    ' Only the first matching row is mapped; any further rows with the same code
                    ' are ignored.
                    Resultado = GetEntityObject(DtRes.Rows(0))
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw New Exception(ex.Message)
        End Try
        ' Stays Nothing when no row matches.
        Return Resultado
    End Function

    ''' <summary>
    ''' Retorna un objeto del tipo CLS_CatalogoConfigInfo
    ''' </summary>
    ''' <param name="Id"> Id del catalogo</param>
    ''' <returns> Objeto del tipo CLS_CatalogoConfigInfo </returns>
    Public Function GetEntityObject(ByVal Id As Int32) As CLS_CatalogoConfigInfo
        Dim EntityObject As CLS_CatalogoConfigInfo = Nothing
        ' This overload has no Try block, so database exceptions reach the caller with their
        ' original type. Because Id is an Int32, it is formatted into the SQL as a bare number.
        Dim DtRes As DataTable = SqlHelper.ExecuteDatatable(String.Format("" _
                                                            & "Select * " _
                                                            & "From {0} " _
                                                            & "Where Id = {1}", _TableHeader, Id), ConnectionString)
        If Not DtRes Is Nothing Then
            If DtRes.Rows.Count > 0 Then
                EntityObject = GetEntityObject(DtRes.Rows(0))
            End If
        End If
        Return EntityObject
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserta y retorna el Id insertado
    ''' </summary>
    Public Function Insert(ByVal CatalogoConfigInfo As CLS_CatalogoConfigInfo) As Int32
        Try
            ' When the argument is Nothing, execution leaves the block without a Return, so the
            ' function yields 0, the default for Int32.
            If Not CatalogoConfigInfo Is Nothing Then
                With CatalogoConfigInfo
                    Dim vFields As New List(Of CLS_FieldValues)

                    ' Id is not added to the list; the value InsertinBook returns is passed back
                    ' as the result.
                    vFields.Add(New CLS_FieldValues("Code", .Code, FieldType.Texto))
                    vFields.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                    vFields.Add(New CLS_FieldValues("Name", .Name, FieldType.Texto))
                    vFields.Add(New CLS_FieldValues("IdCatalog", .IdCatalog, FieldType.Numero))
                    vFields.Add(New CLS_FieldValues("IdTreeConfig", .IdTreeConfig, FieldType.Numero))

                    Dim vId = eBOOK.DataLayer.Functions.InsertinBook(BookName, vFields, Nothing, _ConnectionString)

                    Return vId
                End With
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Actualiza una fila en la tabla
    ''' </summary>
    Public Function Update(ByVal CatalogoConfigInfo As CLS_CatalogoConfigInfo) As Int32
        Try
            If Not CatalogoConfigInfo Is Nothing Then
                With CatalogoConfigInfo
                    Dim vFields As New List(Of CLS_FieldValues)


                    vFields.Add(New CLS_FieldValues("Code", .Code, FieldType.Texto))
                    vFields.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                    vFields.Add(New CLS_FieldValues("Name", .Name, FieldType.Texto))
                    vFields.Add(New CLS_FieldValues("IdCatalog", .IdCatalog, FieldType.Numero))
                    vFields.Add(New CLS_FieldValues("IdTreeConfig", .IdTreeConfig, FieldType.Numero))

                    ' The field list matches Insert's, and .Id picks the row to change.
                    Dim vId = eBOOK.DataLayer.Functions.UpdateinBook(BookName, vFields, Nothing, .Id, _ConnectionString)

                    Return vId
                End With
            End If

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Elimina un row en la tabla
    ''' </summary>
    Public Function Delete(ByVal Id As Int32) As Int32
        Try
            ' The scalar result of the DELETE is converted to Int32 and returned as is.
            Dim vValue As Int32 = SqlHelper.ExecuteScalar(String.Format("" _
                                                          & "DELETE FROM {0} WHERE Id = {1}", _TableHeader, Id), ConnectionString)
            Return vValue
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

#Region "Specials"

    ''' <param name="Code"> Codigo del catalogo</param>
    ''' <summary>
    ''' <para>Verifica si el campo Codigo ya existe en la BD</para>
    ''' </summary>
    ''' <returns> Objeto del tipo Boolean </returns>
    Public Function VerifyCodeField(ByVal Code As String) As Boolean
        Dim vCodeCatalogo As String
        Try
            ' With no resolved table name, no query runs and the function falls through to return
            ' False.
            If Not String.IsNullOrWhiteSpace(_TableHeader) Then
                vCodeCatalogo = SqlHelper.ExecuteScalar(String.Format("" _
                                                        & "SELECT Code FROM {0} WHERE Code = '{1}'", _TableHeader, If(Code, String.Empty).Replace("'", "''")), ConnectionString)
                ' An empty or missing result, meaning no matching code, also falls through to
                ' return False.
                If String.IsNullOrEmpty(vCodeCatalogo) Then
                Else
                    ' Comparing the upper-cased strings makes the final check case-insensitive on
                    ' top of whatever matching the database applied in the WHERE clause.
                    If String.Compare(vCodeCatalogo.ToUpper, Code.ToUpper) = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        Catch ex As Exception
            ' Unlike the other methods, this one rethrows without writing to the console.
            Throw New Exception(ex.Message)
        End Try
    End Function
#End Region

#End Region

End Class

End Namespace
