Namespace Templates
    ''' <summary>
    ''' The SQL texts and messages CLS_Template builds its statements from (imported by it as
    ''' LORVAVEX.MINETRA.CoreFoundation.Templates). They are the project's resources, under their keys.
    ''' </summary>
    Public Module TemplateStrings

        ''' <summary>The resource stored under Key; Nothing when there is none.</summary>
        Public Function GetString(ByVal Key As String) As String
            Return My.Resources.ResourceManager.GetString(Key)
        End Function

    End Module
End Namespace
