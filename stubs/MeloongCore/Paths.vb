' Stand-in for the MeloongCore library (MeloongCore.Paths), written for this project.

Namespace MeloongCore

    Public NotInheritable Class Paths

        Private Sub New()
        End Sub

        ''' <summary>The program folder, ending with a directory separator.</summary>
        Public Shared ReadOnly Property Base As String = GetBase()

        Private Shared Function GetBase() As String
            Dim Folder = AppContext.BaseDirectory
            If Not Folder.EndsWith(Path.DirectorySeparatorChar) AndAlso Not Folder.EndsWith(Path.AltDirectorySeparatorChar) Then Folder &= Path.DirectorySeparatorChar
            Return Folder
        End Function

    End Class

End Namespace
