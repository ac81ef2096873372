' Switching the DSH_HOME mode and migrating move every profile of the normal homes, so the settings
' tests run apart from all others.
<CollectionDefinition("Settings", DisableParallelization:=True)>
Public Class SettingsCollection
End Class

''' <summary>
''' Joining the collection defined above keeps these tests from running in parallel with the other
''' settings tests.
''' </summary>
<Collection("Settings")>
Public Class HomeJobTests
    ''' <summary>
    ''' Writes a settings.yaml with an unrelated key into a fresh pack home and sets a default
    ''' upstream and key. It expects the job to add two provider blocks and write the key to
    ''' credentials, keeping the existing keys.
    ''' </summary>
    <Fact>
    Public Sub DefaultUpstreamGoesIntoEachNativeHome()
        Dim Home = ModDshHome.PackHomeNative(TestEnv.NewProfile())
        Directory.CreateDirectory(Path.Combine(Home, "profiles"))
        ' The job joins the file names to the home with "\", as on Windows.
        File.WriteAllText(Home & "\settings.yaml", "theme:" & vbLf & "  dark: true" & vbLf)
        Settings.Set("HarnessRuntimeMode", "windows")
        Settings.Set("HarnessSelectedVersionWin", TestEnv.NewNativeVersion())
        ' The URL ends in /v1. The first expected block drops it, and the second uses the
        ' /anthropic path in its place.
        Settings.Set("AssistantApiUrl", "https://api.deepseek.com/v1")
        Settings.Set("AssistantApiKey", "sk-default")
        Try
            ModDshEntry.InvalidateDshEntries()
            ModDshEntry.ApplyDefaultUpstreamToDsh()
            Dim Yaml = File.ReadAllText(Home & "\settings.yaml")
            Assert.Contains("theme:" & vbLf & "  dark: true", Yaml)
            ' Both blocks name the same DEEPSEEK_API_KEY env variable, so one credential entry
            ' serves both.
            Assert.Contains("llm-deepseek:" & vbLf & "  baseURL: ""https://api.deepseek.com""" & vbLf & "  apiKeyEnv: DEEPSEEK_API_KEY", Yaml)
            Assert.Contains("llm-deepseek-api-key:" & vbLf & "  baseURL: ""https://api.deepseek.com/anthropic""" & vbLf & "  apiKeyEnv: DEEPSEEK_API_KEY", Yaml)
            ' The key goes to the credentials file beside settings.yaml and not into settings.yaml
            ' itself.
            Assert.Contains("DEEPSEEK_API_KEY: ""sk-default""", File.ReadAllText(Home & "\.credentials.yaml"))
        Finally
            ' Every setting this test set is reset, so the next test in the collection sees
            ' defaults.
            For Each Key In {"HarnessRuntimeMode", "HarnessSelectedVersionWin", "AssistantApiUrl", "AssistantApiKey"}
                Settings.Reset(Key)
            Next
            Directory.Delete(ModWinRuntime.DefaultWinVersionsDir, True)
            ' These files are deleted by the same backslash names. Where "\" is not a separator,
            ' such a name is a file beside Home rather than inside it, and deleting Home would
            ' miss it.
            File.Delete(Home & "\settings.yaml")
            File.Delete(Home & "\.credentials.yaml")
            Directory.Delete(Home, True)
            ModDshEntry.InvalidateDshEntries()
        End Try
    End Sub

    ''' <summary>
    ''' Puts three profiles in the shared home: a normal one, a pack marked by a .dshpkcfg file, and
    ''' one whose name already exists in the independent home. It then migrates and checks where
    ''' each ends up.
    ''' </summary>
    <Fact>
    Public Sub IndependentModeTakesNormalProfilesAndSendsPacksHome()
        Dim SharedProfiles = Path.Combine(ModDshHome.SharedHomeNative(), "profiles")
        Dim Normal = TestEnv.NewProfile(), Pack = TestEnv.NewProfile(), Taken = TestEnv.NewProfile()
        For Each Name In {Normal, Pack, Taken}
            Directory.CreateDirectory(Path.Combine(SharedProfiles, Name))
        Next
        File.WriteAllText(Path.Combine(SharedProfiles, Pack, ".dshpkcfg"), "{}")
        ' The shared credentials hold a ref under the pack's upper-cased name. After migration the
        ' pack home's credentials must equal this text exactly.
        Dim Credentials = "version: 1" & vbLf & "refs:" & vbLf & "  " & Pack.ToUpperInvariant() & ": ""x""" & vbLf
        File.WriteAllText(Path.Combine(ModDshHome.SharedHomeNative(), ".credentials.yaml"), Credentials)
        Settings.Set("HarnessRuntimeMode", "windows")
        ' The mode is switched before the independent profiles folder is computed and the clashing
        ' Taken folder is made in it.
        ModDshHome.SetDshHomeMode(ModDshHome.DshHomeModes.Independent)
        Dim IndependentProfiles = Path.Combine(ModDshHome.NormalHomeNative(), "profiles")
        ' Creating Taken in the target beforehand gives a name clash that the migration must leave
        ' alone.
        Directory.CreateDirectory(Path.Combine(IndependentProfiles, Taken))
        Try
            ModDshHome.MigrateDshHomes(Nothing)
            ' A normal profile is moved rather than copied: it must be present in the target and
            ' gone from the shared home.
            Assert.True(Directory.Exists(Path.Combine(IndependentProfiles, Normal)))
            Assert.False(Directory.Exists(Path.Combine(SharedProfiles, Normal)))
            ' A name the target home already has stays where it was.
            Assert.True(Directory.Exists(Path.Combine(SharedProfiles, Taken)))
            ' The pack runs in its own home, and its credentials are there.
            Assert.Equal(ModDshHome.PackHomeNative(Pack), ModDshHome.DshHomeForProfileNative(Pack))
            Assert.Equal(Credentials, File.ReadAllText(Path.Combine(ModDshHome.PackHomeNative(Pack), ".credentials.yaml")))
        Finally
            Settings.Reset("DshHomeMode")
            Settings.Reset("HarnessRuntimeMode")
            ' Each folder is checked before deleting, because a failed migration can leave any of
            ' them in either home or nowhere.
            For Each Folder In {Path.Combine(IndependentProfiles, Normal), Path.Combine(IndependentProfiles, Taken), Path.Combine(SharedProfiles, Taken), ModDshHome.PackHomeNative(Pack)}
                If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Disabling must take the plugin's block out of the patch file, and enabling must put the same
    ''' text back. The other plugin's block stays throughout.
    ''' </summary>
    <Fact>
    Public Sub DisablingAPluginMovesItsMountBlockOutAndBack()
        Dim Target As New ModPluginExperience.PluginTarget With {.Distro = "windows", .IsNative = True, .Profile = TestEnv.NewProfile()}
        Dim Dir = ModDshHome.DshProfileDirForNative(Target.Profile)
        Directory.CreateDirectory(Dir)
        Dim PatchPath = Path.Combine(Dir, "cordis.patch.yml")
        ' Mount has no trailing newline, so the later Contains check holds whatever follows the
        ' restored block.
        Dim Mount = "- id: a1" & vbLf & "  name: ""@x/a""" & vbLf & "  config:" & vbLf & "    k: 1"
        File.WriteAllText(PatchPath, Mount & vbLf & "- id: b1" & vbLf & "  name: ""@x/b""" & vbLf)
        Try
            ModPluginExperience.SetPluginDisabled(Target, "@x/a", True)
            Assert.True(ModPluginExperience.IsPluginDisabled(Target, "@x/a"))
            ' Both the disabled state read back and the absence of the package name from the file
            ' are checked.
            Assert.DoesNotContain("@x/a", File.ReadAllText(PatchPath))
            Assert.Contains("- id: b1", File.ReadAllText(PatchPath))

            ModPluginExperience.SetPluginDisabled(Target, "@x/a", False)
            Assert.False(ModPluginExperience.IsPluginDisabled(Target, "@x/a"))
            ' CR characters are stripped first, so a block written back with CRLF endings still
            ' matches the LF-only Mount text.
            Assert.Contains(Mount, File.ReadAllText(PatchPath).Replace(vbCr, ""))

            ' A package with no mount block is refused.
            Dim Ex = Assert.ThrowsAny(Of Exception)(Sub() ModPluginExperience.SetPluginDisabled(Target, "@x/none", True))
            ' The refusal message must name the package that has no block.
            Assert.Contains("没有找到 @x/none", Ex.Message)
        Finally
            Directory.Delete(Dir, True)
        End Try
    End Sub
End Class
