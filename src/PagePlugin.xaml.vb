Imports MeloongCore

Public Class PagePlugin
    Inherits MyPageRight

    '已安装插件
    Private Target As ModPluginExperience.PluginTarget
    ''' <summary>
    ''' Reads the environment captured by InstalledRun into Target; the row buttons act on that same
    ''' Target.
    ''' </summary>
    Private ReadOnly InstalledLoader As New LoaderTask(Of Integer, List(Of ModPluginCommunity.InstalledPluginEntry))("已安装插件列表", AddressOf InstalledRun)
    '插件社区
    Private SearchStorage As New ModPluginCommunity.PluginSearchResult
    Private SearchRequest As ModPluginCommunity.PluginSearchRequest
    ''' <summary>
    ''' The loader reads SearchRequest through this lambda on each run, so replacing the field
    ''' before Start changes what the next run searches.
    ''' </summary>
    Private ReadOnly SearchLoader As LoaderTask(Of ModPluginCommunity.PluginSearchRequest, Integer) = ModPluginCommunity.GetSearchLoader(Function() SearchRequest)
    '插件详情
    Private DetailEntry As ModPluginCommunity.PluginEntry
    ''' <summary>
    ''' Loads whatever DetailEntry holds when it runs; ShowDetail sets that field first.
    ''' </summary>
    Private ReadOnly DetailLoader As New LoaderTask(Of Integer, ModPluginExperience.PluginDetailData)("插件详情", AddressOf DetailRun)

    Private InitializedPage As Boolean
    Private Sub LoadedPage() Handles Me.Loaded
        ' Another version may have been picked since the page was last shown: show its environment.
        ModPluginExperience.FillPluginTargets(ComboDistro, ComboProfile)
        If InitializedPage Then
            ' Later visits only reload the installed list; search results and any open detail are
            ' kept.
            InstalledLoader.Start(Nothing, True)
            Exit Sub
        End If
        InitializedPage = True
        PageLoaderInit(LoadInstalled, PanInstalledLoad, PanInstalled, Nothing, InstalledLoader, AddressOf InstalledFinished)
        ' The request must exist before the search loader is attached, because the loader's lambda
        ' reads SearchRequest.
        MakeSearchRequest(True)
        PageLoaderInit(LoadSearch, PanSearchLoad, PanSearch, Nothing, SearchLoader, AddressOf SearchFinished)
    End Sub

#Region "目标"

    Private Sub ComboDistro_SelectionChanged() Handles ComboDistro.SelectionChanged
        ' Before the first load completes, changes come from filling the combos and are not saved.
        If InitializedPage Then ModPluginExperience.SavePluginTargets(ComboDistro, ComboProfile)
    End Sub

    Private Sub BtnAllowBuilds_Click() Handles BtnAllowBuilds.Click
        ' Continues only when the dialog returns 1, the confirm button.
        If MyMsgBox("开启后，此环境中所有依赖的构建脚本都会被允许运行。" & vbCrLf & "请只在信任已安装插件时开启。", "允许全部构建", "开启", "取消", "", True) <> 1 Then Exit Sub
        RunInNewThread(
            Sub()
                Try
                    ' The target is captured at click time on the worker thread, not taken from
                    ' the last list load.
                    ModPluginExperience.SetAllowAllBuilds(ModPluginExperience.CapturePluginTarget())
                    Hint("已允许此环境的全部构建。", HintType.Green)
                Catch ex As Exception
                    Logger.Warn(ex, "开启允许全部构建失败", LogBehavior.ToastIfDebug)
                    Hint("开启失败：" & ex.Message, HintType.Red)
                End Try
            End Sub, "允许全部构建")
    End Sub

#End Region

#Region "已安装插件"

    Private Sub InstalledRun(Task As LoaderTask(Of Integer, List(Of ModPluginCommunity.InstalledPluginEntry)))
        ' Stored on every run so the row buttons and the empty-list text use the environment this
        ' list was read from.
        Target = ModPluginExperience.CapturePluginTarget()
        Task.Output = ModPluginExperience.ReadInstalledPluginsWithUpdates(Target)
    End Sub

    Private Sub InstalledFinished()
        PanInstalled.Children.Clear()
        ' An empty list shows a single row naming the target environment.
        If InstalledLoader.Output.Count = 0 Then
            PanInstalled.Children.Add(New MyListItem With {.Title = "还没有安装任何插件", .Info = Target.Display})
            Exit Sub
        End If
        For Each Plugin In InstalledLoader.Output
            ' The info line starts with the version, then adds each state that applies, joined by
            ' dots.
            Dim States As New List(Of String) From {Plugin.Version}
            If Plugin.Disabled Then States.Add("已临时禁用")
            If Plugin.LatestVersion IsNot Nothing Then States.Add("可更新到 " & Plugin.LatestVersion)
            If Plugin.MissingOnDisk Then States.Add("未安装到磁盘")
            If Plugin.NoDshMeta Then States.Add("不是 dsh 插件")
            Dim Item As New MyListItem With {.Title = Plugin.Name, .Info = String.Join("  ·  ", States)}
            ' The toggle button's glyph and tip follow the plugin's Disabled state at render time;
            ' the list reloads after a change.
            Item.Buttons = {
                MakeButton(ChrW(&HE838), "打开插件文件夹", Sub() ModPluginExperience.OpenPluginFolder(Target, Plugin.Name)),
                MakeButton(If(Plugin.Disabled, ChrW(&HE768), ChrW(&HE769)), If(Plugin.Disabled, "重新启用", "临时禁用"), Sub() ToggleDisabled(Plugin)),
                MakeButton(ChrW(&HE72C), "更新", Sub() RunOperation($"更新插件 {Plugin.Name}", "update " & Plugin.Name, Nothing, False)),
                MakeButton(ChrW(&HE74D), "卸载", Sub() RemovePlugin(Plugin))}
            PanInstalled.Children.Add(Item)
        Next
    End Sub

    Private Sub ToggleDisabled(Plugin As ModPluginCommunity.InstalledPluginEntry)
        ' Computed on the UI thread from the entry's state at click time.
        Dim Disable = Not Plugin.Disabled
        RunInNewThread(
            Sub()
                Try
                    ModPluginExperience.SetPluginDisabled(Target, Plugin.Name, Disable)
                    Hint(If(Disable, "已临时禁用 ", "已重新启用 ") & Plugin.Name & "，重启对应实例后生效。", HintType.Green)
                    ' The reload goes back to the UI thread and runs only after success; on
                    ' failure the list stays as it was.
                    RunInUi(Sub() InstalledLoader.Start(Nothing, True), False)
                Catch ex As Exception
                    Hint(ex.Message, HintType.Red)
                End Try
            End Sub, "切换插件禁用状态")
    End Sub

    Private Sub RemovePlugin(Plugin As ModPluginCommunity.InstalledPluginEntry)
        If MyMsgBox($"确定要从 {Target.Display} 卸载 {Plugin.Name} 吗？", "卸载插件", "卸载", "取消", "", True) <> 1 Then Exit Sub
        ' The plugin name is passed as the expected package, with Removing True.
        RunOperation($"卸载 {Plugin.Name}", "remove " & Plugin.Name, Plugin.Name, True)
    End Sub

    ''' <summary>Starts an install / update / remove on the target and reloads the list when it finishes.</summary>
    Private Sub RunOperation(Title As String, Arguments As String, ExpectedPackage As String, Removing As Boolean, Optional OnTarget As ModPluginExperience.PluginTarget = Nothing)
        Try
            ' OnTarget lets an install use the target captured during its check; other callers use
            ' Target from the last list load.
            Dim Operation = ModPluginExperience.StartPluginOperation(If(OnTarget, Target), Title, Arguments, ExpectedPackage, Removing, Nothing)
            AddHandler Operation.OnStateChangedUi, Sub(Loader, State, OldState)
                                                       ' Only a Finished state reloads the list; any other
                                                       ' state leaves it as it is.
                                                       If State = LoadState.Finished Then InstalledLoader.Start(Nothing, True)
                                                   End Sub
        Catch ex As Exception
            Hint(ex.Message, HintType.Red)
        End Try
    End Sub

    Private Shared Function MakeButton(Glyph As String, Tip As String, Action As Action) As MyIconButton
        Dim Button As New MyIconButton With {.Logo = Glyph, .ToolTip = Tip}
        ' Wraps the Action so callers pass plain lambdas; each lambda keeps its own row's plugin,
        ' entry or version.
        AddHandler Button.Click, Sub() Action()
        Return Button
    End Function

#End Region

#Region "插件社区"

    Private Sub MakeSearchRequest(NewSearch As Boolean)
        ' A new search discards earlier results; "more" keeps the storage so results accumulate.
        If NewSearch Then SearchStorage = New ModPluginCommunity.PluginSearchResult
        SearchRequest = New ModPluginCommunity.PluginSearchRequest(SearchStorage) With {
            .SearchText = TextSearch.Text,
            .Sort = CType(ComboSort.SelectedItem, MyComboBoxItem).Tag.ToString,
            .OnlyFavorites = CheckFavorites.Checked,
            .TargetResultCount = SearchStorage.Results.Count + ModPluginCommunity.PLUGIN_PAGE_SIZE}
    End Sub

    Private Sub StartSearch() Handles BtnSearch.Click, CheckFavorites.Change
        ' CheckFavorites.Change can fire before the page's first load; it is ignored then.
        If Not InitializedPage Then Exit Sub
        MakeSearchRequest(True)
        SearchLoader.Start(Nothing, True)
    End Sub

    Private Sub BtnMore_Click() Handles BtnMore.Click
        MakeSearchRequest(False)
        SearchLoader.Start(Nothing, True)
    End Sub

    Private Sub SearchFinished()
        ' An error message wins; otherwise the count is the larger of the reported total and the
        ' loaded results, so it never falls below what is shown.
        LabSearchMessage.Text = If(SearchStorage.ErrorMessage, If(SearchStorage.Results.Count = 0, "没有找到插件。", $"共 {Math.Max(SearchStorage.TotalCount, SearchStorage.Results.Count)} 个插件"))
        PanResults.Children.Clear()
        For Each Entry In SearchStorage.Results
            Dim Item As New MyListItem With {.Title = Entry.DisplayTitle, .Info = Entry.DisplayInfo}
            Dim IsFavorite = ModPluginCommunity.IsPluginFavorite(Entry.FullName)
            Item.Buttons = {MakeButton(If(IsFavorite, ChrW(&HE735), ChrW(&HE734)), If(IsFavorite, "取消收藏", "收藏"),
                Sub()
                    ModPluginCommunity.TogglePluginFavorite(Entry.FullName)
                    ' Re-renders from SearchStorage without a new search so the favorite icon
                    ' updates at once.
                    SearchFinished()
                End Sub)}
            AddHandler Item.Click, Sub() ShowDetail(Entry)
            PanResults.Children.Add(Item)
        Next
        ' "More" stays hidden in favorites-only mode even when storage could continue.
        BtnMore.Visibility = If(SearchStorage.CanContinue AndAlso Not SearchRequest.OnlyFavorites, Visibility.Visible, Visibility.Collapsed)
    End Sub

#End Region

#Region "插件详情"

    Private InitializedDetail As Boolean
    Private Sub ShowDetail(Entry As ModPluginCommunity.PluginEntry)
        DetailEntry = Entry
        LabDetailName.Text = Entry.DisplayTitle
        CardDetail.Visibility = Visibility.Visible
        CardDetail.BringIntoView()
        ' The first call attaches the detail loader to its panels; later calls restart it with the
        ' new DetailEntry.
        If InitializedDetail Then
            DetailLoader.Start(Nothing, True)
        Else
            InitializedDetail = True
            PageLoaderInit(LoadDetail, PanDetailLoad, PanDetail, Nothing, DetailLoader, AddressOf DetailFinished)
        End If
    End Sub

    Private Sub DetailRun(Task As LoaderTask(Of Integer, ModPluginExperience.PluginDetailData))
        Task.Output = ModPluginExperience.LoadPluginDetails(DetailEntry)
    End Sub

    Private Sub DetailFinished()
        ' A local copy, so the install buttons bind to this entry even if DetailEntry changes
        ' later.
        Dim Entry = DetailEntry
        Dim Data = DetailLoader.Output
        LabDetailWarning.Text = If(Data.Warning, "")
        ' Relative links and images in the readme resolve against the repository's HEAD on GitHub.
        TextReadme.Document = ModMarkdown.Render(If(Data.Readme, ""), $"https://github.com/{Entry.FullName}/blob/HEAD/", $"https://raw.githubusercontent.com/{Entry.FullName}/HEAD/", Me)
        PanVersions.Children.Clear()
        ' The default branch comes first, so a repository without releases or tags can still be installed.
        Dim Versions As New List(Of ModPluginExperience.PluginVersionEntry) From {
            New ModPluginExperience.PluginVersionEntry With {.Ref = Entry.DefaultBranch, .Title = Entry.DefaultBranch, .Channel = "默认分支", .IsBranch = True}}
        Versions.AddRange(Data.Versions)
        For Each Version In Versions
            ' Date.MinValue marks a version with no published date; its info stays empty.
            Dim Item As New MyListItem With {.Title = Version.Display, .Info = If(Version.Published = Date.MinValue, "", $"{Version.Published:yyyy-MM-dd}")}
            Item.Buttons = {MakeButton(ChrW(&HE896), "安装此版本", Sub() InstallVersion(Entry, Version))}
            PanVersions.Children.Add(Item)
        Next
    End Sub

    Private Sub InstallVersion(Entry As ModPluginCommunity.PluginEntry, Version As ModPluginExperience.PluginVersionEntry)
        RunInNewThread(
            Sub()
                Try
                    ' Spec, target and package are resolved on a worker thread; the target is
                    ' captured here, so the install goes to the environment selected at click
                    ' time.
                    Dim Spec = ModPluginExperience.PluginInstallSpec(Entry, Version)
                    Dim InstallTarget = ModPluginExperience.CapturePluginTarget()
                    Dim Package = ModPluginExperience.LoadPluginPackage(Entry, Version.Ref)
                    ' A package warning stops the install and is shown in the red hint.
                    If Package.Warning IsNot Nothing Then Throw New Exception(Package.Warning)
                    ' The operation starts on the UI thread because RunOperation attaches a
                    ' UI-state handler that reloads the list.
                    RunInUi(Sub() RunOperation($"安装 {Entry.Name} {Version.Ref}", "add " & Spec, Package.Name, False, InstallTarget), False)
                Catch ex As Exception
                    Hint($"无法安装 {Entry.FullName}：{ex.Message}", HintType.Red)
                End Try
            End Sub, "插件安装检查")
    End Sub

#End Region

End Class
