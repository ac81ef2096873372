''' <summary>Folders and names for the tests. test.runsettings points HOME at /tmp/dshl-test-home.</summary>
Public Module TestEnv
    Public ReadOnly Root As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)

    ''' <summary>A fresh folder under the run's home.</summary>
    Public Function NewFolder() As String
        Dim Folder = Path.Combine(Root, "t", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>A profile name no other test uses.</summary>
    Public Function NewProfile() As String
        Return "t" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function
End Module
