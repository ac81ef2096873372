' Searches GitHub for repositories tagged as dsh plugins, and runs the dsh plugin command to add,
' remove and update them, either inside the selected WSL distro or through a Windows native dsh.
' Search runs as a loader task that fills a shared PluginSearchResult page by page, so rerunning
' with the same storage and a larger target continues from the last fetched page. Install, remove
' and update loaders all go through RunDshPluginCommand. When a command fails, that method retries
' it once, either after the user approves pending pnpm builds or after a git build fix succeeds.
' The module also builds the Harness release list from GitHub Releases, falling back to npm
' registry metadata, builds alternative download URL lists through an optional GitHub mirror
' prefix, and keeps plugin favorites in one comma-separated setting.
Imports System.IO
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

Public Module ModPluginCommunity
    'Plugin Community
    Public Const PLUGIN_PAGE_SIZE As Integer = 40
    Public Const HARNESS_REPO As String = "deepseek-ai/deepseek-harness"

#Region "插件社区"

    'GitHub API：查询 + 安装/移除插件

    '单个插件项目
    Public Class PluginEntry
        ''' <summary>
        ''' FullName is the owner/name pair. It is the identity used by Equals and GetHashCode, and
        ''' it is inserted into API paths, install sources and download URLs.
        ''' </summary>
        Public FullName As String
        Public Name As String
        Public Author As String
        Public Description As String
        Public HtmlUrl As String
        Public AvatarUrl As String
        Public Stars As Integer
        Public Forks As Integer
        Public Language As String = ""
        Public LastUpdate As DateTime
        Public Topics As New List(Of String)
        Public DefaultBranch As String = "main"
        ''' <summary>
        ''' 从 GitHub API 返回的仓库 JSON 单项构造。
        ''' </summary>
        Public Sub New(Data As JObject)
            FullName = Data("full_name")?.ToString
            Name = Data("name")?.ToString
            Author = Data("owner")?("login")?.ToString
            ' An empty or missing description is replaced with placeholder text, so DisplayInfo
            ' always has a first line.
            Description = If(String.IsNullOrEmpty(Data("description")?.ToString), "（没有描述）", Data("description").ToString)
            HtmlUrl = Data("html_url")?.ToString
            AvatarUrl = Data("owner")?("avatar_url")?.ToString
            Stars = Val(Data("stargazers_count")?.ToString)
            Forks = Val(Data("forks_count")?.ToString)
            Language = If(Data("language")?.ToString, "")
            Dim udtDate As Date
            ' When updated_at is missing or unparsable, LastUpdate stays DateTime.MinValue, and
            ' DisplayInfo prints that minimum date.
            If Date.TryParse(Data("updated_at")?.ToString, udtDate) Then LastUpdate = udtDate
            If Data("topics") IsNot Nothing Then
                For Each Topic In Data("topics")
                    Topics.Add(Topic.ToString)
                Next
            End If
            ' DefaultBranch keeps "main" unless the API supplies a non-blank branch.
            ' CreatePluginDownloadLoader builds its archive URLs from this value.
            If Not String.IsNullOrWhiteSpace(Data("default_branch")?.ToString) Then DefaultBranch = Data("default_branch").ToString
        End Sub
        ReadOnly Property DisplayTitle As String
            Get
                Return $"{FullName}  ★{Stars}"
            End Get
        End Property
        ''' <summary>
        ''' Produces two lines: the description, then the details joined by " · ". For example, a
        ''' Python repository gives "Python · 更新于 yyyy-MM-dd"; without a language only the date part
        ''' remains.
        ''' </summary>
        ReadOnly Property DisplayInfo As String
            Get
                Dim Info As New List(Of String) From {Description}
                Dim Details As New List(Of String)
                If Language <> "" Then Details.Add(Language)
                Details.Add($"更新于 {LastUpdate:yyyy-MM-dd}")
                Info.Add(Details.Join(" · "))
                Return Info.Join(vbCrLf)
            End Get
        End Property
        ''' <summary>
        ''' Comparison ignores case, so "Owner/Repo" and "owner/repo" count as the same entry.
        ''' SearchRun relies on this when it uses Contains to drop duplicates across pages.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim objEntry As PluginEntry = TryCast(obj, PluginEntry)
            Return objEntry IsNot Nothing AndAlso objEntry.FullName.Equals(FullName, StringComparison.OrdinalIgnoreCase)
        End Function
        ''' <summary>
        ''' Lowercasing before hashing keeps the hash consistent with the case-insensitive Equals.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return FullName.ToLowerInvariant.GetHashCode
        End Function
    End Class

    '插件搜索条件，用于发起搜索请求
    Public Class PluginSearchRequest
        Public OnlyFavorites As Boolean = False
        ''' <summary>
        ''' Storage is the result object that SearchRun mutates in place. Equals compares it by
        ''' reference, so two requests match only when they target the same storage.
        ''' </summary>
        Public Storage As PluginSearchResult
        Public SearchText As String = ""
        Public Sort As String = "stars"
        Public Topic As String = ""
        ''' <summary>
        ''' The paging loop stops once Storage.Results holds at least this many entries. Raising the
        ''' value on the same storage makes the next run fetch further pages.
        ''' </summary>
        Public TargetResultCount As Integer = PLUGIN_PAGE_SIZE
        Public Sub New(Storage As PluginSearchResult)
            Me.Storage = Storage
        End Sub
        ''' <summary>
        ''' Compares storage identity plus search text, sort, topic and target count.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim objRequest As PluginSearchRequest = TryCast(obj, PluginSearchRequest)
            Return objRequest IsNot Nothing AndAlso
                Object.ReferenceEquals(Storage, objRequest.Storage) AndAlso
                SearchText = objRequest.SearchText AndAlso
                Sort = objRequest.Sort AndAlso
                Topic = objRequest.Topic AndAlso
                TargetResultCount = objRequest.TargetResultCount
        End Function
        ''' <summary>
        ''' Storage is left out of the hash. Equal requests still produce equal strings, so the hash
        ''' stays consistent with Equals.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return (SearchText & "|" & Sort & "|" & Topic & "|" & TargetResultCount).GetHashCode
        End Function
    End Class
    '插件搜索结果，用于加载
    Public Class PluginSearchResult
        Public Results As New List(Of PluginEntry)
        ''' <summary>
        ''' -1 means no search page has been fetched yet, which keeps CanContinue true before the
        ''' first request.
        ''' </summary>
        Public TotalCount As Integer = -1
        ''' <summary>
        ''' Holds the last page number loaded. The next request asks for FetchedPage + 1.
        ''' </summary>
        Public FetchedPage As Integer = 0
        Public ErrorMessage As String = Nothing
        ''' <summary>
        ''' Set after a short page, after a page that added nothing new, and after any
        ''' favorites-only or direct-repository lookup.
        ''' </summary>
        Public Exhausted As Boolean
        ReadOnly Property CanContinue As Boolean
            Get
                ' Results are capped at 1000, matching the message SearchRun shows for large
                ' result sets. For example, TotalCount 2500 stops paging at 1000 results, while
                ' TotalCount 30 stops at 30.
                Return Not Exhausted AndAlso (TotalCount < 0 OrElse Results.Count < Math.Min(TotalCount, 1000))
            End Get
        End Property
    End Class

    '已安装插件条目
    Public Class InstalledPluginEntry
        ''' <summary>
        ''' ListInstalledPlugins fills only Name and Version. Every other field keeps its default in
        ''' this module.
        ''' </summary>
        Public Name As String
        Public Version As String
        Public LatestVersion As String = Nothing
        Public Disabled As Boolean = False
        Public MissingOnDisk As Boolean = False
        ''' <summary>
        ''' 有目录但无 .dsh_plugin.json。
        ''' </summary>
        Public NoDshMeta As Boolean = False
    End Class

    '插件搜索和管理

    '加载器生成
    Public Function GetSearchLoader(InputDelegate As Func(Of PluginSearchRequest)) As LoaderTask(Of PluginSearchRequest, Integer)
        Return New LoaderTask(Of PluginSearchRequest, Integer)("Harness Plugin Search", AddressOf SearchRun, InputDelegate)
    End Function

    Private Sub SearchRun(Task As LoaderTask(Of PluginSearchRequest, Integer))
        Dim Request As PluginSearchRequest = Task.Input
        ' The token is checked between network calls, so a cancelled run stops before writing
        ' further results into storage.
        Dim Token = Task.CreateCancellationToken()
        ' Clears the previous run's message so it does not survive a run that succeeds.
        Request.Storage.ErrorMessage = Nothing
        '仅收藏
        If Request.OnlyFavorites Then
            Dim Favorites As New List(Of PluginEntry)
            ' Only the first 20 favorites are looked up, one API call each. A failing lookup is
            ' skipped so the rest still load. A cancellation raised inside the Try is also
            ' swallowed there, which is why the check after the loop is what ends a cancelled run.
            For Each FavoriteName As String In GetPluginFavorites().Take(20)
                Try
                    Token.ThrowIfCancellationRequested()
                    Favorites.Add(New PluginEntry(ModPluginExperience.PluginApi("/repos/" & FavoriteName)))
                Catch
                End Try
            Next
            Token.ThrowIfCancellationRequested()
            ' Results is replaced rather than appended. Setting Exhausted makes CanContinue false,
            ' so favorites never page.
            Request.Storage.Results = Favorites
            Request.Storage.TotalCount = Favorites.Count
            Request.Storage.Exhausted = True
            Exit Sub
        End If
        Try
            '直接输入仓库名或地址
            Dim RepoMatch As Match = Regex.Match(Request.SearchText.Trim, "^(?:https://github\.com/)?([A-Za-z0-9_.-]+/[A-Za-z0-9_.-]+)/?$")
            If RepoMatch.Success Then
                ' A failing lookup, such as a repository that does not exist, reaches the Catch
                ' with empty results and is rethrown as a load failure.
                Dim Entry As New PluginEntry(ModPluginExperience.PluginApi("/repos/" & RepoMatch.Groups(1).Value))
                Token.ThrowIfCancellationRequested()
                Request.Storage.Results = New List(Of PluginEntry) From {Entry}
                Request.Storage.TotalCount = 1
                Request.Storage.Exhausted = True
                Exit Sub
            End If
            '分页搜索
            Do While Request.Storage.Results.Count < Request.TargetResultCount AndAlso Request.Storage.CanContinue
                Token.ThrowIfCancellationRequested()
                Dim Page As Integer = Request.Storage.FetchedPage + 1
                ' The topic qualifier is always present. Empty search text therefore lists every
                ' tagged repository, and an extra Topic narrows the search with a second
                ' qualifier.
                Dim Query As String = "topic:dsh-plugin " & Request.SearchText.Trim
                If Request.Topic <> "" Then Query = Query & " topic:" & Request.Topic
                Dim SortOptions As String() = {"stars", "updated"}
                ' Only "stars" and "updated" are passed to the API. Any other value omits the sort
                ' arguments and leaves the API's default order.
                Dim SortArg As String = If(SortOptions.Contains(Request.Sort), "&sort=" & Request.Sort & "&order=desc", "")
                ' The whole query, qualifiers included, is URL-escaped once. Page numbers start at
                ' 1 because FetchedPage starts at 0.
                Dim Json As JToken = ModPluginExperience.PluginApi($"/search/repositories?q={Uri.EscapeDataString(Query)}{SortArg}&per_page={PLUGIN_PAGE_SIZE}&page={Page}")
                Token.ThrowIfCancellationRequested()
                ' TotalCount is refreshed on every page, so CanContinue always checks against the
                ' latest total.
                Request.Storage.TotalCount = CInt(Json("total_count"))
                Request.Storage.FetchedPage = Page
                Dim AddedCount As Integer = 0
                For Each Item As JToken In CType(Json("items"), JArray)
                    Dim Entry As New PluginEntry(Item)
                    ' Entries without a name are skipped, and so are entries already present in
                    ' storage, which keeps overlap between pages from being added twice.
                    If Not String.IsNullOrWhiteSpace(Entry.FullName) AndAlso Not Request.Storage.Results.Contains(Entry) Then
                        Request.Storage.Results.Add(Entry)
                        AddedCount += 1
                    End If
                Next
                ' For example, a page of 25 items (fewer than 40) ends the search. So does a full
                ' page of 40 whose entries are all already stored, which stops the loop from
                ' requesting repeats without end.
                If CType(Json("items"), JArray).Count < PLUGIN_PAGE_SIZE OrElse AddedCount = 0 Then Request.Storage.Exhausted = True
                Dim Incomplete As JToken = Json("incomplete_results")
                ' A missing incomplete_results flag is treated as false.
                Dim IsIncomplete As Boolean = If(Incomplete Is Nothing, False, Incomplete.Value(Of Boolean)())
                If IsIncomplete Then Request.Storage.ErrorMessage = "搜索服务只返回了部分结果，可稍后重试。"
                ' This assignment comes after the incomplete-results message, so a total above
                ' 1000 overwrites that message.
                If Request.Storage.TotalCount > 1000 Then Request.Storage.ErrorMessage = "搜索结果较多，仅可浏览前 1000 项。请增加关键词或标签缩小范围。"
            Loop
        Catch ex As Exception
            ex.ThrowIfCanceled()
            ' When earlier pages already loaded, the failure becomes a message and the results are
            ' kept. With nothing loaded, the exception propagates so the loader fails and shows
            ' retry text.
            If Request.Storage.Results.Count > 0 Then
                Request.Storage.ErrorMessage = "获取更多插件失败，请重试。" & ex.Message
            Else
                Throw New Exception("插件列表加载失败，请检查网络后点击重试。" & ex.Message, ex)
            End If
        End Try
    End Sub

    '安装/卸载插件
    '加载器生成
    Public Function CreatePluginInstallLoader(Entry As PluginEntry, Optional Profile As String = "web") As LoaderCombo(Of Integer)
        ' The lambda captures Profile because the task's input carries only the entry.
        Dim InstallTask As New LoaderTask(Of PluginEntry, Integer)($"安装插件 {Entry.FullName}", Sub(Task) PluginInstallRun(Task, Profile), Function() Entry)
        Return New LoaderCombo(Of Integer)($"安装插件 {Entry.FullName}", New LoaderBase() {InstallTask}) With {.Show = True}
    End Function

    Private Sub PluginInstallRun(Task As LoaderTask(Of PluginEntry, Integer), Profile As String)
        Dim Entry As PluginEntry = Task.Input
        ' In native mode, Distro may be Nothing. Each later use of Distro.Name is guarded by
        ' IsNative, so it is never dereferenced in that mode.
        Dim IsNative As Boolean = ModHarness.IsWinRuntimeMode()
        Dim Distro As ModWsl.WslDistro = ModWsl.SelectedDistro
        If Distro Is Nothing AndAlso Not IsNative Then Throw New Exception("没有可用的 Harness 运行环境。请先到「下载 → 镜像版本」页安装 WSL 环境的 dsh。")
        Task.Progress = 0.3
        ' The source is passed to dsh as "github:owner/repo" and quoted for the active shell
        ' before use.
        Dim Source As String = $"github:{Entry.FullName}"
        Logger.Info($"[PluginCommunity] 安装插件：{If(IsNative, "windows-native", "wsl -d " & Distro.Name)} -- dsh plugin --profile {Profile} add {Source}", LogBehavior.None)
        ModNetExternal.ResetExternalNetActivity()
        Dim Result As (Integer, String, String)
        ' Result is assigned inside the lambda and read after RunWithCacheTracking returns. The
        ' 600000 ms timeout is ten minutes.
        ModNetExternal.RunWithCacheTracking(IsNative, If(IsNative, "", Distro.Name),
            Sub() Result = RunDshPluginCommand(If(IsNative, Nothing, Distro.Name), Profile, $"add {QuotePluginArg(Source)}", 600000))
        If Result.Item1 <> 0 Then
            ' Error output is preferred. Standard output is used only when error output is blank.
            Dim Output As String = If(String.IsNullOrWhiteSpace(Result.Item3), Result.Item2, Result.Item3).Trim
            Dim Lines As String() = Output.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim Tail As String = String.Join(vbCrLf, Lines.Skip(Math.Max(0, Lines.Length - 5)))
            Throw New Exception($"插件安装失败（退出码 {Result.Item1}）：{vbCrLf}{Tail}{ModWsl.CorepackDownloadHint(Output)}")
        End If
        Task.Progress = 1
        Logger.Info($"[PluginCommunity] 插件 {Entry.FullName} 安装完成", LogBehavior.None)
        ' The completion hint is posted through RunInUi rather than raised on the loader's thread.
        RunInUi(Sub() Hint($"插件 {Entry.Name} 安装完成，重启 Harness 实例后生效！", HintType.Green, True), False)
    End Sub

    'dsh plugin 命令
    Public Function RunDshPluginCommand(DistroName As String, Profile As String, PluginArgs As String, TimeoutMs As Integer) As (Integer, String, String)
        ' Adds the user-local bin and pnpm directories to PATH, and turns off the corepack
        ' download prompt so a non-interactive bash run cannot wait on input.
        Const EnvPrefix As String = "export PATH=$HOME/.local/bin:$HOME/.local/share/pnpm:$PATH; export COREPACK_ENABLE_DOWNLOAD_PROMPT=0; "
        Dim Result As (Integer, String, String)
        If ModHarness.IsWinRuntimeMode() Then
            Result = RunDshPluginCommandNative(Profile, PluginArgs, TimeoutMs)
        Else
            ModWsl.EnsurePnpm(DistroName)
            ' DSH_HOME comes from a bash expression for the profile, and the profile name is
            ' single-quoted. DshBinPath chooses the executable from the selected distro.
            Dim Command As String = $"export DSH_HOME={ModDshHome.DshHomeForProfileBashExpr(Profile)}; {DshBinPath()} plugin --profile {QuoteShell(Profile)} {PluginArgs}"
            Dim FirstResult = ModWsl.RunInDistroBash(DistroName, EnvPrefix & Command, TimeoutMs)
            If FirstResult.Item1 = 0 Then
                Result = FirstResult
            Else
                ' After a failed run, the profile's pnpm-workspace.yaml is checked for builds
                ' still awaiting a decision.
                Dim Pending As List(Of String) = ReadPendingBuilds(DistroName, Profile)
                If Pending.Count = 0 Then
                    ' With no pending builds, the git build fix is attempted. The command is rerun
                    ' only when that fix reports success; otherwise the first failure is returned.
                    If ModPluginExperience.FixGitBuildAllow(FirstResult.Item2 & vbCrLf & FirstResult.Item3, New ModPluginExperience.PluginTarget With {.IsNative = False, .Distro = DistroName, .Profile = Profile}) Then
                        Result = ModWsl.RunInDistroBash(DistroName, EnvPrefix & Command, TimeoutMs)
                    Else
                        Result = FirstResult
                    End If
                Else
                    '有待批准的依赖构建
                    Dim PendingText As String = Pending.Join("、")
                    Dim Choice As Integer = 0
                    ' The call blocks until the dialog closes. Choice 1 is the first button,
                    ' "允许并继续".
                    RunInUiWait(Sub() Choice = MyMsgBox($"以下依赖包含安装期构建脚本，pnpm 要求显式批准后才会运行：{vbCrLf}{PendingText}{vbCrLf}{vbCrLf}它们来自你选择安装的插件及其依赖。是否允许构建并继续？", "依赖构建批准", "允许并继续", "取消", "", False, True, False, Nothing, Nothing, Nothing))
                    ' Any other choice aborts and tells the user which file to edit by hand.
                    If Choice <> 1 Then Throw New Exception("已取消。如需继续，可在 " & ModDshHome.DshProfileDirForBashDisplay(Profile, Nothing) & "/pnpm-workspace.yaml 的 allowBuilds 下将对应项改为 true 后重试。")
                    ApprovePendingBuilds(DistroName, Profile)
                    Logger.Info($"[PluginCommunity] 已批准 {Pending.Count} 个依赖的构建，重试安装", LogBehavior.None)
                    ' The command is retried exactly once after approval, and its result is
                    ' returned whatever it is.
                    Result = ModWsl.RunInDistroBash(DistroName, EnvPrefix & Command, TimeoutMs)
                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Follows the same retry flow as the WSL branch, but runs through cmd.exe and passes DSH_HOME
    ''' as an environment variable instead of a shell export.
    ''' </summary>
    Private Function RunDshPluginCommandNative(Profile As String, PluginArgs As String, TimeoutMs As Integer) As (Integer, String, String)
        Dim Result As (Integer, String, String)
        Dim Dsh As ModWinRuntime.WinDshInfo = ModWinRuntime.FindWinDsh("")
        If Dsh Is Nothing Then
            ' With no native dsh found, a result with exit code -1 is returned and the message
            ' goes in the error slot. Callers then handle it like any other failed command.
            Result = (-1, "", "尚未安装 Windows 原生 dsh。请到「下载 → 镜像版本」页完成安装。")
        Else
            ' The whole command is wrapped in one more pair of quotes for cmd /c, so the quoted
            ' executable path and profile survive cmd's outer-quote handling.
            Dim Command As String = $"{ModHarness.QuoteWindowsArgument(Dsh.CmdPath)} plugin --profile {ModHarness.QuoteWindowsArgument(Profile)} {PluginArgs}"
            Dim FirstResult = ModWinRuntime.RunWinCapture("cmd.exe", "/c """ & Command & """", TimeoutMs, ModWinRuntime.FindWinNode(), Dsh,
                New Dictionary(Of String, String) From {{"DSH_HOME", ModDshHome.DshHomeForProcess(Profile)}}, Nothing, Nothing, Nothing)
            If FirstResult.Item1 = 0 Then
                Result = FirstResult
            Else
                Dim Pending As List(Of String) = ReadPendingBuilds(Nothing, Profile)
                If Pending.Count = 0 Then
                    If ModPluginExperience.FixGitBuildAllow(FirstResult.Item2 & vbCrLf & FirstResult.Item3, New ModPluginExperience.PluginTarget With {.IsNative = True, .Distro = "windows", .Profile = Profile}) Then
                        Result = ModWinRuntime.RunWinCapture("cmd.exe", "/c """ & Command & """", TimeoutMs, ModWinRuntime.FindWinNode(), Dsh,
                            New Dictionary(Of String, String) From {{"DSH_HOME", ModDshHome.DshHomeForProcess(Profile)}}, Nothing, Nothing, Nothing)
                    Else
                        Result = FirstResult
                    End If
                Else
                    '有待批准的依赖构建
                    Dim Choice As Integer = 0
                    RunInUiWait(Sub() Choice = MyMsgBox($"以下依赖包含安装期构建脚本，pnpm 要求显式批准后才会运行：{vbCrLf}{Pending.Join("、")}{vbCrLf}{vbCrLf}它们来自你选择安装的插件及其依赖。是否允许构建并继续？", "依赖构建批准", "允许并继续", "取消", "", False, True, False, Nothing, Nothing, Nothing))
                    If Choice <> 1 Then Throw New Exception("已取消。如需继续，可在 " & ModDshHome.DshProfileDirForNative(Profile) & "\pnpm-workspace.yaml 的 allowBuilds 下将对应项改为 true 后重试。")
                    ApprovePendingBuilds(Nothing, Profile)
                    Result = ModWinRuntime.RunWinCapture("cmd.exe", "/c """ & Command & """", TimeoutMs, ModWinRuntime.FindWinNode(), Dsh,
                        New Dictionary(Of String, String) From {{"DSH_HOME", ModDshHome.DshHomeForProcess(Profile)}}, Nothing, Nothing, Nothing)
                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Pending builds are lines ending in the pnpm placeholder text, and the build name is whatever
    ''' precedes it. For example, "  esbuild: set this to true or false" yields "esbuild". Names are
    ''' trimmed and deduplicated.
    ''' </summary>
    Private Function ReadPendingBuilds(DistroName As String, Profile As String) As List(Of String)
        Const PendingSuffix As String = ": set this to true or false"
        If ModHarness.IsWinRuntimeMode() Then
            Dim Pending As New List(Of String)
            Try
                Dim FilePath As String = Path.Combine(ModDshHome.DshProfileDirForNative(Profile), "pnpm-workspace.yaml")
                ' A missing file means nothing is pending, and the empty list is returned.
                If Not File.Exists(FilePath) Then Return Pending
                ' Carriage returns are stripped first, so the suffix also matches files with CRLF
                ' line endings.
                For Each RawLine As String In StringExtensions.Split(File.ReadAllText(FilePath).Replace(vbCr, ""), vbLf, False)
                    Dim Line As String = RawLine.Trim
                    If Line.EndsWithF(PendingSuffix, False) Then
                        Dim BuildName As String = Line.Substring(0, Line.Length - PendingSuffix.Length).Trim
                        If BuildName <> "" AndAlso Not Pending.Contains(BuildName) Then Pending.Add(BuildName)
                    End If
                Next
            Catch ex As Exception
                ' A read failure is logged, and whatever names were collected so far are still
                ' returned.
                Logger.Warn(ex, "读取原生 profile 待决构建项失败", LogBehavior.ToastIfDebug)
            End Try
            Return Pending
        Else
            Dim Pending As New List(Of String)
            ' stderr is discarded and the call has a 15-second timeout. A nonzero exit, such as a
            ' missing file, returns an empty list.
            Dim Result = ModWsl.RunInDistroBash(DistroName, $"cat {ModDshHome.DshProfileDirForBashExpr(Profile)}/pnpm-workspace.yaml 2>/dev/null", 15000)
            If Result.Item1 <> 0 Then Return Pending
            For Each RawLine As String In StringExtensions.Split(Result.Item2.Replace(vbCr, ""), vbLf, False)
                Dim Line As String = RawLine.Trim
                If Line.EndsWithF(PendingSuffix, False) Then
                    Dim BuildName As String = Line.Substring(0, Line.Length - PendingSuffix.Length).Trim
                    If BuildName <> "" AndAlso Not Pending.Contains(BuildName) Then Pending.Add(BuildName)
                End If
            Next
            Return Pending
        End If
    End Function

    ''' <summary>
    ''' Approves every pending entry at once by rewriting each placeholder suffix to ": true". These
    ''' are the same lines ReadPendingBuilds listed in the dialog.
    ''' </summary>
    Private Sub ApprovePendingBuilds(DistroName As String, Profile As String)
        If ModHarness.IsWinRuntimeMode() Then
            Dim FilePath As String = Path.Combine(ModDshHome.DshProfileDirForNative(Profile), "pnpm-workspace.yaml")
            If File.Exists(FilePath) Then
                ' Multiline mode makes $ match at each line end, and \s* allows trailing
                ' whitespace after the placeholder.
                Dim Content As String = Regex.Replace(File.ReadAllText(FilePath), ": set this to true or false\s*$", ": true", RegexOptions.Multiline)
                File.WriteAllText(FilePath, Content)
            End If
        Else
            Dim FilePath As String = ModDshHome.DshProfileDirForBashExpr(Profile) & "/pnpm-workspace.yaml"
            Dim Result = ModWsl.RunInDistroBash(DistroName, $"sed -i 's/: set this to true or false$/: true/' {FilePath}", 15000)
            ' A failed sed throws with the file path, so the user can make the same edit by hand.
            If Result.Item1 <> 0 Then Throw New Exception($"写入构建批准失败（退出码 {Result.Item1}）。请手动编辑 {FilePath}，将 allowBuilds 下待决项改为 true 后重试。")
        End If
    End Sub

    ''' <summary>
    ''' Wraps the argument in single quotes and turns each embedded quote into '\''. For example,
    ''' it's becomes 'it'\''s', which bash reads back as the original text.
    ''' </summary>
    Private Function QuoteShell(Arg As String) As String
        Return $"'{Arg.Replace("'", "'\''")}'"
    End Function

    ''' <summary>
    ''' Uses Windows argument quoting in native mode and bash single quoting otherwise.
    ''' </summary>
    Private Function QuotePluginArg(Arg As String) As String
        Return If(ModHarness.IsWinRuntimeMode(), ModHarness.QuoteWindowsArgument(Arg), QuoteShell(Arg))
    End Function

    ''' <summary>
    ''' Uses the version saved in HarnessSelectedVersion when the selected distro has it installed,
    ''' otherwise the distro's own DshVersion. With no distro, or no installed versions, it falls
    ''' back to plain "dsh", resolved through the PATH that EnvPrefix extends.
    ''' </summary>
    Public Function DshBinPath() As String
        Dim Distro As ModWsl.WslDistro = ModWsl.SelectedDistro
        If Distro IsNot Nothing AndAlso Distro.InstalledDshVersions.Count > 0 Then
            Dim SelectedVersion As String = Settings.Get(Of String)("HarnessSelectedVersion", Nothing)
            If Distro.InstalledDshVersions.Contains(SelectedVersion) Then Return ModWsl.DshExecutableFor(SelectedVersion)
            Return ModWsl.DshExecutableFor(Distro.DshVersion)
        End If
        Return "dsh"
    End Function

    '插件清单读取
    Public Function ListInstalledPlugins(Profile As String) As List(Of InstalledPluginEntry)
        Dim Result As New List(Of InstalledPluginEntry)
        If ModHarness.IsWinRuntimeMode() Then
            Dim FilePath As String = Path.Combine(ModDshHome.DshProfileDirForNative(Profile), "package.json")
            ' A missing package.json yields an empty list.
            If Not File.Exists(FilePath) Then Return New List(Of InstalledPluginEntry)
            Dim Dependencies As JObject = TryCast(JObject.Parse(File.ReadAllText(FilePath))("dependencies"), JObject)
            Dim NativeResult As New List(Of InstalledPluginEntry)
            If Dependencies IsNot Nothing Then
                For Each Prop As JProperty In Dependencies.Properties
                    NativeResult.Add(New InstalledPluginEntry With {.Name = Prop.Name, .Version = Prop.Value.ToString})
                Next
            End If
            Return NativeResult
        Else
            Dim Distro As ModWsl.WslDistro = ModWsl.SelectedDistro
            ' With no selected distro, or when cat exits nonzero, the empty list is returned.
            If Distro Is Nothing Then Return Result
            Dim Output = ModWsl.RunInDistroBash(Distro.Name, $"cat {ModDshHome.DshProfileDirForBashExpr(Profile)}/package.json 2>/dev/null", 15000)
            If Output.Item1 <> 0 Then Return Result
            Try
                Dim Dependencies As JObject = TryCast(Output.Item2.DeserializeJson(Of JObject)()("dependencies"), JObject)
                If Dependencies IsNot Nothing Then
                    For Each Prop As JProperty In Dependencies.Properties
                        Result.Add(New InstalledPluginEntry With {.Name = Prop.Name, .Version = Prop.Value.ToString})
                    Next
                End If
            Catch ex As Exception
                Logger.Warn(ex, $"解析 {Profile} profile 的插件清单失败", LogBehavior.ToastIfDebug)
            End Try
            Return Result
        End If
    End Function

    '卸载/更新插件
    '加载器生成
    Public Function CreatePluginRemoveLoader(Profile As String, Name As String) As LoaderCombo(Of Integer)
        ' The task input is an unused Integer. The plugin name and profile come from the closure.
        Dim RemoveTask As New LoaderTask(Of Integer, Integer)($"卸载插件 {Name}",
            Sub(Loader)
                Dim Distro As ModWsl.WslDistro = ModWsl.SelectedDistro
                If Distro Is Nothing AndAlso Not ModHarness.IsWinRuntimeMode() Then Throw New Exception("没有可用的 WSL 发行版。")
                Logger.Info($"[PluginManage] 卸载插件：{If(ModHarness.IsWinRuntimeMode(), "windows-native", "wsl -d " & Distro.Name)} -- dsh plugin --profile {Profile} remove {Name}", LogBehavior.None)
                ' Distro?.Name avoids a null dereference in native mode, where the distro name is
                ' passed as Nothing anyway.
                Dim Result = RunDshPluginCommand(If(ModHarness.IsWinRuntimeMode(), Nothing, Distro?.Name), Profile, $"remove {QuotePluginArg(Name)}", 600000)
                ' Both outputs are appended directly after the exit code in the error message.
                If Result.Item1 <> 0 Then Throw New Exception($"卸载插件 {Name} 失败（退出码 {Result.Item1}）：{Result.Item2}{Result.Item3}")
                Loader.Progress = 1
            End Sub) With {.ProgressWeight = 1}
        Return New LoaderCombo(Of Integer)($"卸载插件 {Name}", New LoaderBase() {RemoveTask}) With {.Show = True}
    End Function

    Public Function CreatePluginUpdateLoader(Profile As String, Name As String) As LoaderCombo(Of Integer)
        ' A blank Name updates every plugin in the profile. The same Title is reused for the task,
        ' the log line and the error.
        Dim Title As String = If(String.IsNullOrWhiteSpace(Name), "更新全部插件", $"更新插件 {Name}")
        Dim UpdateTask As New LoaderTask(Of Integer, Integer)(Title,
            Sub(Loader)
                Dim Distro As ModWsl.WslDistro = ModWsl.SelectedDistro
                If Distro Is Nothing AndAlso Not ModHarness.IsWinRuntimeMode() Then Throw New Exception("没有可用的 WSL 发行版。")
                Dim UpdateArgs As String = If(String.IsNullOrWhiteSpace(Name), "update", $"update {QuotePluginArg(Name)}")
                Logger.Info($"[PluginManage] {Title}：{If(ModHarness.IsWinRuntimeMode(), "windows-native", "wsl -d " & Distro.Name)} -- dsh plugin --profile {Profile} {UpdateArgs}", LogBehavior.None)
                Dim Result = RunDshPluginCommand(If(ModHarness.IsWinRuntimeMode(), Nothing, Distro?.Name), Profile, UpdateArgs, 600000)
                If Result.Item1 <> 0 Then Throw New Exception($"{Title} 失败（退出码 {Result.Item1}）：{Result.Item2}{Result.Item3}")
                Loader.Progress = 1
            End Sub) With {.ProgressWeight = 1}
        Return New LoaderCombo(Of Integer)(Title, New LoaderBase() {UpdateTask}) With {.Show = True}
    End Function

    'GitHub 仓库下载（社区插件安装用）
    '加载器生成
    Public Function CreatePluginDownloadLoader(Entry As PluginEntry, TargetPath As String) As LoaderCombo(Of Integer)
        ' The list holds the codeload archive of the default branch, with a mirrored variant from
        ' GitHubAccelSources. The github.com archive URL is appended as one more alternative for
        ' the same zip.
        Dim Urls As List(Of String) = GitHubAccelSources($"https://codeload.github.com/{Entry.FullName}/zip/refs/heads/{Entry.DefaultBranch}")
        Urls.Add($"https://github.com/{Entry.FullName}/archive/refs/heads/{Entry.DefaultBranch}.zip")
        Dim PluginFile As New NetFile(Urls.ToArray, TargetPath, Nothing, False)
        Dim Download As New LoaderDownload($"下载插件 {Entry.FullName}", New NetFile() {PluginFile}) With {.ProgressWeight = 1}
        Return New LoaderCombo(Of Integer)($"下载插件 {Entry.FullName}", New LoaderBase() {Download}) With {.Show = True}
    End Function

    '版本管理
    Public HarnessReleaseList As New List(Of HarnessRelease)
    Public HarnessReleaseLoader As New LoaderTask(Of Integer, Integer)("Harness 版本列表获取", AddressOf HarnessReleaseRun)
    Public Class HarnessRelease
        Public TagName As String
        Public Title As String
        Public PublishDate As Date
        Public IsPrerelease As Boolean
        Public ZipUrl As String
        Public HtmlUrl As String
        Public Body As String
        Public Sub New()
        End Sub
        ''' <summary>
        ''' 从 GitHub Releases API 返回的 JSON 单项构造。
        ''' </summary>
        Public Sub New(Data As JObject)
            TagName = Data("tag_name")?.ToString
            ' Title falls back to the tag name when the release name is missing or blank.
            Title = If(Data("name")?.ToString, TagName)
            If String.IsNullOrWhiteSpace(Title) Then Title = TagName
            Dim ReleaseDate As DateTime
            If DateTime.TryParse(Data("published_at")?.ToString, ReleaseDate) Then PublishDate = ReleaseDate
            ' A JSON boolean prints as "True", so only a true prerelease flag sets this field.
            IsPrerelease = (Data("prerelease")?.ToString = "True")
            ' Only releases built from GitHub data carry ZipUrl. Entries built from npm leave it
            ' Nothing, and CreateHarnessSourceDownloadLoader then skips it.
            ZipUrl = Data("zipball_url")?.ToString
            HtmlUrl = Data("html_url")?.ToString
            Body = If(Data("body")?.ToString, "")
        End Sub
    End Class

    Public Function HarnessReleasesFromNpm() As List(Of HarnessRelease)
        Dim Releases As New List(Of HarnessRelease)
        Dim Meta As JObject = Nothing
        ' Registries are tried in turn, and the loop stops at the first one whose response parses.
        ' Each failure is logged before moving on.
        For Each Registry As String In ModHarness.NpmRegistryCandidates()
            Try
                ' The trailing slash is trimmed so the package path does not produce a double
                ' slash.
                Meta = JObject.Parse(ModNet.NetRequestByClient($"{Registry.TrimEnd("/"c)}/@deepseek-ai/dsh", Nothing, Nothing, Nothing, "*/*", 30000, Nothing, False, Nothing, False, True))
                Exit For
            Catch ex As Exception
                Logger.Warn(ex, $"[HarnessVersion] 从 {Registry} 获取 dsh 元数据失败", LogBehavior.ToastIfDebug)
            End Try
        Next
        If Meta Is Nothing Then Return Releases
        Dim Versions As JObject = TryCast(Meta("versions"), JObject)
        Dim Times As JObject = TryCast(Meta("time"), JObject)
        If Versions Is Nothing Then Return Releases
        For Each Prop As JProperty In Versions.Properties
            Dim VersionName As String = Prop.Name
            Dim PublishTime As Date = Date.MinValue
            Dim TimeText As String = Times?(VersionName)?.ToString
            ' A version without a time entry keeps Date.MinValue, which places it last after
            ' sorting.
            If Not String.IsNullOrWhiteSpace(TimeText) Then Date.TryParse(TimeText, PublishTime)
            ' Tag names are built as "dsh-v" plus the version. A version containing a hyphen, such
            ' as "1.2.3-beta.1", is marked as a prerelease.
            Releases.Add(New HarnessRelease With {
                .TagName = "dsh-v" & VersionName,
                .Title = "dsh " & VersionName,
                .PublishDate = PublishTime,
                .IsPrerelease = VersionName.Contains("-"),
                .HtmlUrl = $"https://www.npmjs.com/package/@deepseek-ai/dsh/v/{VersionName}"})
        Next
        ' Sorted newest first by publish date.
        Return Releases.OrderByDescending(Function(r) r.PublishDate).ToList
    End Function

    Private Sub HarnessReleaseRun(Loader As LoaderTask(Of Integer, Integer))
        Logger.Info("[HarnessVersion] 获取官方版本列表（直连 10s 超时，失败自动走反代）", LogBehavior.None)
        Dim Releases As New List(Of HarnessRelease)
        Dim Json As String = Nothing
        Try
            ' GitHub is tried first. Any failure switches to the npm metadata.
            Json = ModPluginExperience.NetRequestGitHub($"/repos/{HARNESS_REPO}/releases?per_page=50")
        Catch ex As Exception
            Logger.Warn(ex, "[HarnessVersion] GitHub 版本列表不可用，改用 npm registry 元数据", LogBehavior.ToastIfDebug)
            Releases = HarnessReleasesFromNpm()
            ' When npm also yields nothing, the bare Throw rethrows the original GitHub exception.
            If Releases.Count = 0 Then Throw
            HarnessReleaseList = Releases.OrderByDescending(Function(r) r.PublishDate).ToList
            ' The hint is raised even though the fallback succeeded, telling the user that GitHub
            ' was unreachable.
            Hint("已通过 npm 源获取版本列表（GitHub 不可达）", HintType.Red, True)
            Return
        End Try
        ' A malformed item is logged and skipped, and items without a tag name are dropped, so one
        ' bad entry does not fail the whole list.
        For Each Item As JToken In Json.DeserializeJson(Of JArray)()
            Try
                Dim Release As New HarnessRelease(Item)
                If Not String.IsNullOrWhiteSpace(Release.TagName) Then Releases.Add(Release)
            Catch ex As Exception
                Logger.Warn(ex, "[HarnessVersion] 解析版本条目失败，已跳过", LogBehavior.ToastIfDebug)
            End Try
        Next
        If Releases.Count = 0 Then Throw New Exception("官方仓库没有任何已发布的版本。")
        ' This path keeps the API's order and is not re-sorted, unlike the npm fallback.
        HarnessReleaseList = Releases
        Logger.Info($"[HarnessVersion] 获取到 {Releases.Count} 个版本", LogBehavior.None)
    End Sub

    Public Function CreateHarnessSourceDownloadLoader(Release As HarnessRelease, TargetPath As String) As LoaderCombo(Of Integer)
        ' Alternative URLs for the tag archive come first. The API zipball URL is added only when
        ' the release has one.
        Dim Urls As List(Of String) = GitHubAccelSources($"https://codeload.github.com/{HARNESS_REPO}/zip/refs/tags/{Release.TagName}")
        If Not String.IsNullOrWhiteSpace(Release.ZipUrl) Then Urls.Add(Release.ZipUrl)
        Dim SourceFile As New NetFile(Urls.ToArray, TargetPath, Nothing, False)
        Dim Download As New LoaderDownload($"下载 Harness 源码 {Release.TagName}", New NetFile() {SourceFile}) With {.ProgressWeight = 1}
        Return New LoaderCombo(Of Integer)($"下载 Harness 源码 {Release.TagName}", New LoaderBase() {Download}) With {.Show = True}
    End Function

    '社区支持
    'GitHub 镜像
    Public Function GitHubAccelPrefix() As String
        ' Val reads the setting as a number. Modes 1 and 2 are fixed prefixes, mode 3 is the
        ' custom prefix, and anything else, including missing or non-numeric text (Val gives 0),
        ' means no prefix.
        Dim Mode As Double = Val(Settings.Get(Of String)("HarnessGithubAccel", Nothing))
        If Mode = 1 Then
            Return "https://gh-proxy.com/"
        ElseIf Mode = 2 Then
            Return "https://ghfast.top/"
        ElseIf Mode = 3 Then
            Dim Custom As String = If(Settings.Get(Of String)("HarnessGithubAccelCustom", Nothing), "").Trim
            If Custom = "" Then Return ""
            ' A trailing slash is ensured so the prefix joins cleanly with the full URL.
            If Not Custom.EndsWith("/") Then Custom &= "/"
            Return Custom
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Matches only https URLs on the listed GitHub hosts, ignoring case. A blank URL returns
    ''' False.
    ''' </summary>
    Public Function IsGitHubUrl(Url As String) As Boolean
        If String.IsNullOrWhiteSpace(Url) Then Return False
        Return Url.StartsWith("https://github.com/", StringComparison.OrdinalIgnoreCase) OrElse
            Url.StartsWith("https://api.github.com/", StringComparison.OrdinalIgnoreCase) OrElse
            Url.StartsWith("https://codeload.github.com/", StringComparison.OrdinalIgnoreCase) OrElse
            Url.StartsWith("https://raw.githubusercontent.com/", StringComparison.OrdinalIgnoreCase) OrElse
            Url.StartsWith("https://objects.githubusercontent.com/", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' 构建 GitHub 加速后的 URL。
    ''' </summary>
    Public Function GitHubAccelApply(Url As String, Prefix As String) As String
        ' The result is the prefix followed by the complete original URL, scheme included.
        ' Non-GitHub URLs and blank prefixes are returned unchanged.
        If String.IsNullOrWhiteSpace(Prefix) OrElse Not IsGitHubUrl(Url) Then Return Url
        Return Prefix & Url
    End Function

    ''' <summary>
    ''' Always returns one or two URLs. A non-GitHub URL returns only itself. With a configured
    ''' prefix, the mirrored URL comes first and the direct URL second. Without one, the direct URL
    ''' comes first and the fixed fallback mirror second.
    ''' </summary>
    Public Function GitHubAccelSources(Url As String) As List(Of String)
        If Not IsGitHubUrl(Url) Then Return New List(Of String) From {Url}
        Dim Prefix As String = GitHubAccelPrefix()
        If Prefix <> "" Then
            Return New List(Of String) From {GitHubAccelApply(Url, Prefix), Url}
        Else
            Return New List(Of String) From {Url, "https://gh-proxy.com/" & Url}
        End If
    End Function

    ''' <summary>
    ''' ApiPathAndQuery must start with "/", for example "/repos/owner/name".
    ''' </summary>
    Public Function GitHubApiMirrors(ApiPathAndQuery As String) As List(Of String)
        Return GitHubAccelSources("https://api.github.com" & ApiPathAndQuery)
    End Function

    '插件 meta / 收藏管理
    Public Function GetPluginFavorites() As List(Of String)
        Try
            ' Favorites are one comma-joined setting. An empty setting splits into a single empty
            ' string, which the "/" filter then drops.
            Dim Arr = If(Settings.Get(Of String)("PluginFavorites", Nothing), "").Split(","c)
            ' Only entries containing "/" are kept, and duplicates are removed. Matching here is
            ' case-sensitive, unlike PluginEntry.Equals.
            Return Arr.Where(Function(s) s.Contains("/")).Distinct.ToList
        Catch
            Return New List(Of String)
        End Try
    End Function

    Public Function IsPluginFavorite(FullName As String) As Boolean
        Return GetPluginFavorites().Contains(FullName)
    End Function

    ''' <summary>
    ''' Reads the list, flips membership of FullName, then writes the whole list back. Entries
    ''' dropped by the filter in GetPluginFavorites are not written back.
    ''' </summary>
    Public Sub TogglePluginFavorite(FullName As String)
        Dim Favorites As List(Of String) = GetPluginFavorites()
        If Favorites.Contains(FullName) Then
            Favorites.Remove(FullName)
        Else
            Favorites.Add(FullName)
        End If
        Settings.Set("PluginFavorites", String.Join(",", Favorites), Nothing)
    End Sub

#End Region
End Module
