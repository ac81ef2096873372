' These tests change shared settings (runtime mode, selected version), so they run apart from the other settings tests.
<Collection("Settings")>
Public Class EntrySettingsTests
    ''' <summary>
    ''' Sets an upstream on a pack profile that already has a hand-written patch entry, then applies
    ''' it. It checks that the managed block goes after the user's text, behind a marker line. It
    ''' then checks that clearing the upstream and applying again gives back the user's text
    ''' exactly.
    ''' </summary>
    <Fact>
    Public Sub EntryUpstreamIsAManagedPatchBlockBesideTheUsersOwn()
        Dim Name = TestEnv.NewProfile()
        ' A non-ASCII letter in the profile becomes "_" in the credential ref name.
        Dim Profile = Name & "包"
        Dim Dir = Path.Combine(ModDshHome.PackHomeNative(Profile), "profiles", Profile)
        Directory.CreateDirectory(Dir)
        ' An empty package.json goes into the profile folder beside the patch file that the test
        ' reads and writes.
        File.WriteAllText(Path.Combine(Dir, "package.json"), "{}")
        Dim PatchPath = Path.Combine(Dir, "cordis.patch.yml")
        Dim Own = "- id: my-plugin" & vbLf & "  config:" & vbLf & "    a: 1" & vbLf
        File.WriteAllText(PatchPath, Own)
        ' With runtime mode windows and a selected version, the pack is listed under the key
        ' "win:pack:" plus the profile name. The Finally block resets both settings and deletes
        ' the whole default versions directory.
        Settings.Set("HarnessRuntimeMode", "windows")
        Settings.Set("HarnessSelectedVersionWin", TestEnv.NewNativeVersion())
        Try
            Dim Key = "win:pack:" & Profile
            ModDshEntry.SetEntryUpstream(Key, "https://api.deepseek.com/v1", "sk-entry")
            Dim Entry = ModDshEntry.ListDshEntries().Single(Function(e) e.EntryKey = Key)
            ModDshEntry.ApplyEntryUpstream(Entry)
            ' Upper-cased name plus "_" for the appended non-ASCII letter; for example, profile
            ' "abc包" gives DSHL_KEY_ABC_.
            Dim KeyEnv = "DSHL_KEY_" & Name.ToUpperInvariant() & "_"
            ' The expected file is the user's text unchanged, then the marker line, then the
            ' block. The base URL is expected without the /v1 that was passed in.
            Assert.Equal(Own & "# DSHL-MANAGED" & vbLf & "- id: llm-deepseek" & vbLf & "  config:" & vbLf &
                         "    baseURL: ""https://api.deepseek.com""" & vbLf & "    apiKeyEnv: " & KeyEnv & vbLf, File.ReadAllText(PatchPath))
            ' The key itself is kept in the pack home's credentials file under that env name, and
            ' never in the patch.
            Assert.Contains(KeyEnv & ": ""sk-entry""", File.ReadAllText(Path.Combine(ModDshHome.PackHomeNative(Profile), ".credentials.yaml")))

            ' Clearing the upstream removes the managed block only.
            ModDshEntry.SetEntryUpstream(Key, "", "")
            ModDshEntry.ApplyEntryUpstream(Entry)
            ' Exact equality means the marker line and every line added with the block are gone as
            ' well.
            Assert.Equal(Own, File.ReadAllText(PatchPath))
        Finally
            Settings.Reset("HarnessRuntimeMode")
            Settings.Reset("HarnessSelectedVersionWin")
            Directory.Delete(ModWinRuntime.DefaultWinVersionsDir, True)
            Directory.Delete(ModDshHome.PackHomeNative(Profile), True)
            ' Drops the listed entries so that later listings do not show the deleted profile.
            ModDshEntry.InvalidateDshEntries()
        End Try
    End Sub

    ''' <summary>
    ''' One pack profile is bound with a display name and version, and one is never bound. The
    ''' unbound one must report the selected version from settings; the bound one must report its
    ''' own version and display name.
    ''' </summary>
    <Fact>
    Public Sub PackEntryWithoutStoredVersionUsesSelectedVersion()
        Dim Loose = TestEnv.NewProfile()
        Dim Bound = TestEnv.NewProfile()
        ' Made unique per run by appending the fresh profile name, for example "9.0.abc".
        Dim Selected = "9.0." & Loose
        Settings.Set("HarnessRuntimeMode", "windows")
        Settings.Set("HarnessSelectedVersionWin", Selected)
        Try
            Directory.CreateDirectory(ModDshHome.DshProfileDirForNative(Loose))
            Directory.CreateDirectory(ModDshHome.DshProfileDirForNative(Bound))
            ModDshEntry.BindPackEntry(Bound, "绑定的包", "9.1.0")
            ' Invalidated after binding so that the next listing is built again and shows the
            ' binding.
            ModDshEntry.InvalidateDshEntries()
            Dim Entries = ModDshEntry.ListDshEntries()
            Dim LooseEntry = Entries.Single(Function(e) e.EntryKey = "win:pack:" & Loose)
            Assert.Equal("pack", LooseEntry.Kind)
            Assert.Equal(Selected, LooseEntry.DshVersionDir)
            Dim BoundEntry = Entries.Single(Function(e) e.EntryKey = "win:pack:" & Bound)
            Assert.Equal("9.1.0", BoundEntry.DshVersionDir)
            Assert.Equal("绑定的包", BoundEntry.Display)
        Finally
            Settings.Reset("HarnessRuntimeMode")
            Settings.Reset("HarnessSelectedVersionWin")
            Directory.Delete(ModDshHome.DshProfileDirForNative(Loose), True)
            Directory.Delete(ModDshHome.DshProfileDirForNative(Bound), True)
            ModDshEntry.InvalidateDshEntries()
        End Try
    End Sub
End Class
