' Stand-in for the maker's PROCNASA library: BusinessLayer.CLS_FileAccess, reading and writing local
' files. A relative path is taken from the working directory, as .NET does.
Imports System.IO

Namespace BusinessLayer

    Public NotInheritable Class CLS_FileAccess

        Private Shared Function FullPath(ByVal FilePath As String) As String
            If Path.IsPathRooted(FilePath) Then Return FilePath
            ' A Windows drive path (C:\Temp\x.txt) on a host without drives lands under the temporary folder (C/Temp/x.txt).
            If Path.DirectorySeparatorChar = "/"c AndAlso FilePath Like "[A-Za-z]:\*" Then
                Dim mapped As String = Path.Combine(Path.GetTempPath(), FilePath.Substring(0, 1), FilePath.Substring(3).Replace("\"c, "/"c))
                Directory.CreateDirectory(Path.GetDirectoryName(mapped))
                Return mapped
            End If
            Return Path.GetFullPath(FilePath)
        End Function

        ''' <summary>The whole content of a file.</summary>
        Public Shared Function GetFileAsByteArray(ByVal FilePath As String) As Byte()
            Return File.ReadAllBytes(FullPath(FilePath))
        End Function

        ''' <summary>Writes the text to the file, replacing what it held.</summary>
        Public Shared Sub WriteTextFile(ByVal FilePath As String, ByVal Text As String)
            File.WriteAllText(FullPath(FilePath), Text)
        End Sub

    End Class

End Namespace
