' Backs the launch-settings page, where stored settings are loaded into the controls, edits are
' written back, and a live bar shows system and game memory. The Loaded handler raises
' AniControlEnabled while Refresh writes settings into controls, so the change handlers (which
' return while it is nonzero) do not treat those writes as user edits. Slow work such as folder
' changes, data migration and environment detection runs through RunInNewThread or RunInThread,
' and its results come back through RunInUi before any control is touched. The shared GetRam turns
' the RAM settings into gigabytes, and RefreshRam shows that figure against physical memory.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports MeloongCore
Imports MeloongCore.Extensions
Imports MeloongCore.Wpf
Public Class PageSetupLaunch
    Inherits MyPageRight
    Private Sub PageSetupLaunch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PanBack.ScrollToHome()
        ' Draws the bar once without animation so the first frame shows the real values instead of
        ' growing from zero.
        RefreshRam(False)
        AniControlEnabled += 1
        Refresh()
        AniControlEnabled -= 1
        ' These two combos are set by hand rather than by RefreshSettings. They run after the
        ' counter is lowered, so any index change reaches their handlers, which return because the
        ' chosen mode already matches the stored one.
        RefreshDshHomeCombo()
        RefreshRuntimeModeCombo()
        RefreshVersionInstallRoot()
        ' A Static local keeps its value across later Loaded events on this instance, so leaving
        ' and reopening the page does not stack another timer.
        Static HasLoaded As Boolean = False
        If Not HasLoaded Then
            HasLoaded = True
            Dim RamTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 1)}
            ' Tick has a (sender, e) signature, so it binds to the parameterless RefreshRam, which
            ' animates. When the page is hidden, RefreshRam returns at once.
            AddHandler RamTimer.Tick, AddressOf RefreshRam
            RamTimer.Start()
        End If
    End Sub

    Private Sub RefreshVersionInstallRoot()
        Try
            ' Reading WinVersionsDir can throw when the stored folder is invalid, so the label
            ' shows the error instead.
            LabVersionInstallRoot.Text = WinVersionsDir
        Catch ex As Exception
            LabVersionInstallRoot.Text = "目录设置无效，请重新选择：" & ex.Message
        End Try
    End Sub

    Private Sub ChooseVersionInstallRoot() Handles BtnVersionInstallRoot.Click
        Dim Folder = Dialogs.SelectFolder("选择 Windows 原生版本的安装目录（每个版本将在此创建独立子目录）")?.FirstOrDefault()
        ' A cancelled dialog gives Nothing, and FirstOrDefault on an empty result gives Nothing,
        ' so both end here.
        If String.IsNullOrWhiteSpace(Folder) Then Return
        ChangeVersionInstallRoot(Folder)
    End Sub

    Private Sub DefaultVersionInstallRoot() Handles BtnVersionInstallRootDefault.Click
        ChangeVersionInstallRoot("")
    End Sub

    Private Sub OpenVersionInstallRoot() Handles BtnVersionInstallRootOpen.Click
        Dim InstallRoot As String
        Try
            ' The path is resolved on the UI thread first, so an invalid setting gives a red hint
            ' and no background work starts.
            InstallRoot = WinVersionsDir
        Catch ex As Exception
            Hint(ex.Message, HintType.Red)
            Return
        End Try
        RunInNewThread(
        Sub()
            Try
                ' The folder may not exist yet, so it is created before the file browser is asked
                ' to open it.
                Directory.CreateDirectory(InstallRoot)
                RunInUi(Sub() OpenExplorer(InstallRoot))
            Catch ex As Exception
                RunInUi(Sub() Hint("无法打开版本安装目录：" & ex.Message, HintType.Red))
            End Try
        End Sub, "Open Version Install Root")
    End Sub

    Private Sub ChangeVersionInstallRoot(Folder As String)
        ' Both buttons stay disabled until the background work ends, so a second change cannot
        ' start while one is running.
        BtnVersionInstallRoot.IsEnabled = False
        BtnVersionInstallRootDefault.IsEnabled = False
        RunInNewThread(
        Sub()
            Try
                SetWinVersionInstallRoot(Folder)
                RunInUi(
                Sub()
                    RefreshVersionInstallRoot()
                    Hint("版本安装目录已保存，已有版本保留原位置。", HintType.Green)
                End Sub)
            Catch ex As Exception
                Logger.Warn(ex, "切换版本安装目录失败，原设置保留", LogBehavior.ToastIfDebug)
                RunInUi(Sub() Hint("无法切换版本安装目录：" & ex.Message, HintType.Red))
            Finally
                RunInUi(
                Sub()
                    BtnVersionInstallRoot.IsEnabled = True
                    BtnVersionInstallRootDefault.IsEnabled = True
                End Sub)
            End Try
        End Sub, "Change Version Install Root")
    End Sub

    Public Sub Refresh()
        Try
            RefreshSettings(Me)
            UpdateRamType()
        Catch ex As NullReferenceException
            Logger.Error(ex, "启动设置项存在异常，已被自动重置", LogBehavior.Alert)
            Reset()
        Catch ex As Exception
            Logger.Error(ex, "重载启动设置时出错", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    Private Sub RefreshDshHomeCombo()
        ' Index 1 stands for Independent and index 0 for any other mode.
        Dim TargetIndex = If(GetDshHomeMode() = DshHomeModes.Independent, 1, 0)
        ' The index is only assigned when it differs, so no SelectionChanged is raised when
        ' nothing changed.
        If ComboDshHomeMode.SelectedIndex <> TargetIndex Then ComboDshHomeMode.SelectedIndex = TargetIndex
    End Sub

    Private Sub ComboDshHomeMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboDshHomeMode.SelectionChanged
        If AniControlEnabled Then Return
        If ComboDshHomeMode.SelectedItem Is Nothing Then Return
        Dim Target = CType(If(ComboDshHomeMode.SelectedIndex = 1, DshHomeModes.Independent, DshHomeModes.Common), DshHomeModes)
        ' This guard turns programmatic syncs from RefreshDshHomeCombo into no-ops.
        If Target = GetDshHomeMode() Then Return
        ' The new mode is saved before the background migration starts. A failed migration is only
        ' reported as a hint and does not undo the saved mode.
        SetDshHomeMode(Target)
        Hint("正在后台迁移普通环境的数据目录……", HintType.Blue)
        RunInNewThread(
        Sub()
            Try
                MigrateDshHomes(Nothing)
                RunInUi(Sub() Hint("普通环境的数据目录已切换并迁移完成。", HintType.Green))
            Catch ex As Exception
                RunInUi(Sub() Hint($"数据目录迁移失败：{ex.Message}", HintType.Red))
            End Try
        End Sub, "DSH Home Migrate")
    End Sub

    ''' <summary>运行方式存储的是 "wsl" / "windows"，不是选项序号，因此不经 SettingService 绑定。</summary>
    Private Sub RefreshRuntimeModeCombo()
        ' Index 1 stands for the Windows native mode and index 0 for WSL.
        Dim TargetIndex = If(IsWinRuntimeMode(), 1, 0)
        If ComboRuntimeMode.SelectedIndex <> TargetIndex Then ComboRuntimeMode.SelectedIndex = TargetIndex
    End Sub

    Private Sub ComboRuntimeMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboRuntimeMode.SelectionChanged
        If AniControlEnabled Then Return
        Dim Item = TryCast(ComboRuntimeMode.SelectedItem, MyComboBoxItem)
        ' The handler does nothing when the selected item's tag already matches the stored mode.
        ' This also absorbs index syncs made by RefreshRuntimeModeCombo.
        If Item Is Nothing OrElse (Item.Tag.ToString() = "windows") = IsWinRuntimeMode() Then Return
        Settings.Set("HarnessRuntimeMode", Item.Tag.ToString())
        ' Switching runtime invalidates cached environment entries and rebuilds the version pages,
        ' so they pick up the other runtime.
        InvalidateDshEntries()
        RefreshVersionPages()
    End Sub

    Public Sub Reset()
        Try
            ResetSettings(Me)
            '单独初始化一些要手动添加的选项
            Settings.Set("LaunchArgumentIndieV2", Settings.GetDefault("LaunchArgumentIndieV2"))
            Hint("已初始化启动设置！", HintType.Green)
        Catch ex As Exception
            Logger.Error(ex, "初始化启动设置失败", LogBehavior.Alert)
        End Try
        ' Runs even when the reset failed, so the controls always reflect whatever is now stored.
        Refresh()
    End Sub

    Public Shared Sub UpdateRamType()
        ' Shared, so it can be called while the page object or its slider does not exist yet. In
        ' that case it does nothing.
        If FrmSetupLaunch?.SliderRamCustom IsNot Nothing Then
            ' The slider only accepts input when LaunchRamType is 1, the custom mode; GetRam reads
            ' the slider setting only in that mode.
            FrmSetupLaunch.SliderRamCustom.IsEnabled = Settings.Get(Of Integer)("LaunchRamType") = 1
        End If
    End Sub

    ''' <summary>
    ''' 刷新内存显示与滑条范围。
    ''' </summary>
    Public Sub RefreshRam(ShowAnim As Boolean)
        ' The bar only updates while the setup page is current and FrmSetupLeft.PageID is 0, so
        ' timer ticks elsewhere cost almost nothing.
        If LabRamGame Is Nothing OrElse LabRamUsed Is Nothing OrElse FrmMain.PageCurrent <> FormMain.PageType.Setup OrElse FrmSetupLeft.PageID Then Return

        '计算 Ram
        Dim GameRam As Double = Math.Round(GetRam(DshInstanceSelected, False), 5)
        ' Bytes are divided by 1024 three times to get GB, then rounded to 0.1 GB.
        Dim TotalRam As Double = Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 / 1024 / 1024, 1)
        Dim AvailableRam As Double = Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024 / 1024, 1)
        ' The game figure is capped by free memory. For example, a 6 GB setting with 4.2 GB free
        ' shows "6.0 GB (可用 4.2 GB)".
        Dim CanUseRam As Double = Math.Round(Math.Min(GameRam, AvailableRam), 5)
        Dim UsedRam As Double = Math.Round(TotalRam - AvailableRam, 5)
        ' Free memory minus the game figure, never below 0. For example, 16 GB total with 6.3 GB
        ' free and 4 GB for the game gives used 9.7 and empty 2.3.
        Dim EmptyRam As Double = Math.Round(MathUtils.Clamp(TotalRam - UsedRam - GameRam, 0, 1000), 1)

        '设置滑条最大值
        If TotalRam <= 1.5 Then '1.5G 及以下，0.1G 一档，从 0.3G 开始
            ' The slider index maps to GB through the same tiers as the custom branch of GetRam,
            ' and the maximum index is the highest one at or under total RAM. Max keeps at least
            ' one step on tiny machines.
            SliderRamCustom.MaxValue = Math.Max(Math.Floor((TotalRam - 0.3) / 0.1), 1)
        ElseIf TotalRam <= 8 Then '1.5 ~ 8G，0.5G 一档
            ' Index 12 is 1.5 GB, so each 0.5 GB above that adds one index. For 6.9 GB total,
            ' Floor(5.4 / 0.5) + 12 = 22, which GetRam maps back to 6.5 GB.
            SliderRamCustom.MaxValue = Math.Floor((TotalRam - 1.5) / 0.5) + 12
        ElseIf TotalRam <= 16 Then '8~16G，1G一档
            ' Index 25 is 8 GB, and each further whole GB adds one. 16 GB total gives index 33.
            SliderRamCustom.MaxValue = Math.Floor((TotalRam - 8) / 1) + 25
        Else '16G 以上，2G 一档
            ' Index 33 is 16 GB, and each further 2 GB adds one. 32 GB total gives index 41.
            SliderRamCustom.MaxValue = Math.Floor((TotalRam - 16) / 2) + 33
        End If

        '设置显示
        LabRamGame.Text = (If(GameRam = Math.Floor(GameRam), GameRam & ".0", GameRam) & " GB") & If(GameRam <> CanUseRam, " (可用 " & If(CanUseRam = Math.Floor(CanUseRam), CanUseRam & ".0", CanUseRam) & " GB)", "")
        LabRamUsed.Text = (If(UsedRam = Math.Floor(UsedRam), UsedRam & ".0", UsedRam) & " GB")
        LabRamTotal.Text = (" / " & If(TotalRam = Math.Floor(TotalRam), TotalRam & ".0", TotalRam) & " GB")

        '设置格子（通过列宽）
        If ShowAnim Then
            ' Each animation takes the change from the current star width to the target, not the
            ' target itself. The three star columns split the bar in proportion to used, game and
            ' empty memory.
            AniStart({
                AaGridLengthWidth(ColumnRamUsed, UsedRam - ColumnRamUsed.Width.Value, 800, , New AniEaseOutFluent(AniEasePower.Strong)),
                AaGridLengthWidth(ColumnRamGame, CanUseRam - ColumnRamGame.Width.Value, 800, , New AniEaseOutFluent(AniEasePower.Strong)),
                AaGridLengthWidth(ColumnRamEmpty, EmptyRam - ColumnRamEmpty.Width.Value, 800, , New AniEaseOutFluent(AniEasePower.Strong))
            }, "SetupLaunch Ram Grid")
        Else
            ColumnRamUsed.Width = New GridLength(UsedRam, GridUnitType.Star)
            ColumnRamGame.Width = New GridLength(CanUseRam, GridUnitType.Star)
            ColumnRamEmpty.Width = New GridLength(EmptyRam, GridUnitType.Star)
        End If
    End Sub
    Private Sub RefreshRam() Handles RadioRamType0.Check, RadioRamType1.Check, SliderRamCustom.Change
        RefreshRam(True)
    End Sub
    ''' <summary>
    ''' Caches the last chosen left mode so the opacity animations only run when the mode changes.
    ''' </summary>
    Private RamTextLeft As Integer = 2 '用于指示 RamText 状态，0 为都不显示，1 为仅显示绿色的，2 为都显示
    ''' <summary>
    ''' Caches the last right mode, which is 1 when the game label sits just after the used bar and
    ''' 0 when it is pinned to the right edge.
    ''' </summary>
    Private RamTextRight As Integer = 1 '用于指示 RamText 状态，0 为都不显示，1 为都显示
    ''' <summary>
    ''' Runs whenever the bar's rectangles or the game label change size, which happens after every
    ''' RefreshRam width change.
    ''' </summary>
    Private Sub RefreshRamText() Handles RectRamGame.SizeChanged, RectRamEmpty.SizeChanged, LabRamGame.SizeChanged
        '获取大小
        Dim WidthUsedGreen As Double = RectRamUsed.ActualWidth
        Dim WidthAll As Double = PanRamDisplay.ActualWidth
        Dim WidthGameText As Double = LabRamGame.ActualWidth
        Dim WidthUsedText As Double = LabRamUsed.ActualWidth
        Dim WidthTotalText As Double = LabRamTotal.ActualWidth
        Dim WidthGameTextTitle As Double = LabRamGameTitle.ActualWidth
        Dim WidthUsedTextTitle As Double = LabRamUsedTitle.ActualWidth

        '设置已用内存显示
        Dim LeftShowMode As Integer
        ' Mode 0 hides every used-memory text once the green bar is less than 30 px wider than the
        ' value or its title.
        If (WidthUsedGreen - 30 < WidthUsedText OrElse WidthUsedGreen - 30 < WidthUsedTextTitle) Then
            LeftShowMode = 0
        ElseIf WidthUsedGreen - 25 < WidthUsedText + WidthTotalText Then
            LeftShowMode = 1
        Else
            LeftShowMode = 2
        End If
        If RamTextLeft <> LeftShowMode Then
            RamTextLeft = LeftShowMode
            Select Case LeftShowMode
                Case 0
                    ' AaOpacity takes a change, so subtracting the current opacity fades each
                    ' label to 0. Titles target 0.7 elsewhere.
                    AniStart({
                        AaOpacity(LabRamUsed, -LabRamUsed.Opacity, 100),
                        AaOpacity(LabRamTotal, -LabRamTotal.Opacity, 100),
                        AaOpacity(LabRamUsedTitle, -LabRamUsedTitle.Opacity, 100)
                    }, "SetupLaunch Ram TextLeft")
                Case 1
                    AniStart({
                        AaOpacity(LabRamUsed, 1 - LabRamUsed.Opacity, 100),
                        AaOpacity(LabRamTotal, -LabRamTotal.Opacity, 100),
                        AaOpacity(LabRamUsedTitle, 0.7 - LabRamUsedTitle.Opacity, 100)
                    }, "SetupLaunch Ram TextLeft")
                Case 2
                    AniStart({
                        AaOpacity(LabRamUsed, 1 - LabRamUsed.Opacity, 100),
                        AaOpacity(LabRamTotal, 1 - LabRamTotal.Opacity, 100),
                        AaOpacity(LabRamUsedTitle, 0.7 - LabRamUsedTitle.Opacity, 100)
                    }, "SetupLaunch Ram TextLeft")
            End Select
        End If

        '设置游戏内存显示
        Dim RightShowMode As Integer
        ' The game text fits after the used bar with a 2 px gap only if both the value and its
        ' title fit in the panel. Otherwise both are right-aligned to the panel's end.
        If WidthAll < WidthGameText + 2 + WidthUsedGreen OrElse WidthAll < WidthGameTextTitle + 2 + WidthUsedGreen Then
            RightShowMode = 0
        Else
            RightShowMode = 1
        End If
        If RightShowMode = 0 Then
            ' The text animates only outside programmatic refreshes, and only when the mode
            ' changed or an earlier slide is still running, so that slide is retargeted.
            If AniControlEnabled = 0 AndAlso (RamTextRight <> RightShowMode OrElse AniIsRun("SetupLaunch Ram TextRight")) Then
                AniStart({
                    AaX(LabRamGame, WidthAll - WidthGameText - LabRamGame.Margin.Left, 100, , New AniEaseOutFluent(AniEasePower.Weak)),
                    AaX(LabRamGameTitle, WidthAll - WidthGameTextTitle - LabRamGameTitle.Margin.Left, 100, , New AniEaseOutFluent(AniEasePower.Weak))
                }, "SetupLaunch Ram TextRight")
            Else
                ' Otherwise any slide is stopped and the margin is set directly, so ordinary
                ' resizes follow the bar at once.
                AniStop("SetupLaunch Ram TextRight")
                LabRamGame.Margin = New Thickness(WidthAll - WidthGameText, 3, 0, 0)
                LabRamGameTitle.Margin = New Thickness(WidthAll - WidthGameTextTitle, 0, 0, 5)
            End If
        Else
            If AniControlEnabled = 0 AndAlso (RamTextRight <> RightShowMode OrElse AniIsRun("SetupLaunch Ram TextRight")) Then
                AniStart({
                    AaX(LabRamGame, 2 + WidthUsedGreen - LabRamGame.Margin.Left, 100, , New AniEaseOutFluent(AniEasePower.Weak)),
                    AaX(LabRamGameTitle, 2 + WidthUsedGreen - LabRamGameTitle.Margin.Left, 100, , New AniEaseOutFluent(AniEasePower.Weak))
                }, "SetupLaunch Ram TextRight")
            Else
                AniStop("SetupLaunch Ram TextRight")
                LabRamGame.Margin = New Thickness(2 + WidthUsedGreen, 3, 0, 0)
                LabRamGameTitle.Margin = New Thickness(2 + WidthUsedGreen, 0, 0, 5)
            End If
        End If
        RamTextRight = RightShowMode
    End Sub

    ''' <summary>
    ''' 获取指定实例应分配的内存（以 GB 为单位）。
    ''' </summary>
    Public Shared Function GetRam(Instance As DshInstance, UseVersionJavaSetup As Boolean) As Double
        Dim RamMinimal As Double
        ' LaunchRamType 0 means automatic sizing. Any other value reads the custom slider index.
        If Settings.Get(Of Integer)("LaunchRamType") = 0 Then
            '自动设置
            '计算可用内存
            Dim RamAviable As Double = Math.Round(My.Computer.Info.AvailablePhysicalMemory / 1024 / 1024 / 1024 * 10) / 10
            ' The instance is loaded first so that Modable, PathIndie and Version are read from
            ' loaded data.
            If Instance IsNot Nothing AndAlso Not Instance.IsLoaded Then Instance.Load()

            'Step 1：得出各档内存
            Dim VeryGreat As Double
            Dim Great As Double
            Dim Good As Double
            Dim Soso As Double
            If Instance IsNot Nothing AndAlso Instance.Modable Then
                Dim ModFolder As DirectoryInfo = DirectoryUtils.GetInfo(Instance.PathIndie & "mods\")
                ' Counts only files directly in the instance's mods folder whose lower-cased
                ' extension is .jar, .zip or .litemod. A missing folder counts as zero.
                Dim ModCount As Integer = If(ModFolder.Exists, ModFolder.GetFiles.Count(Function(f) {".jar", ".zip", ".litemod"}.Contains(f.Extension.Lower)), 0) 'Mod 数量
                ' Each tier grows with the mod count. For example, 150 mods give 1.5, 3.17, 5.7
                ' and 10.5 GB.
                VeryGreat = 0.5 + ModCount / 150
                Great = 1.5 + ModCount / 90
                Good = 2.7 + ModCount / 50
                Soso = 4.5 + ModCount / 25
            ElseIf Instance IsNot Nothing AndAlso Instance.Version.HasOptiFine Then
                VeryGreat = 0.5
                Great = 1.5
                Good = 3
                Soso = 5
            Else
                VeryGreat = 0.5
                Great = 1.5
                Good = 2.5
                Soso = 4
            End If

            'Step 2：按档位依次分配可用内存
            Dim RamDelta As Double = Great
            ' Free memory is handed out in tiers: the first Great GB in full, and each later tier
            ' at a shrinking share of what is left. Free memory drops by the tier size divided by
            ' that share.
            RamMinimal += Math.Min(RamAviable, RamDelta)
            RamAviable -= RamDelta
            ' Later tiers are skipped once less than 0.1 GB of notional free memory is left.
            If Not (RamAviable < 0.1) Then
                RamDelta = Good - Great
                ' Worked example with the plain tiers and 6.0 GB free: step 1 gives 1.5 and leaves
                ' 4.5. Here min(3.15, 1.0) adds 1.0 and leaves about 3.07. Next, min(1.23, 1.5)
                ' adds 1.23 and leaves a negative amount, so the total rounds to 3.7 GB.
                RamMinimal += Math.Min(RamAviable * 0.7, RamDelta)
                RamAviable -= RamDelta / 0.7
                If Not (RamAviable < 0.1) Then
                    RamDelta = Soso - Good
                    RamMinimal += Math.Min(RamAviable * 0.4, RamDelta)
                    RamAviable -= RamDelta / 0.4
                    If Not (RamAviable < 0.1) Then
                        RamDelta = Soso
                        RamMinimal += Math.Min(RamAviable * 0.15, RamDelta)
                        RamAviable -= RamDelta / 0.15
                    End If
                End If
            End If
            ' The result is never below the VeryGreat floor, even with almost no free memory, and
            ' is rounded to 0.1 GB.
            RamMinimal = Math.Round(Math.Max(RamMinimal, VeryGreat), 1)
        Else
            '自定义设置
            Dim RamCustom As Integer = Settings.Get(Of Integer)("LaunchRamCustom")
            ' Maps slider indexes in four steps: 0 to 12 cover 0.3 to 1.5 GB in 0.1 steps, 13 to
            ' 25 cover 2 to 8 GB, 26 to 33 cover 9 to 16 GB, and higher indexes add 2 GB each. For
            ' example, index 20 gives 5.5 GB.
            Select Case RamCustom
                Case <= 12
                    RamMinimal = RamCustom * 0.1 + 0.3
                Case <= 25
                    RamMinimal = (RamCustom - 12) * 0.5 + 1.5
                Case <= 33
                    RamMinimal = (RamCustom - 25) * 1 + 8
                Case Else
                    RamMinimal = (RamCustom - 33) * 2 + 16
            End Select
        End If
        Return RamMinimal
    End Function

    '窗口设置
    Private Sub WindowTypeUIRefresh() Handles ComboArgumentWindowType.SelectionChanged
        ' Only window type index 3 uses the custom width and height boxes.
        Dim ShouldShowSize = ToVisibility(ComboArgumentWindowType.SelectedIndex = 3)
        TextArgumentWindowHeight.Visibility = ShouldShowSize
        LabArgumentWindowMiddle.Visibility = ShouldShowSize
        TextArgumentWindowWidth.Visibility = ShouldShowSize
    End Sub

    '启动器可见性
    Private Sub ComboArgumentVisibie_SizeChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboArgumentVisibie.SelectionChanged
        If AniControlEnabled Then Return
        ' Index 0 closes the launcher once the game starts, so the user is warned first.
        If ComboArgumentVisibie.SelectedIndex = 0 Then
            Select Case MyMsgBox(
                    "若在游戏启动后立即关闭启动器，崩溃检测、更改游戏标题等功能将失效。" & vbCrLf &
                    "如果想保留这些功能，可以选择让启动器在游戏启动后隐藏，游戏退出后自动关闭。", "提醒", "继续", "取消")
                Case 2
                    ' MyMsgBox returns 2 for the second button, "取消". The previous item is then
                    ' put back. That raises this handler again with an index other than 0, so no
                    ' second dialog appears.
                    If e.RemovedItems.Count > 0 Then ComboArgumentVisibie.SelectedItem = e.RemovedItems(0)
            End Select
        End If
    End Sub

    '内存优化
    Private Sub CheckArgumentRam_Change() Handles CheckArgumentRam.Change
        If AniControlEnabled Then Return
        If CheckArgumentRam.Checked Then
            Select Case MyMsgBox(
                    "内存优化会显著延长启动耗时，建议仅在内存不足时开启。" & vbCrLf &
                    "如果你在使用机械硬盘，这还可能导致一小段时间的严重卡顿。" + If(WindowsUtils.HasAdminRole(), "", $"{vbCrLf}{vbCrLf}每次启动，启动器都可能需要申请管理员权限以进行内存优化。{vbCrLf}若想自动授予权限，可以右键启动器，打开 属性 → 兼容性 → 以管理员身份运行此程序。"), "提醒",
                    "确定", "取消")
                Case 2
                    ' Unchecking raises Change again, but with Checked False, so the dialog is not
                    ' shown twice.
                    CheckArgumentRam.Checked = False
            End Select
        End If
    End Sub

    '版本隔离
    Private Sub ComboArgumentIndie_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboArgumentIndieV2.SelectionChanged
        If AniControlEnabled Then Return
        MyMsgBox(
            "本设置仅会对之后新安装的版本生效。" & vbCrLf &
            "如果要修改已安装的版本的隔离方式，请在它的版本独立设置中调整。", "提示")
    End Sub

    '更新控件可见性
    Private Sub TextAdvanceRun_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextAdvanceRun.TextChanged
        ' The wait option only matters when a pre-launch command is entered, so it is hidden while
        ' the text is empty.
        CheckAdvanceRunWait.Visibility = If(TextAdvanceRun.Text = "", Visibility.Collapsed, Visibility.Visible)
    End Sub
    Private Sub TextAdvanceJvm_TextChanged() Handles TextAdvanceJvm.ValidatedTextChanged
        ' Hidden rather than collapsed, so the layout does not shift when the button appears.
        BtnAdvanceJvmReset.Visibility = If(TextAdvanceJvm.Text = Settings.GetDefault("LaunchAdvanceJvm"), Visibility.Hidden, Visibility.Visible)
    End Sub
    Private Sub BtnAdvanceJvmReset_Click(sender As Object, e As EventArgs) Handles BtnAdvanceJvmReset.Click
        Settings.Reset("LaunchAdvanceJvm")
        ' Refresh writes the restored default back into the text box.
        Refresh()
    End Sub

    Private Sub ReplaceEnter(sender As MyTextBox, e As TextChangedEventArgs) Handles TextAdvanceJvm.TextChanged, TextAdvanceGame.TextChanged
        ' Line breaks are turned into spaces, since these boxes hold single-line argument strings.
        Dim NewText As String = sender.Text.ReplaceLineEndings(" ", True)
        If NewText <> sender.Text Then
            Dim i = sender.CaretIndex
            ' Assigning Text raises TextChanged again, but the second pass finds nothing to
            ' replace and stops. The caret is then put back one position earlier, but not below 0.
            sender.Text = NewText
            sender.CaretIndex = Math.Max(0, i - 1)
        End If
    End Sub

#Region "WSL"

    Public Sub UpdateWslUi()
        ' Returns when the page's named controls do not exist yet.
        If LabWslStatus Is Nothing Then Exit Sub
        UpdateWslEnvUi()
        UpdateWinEnvUi()
    End Sub

    Private Sub UpdateWslEnvUi()
        If LabWslStatus Is Nothing OrElse ComboWslDistro Is Nothing Then Exit Sub
        LabWslTitle.Text = "WSL2 环境"
        Try
            BtnWslInstall.Visibility = Visibility.Visible
            ' During detection the distro list is left as it is, and the controls that would start
            ' another check are disabled.
            If WslRefreshWorker.Running Then
                LabWslStatus.Text = "正在检测 WSL 环境……"
                ComboWslDistro.IsEnabled = False
                BtnWslRefresh.IsEnabled = False
                BtnWslInstall.Text = "补全 / 修复 WSL2 环境"
                Exit Sub
            End If
            BtnWslRefresh.IsEnabled = True
            Dim Gap = WslEnvGap()
            ' An empty gap means nothing is missing. The status then counts distros whose Node.js
            ' version passes.
            If Gap = "" Then
                LabWslStatus.Text = $"就绪：{WslDistros.Where(Function(d) d.IsNodeVersionOk).Count}/{WslDistros.Count} 个发行版的 Node.js 满足要求"
                BtnWslInstall.Text = "重装 / 修复 WSL2 环境"
            Else
                LabWslStatus.Text = $"未就绪：缺少 {Gap}"
                BtnWslInstall.Text = "补全 / 修复 WSL2 环境"
            End If
            ComboWslDistro.IsEnabled = WslDistros.Count > 0
            ' The list is rebuilt on every call. The stored distro is re-selected by a
            ' case-insensitive name match, which also raises ComboWslDistro_SelectionChanged.
            ComboWslDistro.Items.Clear()
            For Each distro As WslDistro In WslDistros
                Dim item As New MyComboBoxItem() With {
                    .Content = distro.ToString(),
                    .Tag = distro.Name,
                    .IsSelected = distro.Name.Equals(SelectedDistroName, StringComparison.OrdinalIgnoreCase)
                }
                ComboWslDistro.Items.Add(item)
            Next
        Catch ex As Exception
            Logger.Error(ex, "更新 WSL 环境显示失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    Private Sub UpdateWinEnvUi()
        If LabWinStatus Is Nothing Then Exit Sub
        LabWinStatus.Text = "正在检测 Windows 原生环境……"
        If LabWinTitle IsNot Nothing Then LabWinTitle.Text = "Windows 原生环境"
        ' Detection runs off the UI thread. Its results are kept in locals and applied in one
        ' RunInUi call.
        RunInThread(
            Sub()
                Dim Gap As String = Nothing
                Dim Status As String = Nothing
                Dim ErrorText As String = Nothing
                Try
                    Gap = WinEnvGap()
                    ' The runtime details are only asked for once no gap is found.
                    If Gap = "" Then Status = GetWinRuntimeStatus() '确认就绪后才去要详情，避免多一次探测
                Catch ex As Exception
                    ErrorText = ex.Message
                End Try
                RunInUi(
                    Sub()
                        If LabWinStatus Is Nothing Then Return
                        If ErrorText IsNot Nothing Then
                            LabWinStatus.Text = "检测失败：" & ErrorText
                        ElseIf Gap = "" Then
                            ' Status may be Nothing, and its lines are joined into one line with "
                            ' · ".
                            LabWinStatus.Text = "就绪：" & If(Status, "").Replace(vbCrLf, " · ")
                            BtnWinEnvInstall.Text = "重装 / 修复 Windows 原生环境"
                        Else
                            LabWinStatus.Text = $"未就绪：缺少 {Gap}"
                            BtnWinEnvInstall.Text = "补全 / 修复 Windows 原生环境"
                        End If
                    End Sub)
            End Sub)
    End Sub

    Private Sub ComboWslDistro_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboWslDistro.SelectionChanged
        Dim item = TryCast(ComboWslDistro.SelectedItem, MyComboBoxItem)
        ' Items cleared during a rebuild leave SelectedItem as Nothing, which this check skips.
        ' Every tagged selection, including programmatic ones, is saved.
        If item IsNot Nothing AndAlso item.Tag IsNot Nothing Then
            Settings.Set("WslSelectedDistro", item.Tag.ToString())
        End If
    End Sub

    Private Sub BtnWslRefresh_Click(sender As Object, e As EventArgs) Handles BtnWslRefresh.Click
        WslRefreshWorker.Start()
        ' This runs after Start, so the label shows the detecting state even if UpdateWslUi has
        ' not run yet.
        LabWslStatus.Text = "正在检测 WSL 环境……"
    End Sub

    Private Sub BtnWslInstall_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnWslInstall.Click
        WslInstallStart()
    End Sub

    Private Sub BtnWinEnvInstall_Click(sender As Object, e As EventArgs) Handles BtnWinEnvInstall.Click
        Dim LoaderTask = CreateWinEnvCompleteLoader()
        ' The handler runs on the UI thread, and when the loader finishes or fails the Windows
        ' status line is detected again.
        AddHandler LoaderTask.OnStateChangedUi, Sub(Loader As LoaderBase, NewState As LoadState, OldState As LoadState)
                                                    If NewState = LoadState.Finished Then
                                                        Hint("Windows 原生运行环境已补全。", HintType.Green)
                                                        UpdateWinEnvUi()
                                                    ElseIf NewState = LoadState.Failed Then
                                                        UpdateWinEnvUi()
                                                    End If
                                                End Sub
        LoaderTask.Start(0, True)
        LoaderTaskbarAdd(LoaderTask)
        FrmMain.BtnExtraDownload.ShowRefresh()
        Hint("开始补全 Windows 原生运行环境……", HintType.Blue)
    End Sub

    Private Sub PageSetupLaunch_WslInit(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Detection starts only when no check is running and the status is still Unknown, so
        ' reopening the page does not probe again.
        If Not WslRefreshWorker.Running AndAlso WslStatus = WslStates.Unknown Then
            Try
                WslRefreshWorker.Start()
            Catch ex As Exception
                Logger.Error(ex, "进入启动设置页时主动检测 WSL 失败", LogBehavior.AlertThenFeedback)
            End Try
        End If
        ' Shows either the detecting state or the last known results, depending on whether the
        ' worker is running.
        UpdateWslUi()
    End Sub

#End Region

End Class
