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

    ''' <summary>Installs a native dsh version whose upstream plugin is llm-deepseek and returns its name.
    ''' Remove it with Directory.Delete(ModWinRuntime.DefaultWinVersionsDir, True).</summary>
    Public Function NewNativeVersion() As String
        Dim Name = "9.9." & NewProfile()
        Dim Prefix = ModWinRuntime.WinVersionDir(Name)
        Dim LibDir = Path.Combine(Prefix, "node_modules", "@deepseek-ai", "dsh-llm-deepseek", "lib")
        Directory.CreateDirectory(LibDir)
        File.WriteAllText(Path.Combine(LibDir, "index.js"), "fetch(baseURL + '/chat/completions')")
        ' The version list finds dsh.cmd through Path.Combine, the lookup appends it to the "\"-ended
        ' prefix: one file on Windows, two on Linux.
        File.WriteAllText(Prefix & "dsh.cmd", "")
        Directory.CreateDirectory(Path.Combine(ModWinRuntime.DefaultWinVersionsDir, Name))
        File.WriteAllText(Path.Combine(ModWinRuntime.DefaultWinVersionsDir, Name, "dsh.cmd"), "")
        Return Name
    End Function
End Module
