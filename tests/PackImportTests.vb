Imports System.IO.Compression
Imports Newtonsoft.Json.Linq

''' <summary>
''' Checks that ModModpack.ModpackInstall tells a distribution zip from a dspack by the entries
''' inside the archive, and that it refuses a zip that is neither. It also covers the merge used on
''' pack update and the export of a profile to a dspack.
''' </summary>
Public Class PackImportTests
    ''' <summary>Writes a zip with the given entries (name, text) into a fresh folder.</summary>
    Friend Shared Function MakeZip(FileName As String, ParamArray Entries As String()()) As String
        ' Each zip is written into its own new folder, so tests can reuse a FileName such as
        ' "pack.zip" without clashing.
        Dim ZipPath = Path.Combine(TestEnv.NewFolder(), FileName)
        Using Zip = ZipFile.Open(ZipPath, ZipArchiveMode.Create)
            For Each Entry In Entries
                ' Entry(0) is the path inside the archive and Entry(1) is its text. Disposing the
                ' writer closes the entry stream before the next CreateEntry call, which
                ' ZipArchiveMode.Create requires because only one entry may be open at a time.
                Using Writer As New StreamWriter(Zip.CreateEntry(Entry(0)).Open())
                    Writer.Write(Entry(1))
                End Using
            Next
        End Using
        ' The path is returned only after the Using block has disposed the archive, so the zip
        ' file on disk is complete when a caller opens it.
        Return ZipPath
    End Function

    ''' <summary>A distribution descriptor; a required protocol, if given, is one the launcher does not know.</summary>
    Friend Shared Function Descriptor(DisplayName As String, Optional UnknownRequired As Boolean = False) As String
        ' When UnknownRequired is False the protocols array stays empty, so the descriptor asks
        ' for no protocol at all.
        Dim Protocols As New JArray
        If UnknownRequired Then Protocols.Add(New JObject From {{"apiVersion", "future.distribution.dsh.dev/v1"}, {"kind", "Future"}, {"required", True}, {"spec", New JObject}})
        Return New JObject From {{"apiVersion", "distribution.dsh.dev/v1alpha1"}, {"kind", "DistributionDescriptor"},
            {"distribution", New JObject From {{"id", "urn:dsh:test"}, {"version", "1.0.0"}}}, {"displayName", DisplayName}, {"protocols", Protocols}}.ToString()
    End Function

    <Fact>
    Public Sub DistributionZipLandsInLibraryAndOtherZipsAreRefused()
        ' The fresh profile name serves as the display name, and the pack is expected in a library
        ' folder of the same name.
        Dim Name = TestEnv.NewProfile()
        ' The descriptor may sit in one top folder; files outside that folder are not extracted.
        Dim ZipPath = MakeZip("dist.zip", {"pack/" & ModDistribution.DistributionDescriptorName, Descriptor(Name)}, {"pack/env/a.txt", "hello"}, {"stray.txt", "x"})
        ' The install waits at most 30 seconds; the file assertions below only make sense once it
        ' has finished.
        ModModpack.ModpackInstall(ZipPath).WaitForExit(Timeout:=TimeSpan.FromSeconds(30))
        Dim Target = Path.Combine(ModDistribution.DistributionLibraryRoot(), Name)
        Assert.Equal("hello", File.ReadAllText(Path.Combine(Target, "env", "a.txt")))
        Assert.True(File.Exists(Path.Combine(Target, ModDistribution.DistributionDescriptorName)))
        ' stray.txt sits at the archive root, outside the "pack/" folder that holds the
        ' descriptor, so it must not be copied.
        Assert.False(File.Exists(Path.Combine(Target, "stray.txt")))

        ' A plain zip is neither kind of pack.
        Dim Plain = Assert.ThrowsAny(Of Exception)(Function() ModModpack.ModpackInstall(MakeZip("plain.zip", {"readme.txt", "x"})))
        ' The exception comes straight from the ModpackInstall call rather than from waiting on
        ' it.
        Assert.Contains("无法识别该整合包", Plain.Message)

        ' A distribution that requires an unknown protocol is refused before anything is written.
        Dim Other = TestEnv.NewProfile()
        Dim Refused = Assert.ThrowsAny(Of Exception)(Function() ModModpack.ModpackInstall(MakeZip("future.zip", {ModDistribution.DistributionDescriptorName, Descriptor(Other, True)})))
        Assert.Contains("协议不受支持", Refused.Message)
        ' No library folder for Other shows that the refusal came before any extraction.
        Assert.False(Directory.Exists(Path.Combine(ModDistribution.DistributionLibraryRoot(), Other)))
    End Sub

    <Fact>
    Public Sub DspackWithBadManifestIsRefused()
        ' The marker entry is what makes the archive count as a dspack; the manifest is then
        ' checked on its own.
        Dim Marker = {ModDspack.DspackMarkerName, "{""format"":""dspack"",""version"":3}"}
        ' manifestVersion 2 lies below the supported range of 3 to 5.
        Dim OldManifest = MakeZip("old.dspack", Marker, {ModDspack.DspackManifestName, "{""manifestVersion"":2,""name"":""old"",""version"":""1.0.0""}"})
        Dim Ex = Assert.ThrowsAny(Of Exception)(Function() ModModpack.ModpackInstall(OldManifest))
        Assert.Contains("仅支持 manifest v3/v4/v5", Ex.Message)

        ' The marker is present but no manifest entry exists, and package.json alone is not
        ' accepted in its place.
        Dim NoManifest = MakeZip("none.dspack", Marker, {"package.json", "{}"})
        Ex = Assert.ThrowsAny(Of Exception)(Function() ModModpack.ModpackInstall(NoManifest))
        Assert.Contains("缺少有效的 manifest.json", Ex.Message)
    End Sub

    <Fact>
    Public Sub PackUpdateMergeKeepsManagedBlocksAndTakesTheNewPacksOthers()
        Dim Managed = "# DSHL-MANAGED" & vbLf & "- id: llm-deepseek" & vbLf & "  config:" & vbLf & "    apiKeyEnv: DSHL_KEY_A" & vbLf
        Dim Ours = Managed & "- id: p" & vbLf & "  config:" & vbLf & "    a: 1" & vbLf
        ' Worked case: Ours starts with the block marked "# DSHL-MANAGED" for llm-deepseek, and
        ' Theirs has "config: {}" for that id. The marked block survives unchanged, while the
        ' unmarked block for p takes Theirs' "a: 2" over Ours' "a: 1".
        Dim Theirs = "- id: llm-deepseek" & vbLf & "  config: {}" & vbLf & "- id: p" & vbLf & "  config:" & vbLf & "    a: 2" & vbLf
        ' Without the old pack's text, an unmarked block both sides share takes the new pack's version.
        Assert.Equal(Managed & "- id: p" & vbLf & "  config:" & vbLf & "    a: 2" & vbLf, ModDshEntry.MergePatchForPackUpdate(Nothing, Ours, Theirs))
    End Sub

    <Fact>
    Public Sub ExportedProfileIsADspackWithoutSecrets()
        Dim Profile = TestEnv.NewProfile()
        Dim Dir = ModDshHome.DshProfileDirForNative(Profile)
        Directory.CreateDirectory(Path.Combine(Dir, "config"))
        Directory.CreateDirectory(Path.Combine(Dir, "node_modules", "m"))
        ' The package name carries a "dsh-profile-" prefix, yet the manifest name is expected to
        ' be the bare profile name. The version 2.3.4 is expected to carry over to the manifest.
        File.WriteAllText(Path.Combine(Dir, "package.json"), "{""name"":""dsh-profile-" & Profile & """,""version"":""2.3.4"",""dependencies"":{""a"":""^1.0.0""}}")
        File.WriteAllText(Path.Combine(Dir, "config", "x.yml"), "k: v")
        ' A credentials file and a node_modules tree are planted so the test can show that neither
        ' reaches the archive.
        File.WriteAllText(Path.Combine(Dir, ".credentials.yaml"), "secret: 1")
        File.WriteAllText(Path.Combine(Dir, "node_modules", "m", "index.js"), "")
        Try
            Dim Out = ModDspack.ExportProfileToDspack(Profile, Nothing, TestEnv.NewFolder(), DisplayName:="导出测试")
            Using Zip = ZipFile.OpenRead(Out)
                Assert.True(ModDspack.IsDspackArchive(Zip))
                Dim Names = Zip.Entries.Select(Function(e) e.FullName).ToList()
                Assert.Contains("package.json", Names)
                ' Files from the profile's config folder are expected under "overrides/" in the
                ' archive.
                Assert.Contains("overrides/config/x.yml", Names)
                Assert.DoesNotContain(Names, Function(n) n.Contains(".credentials.yaml") OrElse n.Contains("node_modules"))
                Dim Manifest = ModDspack.ParseDspackManifest(JObject.Parse(New StreamReader(Zip.GetEntry(ModDspack.DspackManifestName).Open()).ReadToEnd()))
                Assert.Equal(Profile, Manifest.Name)
                Assert.Equal("2.3.4", Manifest.Version)
                Assert.Equal(Profile, Manifest.ProfileName)
                Assert.Equal("导出测试", Manifest.DisplayName)
            End Using
        Finally
            ' Runs even when an assertion fails, so the planted credentials file does not outlive
            ' the test.
            Directory.Delete(Dir, True)
        End Try
    End Sub
End Class
