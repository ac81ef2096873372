' Stand-in for the MeloongCore library (MeloongCore.Wpf.Dialogs), written for this project. Uses the WPF dialogs.
Imports Microsoft.Win32

Namespace MeloongCore.Wpf

    Public NotInheritable Class Dialogs

        Private Sub New()
        End Sub

        ''' <summary>Lets the user pick folders; returns the chosen paths, empty when cancelled.</summary>
        Public Shared Function SelectFolder(Title As String, Optional Multiple As Boolean = False, Optional InitialDirectory As String = Nothing) As List(Of String)
            Dim Dialog As New OpenFolderDialog With {.Title = Title, .Multiselect = Multiple}
            If Not String.IsNullOrEmpty(InitialDirectory) Then Dialog.InitialDirectory = InitialDirectory
            If Not Dialog.ShowDialog().GetValueOrDefault() Then Return New List(Of String)
            Return Dialog.FolderNames.ToList()
        End Function

        ''' <summary>Lets the user pick files; Filter is in the "描述|*.ext" form. Returns the chosen paths, empty when cancelled.</summary>
        Public Shared Function SelectFile(Title As String, Optional Multiple As Boolean = False, Optional Filter As String = Nothing, Optional InitialDirectory As String = Nothing) As List(Of String)
            Dim Dialog As New OpenFileDialog With {.Title = Title, .Multiselect = Multiple}
            If Not String.IsNullOrEmpty(Filter) Then Dialog.Filter = Filter
            If Not String.IsNullOrEmpty(InitialDirectory) Then Dialog.InitialDirectory = InitialDirectory
            If Not Dialog.ShowDialog().GetValueOrDefault() Then Return New List(Of String)
            Return Dialog.FileNames.ToList()
        End Function

    End Class

End Namespace
