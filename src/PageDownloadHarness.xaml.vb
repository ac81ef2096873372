Imports System.Windows.Threading
Imports MeloongCore

Public Class PageDownloadHarness

    ''' <summary>Refreshes the task list while the page is shown.</summary>
    Private ReadOnly TaskTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
    ''' <summary>
    ''' Maps each listed loader to its row, so RefreshTasks can update rows in place instead of
    ''' rebuilding the whole panel on every tick.
    ''' </summary>
    Private ReadOnly TaskRows As New Dictionary(Of LoaderBase, TaskRow)

    Public Sub New()
        InitializeComponent()
        ' DispatcherTimer raises Tick on the dispatcher thread, so RefreshTasks can touch controls
        ' directly. The timer runs from Loaded until Unloaded.
        AddHandler TaskTimer.Tick, Sub() RefreshTasks()
    End Sub

    Private Sub LoadedPage() Handles Me.Loaded
        ' Fills the rows at once instead of waiting 500 ms for the first tick.
        RefreshTasks()
        TaskTimer.Start()
        ' Installed versions are read before the releases load, so that a release loader which has
        ' already finished is drawn with its installed marks.
        UpdateLocalDsh()
        ' The Force flag goes straight to the release loader; it is False here and True from the
        ' refresh button.
        LoadReleases(False)
    End Sub

    Private Sub UnloadedPage() Handles Me.Unloaded
        TaskTimer.Stop()
    End Sub

#Region "版本列表"

    ''' <summary>Version folders installed in the current runtime.</summary>
    Private Shared Function LocalVersions() As List(Of String)
        If IsWinRuntimeMode() Then Return ListWinDshVersions()
        ' With no distro selected, or no list reported, an empty list is returned, so callers
        ' never get Nothing.
        Return If(SelectedDistro?.InstalledDshVersions, New List(Of String))
    End Function

    ''' <summary>Shows what is installed in the current runtime and marks installed releases.</summary>
    Public Sub UpdateLocalDsh()
        Dim Installed As List(Of String)
        Try
            ' A failure reading installed versions does not block the page. The list falls back to
            ' empty, the label shows 无 and no release is marked installed.
            Installed = LocalVersions()
        Catch ex As Exception
            Logger.Warn(ex, "读取已安装的 dsh 版本失败", LogBehavior.ToastIfDebug)
            Installed = New List(Of String)
        End Try
        Dim Runtime = If(IsWinRuntimeMode(), "Windows 原生", "WSL · " & If(SelectedDistro?.Name, "未检测到发行版"))
        LabLocal.Text = $"{Runtime}；已安装：{If(Installed.Count = 0, "无", String.Join("、", Installed))}"
        ' Release rows are only drawn once the loader has finished. Before that, LoadReleases
        ' calls back here when it succeeds.
        If HarnessReleaseLoader.State = LoadState.Finished Then ShowReleases(Installed)
    End Sub

    Private Sub BtnRefresh_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRefresh.Click
        LoadReleases(True)
    End Sub

    ''' <summary>
    ''' The waiting happens on a worker thread while the UI shows the loading text. The refresh
    ''' button stays disabled until the result comes back through RunInUi.
    ''' </summary>
    Private Sub LoadReleases(Force As Boolean)
        LoadingReleases.Visibility = Visibility.Visible
        LoadingReleases.IsError = False
        LoadingReleases.Text = "正在获取 dsh 版本列表……"
        BtnRefresh.IsEnabled = False
        RunInThread(Sub()
                        Dim ErrorText As String = Nothing
                        Try
                            HarnessReleaseLoader.WaitForExit(0, Nothing, Force, Nothing, Nothing)
                        Catch ex As Exception
                            ' Only the message crosses to the UI thread. On error the loading text
                            ' stays visible in its error style, and the release list is not
                            ' redrawn.
                            ErrorText = ex.Message
                        End Try
                        RunInUi(Sub()
                                    BtnRefresh.IsEnabled = True
                                    If ErrorText IsNot Nothing Then
                                        LoadingReleases.IsError = True
                                        LoadingReleases.Text = "获取版本列表失败：" & ErrorText
                                        Return
                                    End If
                                    LoadingReleases.Visibility = Visibility.Collapsed
                                    ' Success hides the loading text and goes through
                                    ' UpdateLocalDsh. That method re-reads the installed versions
                                    ' and then calls ShowReleases.
                                    UpdateLocalDsh()
                                End Sub, False)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Rebuilds the panel from HarnessReleaseList on every call. A release counts as installed when
    ''' its tag, mapped by HarnessTagToNpmVersion, matches a local version name exactly.
    ''' </summary>
    Private Sub ShowReleases(Installed As List(Of String))
        PanReleases.Children.Clear()
        For Each Release In HarnessReleaseList
            Dim Version = HarnessTagToNpmVersion(Release.TagName)
            Dim Parts As New List(Of String)
            ' Date.MinValue marks an unknown publish date, which is left out of the info line. For
            ' example, an undated prerelease reads 预发布 · 点击安装.
            If Release.PublishDate > Date.MinValue Then Parts.Add(Release.PublishDate.ToString("yyyy-MM-dd"))
            If Release.IsPrerelease Then Parts.Add("预发布")
            If Installed.Contains(Version) Then Parts.Add("已安装")
            Parts.Add("点击安装")
            Dim Item As New MyListItem With {.Title = Release.Title, .Info = String.Join(" · ", Parts), .Logo = "Pack", .Margin = New Thickness(0, 2, 0, 2)}
            Dim Target = Release
            ' Clicking the row installs that release. The page button only opens HtmlUrl, and it
            ' is added only when HtmlUrl is not blank.
            AddHandler Item.Click, Sub() Install(Target)
            If Not String.IsNullOrWhiteSpace(Release.HtmlUrl) Then
                Dim BtnPage As New MyIconButton With {.Logo = "M14,3 L21,3 21,10 19,10 19,6.4 11.7,13.7 10.3,12.3 17.6,5 14,5 Z M5,5 L11,5 11,7 5,7 5,19 17,19 17,13 19,13 19,21 3,21 3,5 Z", .ToolTip = "查看发布页"}
                AddHandler BtnPage.Click, Sub() OpenWebsite(Target.HtmlUrl)
                Item.Buttons = {BtnPage}
            End If
            PanReleases.Children.Add(Item)
        Next
    End Sub

    ''' <summary>Installs a release: into WSL (and starts it) or natively, as the runtime mode says.</summary>
    Private Sub Install(Release As ModPluginCommunity.HarnessRelease)
        ' In WSL mode the release goes straight to HarnessInstallAndStart with no prompt. Only
        ' native installs ask for an instance name.
        If Not IsWinRuntimeMode() Then
            HarnessInstallAndStart(Release)
            Return
        End If
        Dim Version = HarnessTagToNpmVersion(Release.TagName)
        Dim Name = MyMsgBoxInput("新建版本实例", $"将把 dsh {Version} 安装为一个 Windows 原生实例。" & vbCrLf &
                                 "同一个版本可以装多次，名字不同即可；每个实例有自己独立的一套插件。", Version, Nothing, "实例名称", "安装", "取消")
        ' Cancel or a blank answer aborts. The name is trimmed before ValidateInstanceName, and
        ' any non-empty result from it is shown as the error.
        If String.IsNullOrWhiteSpace(Name) Then Return
        Name = Name.Trim()
        Dim BadName = ValidateInstanceName(Name)
        If BadName <> "" Then
            Hint(BadName, HintType.Red, True)
            Return
        End If
        Dim Loader = CreateWinDshVersionInstallLoader(Version, Name)
        ' The handler acts only on Finished. It invalidates the entry data and refreshes this
        ' page, the launch buttons and the version list page, so the new instance shows up in
        ' each. Failure and cancel are left to the task row.
        AddHandler Loader.OnStateChangedUi, Sub(l As LoaderBase, NewState As LoadState, OldState As LoadState)
                                                If NewState <> LoadState.Finished Then Return
                                                InvalidateDshEntries()
                                                UpdateLocalDsh()
                                                FrmLaunchLeft?.RefreshButtonsUI()
                                                FrmDshSelectRight?.UpdateWsl()
                                                Hint($"dsh {Version} 已安装为实例「{Name}」。", HintType.Green, True)
                                            End Sub
        Loader.Start(0, True)
        ' Adding the loader to LoaderTaskbar is what puts it into the task list. The RefreshTasks
        ' call below shows its row without waiting for the timer.
        LoaderTaskbarAdd(Loader)
        FrmMain.BtnExtraDownload.ShowRefresh()
        Hint($"已开始安装 dsh {Version}（实例「{Name}」）……", HintType.Blue, True)
        RefreshTasks()
    End Sub

#End Region

#Region "任务列表"

    ''' <summary>One row of the task list.</summary>
    Private Class TaskRow
        ''' <summary>
        ''' Row controls are built in code. Their brushes use SetResourceReference, so they follow
        ''' changes to the theme resources.
        ''' </summary>
        Public ReadOnly Panel As New Grid With {.Margin = New Thickness(0, 4, 0, 8)}
        Public ReadOnly LabName As New TextBlock With {.FontSize = 13.5, .TextTrimming = TextTrimming.CharacterEllipsis}
        Public ReadOnly LabState As New TextBlock With {.FontSize = 12, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 2, 0, 4)}
        Public ReadOnly Bar As New ProgressBar With {.Height = 4, .Minimum = 0, .Maximum = 1, .BorderThickness = New Thickness(0)}
        Public ReadOnly BtnCancel As New MyButton With {.Text = "取消", .Padding = New Thickness(12, 3, 12, 3), .Margin = New Thickness(12, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}

        Public Sub New(Loader As LoaderBase)
            LabState.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
            Bar.SetResourceReference(ProgressBar.ForegroundProperty, "ColorBrush2")
            Bar.SetResourceReference(ProgressBar.BackgroundProperty, "ColorBrushGray7")
            Panel.ColumnDefinitions.Add(New ColumnDefinition)
            Panel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Dim Text As New StackPanel
            Text.Children.Add(LabName)
            Text.Children.Add(LabState)
            Text.Children.Add(Bar)
            Panel.Children.Add(Text)
            Grid.SetColumn(BtnCancel, 1)
            Panel.Children.Add(BtnCancel)
            AddHandler BtnCancel.Click, Sub()
                                            ' While the loader is loading or waiting, the button
                                            ' cancels it. Otherwise it closes the row: the loader
                                            ' is removed from LoaderTaskbar under its lock, and
                                            ' the next RefreshTasks drops the row.
                                            If Loader.State = LoadState.Loading OrElse Loader.State = LoadState.Waiting Then
                                                Loader.Cancel()
                                            Else
                                                ' A failed task stays listed until it is closed here.
                                                SyncLock LoaderTaskbar
                                                    LoaderTaskbar.Remove(Loader)
                                                End SyncLock
                                            End If
                                            FrmMain.BtnExtraDownload.ShowRefresh()
                                        End Sub
        End Sub

        Public Sub Update(Loader As LoaderBase)
            LabName.Text = Loader.Name
            ' The bar only animates while progress is indeterminate and the task is still loading.
            ' Finished, failed and waiting tasks show a static bar.
            Bar.IsIndeterminate = Loader.ProgressIndeterminate AndAlso Loader.State = LoadState.Loading
            ' Progress is clamped to the bar's 0..1 range, and the percentage below is floored.
            ' For example, 0.376 shows 进行中 37%, and 1.4 shows 100%.
            Bar.Value = Math.Max(0, Math.Min(1, Loader.Progress))
            Dim Detail = If(String.IsNullOrWhiteSpace(Loader.ProgressDetail), "", " · " & Loader.ProgressDetail)
            Select Case Loader.State
                Case LoadState.Loading
                    LabState.Text = $"进行中 {Math.Floor(Bar.Value * 100)}%{Detail}"
                    BtnCancel.Text = "取消"
                Case LoadState.Waiting
                    LabState.Text = "等待中"
                    BtnCancel.Text = "取消"
                Case LoadState.Failed
                    LabState.Text = "失败：" & If(Loader.Error?.Message, "未知错误")
                    BtnCancel.Text = "关闭"
                Case LoadState.Canceled
                    LabState.Text = "已取消"
                    BtnCancel.Text = "关闭"
                ' Every other state, Finished included, reads as done, and its button closes the
                ' row.
                Case Else
                    LabState.Text = "已完成"
                    BtnCancel.Text = "关闭"
            End Select
        End Sub
    End Class

    ''' <summary>Brings the rows in line with LoaderTaskbar.</summary>
    Private Sub RefreshTasks()
        ' The list is copied under the LoaderTaskbar lock and worked on outside it. Loaders whose
        ' Show is False never get a row.
        Dim Loaders As List(Of LoaderBase)
        SyncLock LoaderTaskbar
            Loaders = LoaderTaskbar.Where(Function(l) l.Show).ToList()
        End SyncLock
        ' The keys are copied with ToList first, because the dictionary cannot change while it is
        ' being enumerated.
        For Each Gone In TaskRows.Keys.Where(Function(l) Not Loaders.Contains(l)).ToList()
            PanTasks.Children.Remove(TaskRows(Gone).Panel)
            TaskRows.Remove(Gone)
        Next
        For Each Loader In Loaders
            Dim Row As TaskRow = Nothing
            ' A new loader's row is appended at the end, so rows keep the order in which loaders
            ' were first seen.
            If Not TaskRows.TryGetValue(Loader, Row) Then
                Row = New TaskRow(Loader)
                TaskRows(Loader) = Row
                PanTasks.Children.Add(Row.Panel)
            End If
            Row.Update(Loader)
        Next
        ' The empty-list label shows only when no visible loader remains.
        LabNoTask.Visibility = If(Loaders.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

#End Region

End Class
