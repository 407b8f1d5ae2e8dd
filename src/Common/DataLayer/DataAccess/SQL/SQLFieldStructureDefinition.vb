Namespace Common.DataLayer.DataAccess.SQL
''' <summary>
''' Definición de campo de tablas SQLServer
''' </summary>
Public Class SQLFieldStructureDefinition
    ''' <summary>
    ''' Nombre del campo
    ''' </summary>
    Public Property FieldName As String = String.Empty
    ''' <summary>
    ''' Tipo de campo (tipo de datos)
    ''' </summary>
    Public Property FieldType As SqlDbType
    ''' <summary>
    ''' Especifica si el campo va un valor o no nulo
    ''' </summary>
    Public Property IsNullable As Boolean
    ''' <summary>
    ''' Especifica si el campo es de identidad (auto incremental)
    ''' </summary>
    Public Property IsIdentity As Boolean
    ''' <summary>
    ''' Especifica si el campo forma parte de la clave priminaria de la tabla
    ''' </summary>
    Public Property IsPrimaryKey As Boolean

End Class
End Namespace
