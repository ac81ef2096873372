Imports MeloongCore
Imports MeloongCore.Wpf

Public Class PageDshSelectRight

    ''' <summary>A reload running on a worker thread, and whether another was asked for meanwhile.</summary>
    Private Loading As Boolean = False
    ''' <summary>
    ''' The flags are set in UpdateWsl and cleared in its RunInUi callback. Requests that arrive
    ''' during a reload therefore collapse into a single follow-up reload.
    ''' </summary>
    Private LoadAgain As Boolean = False

    Private Sub LoadedPage() Handles Me.Loaded
        ' Leftovers of earlier background deletions are cleaned up here.
        If IsWinRuntimeMode() Then ResumeNativeDirectoryCleanup()
        UpdateWsl()
    End Sub

#Region "列表"

    ''' <summary>Reloads the entries of the current runtime (WSL distro or native) and shows them.</summary>
    Public Sub UpdateWsl()
        ' A request made during a load is not dropped. It sets LoadAgain, and one more reload runs
        ' after the current one, however many requests came in meanwhile.
        If Loading Then
            LoadAgain = True
            Return
        End If
        Loading = True
        LabState.Text = "正在读取版本列表……"
        RunInThread(Sub()
                        Dim Entries As List(Of DshEntry) = Nothing
                        Dim Current As DshEntry = Nothing
                        Dim ErrorText As String = Nothing
                        Try
                            ' Reading happens off the UI thread. If CurrentEntry throws after
                            ' ListDshEntries succeeded, the entries read so far are still shown,
                            ' next to the error text.
                            Entries = ListDshEntries()
                            Current = CurrentEntry()
                        Catch ex As Exception
                            ErrorText = ex.Message
                            Logger.Warn(ex, "读取版本列表失败", LogBehavior.ToastIfDebug)
                        End Try
                        RunInUi(Sub()
                                    ' Loading is cleared before the follow-up call, so that
                                    ' UpdateWsl starts a real reload instead of queuing itself
                                    ' again.
                                    Loading = False
                                    ShowEntries(If(Entries, New List(Of DshEntry)), Current, ErrorText)
                                    If LoadAgain Then
                                        LoadAgain = False
                                        UpdateWsl()
                                    End If
                                End Sub, False)
                    End Sub)
    End Sub

    Private Sub ShowEntries(Entries As List(Of DshEntry), Current As DshEntry, ErrorText As String)
        PanList.Children.Clear()
        Dim Runtime = If(IsWinRuntimeMode(), "Windows 原生", "WSL · " & If(SelectedDistro?.Name, "未选择发行版"))
        If ErrorText IsNot Nothing Then
            LabState.Text = $"{Runtime}：读取版本列表失败：{ErrorText}"
        ElseIf Entries.Count = 0 Then
            LabState.Text = $"{Runtime}：还没有任何版本。请到「下载」页安装 dsh，或在左侧导入整合包。"
        Else
            LabState.Text = $"{Runtime}：共 {Entries.Count} 个版本。点击设为当前版本。"
        End If
        For Each Entry In Entries
            ' An entry is marked current when its EntryKey equals that of the current entry. With
            ' no current entry, none is marked.
            PanList.Children.Add(CreateEntryItem(Entry, Current IsNot Nothing AndAlso Current.EntryKey = Entry.EntryKey))
        Next
    End Sub

    Private Function CreateEntryItem(Entry As DshEntry, IsCurrent As Boolean) As MyListItem
        Dim Item As New MyListItem With {
            .Type = MyListItem.CheckTypes.Radio,
            .Title = Entry.Display,
            .Info = Entry.Info,
            .Logo = If(Entry.Kind = "dist" OrElse Entry.IsPack, "Pack", "Folder"),
            .ToolTip = Entry.Info,
            .Margin = New Thickness(0, 2, 0, 2)}
        ' IsSelected is set before any Check handler is attached. The handler below also ignores
        ' checks not raised by the mouse, so drawing the list never switches versions.
        Item.IsSelected = IsCurrent
        ' Dist entries are an environment library, not something that can be launched.
        If Entry.Kind <> "dist" Then
            AddHandler Item.Check, Sub(sender As FrameworkElement, e As RouteEventArgs)
                                       If Not e.RaiseByMouse Then Return
                                       SelectEntry(Entry)
                                   End Sub
        Else
            ' Dist entries get no Check handler and are shown as the link type instead of a radio.
            Item.Type = MyListItem.CheckTypes.Link
        End If
        Dim BtnSetup As New MyIconButton With {.Logo = "M12,8 A4,4 0 1 0 12,16 A4,4 0 1 0 12,8 Z M10.3,2 L13.7,2 14.2,4.6 16.4,5.5 18.6,4 21,6.4 19.5,8.6 20.4,10.8 23,11.3 23,12.7 20.4,13.2 19.5,15.4 21,17.6 18.6,20 16.4,18.5 14.2,19.4 13.7,22 10.3,22 9.8,19.4 7.6,18.5 5.4,20 3,17.6 4.5,15.4 3.6,13.2 1,12.7 1,11.3 3.6,10.8 4.5,8.6 3,6.4 5.4,4 7.6,5.5 9.8,4.6 Z", .ToolTip = "版本设置"}
        ' The settings button opens this entry's settings page on its default sub-page, whatever
        ' the entry's kind.
        AddHandler BtnSetup.Click, Sub() PageInstanceLeft.OpenEntry(Entry, FormMain.PageSubType.Default)
        Dim BtnDelete As New MyIconButton With {.Logo = "M6,7 L18,7 17,21 7,21 Z M9,3 L15,3 16,5 20,5 20,7 4,7 4,5 8,5 Z", .ToolTip = "删除"}
        ' The checks run in order: dist first, then any pack, then ver. A pack entry therefore
        ' goes to DeleteProfile whatever its Kind, unless it is dist. Any other entry only gets a
        ' red hint.
        AddHandler BtnDelete.Click, Sub()
                                        If Entry.Kind = "dist" Then
                                            DeleteDistEntry(Entry)
                                        ElseIf Entry.IsPack Then
                                            ' Nothing as the distro means the profile is deleted
                                            ' in the current runtime.
                                            DeleteProfile(Entry.Profile, Nothing)
                                        ElseIf Entry.Kind = "ver" Then
                                            DeleteVerEntry(Entry)
                                        Else
                                            Hint("系统自装的 dsh 不由启动器管理，无法在此删除。", HintType.Red, True)
                                        End If
                                    End Sub
        Item.Buttons = {BtnSetup, BtnDelete}
        Return Item
    End Function

    Private Sub SelectEntry(Entry As DshEntry)
        Try
            ' If SetCurrentEntry throws, the failure is shown as a toast, and no success hint or
            ' button refresh follows.
            SetCurrentEntry(Entry)
            Hint($"已切换到「{Entry.Display}」。", HintType.Green, True)
            FrmLaunchLeft?.RefreshButtonsUI()
        Catch ex As Exception
            Logger.Warn(ex, "切换版本失败", LogBehavior.Toast)
        End Try
    End Sub

    ''' <summary>After a deletion: refresh the lists, and leave the settings page of an entry that is gone.</summary>
    Private Sub AfterDelete(Entry As DshEntry)
        ' Called from the deleting worker thread. The stored metadata and entry data are dropped
        ' there, and all UI work goes through RunInUi.
        RemoveEntryMeta(Entry.EntryKey)
        InvalidateDshEntries()
        RunInUi(Sub()
                    UpdateWsl()
                    FrmLaunchLeft?.RefreshButtonsUI()
                    ' A settings page still editing the deleted entry is cleared. The view only
                    ' switches back to the version list when that page is the one on screen.
                    If PageInstanceLeft.EditingEntry IsNot Nothing AndAlso PageInstanceLeft.EditingEntry.EntryKey = Entry.EntryKey Then
                        PageInstanceLeft.EditingEntry = Nothing
                        If FrmMain.PageCurrent = FormMain.PageType.VersionSetup Then FrmMain.PageChange(FormMain.PageType.VersionSelect, FormMain.PageSubType.Default)
                    End If
                End Sub, False)
    End Sub

    Private Shared Function IsRunning(Match As Func(Of HarnessLaunchOptions, Boolean)) As Boolean
        SyncLock HarnessWatcherList
            ' A watcher counts as running while it is loading or running. The list is locked so it
            ' cannot change during the scan.
            Return HarnessWatcherList.Any(Function(w) (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running) AndAlso Match(w.Options))
        End SyncLock
    End Function

#End Region

#Region "导入"

    ''' <summary>Picks a pack file and hands it to ModpackInstall.</summary>
    Public Sub InstallPack()
        ' A cancelled dialog yields Nothing, and the null-conditional passes that on, which the
        ' next line treats as no choice.
        Dim FilePath = Dialogs.SelectFile("选择要导入的整合包", False, "整合包 (*.dspack;*.dspmh;*.zip)|*.dspack;*.dspmh;*.zip")?.FirstOrDefault()
        If String.IsNullOrWhiteSpace(FilePath) Then Return
        Hint("正在读取整合包……", HintType.Blue, True)
        RunInNewThread(Sub()
                           Try
                               ModpackInstall(FilePath, Nothing, Nothing)
                           Catch ex As OperationCanceledException
                               ' The user declined one of the import's questions.
                           Catch ex As Exception
                               Logger.Warn(ex, "导入整合包失败", LogBehavior.None)
                               Hint("导入整合包失败：" & ex.Message, HintType.Red, True)
                           End Try
                           ' Runs after success, cancel or failure alike, so the list always
                           ' reflects what the import left behind.
                           RunInUi(Sub() UpdateWsl(), False)
                       End Sub, "Import Pack", Threading.ThreadPriority.Normal)
    End Sub

#End Region

#Region "删除"

    ''' <summary>Deletes an installed distribution from the environment library.</summary>
    Public Sub DeleteDistEntry(Entry As DshEntry)
        If Entry Is Nothing OrElse Entry.Kind <> "dist" Then Return
        ' Anything other than 1 from MyMsgBox, the first button, cancels the deletion.
        If MyMsgBox($"确定要删除环境库中的「{Entry.Display}」吗？" & vbCrLf & Entry.FolderPath & vbCrLf & "该文件夹会被彻底删除。", "删除环境", "删除", "取消", "", True) <> 1 Then Return
        RunInNewThread(Sub()
                           Try
                               DeleteDistribution(Entry.FolderPath)
                               Hint($"已删除「{Entry.Display}」。", HintType.Green, True)
                               ' AfterDelete does its own UI marshalling, so it is safe to call it
                               ' from this worker thread.
                               AfterDelete(Entry)
                           Catch ex As Exception
                               Logger.Warn(ex, "删除环境失败", LogBehavior.None)
                               Hint("删除环境失败：" & ex.Message, HintType.Red, True)
                           End Try
                       End Sub, "Delete Distribution", Threading.ThreadPriority.Normal)
    End Sub

    ''' <summary>
    ''' Deletes a pack's profile (and its own pack home) in the given distro, or in the current runtime when DistroName is Nothing.
    ''' </summary>
    Public Sub DeleteProfile(Profile As String, Optional DistroName As String = Nothing)
        ' Invalid and built-in names are refused before anything else. The built-in lookup uses
        ' the trimmed name, and the name itself is trimmed right after.
        If Not IsValidProfileName(Profile) OrElse DshBuiltinProfiles.Contains(Profile.Trim()) Then
            Hint($"「{Profile}」不能删除。", HintType.Red, True)
            Return
        End If
        Profile = Profile.Trim()
        Dim IsNative = IsWinRuntimeMode()
        ' An explicit DistroName wins over the selected distro. In native mode no distro is needed
        ' at all.
        Dim Distro = If(DistroName, SelectedDistro?.Name)
        If Not IsNative AndAlso String.IsNullOrEmpty(Distro) Then
            Hint("没有可用的 WSL 发行版。", HintType.Red, True)
            Return
        End If
        ' The warning about stopping instances is added only while a watcher using this profile is
        ' loading or running. HarnessKillProfile then stops those watchers before anything is
        ' deleted.
        If MyMsgBox($"确定要删除整合包环境「{Profile}」吗？" & vbCrLf & "其中的插件、配置与数据都会被删除，且无法恢复。" & If(IsRunning(Function(o) o.Profile = Profile), vbCrLf & "使用该环境的运行中实例会先被停止。", ""), "删除整合包", "删除", "取消", "", True) <> 1 Then Return
        ' Carries only what AfterDelete needs: the key is normalised the same way pack entries are
        ' keyed, so stored metadata and an open settings page for this pack both match it.
        Dim Entry As New DshEntry With {.EntryKey = NormalizeEntryKey("pack:" & Profile), .Kind = "pack", .Profile = Profile}
        RunInNewThread(Sub()
                           Try
                               HarnessKillProfile(Profile)
                               If IsNative Then
                                   ' A pack profile lives in its own home, which goes with it.
                                   Dim Target = If(IsProfileInPackHomeNative(Profile), PackHomeNative(Profile), DshProfileDirForNative(Profile))
                                   ' The folder is first staged and then queued for cleanup, so
                                   ' the actual removal can complete later. LoadedPage resumes any
                                   ' cleanup that is still queued.
                                   QueueStagedDirectoryCleanup(StageDirectoryForDeletion(Target))
                               Else
                                   Dim PackHome = QuoteBashArgument(PackHomeBash(Profile, Distro))
                                   Dim PackProfile = QuoteBashArgument(PackHomeBash(Profile, Distro) & "/profiles/" & Profile)
                                   Dim Normal = QuoteBashArgument(NormalHomeBash(Distro) & "/profiles/" & Profile)
                                   ' The shell picks what goes. If the pack home holds this
                                   ' profile, the whole pack home is removed; otherwise only the
                                   ' profile under the normal home is. Every path is quoted with
                                   ' QuoteBashArgument.
                                   Dim Result = RunInDistroBash(Distro, $"if [ -d {PackProfile} ]; then rm -rf {PackHome}; else rm -rf {Normal}; fi", 120000)
                                   ' A non-zero exit is turned into an exception carrying the
                                   ' trimmed stderr, and the catch below shows it as a red hint.
                                   If Result.ExitCode <> 0 Then Throw New Exception(If(Result.StdErr.Trim(), $"rm 退出码 {Result.ExitCode}"))
                               End If
                               Hint($"已删除整合包环境「{Profile}」。", HintType.Green, True)
                               AfterDelete(Entry)
                           Catch ex As Exception
                               Logger.Warn(ex, "删除整合包环境失败", LogBehavior.None)
                               Hint("删除整合包环境失败：" & ex.Message, HintType.Red, True)
                           End Try
                       End Sub, "Delete Profile", Threading.ThreadPriority.Normal)
    End Sub

    ''' <summary>Deletes an installed dsh version folder. Its plugin environment (profile) is kept.</summary>
    Public Sub DeleteVerEntry(Entry As DshEntry)
        ' Only ver entries that have a version folder are handled. Any other entry returns without
        ' a message.
        If Entry Is Nothing OrElse Entry.Kind <> "ver" OrElse String.IsNullOrWhiteSpace(Entry.DshVersionDir) Then Return
        Dim VersionDir = Entry.DshVersionDir
        ' Unlike a profile, a version in use is not stopped. Deletion is refused while any loading
        ' or running watcher uses this folder.
        If IsRunning(Function(o) o.DshVersionDir = VersionDir) Then
            Hint("请先停止该版本正在运行的实例，再删除。", HintType.Red, True)
            Return
        End If
        Dim IsNative = IsWinRuntimeMode()
        ' The distro is captured here, so the worker acts on the one that was selected when the
        ' user confirmed.
        Dim Distro = SelectedDistro
        If Not IsNative AndAlso Distro Is Nothing Then
            Hint("没有可用的 WSL 发行版。", HintType.Red, True)
            Return
        End If
        If MyMsgBox($"确定要删除版本「{Entry.Display}」吗？" & vbCrLf & "将删除该 dsh 版本的安装文件夹；插件环境（{Entry.Profile}）会保留。", "删除版本", "删除", "取消", "", True) <> 1 Then Return
        RunInNewThread(Sub()
                           Try
                               If IsNative Then
                                   QueueStagedDirectoryCleanup(StageDirectoryForDeletion(WinVersionDir(VersionDir)))
                               Else
                                   Dim Result = RunInDistroBash(Distro.Name, $"rm -rf {DSH_VERSION_ROOT_SHELL}/{QuoteBashArgument(VersionDir)}", 120000)
                                   If Result.ExitCode <> 0 Then Throw New Exception(If(Result.StdErr.Trim(), $"rm 退出码 {Result.ExitCode}"))
                                   ' In WSL the distro's runtime data is refreshed through
                                   ' RefreshDistroRuntime after the folder is removed.
                                   RefreshDistroRuntime(Distro)
                               End If
                               ' Clears the selected version when it was the deleted folder, so
                               ' the selection no longer names a folder that is gone.
                               If GetSelectedVersionDir() = VersionDir Then SetSelectedVersionDir("")
                               Hint($"已删除版本「{Entry.Display}」。", HintType.Green, True)
                               AfterDelete(Entry)
                           Catch ex As Exception
                               Logger.Warn(ex, "删除版本失败", LogBehavior.None)
                               Hint("删除版本失败：" & ex.Message, HintType.Red, True)
                           End Try
                       End Sub, "Delete Version", Threading.ThreadPriority.Normal)
    End Sub

#End Region

#Region "编辑"

    ''' <summary>Asks for the entry's own upstream (baseURL and key) and stores it through SetEntryUpstream; it is written at the next launch.</summary>
    Public Sub EditEntryUpstream(Entry As DshEntry)
        If Entry Is Nothing Then Return
        Dim Url = MyMsgBoxInput("自定义上游", $"为「{Entry.Display}」设置自己的模型上游 baseURL（如 https://api.deepseek.com）。" & vbCrLf &
                                "留空并确定则清除自定义上游，改用默认上游。", "", Nothing, "", "下一步", "取消", False, False)
        ' Nothing means cancel, and nothing changes. An empty answer is accepted and clears the
        ' custom upstream.
        If Url Is Nothing Then Return
        Url = Url.Trim()
        Dim Key = ""
        If Url <> "" Then
            If Not Uri.IsWellFormedUriString(Url, UriKind.Absolute) OrElse Not (Url.StartsWith("http://") OrElse Url.StartsWith("https://")) Then
                Hint("baseURL 须以 http:// 或 https:// 开头。", HintType.Red, True)
                Return
            End If
            Key = MyMsgBoxInput("自定义上游", "输入该上游的 API Key（可留空）。", "", Nothing, "", "保存", "取消", False, False)
            ' Cancelling the key prompt drops the whole edit, so the URL is not saved either. An
            ' empty key is accepted.
            If Key Is Nothing Then Return
        End If
        SetEntryUpstream(Entry.EntryKey, Url, Key)
        ' The in-memory entry is updated too. When the upstream is cleared, both values are empty,
        ' so the flag turns off.
        Entry.UpstreamSet = Url <> "" OrElse Key.Trim() <> ""
        Hint(If(Url = "", "已清除自定义上游，", "已保存自定义上游，") & "下次启动该版本时生效。", HintType.Green, True)
        UpdateWsl()
    End Sub

    ''' <summary>Edits the pack's .dshl-pack-env (one KEY=value per line), checked with ValidatePackEnvText.</summary>
    Public Sub EditEntryPackEnv(Entry As DshEntry)
        If Entry Is Nothing OrElse String.IsNullOrWhiteSpace(Entry.Profile) Then Return
        Dim Distro As String
        ' The entry on the instance settings page is matched by reference. Another object with the
        ' same key uses the current runtime instead.
        If PageInstanceLeft.Context IsNot Nothing AndAlso Entry Is PageInstanceLeft.EditingEntry Then
            ' The edited entry's own runtime, as the instance settings page shows it.
            Distro = If(PageInstanceLeft.Context.IsNative, Nothing, PageInstanceLeft.Context.Distro)
        Else
            Distro = If(IsWinRuntimeMode(), Nothing, SelectedDistro?.Name)
        End If
        ' The existing pairs become the starting text, one KEY=value per line.
        Dim Text = String.Join(vbCrLf, ReadPackEnv(Entry.Profile, Distro).Select(Function(p) p.Key & "=" & p.Value))
        ' The prompt repeats with the user's last text until ValidatePackEnvText returns "" or the
        ' user cancels, so text that fails validation is never written.
        Do
            Text = MyMsgBoxInput("环境变量", $"「{Entry.Display}」启动时额外注入的环境变量，每行一个 KEY=value，# 开头为注释。" & vbCrLf &
                                 "宿主已有的同名变量不会被覆盖。清空并保存即删除。", Text, Nothing, "", "保存", "取消", False, True)
            If Text Is Nothing Then Return
            Dim ErrorText = ValidatePackEnvText(Text)
            If ErrorText = "" Then Exit Do
            Hint(ErrorText, HintType.Red, True)
        Loop
        Try
            ' Writes to the same Distro value the text was read from. Any failure is logged and
            ' shown as a red hint instead of being thrown.
            WritePackEnv(Entry.Profile, Text, Distro)
            Hint("已保存环境变量，重启该实例后生效。", HintType.Green, True)
        Catch ex As Exception
            Logger.Warn(ex, "保存环境变量失败", LogBehavior.None)
            Hint("保存环境变量失败：" & ex.Message, HintType.Red, True)
        End Try
    End Sub

#End Region

End Class
