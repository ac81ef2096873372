Imports System.Reflection

' These tests change shared settings (runtime mode, selected version), so they run apart from the other settings tests.
<Collection("Settings")>
Public Class EntrySettingsTests
    ''' <summary>Drops the settings kept in memory, so the next read comes from Setup.json.</summary>
    Private Shared Sub ReloadSettings()
        Dim Flags = BindingFlags.NonPublic Or BindingFlags.Static
        SyncLock GetType(Settings).GetField("StoreLock", Flags).GetValue(Nothing)
            GetType(Settings).GetField("Store", Flags).SetValue(Nothing, Nothing)
        End SyncLock
    End Sub

    <Fact>
    Public Sub EntryAliasSurvivesSettingsReload()
        Dim Key = "pack:" & TestEnv.NewProfile()
        ModDshEntry.SetEntryAlias(Key, "  我的环境  ")
        ReloadSettings()
        Assert.Equal("我的环境", ModDshEntry.GetEntryAlias(Key))

        ' An empty alias removes the stored one.
        ModDshEntry.SetEntryAlias(Key, "")
        ReloadSettings()
        Assert.Equal("", ModDshEntry.GetEntryAlias(Key))
    End Sub

    <Fact>
    Public Sub PackEntryWithoutStoredVersionUsesSelectedVersion()
        Dim Loose = TestEnv.NewProfile()
        Dim Bound = TestEnv.NewProfile()
        Dim Selected = "9.0." & Loose
        Settings.Set("HarnessRuntimeMode", "windows")
        Settings.Set("HarnessSelectedVersionWin", Selected)
        Try
            Directory.CreateDirectory(ModDshHome.DshProfileDirForNative(Loose))
            Directory.CreateDirectory(ModDshHome.DshProfileDirForNative(Bound))
            ModDshEntry.BindPackEntry(Bound, "绑定的包", "9.1.0")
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
