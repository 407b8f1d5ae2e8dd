' Stand-in for Microsoft SQL Server: the catalog view INFORMATION_SCHEMA.PARAMETERS, one row per
' parameter of each stored procedure and function, read from the module's definition.
Imports System.Collections.Generic
Imports System.Linq

Namespace SqlServerStandIn

    Partial Friend Class EngineSession

        Private Const ParameterColumns As String = "SPECIFIC_CATALOG nvarchar(128), SPECIFIC_SCHEMA nvarchar(128), SPECIFIC_NAME nvarchar(128), ORDINAL_POSITION int, PARAMETER_MODE nvarchar(10), PARAMETER_NAME nvarchar(128), DATA_TYPE nvarchar(128)"

        ''' <summary>The rows of INFORMATION_SCHEMA.PARAMETERS for the modules of the database (objs as ObjectsOf gives them).</summary>
        Private Function ParameterRows(objs As List(Of Object()), catName As String) As List(Of Object())
            Dim rows As New List(Of Object())
            For Each o In objs.Where(Function(x) "P FN TF IF".Split(" "c).Contains(CStr(x(2))))
                Dim d = ParseModule(New ModuleInfo With {.Id = CLng(o(0)), .Name = CStr(o(1)), .Type = CStr(o(2)), .Definition = TextOf(o(4))})
                For i = 0 To d.Params.Count - 1
                    Dim p = d.Params(i)
                    rows.Add({catName, "dbo", o(1), CLng(i + 1), If(p.IsOutput, "INOUT", "IN"), p.Name, If(p.Type Is Nothing, Nothing, p.Type.Name)})
                Next
            Next
            Return rows
        End Function

    End Class

End Namespace
