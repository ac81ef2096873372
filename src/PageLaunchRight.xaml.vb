Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

''' <summary>
''' Drives the launch page's right-hand panel: a live list of running and starting Harness
''' instances, the pack tutorial card, an announcement with a collapsible body, an account balance
''' panel, and a user-defined XAML home area. Instance rows are rebuilt from a locked snapshot of
''' HarnessWatcherList whenever RefreshHealth runs, and the per-row buttons carry their
''' HarnessWatcher in Tag. The custom home content flows from RefreshReal (local file, cached or
''' online download, or a built-in changelog card) into LoadContent, which skips unchanged text by
''' comparing a stored hash. OnlineLoader downloads online pages in the background and writes a
''' cache keyed by URL and version, and ClearCache/ForceRefresh reset that state. Slow or failing
''' work runs on worker threads, and UI changes are marshalled back through RunInUi or the
''' Dispatcher.
''' </summary>
Public Class PageLaunchRight
    Inherits MyPageRight
    Implements IRefreshable, IDispatcherUnhandledException

    ''' <summary>
    ''' Row model for ListInstances, filled only by RefreshHealth; Watcher is kept so row buttons
    ''' can act on the instance behind the row.
    ''' </summary>
    Public Class HarnessInstanceItem
        Public Property Watcher As HarnessWatcher
        Public Property Name As String
        Public Property Details As String
        Public Property Address As String
        Public Property Status As String
        Public Property IsRunning As Boolean
        Public Property CanOpen As Boolean
    End Class

#Region "主页 关闭兼容"

    Private Sub Init() Handles Me.Loaded
        PanBack.ScrollToHome()
        ' The log panel is shown only in debug mode; the setup hint is always hidden when the page
        ' loads.
        PanLog.Visibility = ToVisibility(DSHL.ModeDebug)
        PanHint.Visibility = ToVisibility(False)
        RefreshHealth()
        RefreshPackCardVisibility()
    End Sub

    '记忆整合包教程卡片的关闭状态
    Private Sub RefreshPackCardVisibility()
        ' Reads the stored flag each time the page loads, so a card closed with BtnClosePackCard
        ' stays hidden until the setting is turned back on.
        If PanPackTutorial IsNot Nothing Then PanPackTutorial.Visibility = ToVisibility(Settings.Get(Of Boolean)("LaunchShowPackCard", Nothing))
    End Sub
    Private Sub BtnClosePackCard_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnClosePackCard.Click
        ' Persists the choice before hiding the card, so it survives restarts;
        ' RefreshPackCardVisibility reads the same key.
        Settings.SetSafe("LaunchShowPackCard", False, Nothing)
        If PanPackTutorial IsNot Nothing Then PanPackTutorial.Visibility = Visibility.Collapsed
        Hint("已隐藏整合包引导，可在「设置 → 个性化」里重新打开", HintType.Blue, False)
    End Sub

    Public Sub RefreshHealth()
        ' The list control may not exist yet if this is called before the page's content is built,
        ' so nothing is done then.
        If ListInstances Is Nothing Then Exit Sub
        ' RefreshHealth is called from worker threads (the stop handlers) as well as the UI
        ' thread, so off-thread calls re-queue themselves on the Dispatcher and return at once.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf RefreshHealth))
            Exit Sub
        End If
        Try
            Dim AliveWatchers As List(Of HarnessWatcher)
            ' Copies only Loading and Running watchers while holding the list lock, then builds
            ' rows outside the lock so UI work never blocks other users of HarnessWatcherList.
            SyncLock HarnessWatcherList
                AliveWatchers = HarnessWatcherList.Where(Function(w) w.State = HarnessState.Loading OrElse w.State = HarnessState.Running).ToList
            End SyncLock
            Dim Items As New List(Of HarnessInstanceItem)
            For Each Watcher In AliveWatchers
                Dim IsRunning = Watcher.State = HarnessState.Running
                Dim WebUri As Uri = Nothing
                ' A row can be opened only when WebUrl parses as an absolute http or https URI;
                ' any other scheme or an unparsable value leaves CanOpen False.
                Dim CanOpen = Uri.TryCreate(Watcher.WebUrl, UriKind.Absolute, WebUri) AndAlso
                              (WebUri.Scheme = Uri.UriSchemeHttp OrElse WebUri.Scheme = Uri.UriSchemeHttps)
                ' GetLeftPart(Authority) keeps only scheme, host and port, dropping path and
                ' query; without a usable URL, the text depends on whether the instance is still
                ' starting.
                Dim Address = If(CanOpen, WebUri.GetLeftPart(UriPartial.Authority), If(IsRunning, "此实例暂无 Web 界面", "正在等待服务就绪…")) '只看到域名，而不是token
                ' A missing profile becomes an empty string, so Details still renders as "  ·
                ' environment".
                Dim Profile = If(Watcher.Options.Profile, "").ToUpperInvariant
                Dim DistroName = If(String.IsNullOrWhiteSpace(Watcher.Options.DistroName), "默认环境", Watcher.Options.DistroName)
                Items.Add(New HarnessInstanceItem With {
                    .Watcher = Watcher,
                    .Name = Watcher.InstanceName,
                    .Details = $"{Profile}  ·  {DistroName}",
                    .Address = Address,
                    .Status = If(IsRunning, If(Watcher.IsRecovered, "已恢复监控", "运行中"), "启动中"),
                    .IsRunning = IsRunning,
                    .CanOpen = CanOpen})
            Next
            ' Assigning a new list each time replaces every row, so no item is updated in place.
            ListInstances.ItemsSource = Items
            PanHealth.Visibility = If(Items.Count = 0, Visibility.Collapsed, Visibility.Visible)
            ' Stop-all is offered only with two or more instances; a single instance is stopped
            ' from its own row.
            BtnStopAll.Visibility = If(Items.Count > 1, Visibility.Visible, Visibility.Collapsed)
            Dim RunningCount = Items.Where(Function(item) item.IsRunning).Count
            ' For 3 items with 2 running the text reads "3 个实例 · 2 个运行中 · 1 个启动中"; the starting
            ' part is omitted when all are running.
            LabHealth.Text = If(Items.Count = 0, "管理已启动的 Harness 实例", $"{Items.Count} 个实例  ·  {RunningCount} 个运行中" + If(RunningCount < Items.Count, $"  ·  {Items.Count - RunningCount} 个启动中", ""))
        Catch ex As Exception
            ' Any failure while building rows is only logged, leaving the previous list on screen.
            Logger.Warn(ex, "刷新实例列表失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub
    Private Sub InstanceOpen_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked button's Tag is expected to be the row's HarnessWatcher; any other Tag makes
        ' the click a no-op.
        Dim Watcher = TryCast(DirectCast(sender, Button).Tag, HarnessWatcher)
        If Watcher Is Nothing Then Exit Sub
        ' The watcher may have stopped since the list was drawn, so the state and URL are
        ' rechecked; RefreshHealth then drops stale rows.
        If (Watcher.State <> HarnessState.Loading AndAlso Watcher.State <> HarnessState.Running) OrElse String.IsNullOrWhiteSpace(Watcher.WebUrl) Then
            Hint("实例尚未就绪，请稍候……", HintType.Red, True)
            RefreshHealth()
            Exit Sub
        End If
        ' DshOpenMode 1 opens the system browser; any other value uses the built-in WebView.
        OpenDshWeb(Watcher, Settings.Get(Of Integer)("DshOpenMode", Nothing) = 1)
    End Sub

    Private Sub InstanceOpenMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim Btn = DirectCast(sender, Button)
        Dim Watcher = TryCast(Btn.Tag, HarnessWatcher)
        If Watcher Is Nothing Then Exit Sub

        ' A fresh menu is built on every click, so its headers always reflect the current
        ' DshOpenMode and the watcher's current options.
        Dim Menu As New ContextMenu With {
            .PlacementTarget = Btn,
            .Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom,
            .VerticalOffset = 5,
            .Style = FindResource("InstanceOpenMenu")
        }
        Dim MenuBuiltIn As New MenuItem() With {
            .Header = If(Settings.Get(Of Integer)("DshOpenMode", Nothing) = 0, "内置 WebView（默认）", "内置 WebView"),
            .Icon = New TextBlock() With {.Text = ChrW(&HE737), .FontFamily = New FontFamily("Segoe MDL2 Assets"), .FontSize = 14}
        }
        ' Each entry forces its own mode, whatever the saved default.
        AddHandler MenuBuiltIn.Click, Sub() OpenDshWeb(Watcher, False)
        Dim MenuBrowser As New MenuItem() With {
            .Header = If(Settings.Get(Of Integer)("DshOpenMode", Nothing) = 1, "系统浏览器（默认）", "系统浏览器"),
            .Icon = New TextBlock() With {.Text = ChrW(&HE774), .FontFamily = New FontFamily("Segoe MDL2 Assets"), .FontSize = 14}
        }
        AddHandler MenuBrowser.Click, Sub() OpenDshWeb(Watcher, True)

        Menu.Items.Add(MenuBuiltIn)
        Menu.Items.Add(MenuBrowser)
        ' The copy entry appears only when the instance was started with LAN access enabled.
        If Watcher.Options.LanAccess Then
            Dim MenuCopyLan As New MenuItem() With {.Header = "复制局域网登录地址"}
            AddHandler MenuCopyLan.Click, Sub()
                                              Try
                                                  ' Clipboard or address errors are shown to the user
                                                  ' as a red hint instead of escaping the click
                                                  ' handler.
                                                  Clipboard.SetText(LanWebAddress(Watcher))
                                                  Hint("已复制局域网登录地址，请仅分享给可信设备。", HintType.Green, True)
                                              Catch ex As Exception
                                                  Hint(ex.Message, HintType.Red, True)
                                              End Try
                                          End Sub
            Menu.Items.Add(MenuCopyLan)
        End If
        ' Attaching the menu to the button and setting IsOpen shows it at once below the button;
        ' marking the event handled stops the click from reaching parent handlers.
        Btn.ContextMenu = Menu
        Menu.IsOpen = True
        e.Handled = True
    End Sub

    Private Sub InstanceStop_Click(sender As Object, e As RoutedEventArgs)
        Dim Watcher = TryCast(DirectCast(sender, Button).Tag, HarnessWatcher)
        If Watcher Is Nothing Then Exit Sub

        ' Kill runs on a new thread so the UI is not blocked while the process stops;
        ' RefreshHealth then marshals itself back to the UI thread.
        RunInNewThread(Sub()
                           Watcher.Kill()
                           RefreshHealth()
                       End Sub, "停止 Harness 实例", System.Threading.ThreadPriority.Normal)
    End Sub
    Private Sub InstanceStopMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim Btn = DirectCast(sender, Button)
        Dim Watcher = TryCast(Btn.Tag, HarnessWatcher)
        If Watcher Is Nothing Then Exit Sub

        ' Reuses the open-menu style; the menu is rebuilt per click like the open menu.
        Dim Menu As New ContextMenu With {
            .PlacementTarget = Btn,
            .Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom,
            .VerticalOffset = 5,
            .Style = FindResource("InstanceOpenMenu")
        }
        Dim MenuRestart As New MenuItem() With {
            .Header = "重启实例",
            .Icon = New TextBlock() With {.Text = ChrW(&HE72C), .FontFamily = New FontFamily("Segoe MDL2 Assets"), .FontSize = 14}
        }
        ' False restarts the instance alone; the launcher-connecting variant below passes True.
        AddHandler MenuRestart.Click, Sub() RestartHarnessInstance(Watcher, False)
        Menu.Items.Add(MenuRestart)
        '如果该实例配置了Launcher，还可以尽量接回该启动器
        If CanConnectLauncher(Watcher) Then
            Dim MenuConnect As New MenuItem() With {.Header = "连接启动器并重启"}
            AddHandler MenuConnect.Click, Sub() RestartHarnessInstance(Watcher, True)
            Menu.Items.Add(MenuConnect)
        End If
        '原生实例可装入智能悬浮球插件，重启实例后生效
        If Watcher.Options.UseWindowsRuntime Then
            Dim MenuOrb As New MenuItem() With {.Header = "安装智能悬浮球插件"}
            ' Installation runs on its own thread; failures are logged with an alert rather than
            ' propagated.
            AddHandler MenuOrb.Click, Sub() RunInNewThread(Sub()
                                                                Try
                                                                    InstallOrbAgent(Watcher)
                                                                    Hint("智能悬浮球插件已安装，重启实例后生效。", HintType.Green)
                                                                Catch ex As Exception
                                                                    Logger.Error(ex, "安装智能悬浮球插件失败", LogBehavior.AlertThenFeedback)
                                                                End Try
                                                            End Sub, "安装智能悬浮球插件")
            Menu.Items.Add(MenuOrb)
        End If
        Btn.ContextMenu = Menu
        Menu.IsOpen = True
        e.Handled = True
    End Sub

    Private Sub BtnStopAll_Click(sender As Object, e As EventArgs) Handles BtnStopAll.Click
        RunInNewThread(Sub()
                           ' HarnessKillAll runs off the UI thread; the success hint is shown only
                           ' if HasRunningHarness reports nothing left afterwards, so a partial
                           ' stop stays silent.
                           HarnessKillAll()
                           RunInUi(Sub()
                                       If Not HasRunningHarness Then Hint("已停止全部 Harness 实例", HintType.Green, True)
                                   End Sub, False)
                           RefreshHealth()
                       End Sub, "停止全部 Harness 实例", System.Threading.ThreadPriority.Normal)
    End Sub

    Private Sub BtnLogToAgent_Click(sender As Object, e As EventArgs) Handles BtnLogToAgent.Click
        ' Empty or whitespace log text shows a hint instead of starting an analysis.
        If String.IsNullOrWhiteSpace(LabLog.Text) Then
            Hint("暂无日志可分析", HintType.Blue, True)
            Exit Sub
        End If
        AssistantAnalyze(LabLog.Text, "启动日志")
    End Sub

#End Region

#Region "整合包教程"
    '打开教程
    Private Sub BtnPackTutorial_Click(sender As Object, e As EventArgs) Handles BtnImportPack.Click, BtnCreatePack.Click, BtnExportPack.Click, BtnWhatIsPack.Click
        ' The tutorial topic comes from the clicked element's Tag; a sender without a Tag does
        ' nothing.
        Dim Topic = ""
        If TypeOf sender Is FrameworkElement Then
            Dim Tag = DirectCast(sender, FrameworkElement).Tag
            If Tag IsNot Nothing Then Topic = Tag.ToString()
        End If
        If String.IsNullOrWhiteSpace(Topic) Then Exit Sub

        RunInThread(Sub()
                        Try
                            ' Help entries may still be loading, so this worker thread blocks
                            ' until HelpLoader finishes before searching.
                            If HelpLoader.State <> LoadState.Finished Then HelpLoader.WaitForExit(GetUuid(), Nothing, False, Nothing, Nothing)
                            ' The Tag must equal a help entry's Title exactly; otherwise a red
                            ' hint reports the missing tutorial.
                            Dim TargetEntry = HelpLoader.Output.FirstOrDefault(Function(h) h.Title = Topic)
                            If TargetEntry Is Nothing Then
                                RunInUi(Sub() Hint("未找到「" & Topic & "」教程，请确认帮助文件完整。", HintType.Red, True), False)
                                Exit Sub
                            End If
                            PageOtherHelp.EnterHelpPage(TargetEntry)
                        Catch ex As Exception
                            Logger.Error(ex, "打开整合包教程失败：" & Topic, LogBehavior.AlertThenFeedback)
                        End Try
                    End Sub)
    End Sub
    '外部链接
    Private Sub PackLink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        ' Opens the link externally and marks the event handled so the hyperlink does not navigate
        ' by itself.
        OpenWebsite(e.Uri.AbsoluteUri)
        e.Handled = True
    End Sub

#End Region

#Region "主页 下载部分"

    ''' <summary>
    ''' 当前公告文本，用于 Toggle 状态判断
    ''' </summary>
    Private CurrentNoticeContent As String = ""

    ''' <summary>
    ''' 展开/收起公告区域（折叠时保留余额摘要），并持久化状态
    ''' </summary>
    Private Sub NoticeToggle_Click(sender As Object, e As RoutedEventArgs)
        ' Expanded is the new state: a body that is not currently visible is about to be shown.
        Dim Expanded = (PanNoticeContent.Visibility <> Visibility.Visible)
        PanNoticeContent.Visibility = If(Expanded, Visibility.Visible, Visibility.Collapsed)
        LabNoticeToggle.Text = If(Expanded, "收起公告", "展开公告")
        DirectCast(NoticeArrow.RenderTransform, RotateTransform).Angle = If(Expanded, 180, 0)
        BtnNoticeToggle.ToolTip = If(Expanded, "收起公告，保留余额摘要", "展开查看启动器公告")
        ' 持久化：记住用户上次的展开/收起状态
        Settings.Set("NoticeCollapsed", If(Expanded, "", CurrentNoticeContent), Nothing)
    End Sub

    ''' <summary>
    ''' Balance query state, used only on the UI thread: BalanceBusy blocks overlapping requests,
    ''' and the last key, URL and attempt time drive the five-minute throttle in RefreshBalance.
    ''' </summary>
    Private BalanceBusy As Boolean
    Private BalanceLastKey As String = ""
    Private BalanceLastUrl As String = ""
    Private BalanceLastAttempt As Date
    Private BalanceTimer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' 主页公告直接来自更新源的 announcement.json。
    ''' </summary>
    Private Sub LoadNotice() Handles Me.Loaded
        ' Runs on every Loaded; the timer is created once and restarted each time, then stopped in
        ' StopBalanceTimer on Unloaded.
        RefreshBalance(False)
        If BalanceTimer Is Nothing Then
            BalanceTimer = New System.Windows.Threading.DispatcherTimer() With {.Interval = TimeSpan.FromMinutes(1)}
            ' Ticks are not forced, so with a one-minute interval the throttle still limits
            ' automatic queries to one per five minutes.
            AddHandler BalanceTimer.Tick, Sub() RefreshBalance(False)
        End If
        BalanceTimer.Start()
        RunInThread(Sub()
                        Try
                            ' The notice is fetched from the normalized update base with a
                            ' 45-second timeout, on a worker thread.
                            Dim Json = JObject.Parse(NetRequestByLoader($"{ModLauncherUpdate.NormalizeUpdateBase(Settings.Get(Of String)("LauncherUpdateRepository", Nothing))}/announcement.json", 45000, True, True))
                            ' A missing content or date field becomes an empty string rather than
                            ' an error.
                            Dim Content = (If(Json("content") Is Nothing, "", Json("content").ToString())).Trim()
                            Dim PublishDate = (If(Json("date") Is Nothing, "", Json("date").ToString())).Trim()
                            RunInUi(Sub()
                                        CurrentNoticeContent = Content
                                        LabNotice.Text = If(Content = "", "暂无新公告", Content)
                                        LabNoticeDate.Text = PublishDate
                                        LabNoticeDate.Visibility = If(PublishDate = "", Visibility.Collapsed, Visibility.Visible)
                                        ' The toggle label is changed only while the body is
                                        ' collapsed; it shows the new-notice text when the content
                                        ' is non-empty and differs from the text saved at the last
                                        ' collapse.
                                        If PanNoticeContent.Visibility <> Visibility.Visible Then
                                            LabNoticeToggle.Text = If(Content <> "" AndAlso Settings.Get(Of String)("NoticeCollapsed", Nothing) <> Content, "新公告 · 展开查看", "展开公告")
                                        End If
                                    End Sub, False)
                        Catch
                            ' Any fetch or parse failure replaces the notice text; the next Loaded
                            ' triggers a retry.
                            RunInUi(Sub() LabNotice.Text = "公告暂时无法加载，返回首页时将重试。", False)
                        End Try
                    End Sub)
    End Sub

    Private Sub StopBalanceTimer() Handles Me.Unloaded
        BalanceTimer?.Stop()
    End Sub

    Private Sub RefreshBalance_Click(sender As Object, e As EventArgs) Handles BtnBalanceRefresh.Click
        RefreshBalance(True)
    End Sub

    ''' <summary>
    ''' Shows the balance only for assistant URLs that ModDeepSeekBalance.IsOfficialDeepSeek
    ''' accepts, and queries at most once per five minutes per key and URL unless Force is set.
    ''' </summary>
    Private Sub RefreshBalance(Force As Boolean)
        Dim Url = GetAssistantApiUrl()
        Dim Key = GetAssistantApiKey()
        Dim IsOfficial = ModDeepSeekBalance.IsOfficialDeepSeek(Url)
        PanBalance.Visibility = If(IsOfficial, Visibility.Visible, Visibility.Collapsed)
        If Not IsOfficial Then
            LabBalanceAmount.Text = "—"
            LabBalanceDetail.Text = ""
            ' Clearing the remembered key makes the next official-URL call treat its key as
            ' changed, which clears stale figures.
            BalanceLastKey = ""
            Exit Sub
        End If
        ' A changed key or URL blanks the previous figures so another account's balance is never
        ' shown.
        If BalanceLastKey <> Key OrElse BalanceLastUrl <> Url Then
            LabBalanceAmount.Text = "—"
            LabBalanceDetail.Text = ""
            LabBalanceStatus.Text = ""
        End If
        ' With no key the refresh button is disabled and no request is made.
        If Key = "" Then
            LabBalanceAmount.Text = "未配置 API Key"
            LabBalanceStatus.Text = "在设置中配置默认上游后，即可查询余额"
            BtnBalanceRefresh.IsEnabled = False
            Exit Sub
        End If
        ' A query is already in flight; its completion re-enables the button.
        If BalanceBusy Then Exit Sub
        BtnBalanceRefresh.IsEnabled = True
        ' Example: an unforced call 3 minutes after a query for the same key and URL returns here;
        ' one at 6 minutes, or any forced call, proceeds.
        If Not Force AndAlso Key = BalanceLastKey AndAlso Url = BalanceLastUrl AndAlso (Date.UtcNow - BalanceLastAttempt).TotalMinutes < 5 Then Exit Sub
        BalanceBusy = True
        BalanceLastKey = Key
        BalanceLastUrl = Url
        ' The attempt time is stored before the request, so failed queries count towards the
        ' throttle too.
        BalanceLastAttempt = Date.UtcNow
        BtnBalanceRefresh.IsEnabled = False
        LabBalanceStatus.Text = "正在查询余额…"
        RunInThread(Sub()
                        Dim Snapshot As ModDeepSeekBalance.BalanceSnapshot = Nothing
                        Dim [Error] As String = ""
                        Try
                            Snapshot = ModDeepSeekBalance.FetchDeepSeekBalance(Key)
                        Catch ex As WebException
                            Dim Response = TryCast(ex.Response, HttpWebResponse)
                            ' A WebException without a response maps to 0, which falls into the
                            ' general network message.
                            Select Case If(Response Is Nothing, 0, CInt(Response.StatusCode))
                                Case 429
                                    [Error] = "查询过于频繁，请稍后刷新"
                                Case 401, 403
                                    [Error] = "API Key 无效或无查询权限，请检查默认上游配置"
                                Case Else
                                    [Error] = "余额暂时无法查询，请检查网络后刷新"
                            End Select
                            ' The error response is disposed here because only its status code is
                            ' read.
                            Response?.Dispose()
                        Catch
                            [Error] = "余额数据暂时不可用，请稍后刷新"
                        End Try
                        RunInUi(Sub()
                                    BalanceBusy = False
                                    BtnBalanceRefresh.IsEnabled = True
                                    ' If the key or URL changed while the request ran, the result
                                    ' is discarded and, if the page is still loaded, a fresh query
                                    ' starts for the new settings.
                                    If GetAssistantApiKey() <> Key OrElse GetAssistantApiUrl() <> Url Then
                                        If IsLoaded Then RefreshBalance(False)
                                        Exit Sub
                                    End If
                                    If Snapshot Is Nothing Then
                                        ' On failure the last figures stay on screen, and the
                                        ' status says so unless the amount is still the "—"
                                        ' placeholder.
                                        LabBalanceStatus.Text = [Error] & If(LabBalanceAmount.Text = "—", "", "（显示上次查询结果）")
                                        Exit Sub
                                    End If
                                    LabBalanceAmount.Text = Snapshot.Amount
                                    LabBalanceDetail.Text = Snapshot.Detail
                                    LabBalanceStatus.Text = If(Snapshot.Available, "账户可用", "余额不足，当前无法调用 API") & " · 更新于 " & Date.Now.ToString("HH:mm")
                                End Sub, False)
                    End Sub)
    End Sub

    ''' <summary>
    ''' 刷新主页自定义信息
    ''' </summary>
    Private Sub Refresh() Handles Me.Loaded
        RunInThread(Sub()
                        Try
                            ' RefreshLock lets only one RefreshReal run at a time when Loaded and
                            ' ForceRefresh overlap.
                            SyncLock RefreshLock
                                RefreshReal()
                            End SyncLock
                        Catch ex As Exception
                            Logger.Error(ex, "加载主页自定义信息失败", If(ModeDebug, LogBehavior.ToastIfDebug Or LogBehavior.FeedbackIfDebug, LogBehavior.ToastIfDebug))
                        End Try
                    End Sub)
    End Sub
    Private ReadOnly RefreshLock As New Object
    Private Sub RefreshReal()

        Dim Content As String = Nothing
        Dim NetUrl As String = Nothing
        ' Setting values: 1 local file, 2 online URL, 3 built-in changelog card; any other value
        ' leaves Content Nothing, so LoadContent clears the area.
        Select Case Settings.Get(Of Integer)("UiCustomType", Nothing)
            Case 1 '本地指定
                Logger.Info("主页自定义数据来源：本地文件")
                Content = FileUtils.TryReadAsString(Paths.Base & "DSHL\Custom.xaml", Nothing, Nothing)
            Case 2 '联网自定义
                NetUrl = Settings.Get(Of String)("UiCustomNet", Nothing)
            Case 3 '内置更新日志主页
                Dim PresetIndex = Settings.Get(Of Integer)("UiCustomPreset", Nothing)
                Logger.Info("主页预设：更新日志")
                Dim LatestTag As String = ""
                Dim LatestNotes As String = ""
                Try
                    Dim Base = ModLauncherUpdate.NormalizeUpdateBase(Settings.Get(Of String)("LauncherUpdateRepository", Nothing))
                    ' Release details come from latest.json under the normalized update base; any
                    ' failure is only traced and leaves the fallback notes.
                    Dim Release = ModLauncherUpdate.ParseLauncherRelease(JObject.Parse(NetRequestByLoader($"{Base}/latest.json", 45000, True, True)), Base)
                    If Release IsNot Nothing Then
                        LatestTag = Release.Tag
                        LatestNotes = Release.Notes
                    End If
                Catch ex As Exception
                    Logger.Log(ex, "主页更新日志获取失败", LogLevel.Trace, LogBehavior.ToastIfDebug)
                End Try
                If LatestNotes = "" Then LatestNotes = "暂时无法获取更新日志，请稍后点击右上角的刷新按钮重试。"
                ' The notes are XML-escaped because they are placed inside a XAML attribute value.
                Dim SafeNotes = StringUtils.XmlEscape(LatestNotes)
                Content = "
                            <local:MyCard Title=""{title}"" Margin=""0,0,0,15"">
                                <TextBlock Margin=""25,38,23,15"" FontSize=""13.5"" IsHitTestVisible=""False"" Text=""{notes}"" TextWrapping=""Wrap"" Foreground=""{DynamicResource ColorBrush1}"" />
                                <local:MyIconButton Height=""22"" Width=""22"" Margin=""9"" VerticalAlignment=""Top"" HorizontalAlignment=""Right""
                                    EventType=""刷新主页"" EventData=""/""
                                    Logo=""{logo}"" />
                            </local:MyCard>"
                ' Each {…} placeholder is replaced once; the title gets the release tag only when
                ' one was found.
                Content = Content.Replace("{title}", If(LatestTag = "", "更新日志", "更新日志 · " & LatestTag)).Replace("{notes}", SafeNotes).Replace("{logo}", "M512.0 838.3c-80.2 0-153.4-29.3-210.2-77.4l75.5-75.5c11.5-11.5 25.8-22.0 25.8-37.0a27.2 27.2 0 0 0-27.1-27.1H104.0c-27.1 0-27.1 23.9-27.1 27.1v271.9a27.1 27.1 0 0 0 27.1 27.1c15.0 0 27.8-16.6 42.5-31.2l77.9-77.9c76.6 67.7 177.1 108.9 287.4 108.9 221.7 0 404.5-166.0 431.2-380.6h-109.8c-25.9 154.2-159.7 271.9-321.3 271.9zM919.9 76.6c-15.0 0-27.8 16.6-42.5 31.3L799.5 185.8c-76.5-67.7-177.1-108.9-287.4-108.9-221.8 0-404.5 166.1-431.3 380.6H190.6c25.9-154.2 159.7-271.9 321.4-271.9 80.2 0 153.4 29.3 210.1 77.4l-75.5 75.5c-11.6 11.5-25.8 22.0-25.8 37.1a27.2 27.2 0 0 0 27.1 27.1h271.9c27.1 0 27.1-23.9 27.1-27.1V103.8a27.1 27.1 0 0 0-27.1-27.1z")
        End Select
        If Not String.IsNullOrWhiteSpace(NetUrl) Then
            ' The cache is used only when it was saved for this exact URL and the file still
            ' exists; the page shows it at once while OnlineLoader checks for a newer version
            ' without forcing a reload.
            If NetUrl = Settings.Get(Of String)("CacheSavedPageUrl", Nothing) AndAlso FileUtils.Exists(PathTemp & "Cache\Custom.xaml") Then
                '有本地缓存，先加载本地，再联网看是否有更新
                Logger.Info("主页自定义数据来源：联网缓存文件")
                Content = FileUtils.TryReadAsString(PathTemp & "Cache\Custom.xaml", Nothing, Nothing)
                OnlineLoader.Start((NetUrl, False), False)
            Else
                '无本地缓存，只能联网
                Logger.Info("主页自定义数据来源：联网全新下载")
                Hint("正在加载主页……", HintType.Blue, True)
                ' Loading Nothing clears the area and records the hash of an empty string, so the
                ' hash check after download sees a difference and reloads.
                RunInUiWait(Sub() LoadContent(Nothing))
                ' An empty saved version can never match, so the loader always downloads instead
                ' of taking the version shortcut.
                Settings.Set("CacheSavedPageVersion", "", Nothing)
                OnlineLoader.Start((NetUrl, True), False)
                Exit Sub
            End If
        End If
        '实例化主页内容
        RunInUi(Sub() LoadContent(Content), False)
    End Sub
    ''' <summary>
    ''' Hash of the content last built into PanCustom; Nothing means no content is recorded, so the
    ''' next load always rebuilds.
    ''' </summary>
    Private LoadedContentHash As ULong? = Nothing
    Private LoadContentLock As New Object
    ''' <summary>
    ''' 加载主页自定义信息文本。
    ''' </summary>
    Private Sub LoadContent(Content As String)
        Try
            SyncLock LoadContentLock
                '比较内容是否有变化，无变化则无需重新加载
                Dim ContentHash As ULong = If(Content, "").GetStableHashCode()
                If ContentHash = LoadedContentHash Then Exit Sub
                LoadedContentHash = ContentHash
                '清空状态
                PanCustom.Children.Clear()
                If String.IsNullOrWhiteSpace(Content) Then
                    Logger.Info("实例化：清空主页 UI，来源为空")
                    Exit Sub
                End If
                Dim StartTime = Date.Now
                '添加必要的标记
                Content = ModMain.ArgumentReplace(Content, AddressOf StringUtils.XmlEscape, True)
                ' Every xmlns declaration is removed, then any leftover "xmlns" text; the loop
                ' repeats in case removals join text into a new "xmlns".
                Do While Content.Contains("xmlns")
                    Content = Content.RegexReplace("xmlns[^""']*(""|')[^""']*(""|')", "").Replace("xmlns", "")
                Loop
                ' The content is wrapped in a StackPanel that declares the fixed namespaces, so
                ' user XAML can use local:, sys:, x:, core: and corewpf: prefixes without
                ' declaring them.
                Content =
                    "<StackPanel xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:sys=""clr-namespace:System;assembly=mscorlib"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" xmlns:local=""clr-namespace:DSHL;assembly=PCL-Deepseek-Harness-Launcher"" xmlns:core=""clr-namespace:MeloongCore;assembly=MeloongCore"" xmlns:corewpf=""clr-namespace:MeloongCore.Wpf;assembly=MeloongCore.Wpf"">" &
                    Content & "</StackPanel>"
                ' The Aggregate query counts the characters of the final wrapped markup.
                Logger.Info($"实例化：加载主页 UI 开始，最终内容长度：{Aggregate c In Content Into Count()}")
                PanCustom.Children.Add(GetObjectFromXML(Content))
                Dim MilliSeconds = CInt((Date.Now - StartTime).TotalMilliseconds)
                Logger.Info($"实例化：加载主页 UI 完成，耗时 {MilliSeconds}ms")
                ' Loads over 3000 ms prompt a hint; 4250 ms, for example, is shown as 4.2 seconds.
                If MilliSeconds > 3000 Then
                    Hint($"主页加载过于缓慢（花费了 {Math.Round(MilliSeconds / 1000, 1)} 秒），请向主页作者反馈此问题，或暂时停止使用该主页", HintType.Blue, True)
                End If
            End SyncLock
        Catch ex As Exception
            ' The failing markup is logged in full so the page author can locate the error.
            Logger.Warn(ex, $"加载失败的主页内容：{vbCrLf}{Content}", LogBehavior.ToastIfDebug)
            OnLoadContentFailed(ex)
        End Try
    End Sub
    Private Sub OnLoadContentFailed(ex As Exception)
        ' A detailed dialog with a retry button appears only in debug mode or when the content is
        ' a local file; otherwise the error is only toasted.
        If ModeDebug OrElse Settings.Get(Of Integer)("UiCustomType", Nothing) = 1 Then
            Logger.Warn(ex, "加载主页失败", LogBehavior.ToastIfDebug)
            ' An access error shows its own message; other errors show the parse details, and
            ' choosing the first button (retry) calls ForceRefresh.
            If MyMsgBox(If(TypeOf ex Is UnauthorizedAccessException,
                            ex.Message,
                            $"主页内容编写有误，请根据下列错误信息进行检查：{vbCrLf}{ex.GetDisplay(False)}"),
                        "加载主页失败", "重试", "取消", "", False, True, False, Nothing, Nothing, Nothing) = 1 Then ForceRefresh()
        Else
            Logger.Error(ex, "加载主页失败", LogBehavior.Toast)
        End If
    End Sub
    Private Sub DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Implements IDispatcherUnhandledException.DispatcherUnhandledException
        ' Only XAML parse errors that reach the dispatcher are handled here; other exceptions are
        ' left for other handlers.
        If TypeOf e.Exception Is System.Windows.Markup.XamlParseException Then
            e.Handled = True
            ' The broken content is removed first so it cannot fault again, then the failure is
            ' reported as for a direct load.
            LoadContent(Nothing)
            OnLoadContentFailed(e.Exception)
        End If
    End Sub

    Public Sub ForceRefresh()
        Logger.Info("要求强制刷新主页")
        ClearCache()
        ' On the launch page the content reloads in place; elsewhere the app switches to the
        ' launch page instead.
        If ModMain.FrmMain.PageCurrent.Page = FormMain.PageType.Launch Then
            PanBack.ScrollToHome()
            Refresh()
        Else
            ModMain.FrmMain.PageChange(FormMain.PageType.Launch, FormMain.PageSubType.Default)
        End If
    End Sub
    Private Sub IRefreshable_Refresh() Implements IRefreshable.Refresh
        ForceRefresh()
    End Sub
    Private Sub ClearCache()
        ' Dropping the hash forces a rebuild even for identical text, and clearing the saved URL
        ' and version makes the next RefreshReal skip the cache and download fresh.
        LoadedContentHash = Nothing
        OnlineLoader.Input = ("", True)
        Settings.Set("CacheSavedPageUrl", "", Nothing)
        Settings.Set("CacheSavedPageVersion", "", Nothing)
        Logger.Info("已清空主页缓存")
    End Sub
    ''' <summary>
    ''' Runs on the loader's thread with the input URL and whether a changed download should reload
    ''' the page at once.
    ''' </summary>
    Private Sub OnlineLoaderSub(Task As LoaderTask(Of (Url As String, ForceRefresh As Boolean), Integer))

        Dim Url As String = Task.Input.Url
        Dim ForceRefresh As Boolean = Task.Input.ForceRefresh

        Try
            '替换参数
            Url = ArgumentReplace(Url, AddressOf Uri.EscapeDataString, True)

            '检查文件更新
            Dim VersionCheckAddress As String
            ' Version URL example: …/page.xaml becomes …/page.xaml.ini; …/home?x=1 becomes
            ' …/home/version?x=1.
            If Url.Contains(".xaml") Then
                VersionCheckAddress = Url.Replace(".xaml", ".xaml.ini")
            Else
                VersionCheckAddress = Url.BeforeFirst("?")
                If Not VersionCheckAddress.EndsWithF("/") Then VersionCheckAddress += "/"
                VersionCheckAddress += "version"
                If Url.Contains("?") Then VersionCheckAddress += "?" & Url.AfterFirst("?")
            End If
            Dim OnlineVersion As String = ""
            Try

                OnlineVersion = NetRequestByClientRetry(VersionCheckAddress, Nothing, Nothing, Nothing, Nothing, "*/*", Nothing, False, Nothing, False)
                ' An oversized reply counts as a failed version check, so the page is downloaded
                ' anyway.
                If OnlineVersion.Length > 1000 Then Throw New Exception($"获取的主页版本过长（{OnlineVersion.Length} 字符）")

                Dim LocalVersion As String = Settings.Get(Of String)("CacheSavedPageVersion", Nothing)
                ' The download is skipped only when both versions are non-empty and equal; an
                ' empty online version always downloads.
                If OnlineVersion <> "" AndAlso LocalVersion <> "" AndAlso OnlineVersion = LocalVersion Then
                    Logger.Info($"当前缓存的主页已为最新，当前版本：{OnlineVersion}，检查源：{VersionCheckAddress}")
                    Exit Sub
                Else
                    Logger.Info($"需要下载联网主页，当前版本：{OnlineVersion}，检查源：{VersionCheckAddress}")
                End If
            Catch ex As Exception
                Logger.Warn(ex, "联网获取主页版本失败", LogBehavior.ToastIfDebug)
                Logger.Info($"无法检查联网主页版本，将直接下载，检查源：{VersionCheckAddress}")
            End Try

            '开始下载主页
            Dim NetContent As String = NetRequestByClientRetry(Url, Nothing, Nothing, Nothing, Nothing, "*/*", Nothing, False, Nothing, False)
            Logger.Info($"已联网下载主页，内容长度：{NetContent.Length}，来源：{Url}")

            ' The cache is written only after a successful download, and stores the processed URL
            ' together with the version just fetched.
            Settings.Set("CacheSavedPageUrl", Url, Nothing)
            Settings.Set("CacheSavedPageVersion", OnlineVersion, Nothing)
            FileUtils.Write(PathTemp & "Cache\Custom.xaml", NetContent, Nothing)

            ' A reload is triggered only when the downloaded text differs from what is shown and
            ' this run was started without a usable cache; otherwise the new file is used on the
            ' next load.
            If LoadedContentHash <> NetContent.GetStableHashCode() Then
                If ForceRefresh Then Refresh()
            End If
        Catch ex As Exception
            Logger.Error(ex, $"下载主页失败（{Url}）", If(ModeDebug, LogBehavior.ToastIfDebug Or LogBehavior.FeedbackIfDebug, LogBehavior.ToastIfDebug))
        End Try

    End Sub
    ''' <summary>
    ''' The reload timeout is 600 seconds, written in milliseconds.
    ''' </summary>
    Private OnlineLoader As New LoaderTask(Of (Url As String, ForceRefresh As Boolean), Integer)("下载主页", AddressOf OnlineLoaderSub, Nothing, System.Threading.ThreadPriority.Normal) With {.ReloadTimeout = 600 * 1000}

#End Region

End Class
