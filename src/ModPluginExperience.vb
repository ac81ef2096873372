' Resolves which environment a plugin action targets, either a WSL distro or native Windows,
' together with a dsh profile and executable. It reads repository releases, tags, readme and
' package.json through the GitHub API, trying one address and then another, and queries npm
' registries for versions and peer requirements. Installs, updates and removals run as three-stage
' LoaderCombo jobs: check the target, run the command, then verify the dependencies list. Each job
' is registered per PluginTarget.Key under OperationLock and writes its output to a per-key queue.
' The installed-list cache, the update-check cache and the proxy preference are module-level state
' shared by all callers. Disabling a plugin moves its mount blocks out of cordis.patch.yml into a
' per-plugin file under dshl-disabled, and enabling moves them back.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

Public Module ModPluginExperience

    ''' <summary>插件操作状态变化时触发，参数为受影响目标的 PluginTarget.Key。</summary>
    Public Event PluginStateChanged(TargetKey As String)

    ''' <summary>GitHub 反代偏好的有效时长（小时）：直连失败后落盘记住，程序重启也不再浪费一次直连超时；反代本不稳定，所以
    ''' 6 小时后再尝试直连。</summary>
    Private Const GitHubProxyTtlHours As Integer = 6

    ''' <summary>插件最新版本查询结果的缓存时长（分钟）。</summary>
    Private Const UpdateCheckTtlMinutes As Integer = 30

    ''' <summary>单次更新检查最多查询的插件数。</summary>
    Private Const UpdateCheckMaxCount As Integer = 25

    ''' <summary>插件页当前查看的目标；为空时由当前实例推算目标。</summary>
    Public PluginBrowsingTarget As PluginTarget

    ''' <summary>
    ''' Identifies one plugin environment. Every module dictionary is indexed by Key, so two
    ''' instances with the same runtime segment and profile share one operation slot, one log queue
    ''' and one installed-list cache entry.
    ''' </summary>
    Public Class PluginTarget
        ''' <summary>所属 WSL 发行版名称；Windows 原生时为 "windows"。</summary>
        Public Property Distro As String
        ''' <summary>dsh 的 profile 名（~/.dsh-launcher/profiles/&lt;Profile&gt;/），即 --profile 取值。</summary>
        Public Property Profile As String
        ''' <summary>运行 dsh 所用的可执行文件路径（WSL 内路径或 Windows 原生命令路径）。</summary>
        Public Property Executable As String
        ''' <summary>是否为 Windows 原生运行 dsh；此时 Distro 无意义。</summary>
        Public Property IsNative As Boolean
        ''' <summary>用于操作串行化和缓存分组；Windows 原生固定使用 "windows" 段。</summary>
        Public ReadOnly Property Key As String
            Get
                ' For example, a distro named Dev with profile main gives "Dev|main", and a native
                ' target with profile main gives "windows|main". Distro is ignored for native
                ' targets.
                Return If(IsNative, "windows", Distro) & "|" & Profile
            End Get
        End Property
        ''' <summary>用于 UI 展示的环境名。</summary>
        Public ReadOnly Property Display As String
            Get
                Return If(IsNative, "Windows 原生", Distro) & " · " & Profile
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Ref is the string used in install specs and zip addresses. IsBranch decides whether
    ''' PluginZipUrl builds a heads or a tags path. Published keeps its default value when the
    ''' release date cannot be parsed.
    ''' </summary>
    Public Class PluginVersionEntry
        Public Property Ref As String
        Public Property Title As String
        Public Property Channel As String
        Public Property Published As Date
        Public Property Notes As String
        Public Property IsBranch As Boolean
        ''' <summary>
        ''' Filled only by ParsePluginReleases; entries built from tags keep this list empty.
        ''' </summary>
        Public Property Assets As New List(Of PluginAsset)
        Public ReadOnly Property Display As String
            Get
                Return Title & " · " & Channel
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Size is read with Val, so a missing or non-numeric size becomes 0.
    ''' </summary>
    Public Class PluginAsset
        Public Property Name As String
        Public Property Url As String
        Public Property Size As Long
    End Class

    ''' <summary>
    ''' HasMore is set when a page came back with exactly 30 items. FromTags tells the caller to
    ''' request later pages from the tags list, because page 1 may have switched to tags on its own.
    ''' </summary>
    Public Class PluginDetailData
        Public Property Readme As String
        Public Property Versions As New List(Of PluginVersionEntry)
        Public Property HasMore As Boolean
        Public Property FromTags As Boolean
        Public Property Warning As String
    End Class

    ''' <summary>
    ''' Engines, Dependencies and PeerDependencies are display text: one "name  value" line per key,
    ''' or a placeholder when the field is not an object.
    ''' </summary>
    Public Class PluginPackageInfo
        Public Property Name As String
        Public Property Version As String
        Public Property Engines As String
        Public Property Dependencies As String
        Public Property PeerDependencies As String
        Public Property Warning As String

        ''' <summary>该版本的根目录 package.json 是否带有 "dsh" 字段，即仓库本身可作为插件直接安装。</summary>
        Public Property HasDshMeta As Boolean

        ''' <summary>仓库内实际带 "dsh" 字段的插件包声明的包名；找不到时可能退回根包名（见 SubPluginIsGuess）。</summary>
        Public Property SubPluginName As String
        ''' <summary>所选子插件声明的版本，仅用于提示。</summary>
        Public Property SubPluginVersion As String
        ''' <summary>子插件名称是否由根包名推测得来（仓库中未找到带 "dsh" 字段的包）。</summary>
        Public Property SubPluginIsGuess As Boolean
    End Class

    ''' <summary>是否优先使用 gh-proxy 反代：直连失败后置为真，并在有效期内持久化。</summary>
    Private GitHubPreferProxy As Boolean = ReadPersistedProxyPreference()
    ''' <summary>各目标已安装插件清单的内存缓存。</summary>
    Private ReadOnly InstalledCache As New ConcurrentDictionary(Of String, List(Of InstalledPluginEntry))
    ''' <summary>每个目标当前的插件操作任务。</summary>
    Private ReadOnly Operations As New ConcurrentDictionary(Of String, LoaderCombo(Of Integer))
    ''' <summary>每个目标最近一次插件操作的输出，用于失败时展示。</summary>
    Private ReadOnly OperationLogs As New ConcurrentDictionary(Of String, ConcurrentQueue(Of String))
    ''' <summary>
    ''' Makes the busy check and the registration in Operations one atomic step, so two starts for
    ''' the same key cannot both pass the busy test.
    ''' </summary>
    Private ReadOnly OperationLock As New Object
    ''' <summary>插件最新版本查询的缓存（包名 → 查询时间、版本）。</summary>
    Private ReadOnly UpdateCheckCache As New ConcurrentDictionary(Of String, Tuple(Of DateTime, String))

    ''' <summary>确定插件操作的目标：优先使用插件页当前查看的目标，否则根据实例推算运行环境、profile 与 dsh 可执行文件。</summary>
    Public Function CapturePluginTarget(Optional Entry As DshEntry = Nothing) As PluginTarget
        ' An explicit entry always bypasses the browsing target. Without one, the target chosen on
        ' the plugin page wins over anything derived from the current instance.
        If Entry Is Nothing AndAlso PluginBrowsingTarget IsNot Nothing Then Return PluginBrowsingTarget
        If Entry Is Nothing Then Entry = CurrentEntry()
        Dim Profile As String = If(Entry?.Profile, CurrentDshProfile())
        ' A profile that is named but not on disk can only be recreated when an entry is known.
        ' Otherwise the name is kept as it is, and a blank profile skips the check entirely.
        If Not String.IsNullOrWhiteSpace(Profile) AndAlso Not ProfileExists(Profile) Then
            If Entry IsNot Nothing Then Profile = EnsureEntryProfile(Entry)
        End If
        ' In native mode, WSL state is not consulted at all; the executable comes from the dsh
        ' found for the entry's version directory.
        If IsWinRuntimeMode() Then
            Dim Info = FindWinDsh(Entry?.DshVersionDir)
            If Info Is Nothing Then Throw New Exception("尚未安装 Windows 原生 dsh。请到「下载 → 镜像版本」页完成安装。")
            Return New PluginTarget With {.Distro = "windows", .IsNative = True, .Profile = Profile, .Executable = Info.CmdPath}
        End If
        ' The instance editor's distro is used when its entry is the one being resolved. Because
        ' Is compares references, the editor's distro is also used when both Entry and
        ' EditingEntry are Nothing, provided the editor has a context.
        Dim DistroName As String = If(PageInstanceLeft.Context IsNot Nothing AndAlso Entry Is PageInstanceLeft.EditingEntry, PageInstanceLeft.Context.Distro, SelectedDistro?.Name)
        Dim Distro = WslDistros.FirstOrDefault(Function(D) D.Name = DistroName)
        ' A distro name that no longer matches any detected distro falls back to the selected
        ' distro instead of failing.
        If Distro Is Nothing Then Distro = SelectedDistro
        If Distro Is Nothing Then Throw New Exception("尚未检测到可用的运行环境，请先在设置中安装或检测 WSL。")
        Dim VersionDir As String = If(Entry?.DshVersionDir, Settings.Get(Of String)("HarnessSelectedVersion", Nothing))
        ' A version directory not installed in this distro is replaced by the distro's own
        ' DshVersion, which is checked again below.
        If Not Distro.InstalledDshVersions.Contains(VersionDir) Then VersionDir = Distro.DshVersion
        ' The per-version executable is used only when that version is installed; otherwise plain
        ' "dsh" is left for the shell inside the distro to resolve.
        Return New PluginTarget With {
            .Distro = Distro.Name,
            .Profile = Profile,
            .Executable = If(Distro.InstalledDshVersions.Contains(VersionDir), DshExecutableFor(VersionDir), "dsh")
        }
    End Function

    ''' <summary>填充插件目标的运行环境与版本下拉框。</summary>
    Public Sub FillPluginTargets(Distros As MyComboBox, Profiles As MyComboBox)
        ' The runtime list holds one native item, or one item per WSL distro. Item tags equal
        ' PluginTarget.Distro values so the loop below can match them.
        Distros.Items.Clear()
        If IsWinRuntimeMode() Then
            Distros.Items.Add(New MyComboBoxItem With {.Content = "Windows 原生", .Tag = "windows"})
            Distros.SelectedIndex = 0
        Else
            For Each Distro In WslDistros
                Distros.Items.Add(New MyComboBoxItem With {.Content = Distro.Name, .Tag = Distro.Name})
            Next
        End If
        Dim Target As PluginTarget = Nothing
        Try
            ' Resolution errors are swallowed so the combo boxes still fill. Target then stays
            ' Nothing and no item is matched by tag.
            Target = CapturePluginTarget()
        Catch
        End Try
        For Each Item As MyComboBoxItem In Distros.Items
            If Item.Tag.ToString = Target?.Distro Then Distros.SelectedItem = Item
        Next
        ' Selects the first runtime when nothing matched the resolved target.
        If Distros.SelectedIndex < 0 AndAlso Distros.Items.Count > 0 Then Distros.SelectedIndex = 0
        ' Mirrors the entry choice in CapturePluginTarget: the editor's entry while a browsing
        ' target is set, the current entry otherwise.
        Dim Entry = If(PluginBrowsingTarget IsNot Nothing, PageInstanceLeft.EditingEntry, CurrentEntry())
        ' The runtime box only displays the choice, and the profile box holds a single fixed
        ' "current" item, so neither can be changed here.
        Distros.IsEnabled = False
        Profiles.Items.Clear()
        Profiles.IsEditable = False
        Profiles.Items.Add(New MyComboBoxItem With {.Content = If(Entry Is Nothing, "当前版本（未选择）", Entry.Display), .Tag = "current", .IsSelected = True})
        Profiles.ToolTip = If(Entry Is Nothing, "还没有可用的版本：请先到「下载 → 镜像版本」安装 dsh", $"插件将装到「{Entry.Display}」自己的环境（{Entry.Profile}）中")
    End Sub

    ''' <summary>保存所选的插件目标运行环境。</summary>
    Public Sub SavePluginTargets(Distros As MyComboBox, Profiles As MyComboBox)
        ' Only the runtime selection is stored; the profile box is not read.
        Dim Item = TryCast(Distros.SelectedItem, MyComboBoxItem)
        If Item IsNot Nothing Then Settings.Set("PluginTargetDistro", Item.Tag.ToString, Nothing)
    End Sub

    ''' <summary>直连失败时持久化偏好。</summary>
    Private Sub PersistProxyPreference()
        Try
            ' Stores UTC ticks. ReadPersistedProxyPreference compares them against
            ' GitHubProxyTtlHours at startup.
            Settings.Set("HarnessGithubProxySince", Date.UtcNow.Ticks, Nothing)
        Catch ex As Exception
            Logger.Warn(ex, "持久化 GitHub 反代偏好失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>读取持久化的 GitHub 反代偏好。</summary>
    Private Function ReadPersistedProxyPreference() As Boolean
        Try
            Dim Since = Settings.Get(Of Long)("HarnessGithubProxySince", Nothing)
            ' An unset or zero value means no preference has been recorded.
            If Since <= 0 Then Return False
            ' With the 6-hour window, a value stored 5 hours ago gives True and one stored 7 hours
            ' ago gives False. Any settings error also yields False.
            Return Date.UtcNow - New Date(Since, DateTimeKind.Utc) < TimeSpan.FromHours(GitHubProxyTtlHours)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>请求 GitHub API：按偏好顺序先试第一个地址（4 秒超时），失败后改用第二个地址。
    ''' 直连失败时记住优先使用反代一段时间，重启也不必先吃一次超时。</summary>
    Public Function NetRequestGitHub(ApiPathAndQuery As String) As String
        ' The code below indexes positions 0 and 1, so GitHubApiMirrors must return at least two
        ' addresses.
        Dim Mirrors = GitHubApiMirrors(ApiPathAndQuery)
        ' While the preference is set, the list is reversed so the second address is tried first
        ' with the short timeout.
        If GitHubPreferProxy Then Mirrors.Reverse()
        Try
            ' The first address gets only 4 seconds, which keeps a blocked connection from
            ' stalling every API call.
            Return NetRequestByLoader(Mirrors(0), 4000, True, True)
        Catch ex As Exception
            ' Cancellation is rethrown rather than treated as a connection failure, so it neither
            ' switches nor persists the preference.
            ex.ThrowIfCanceled
            ' Only the first failure while not preferring the proxy flips and persists the flag.
            ' Nothing in this module sets it back to False, so it stays on until the process
            ' restarts and the stored time has expired.
            If Not GitHubPreferProxy Then
                GitHubPreferProxy = True
                PersistProxyPreference()
                Logger.Warn(ex, "[GitHub] 直连 api.github.com 失败，已记住优先使用 gh-proxy 反代（6 小时内不再直连）", LogBehavior.ToastIfDebug)
            End If
            ' The other address gets 30 seconds; if it also fails, the exception reaches the
            ' caller.
            Return NetRequestByLoader(Mirrors(1), 30000, True, True)
        End Try
    End Function

    ''' <summary>请求 GitHub API。</summary>
    Public Function PluginApi(PathAndQuery As String) As JToken
        ' Network and JSON errors are not caught here; every caller decides its own fallback.
        Return JToken.Parse(NetRequestGitHub(PathAndQuery))
    End Function

    ''' <summary>解码 GitHub contents 接口的 base64 文件内容。</summary>
    Public Function DecodePluginContent(Data As JToken) As String
        ' Throws when Data is Nothing or its encoding is not base64. Convert.FromBase64String
        ' skips the line breaks GitHub places inside the content.
        If Data?("encoding")?.ToString <> "base64" Then Throw New Exception("仓库返回了不支持的文件格式。")
        Return Encoding.UTF8.GetString(Convert.FromBase64String(Data("content").ToString))
    End Function

    ''' <summary>解析 GitHub 的发布列表。</summary>
    Public Function ParsePluginReleases(Data As JArray) As List(Of PluginVersionEntry)
        Dim Result As New List(Of PluginVersionEntry)
        For Each Item As JToken In Data
            ' Draft releases are skipped; a missing draft field counts as not a draft.
            If If(Item("draft")?.Value(Of Boolean), False) Then Continue For
            Dim TagName As String = Item("tag_name")?.ToString
            ' Releases without a tag are dropped, because the tag becomes Ref and an empty Ref
            ' cannot be installed.
            If String.IsNullOrWhiteSpace(TagName) Then Continue For
            Dim Version As New PluginVersionEntry With {
                .Ref = TagName,
                .Title = If(Item("name")?.ToString, TagName),
                .Channel = If(If(Item("prerelease")?.Value(Of Boolean), False), "预发布", "正式版"),
                .Notes = If(Item("body")?.ToString, "暂无更新说明。")
            }
            ' A present but blank release name also falls back to the tag.
            If String.IsNullOrWhiteSpace(Version.Title) Then Version.Title = TagName
            ' On a parse failure TryParse leaves Published at Date.MinValue.
            Date.TryParse(Item("published_at")?.ToString, Version.Published)
            For Each Asset As JToken In If(TryCast(Item("assets"), JArray), New JArray)
                Version.Assets.Add(New PluginAsset With {
                    .Name = Asset("name")?.ToString,
                    .Url = Asset("browser_download_url")?.ToString,
                    .Size = CLng(Val(Asset("size")?.ToString))
                })
            Next
            Result.Add(Version)
        Next
        Return Result
    End Function

    ''' <summary>读取一页发布列表及说明文件。仓库没有发布时改读标签列表。</summary>
    Public Function LoadPluginDetails(Entry As PluginEntry, Optional Page As Integer = 1, Optional FromTags As Boolean = False) As PluginDetailData
        Dim Result As New PluginDetailData With {.FromTags = FromTags}
        Dim BasePath As String = "/repos/" & Entry.FullName
        ' The readme is fetched only for page 1. Its failure does not stop the version list: the
        ' repository description is shown instead and Warning is set.
        If Page = 1 Then
            Try
                Result.Readme = DecodePluginContent(PluginApi(BasePath & "/readme"))
            Catch ex As Exception
                ex.ThrowIfCanceled
                Result.Readme = Entry.Description
                Result.Warning = "说明文件未能加载，可重试或查看仓库。"
            End Try
        End If
        ' Requests 30 items per page from either the tags list or the releases list.
        Dim Data As JArray = PluginApi(BasePath & If(FromTags, "/tags", "/releases") & $"?per_page=30&page={Page}")
        ' A repository with no releases switches to tags, but only on page 1 and only when tags
        ' were not already requested. Result.FromTags then tells the caller where later pages come
        ' from.
        If Page = 1 AndAlso Data.Count = 0 AndAlso Not FromTags Then
            Result.FromTags = True
            Data = PluginApi(BasePath & "/tags?per_page=30&page=1")
        End If
        If Result.FromTags Then
            For Each Item As JToken In Data
                ' Tag items carry only a name, so Title and Ref are both the tag name and Notes is
                ' fixed text.
                Result.Versions.Add(New PluginVersionEntry With {
                    .Ref = Item("name").ToString,
                    .Title = Item("name").ToString,
                    .Channel = "标签",
                    .Notes = "作者未为此标签提供发布说明。"
                })
            Next
        Else
            Result.Versions = ParsePluginReleases(Data)
        End If
        ' A count of exactly 30 sets HasMore even when that page is the last one.
        Result.HasMore = Data.Count = 30
        Return Result
    End Function

    ''' <summary>读取指定版本的根目录 package.json；根包不带 "dsh" 字段时，再在仓库中查找真正的插件包。</summary>
    Public Function LoadPluginPackage(Entry As PluginEntry, Ref As String) As PluginPackageInfo
        Try
            ' The ref is escaped because tags and branches may contain characters that are not
            ' valid in a query string.
            Dim Package = ParsePluginPackage(JObject.Parse(DecodePluginContent(PluginApi($"/repos/{Entry.FullName}/contents/package.json?ref={Uri.EscapeDataString(Ref)}"))))
            '根包自身不是插件时，在子目录中查找带 "dsh" 字段的 package.json，采用它声明的包名；
            '找不到则退回根包名并标记为推测。
            If Package.Warning Is Nothing AndAlso Not Package.HasDshMeta Then
                Dim Found = FindRepoSubPlugin(Entry, Ref)
                ' Example: no dsh at the root, but plugin/package.json declares @scope/x with dsh,
                ' so SubPluginName becomes @scope/x. With no match at all, the root name is used
                ' and SubPluginIsGuess is set.
                If Found.Item1 <> "" Then
                    Package.SubPluginName = Found.Item1
                    Package.SubPluginVersion = Found.Item2
                ElseIf Not String.IsNullOrWhiteSpace(Package.Name) Then
                    Package.SubPluginName = Package.Name
                    Package.SubPluginVersion = Package.Version
                    Package.SubPluginIsGuess = True
                End If
            End If
            Return Package
        Catch ex As Exception
            ex.ThrowIfCanceled
            Return New PluginPackageInfo With {.Warning = "无法读取此版本的根目录 package.json。可能是网络问题，或此仓库不能直接安装；请重试或查看作者说明。"}
        End Try
    End Function

    ''' <summary>解析根目录 package.json。"dsh" 字段
    ''' 的存在性决定它可否自身作为一个插件安装（HasDshMeta）；真正能安装的具体插件由 FindRepoSubPlugin 定位。</summary>
    Public Function ParsePluginPackage(Data As JObject) As PluginPackageInfo
        ' An object field becomes "key  value" lines; for example engines {"node": ">=18"} gives
        ' "node  >=18". A string, an array or a missing field gives the placeholder text.
        Dim ValueText As Func(Of JToken, String) =
        Function(Token) If(TypeOf Token Is JObject, String.Join(vbCrLf, CType(Token, JObject).Properties.Select(Function(Item) Item.Name & "  " & Item.Value.ToString)), "未声明")
        Return New PluginPackageInfo With {
            .Name = Data("name")?.ToString,
            .Version = Data("version")?.ToString,
            .Engines = ValueText(Data("engines")),
            .Dependencies = ValueText(Data("dependencies")),
            .PeerDependencies = ValueText(Data("peerDependencies")),
            .Warning = If(String.IsNullOrWhiteSpace(Data("name")?.ToString), "此版本缺少包名，无法直接安装。", Nothing),
            .HasDshMeta = TypeOf Data("dsh") Is JObject
        }
    End Function

    ''' <summary>在仓库中查找带 "dsh" 字段的子插件包：先查 "plugin/package.json"，再从目录树中挑选
    ''' "&lt;文件夹&gt;/package.json" 与 "packages/…/package.json"（最多 6 个）逐一检查。
    ''' 返回（包名，版本），找不到时返回空串。</summary>
    Public Function FindRepoSubPlugin(Entry As PluginEntry, Ref As String) As (String, String)
        Try
            ' The conventional location costs one request and is checked before the more expensive
            ' recursive tree request.
            Dim Standard = TryReadSubPluginPackage(Entry, Ref, "plugin/package.json")
            If Standard.Item1 <> "" Then Return Standard
            Dim Tree = PluginApi($"/repos/{Entry.FullName}/git/trees/{Uri.EscapeDataString(Ref)}?recursive=1")
            Dim SubPackages As New List(Of String)
            For Each Entry2 As JToken In If(TryCast(Tree("tree"), JArray), New JArray)
                Dim Path = Entry2("path")?.ToString
                ' The root package.json and anything under node_modules are skipped, because
                ' neither can be the sub-plugin.
                If String.IsNullOrWhiteSpace(Path) OrElse Path = "package.json" OrElse Path.Contains("node_modules/") Then Continue For
                ' Accepts a package.json exactly one folder deep, or one at any depth under
                ' packages/, where scoped folder names with @ are allowed.
                If Regex.IsMatch(Path, "^[A-Za-z0-9_.-]+/package\.json$") OrElse
                   Regex.IsMatch(Path, "^packages/[A-Za-z0-9_.@/-]+/package\.json$") Then SubPackages.Add(Path)
            Next
            ' Only the first 6 candidates in tree order are read, capping the whole search at 8
            ' API requests.
            For Each Path In SubPackages.Take(6)
                Dim Found = TryReadSubPluginPackage(Entry, Ref, Path)
                If Found.Item1 <> "" Then Return Found
            Next
        Catch ex As Exception
            ex.ThrowIfCanceled
            Logger.Warn(ex, $"[PluginDetail] 扫描 {Entry.FullName} 的子目录插件包失败", LogBehavior.ToastIfDebug)
        End Try
        Return ("", "")
    End Function

    ''' <summary>尝试读取指定路径的 package.json。仅当它带 "dsh" 字段、且包名非空时，返回（包名，版本〔可空〕）；否则返回 ("", "")。</summary>
    Private Function TryReadSubPluginPackage(Entry As PluginEntry, Ref As String, PathStr As String) As (String, String)
        Try
            Dim Data = JObject.Parse(DecodePluginContent(PluginApi($"/repos/{Entry.FullName}/contents/{PathStr}?ref={Uri.EscapeDataString(Ref)}")))
            ' Both conditions are required: a dsh object and a non-blank name. The version may be
            ' missing and then comes back as "".
            If Not TypeOf Data("dsh") Is JObject Then Return ("", "")
            Dim Name As String = Data("name")?.ToString
            If String.IsNullOrWhiteSpace(Name) Then Return ("", "")
            Return (Name, If(Data("version")?.ToString, ""))
        Catch ex As Exception
            ex.ThrowIfCanceled
            Return ("", "")
        End Try
    End Function

    ''' <summary>在 npm 源上解析包：优先所选版本（若 npm 上存在），否则 latest。
    ''' 返回（Found, Version, HasDshMeta）——Found 为假表示读取失败，Version 为空表示找不到可用版本。</summary>
    Public Function ResolveNpmPluginFromRepoCandidate(Name As String, PreferredVersion As String) As (Boolean, String, Boolean)
        Try
            Dim Meta = FetchNpmPluginMeta(Name, "")   '空串 = 完整元数据，一次请求即可拿到所有 versions 和 dist-tags
            Dim Versions = TryCast(Meta("versions"), JObject)
            Dim Version As String = ""
            '优先所选版本（若在 npm 上存在），否则取 latest。
            If PreferredVersion <> "" AndAlso Versions IsNot Nothing AndAlso Versions(PreferredVersion) IsNot Nothing Then Version = PreferredVersion
            ' When dist-tags has no latest, Version becomes Nothing. VB treats Nothing as equal to
            ' "" in the check below, so that case also returns the not-found result.
            If Version = "" Then Version = Meta("dist-tags")?("latest")?.ToString
            ' Found is True with an empty version: the package was read but has no usable version.
            ' The caller can tell this apart from a failed read.
            If Version = "" OrElse Versions Is Nothing OrElse Versions(Version) Is Nothing Then Return (True, "", False)
            Dim Pkg = TryCast(Versions(Version), JObject)
            Return (True, Version, TypeOf Pkg?("dsh") Is JObject)
        Catch ex As Exception
            ex.ThrowIfCanceled
            ' Found False means the metadata could not be fetched from any registry.
            Return (False, "", False)
        End Try
    End Function

    ''' <summary>构建插件安装规格 github:仓库#ref，并校验仓库名与 ref，避免参数注入。</summary>
    Public Function PluginInstallSpec(Entry As PluginEntry, Version As PluginVersionEntry) As String
        ' The owner/repo charset excludes spaces, quotes and shell characters. The ref is rejected
        ' when blank or when it contains a line feed. A valid result looks like
        ' github:owner/repo#v1.2.0.
        If Not Regex.IsMatch(Entry.FullName, "^[A-Za-z0-9_.-]+/[A-Za-z0-9_.-]+$") Then Throw New Exception("无效的仓库名称。")
        If String.IsNullOrWhiteSpace(Version.Ref) OrElse Version.Ref.Contains(vbLf) Then Throw New Exception("无效的版本。")
        Return "github:" & Entry.FullName & "#" & Version.Ref
    End Function

    ''' <summary>构建插件源码压缩包地址（codeload），经 GitHub 加速前缀处理。</summary>
    Public Function PluginZipUrl(Entry As PluginEntry, Version As PluginVersionEntry) As String
        ' A branch builds a refs/heads path and anything else a refs/tags path. The ref is escaped
        ' before GitHubAccelApply adds the configured prefix.
        Return GitHubAccelApply($"https://codeload.github.com/{Entry.FullName}/zip/refs/{If(Version.IsBranch, "heads", "tags")}/{Uri.EscapeDataString(Version.Ref)}", GitHubAccelPrefix())
    End Function

    ''' <summary>根据内存中的已安装清单返回该插件在目标下的状态摘要；未安装或无缓存时返回空串。只读内存缓存。</summary>
    Public Function CachedPluginState(Target As PluginTarget, Entry As PluginEntry, Optional PackageName As String = Nothing) As String
        If Target Is Nothing Then Return ""
        Dim Entries As List(Of InstalledPluginEntry) = Nothing
        ' Returns "" until ReadInstalledPlugins has run at least once for this key; no disk or
        ' network access happens here.
        If Not InstalledCache.TryGetValue(Target.Key, Entries) Then Return ""
        '按包名匹配，或按依赖规格中包含的仓库全名匹配。
        Dim Found = Entries.FirstOrDefault(Function(P)
                                                   Return (PackageName IsNot Nothing AndAlso P.Name = PackageName) _
               OrElse P.Version.IndexOf(Entry.FullName, StringComparison.OrdinalIgnoreCase) >= 0
                                               End Function)
        Return If(Found Is Nothing, "", "已安装 · " & Found.Version)
    End Function

    ''' <summary>从 dsh 环境的 package.json 读取命令行插件（dependencies）清单，并写入内存缓存。</summary>
    Public Function ReadInstalledPlugins(Target As PluginTarget) As List(Of InstalledPluginEntry)
        Dim Profile As JObject = Nothing
        '读取 package.json（Windows 原生直接读，WSL 通过 bash 读）。
        If Target.IsNative Then
            Dim DepsPath = Path.Combine(DshProfileDirForNative(Target.Profile), "package.json")
            ' A native profile without a package.json yields an empty object and therefore an
            ' empty list, not an error.
            Profile = If(File.Exists(DepsPath), JObject.Parse(File.ReadAllText(DepsPath)), New JObject())
        Else
            ' The profile expression sits inside double quotes, so shell expansions in it still
            ' apply. A missing file prints {} so the parse below succeeds with no plugins.
            Dim BashExpr = "file=""" & DshProfileDirForBashExpr(Target.Profile) & "/package.json""; if [ -f ""$file"" ]; then cat ""$file""; else printf '{}'; fi"
            Dim Result = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec bash -lc {QuoteWindowsArgument(BashExpr)}", 15000, False, True)
            ' A nonzero exit throws before the cache is touched, so the previous cached list stays
            ' in place.
            If Result.Item1 <> 0 Then Throw New Exception("读取插件清单失败，请检查运行环境后重试。")
            Profile = JObject.Parse(Result.Item2)
        End If
        'dependencies 中的每一项即一个插件；没有时清单为空。
        Dim Plugins As New List(Of InstalledPluginEntry)
        Dim Deps = TryCast(Profile("dependencies"), JObject)
        If Deps IsNot Nothing Then
            For Each Prop In Deps.Properties()
                ' Value keeps the raw dependency string, which is either a version range or a
                ' github: spec. Update checks and state matching search inside it.
                Plugins.Add(New InstalledPluginEntry With {.Name = Prop.Name, .Version = Prop.Value.ToString})
            Next
        End If
        ' The cache entry is replaced with the same list object that is returned, so flags set
        ' later on these entries are visible through the cache too.
        InstalledCache(Target.Key) = Plugins
        Return Plugins
    End Function

    ''' <summary>目标当前的插件操作任务；无则返回 Nothing。</summary>
    Public Function CurrentPluginOperation(Target As PluginTarget) As LoaderCombo(Of Integer)
        Dim Operation As LoaderCombo(Of Integer) = Nothing
        ' The last registered combo is returned even when it has already finished; callers check
        ' State themselves.
        If Target IsNot Nothing Then Operations.TryGetValue(Target.Key, Operation)
        Return Operation
    End Function

    ''' <summary>目标最近一次插件操作的输出（最后 16 行）。</summary>
    Public Function PluginOperationLog(Target As PluginTarget) As String
        Dim Queue As ConcurrentQueue(Of String) = Nothing
        If Target Is Nothing OrElse Not OperationLogs.TryGetValue(Target.Key, Queue) Then Return ""
        ' Skips all but the last 16 lines of a snapshot; for example, 100 queued lines skip the
        ' first 84.
        Return String.Join(vbCrLf, Queue.ToArray.Skip(Math.Max(0, Queue.Count - 16)))
    End Function

    ''' <summary>启动对目标的插件操作（安装 / 更新 / 移除）：依次检查目标、执行命令、核对插件清单，并返回该任务。
    ''' 同一目标的操作不能并行，不同目标可并行。</summary>
    Public Function StartPluginOperation(Target As PluginTarget, Title As String, Arguments As String,
                                         Optional ExpectedPackage As String = Nothing, Optional Removing As Boolean = False,
                                         Optional ExpectedValueContains As String = Nothing) As LoaderCombo(Of Integer)
        Dim Operation As LoaderCombo(Of Integer) = Nothing
        ' The busy check and the registration below happen under one lock, so two starts for the
        ' same key cannot both succeed.
        SyncLock OperationLock
            Dim Current = CurrentPluginOperation(Target)
            ' Only Loading or Waiting counts as busy; a finished or failed combo is simply
            ' replaced.
            If Current IsNot Nothing AndAlso (Current.State = LoadState.Loading OrElse Current.State = LoadState.Waiting) Then Throw New Exception($"{Target.Display} 已有插件任务正在执行，请等待完成后再试。")
            ' When this stage runs, Operation already refers to the combo built below, because the
            ' closure captures the variable. The check therefore ignores its own registration and
            ' rejects only a different busy job for the same key.
            Dim CheckTarget As New LoaderTask(Of Integer, Integer)("检查安装目标",
                Sub(t)
                    SyncLock OperationLock
                        Dim Registered = CurrentPluginOperation(Target)
                        If Registered IsNot Nothing AndAlso Registered IsNot Operation AndAlso (Registered.State = LoadState.Loading OrElse Registered.State = LoadState.Waiting) Then Throw New Exception("此环境已有插件任务正在执行，请稍后重试。")
                        Operations(Target.Key) = Operation
                    End SyncLock
                    ' Native targets need an installed Windows dsh. WSL targets need a detected
                    ' distro that reports IsReady.
                    If Target.IsNative Then
                        If FindWinDsh("") Is Nothing Then Throw New Exception("尚未安装 Windows 原生 dsh。请到「下载 → 镜像版本」页完成安装。")
                    Else
                        Dim Distro = WslDistros.FirstOrDefault(Function(D) D.Name = Target.Distro)
                        If Distro Is Nothing OrElse Not Distro.IsReady Then Throw New Exception("选定的运行环境尚未就绪，请先在设置中完成安装。")
                    End If
                    ' Refreshes the installed-list cache before the command so state checks during
                    ' the run see current data.
                    ReadInstalledPlugins(Target)
                    t.Progress = 1
                End Sub, Nothing, Threading.ThreadPriority.Normal) With {.ProgressWeight = 0.05}
            ' The weights 0.05, 0.9 and 0.05 add up to 1, so the command stage dominates the
            ' combined progress.
            Dim RunTask As New LoaderTask(Of Integer, Integer)(Title, (Sub(t) ExecutePluginCommand(t, Target, Arguments)), Nothing, Threading.ThreadPriority.Normal) With {.ProgressWeight = 0.9}
            Dim VerifyTask As New LoaderTask(Of Integer, Integer)("核对插件清单",
                Sub(t)
                    Dim Entries = ReadInstalledPlugins(Target)
                    ' Verification is skipped when the caller gives neither a package name nor a
                    ' value substring; the list is still re-read and cached.
                    If ExpectedPackage IsNot Nothing OrElse ExpectedValueContains IsNot Nothing Then
                        ' Extracts owner/repo from a github: spec in the arguments as a third way
                        ' to recognise the dependency; without such a spec it is "" and unused.
                        Dim SpecText = Regex.Match(Arguments, "github:([A-Za-z0-9_.-]+/[A-Za-z0-9_.-]+)", RegexOptions.IgnoreCase).Groups(1).Value
                        Dim Present = Entries.Any(Function(P) (ExpectedPackage IsNot Nothing AndAlso String.Equals(P.Name, ExpectedPackage, StringComparison.OrdinalIgnoreCase)) OrElse
                                                                 (SpecText <> "" AndAlso P.Version.IndexOf(SpecText, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                                                 (ExpectedValueContains IsNot Nothing AndAlso P.Version.IndexOf(ExpectedValueContains, StringComparison.OrdinalIgnoreCase) >= 0))
                        Dim Expected = If(ExpectedPackage, ExpectedValueContains)
                        ' Installing with the package absent, or removing with it still present,
                        ' makes Present equal Removing and fails the job. For example, a removal
                        ' that leaves the name in the list throws here.
                        If Present = Removing Then Throw New Exception($"命令已结束，但插件清单与预期不一致（预期 {Expected}），请刷新管理页检查。")
                    End If
                    t.Progress = 1
                End Sub, Nothing, Threading.ThreadPriority.Normal) With {.ProgressWeight = 0.05}
            Operation = New LoaderCombo(Of Integer)($"{Title} · {Target.Display}", {CheckTarget, RunTask, VerifyTask}) With {.Show = True}
            Operations(Target.Key) = Operation
            ' Each new operation starts with a fresh queue, so PluginOperationLog only ever shows
            ' the latest job for the key.
            OperationLogs(Target.Key) = New ConcurrentQueue(Of String)
        End SyncLock
        ' Every UI state change raises PluginStateChanged; only Finished and Failed also show a
        ' hint.
        AddHandler Operation.OnStateChangedUi, Sub(loader, state, oldState)
                                                   RaiseEvent PluginStateChanged(Target.Key)
                                                   If state = LoadState.Finished Then
                                                       Hint($"{Title}完成，重启对应实例后生效。", HintType.Green, True)
                                                   ElseIf state = LoadState.Failed Then
                                                       Hint($"{Title}失败，可在任务管理中查看原因并重试。", HintType.Red, True)
                                                   End If
                                               End Sub
        Operation.Start(0, False)
        ' The combo is added to the taskbar after it has started, and the busy state is announced
        ' immediately below so pages can disable their buttons.
        LoaderTaskbarAdd(Operation)
        FrmMain?.BtnExtraDownload.ShowRefresh()   '任务列表已有新任务，刷新导航指示
        RaiseEvent PluginStateChanged(Target.Key)
        Return Operation
    End Function

    ''' <summary>执行插件命令；若因 git 依赖构建未被批准而失败，经用户确认加入白名单后重试，最多执行 4 次。</summary>
    Private Sub ExecutePluginCommand(Task As LoaderTask(Of Integer, Integer), Target As PluginTarget, Arguments As String)
        ' The Using block disposes what AcquirePnpmDirectory returns on every exit path, including
        ' the final throw.
        Using PluginPnpm = AcquirePnpmDirectory(PluginPnpmKey(Target))
            Dim Output As String = Nothing
            ' Up to 4 runs: the first attempt plus at most 3 retries, each only after
            ' FixGitBuildAllow has added keys with the user's consent.
            For Attempt = 1 To 4
                If RunPluginProcess(Task, Target, Arguments, Output) Then
                    Task.Progress = 1
                    Return
                End If
                ' Stops early when the output contains no approvable keys or the user declines the
                ' dialog.
                If Attempt = 4 OrElse Not FixGitBuildAllow(Output, Target) Then Exit For
            Next
            ' When the last output still matches a blocked build, a note is appended explaining
            ' that per-item approval could not continue.
            If LooksLikeBlockedBuild(Output) Then Output &= vbCrLf & "无法继续逐项批准构建。未开启允许全部构建；请保留完整 pnpm 日志，核对 pnpm-workspace.yaml 中的完整来源键后重试。"
            ' Output holds the tail of the log chosen by the runner, or the runner's own message
            ' when pnpm or the profile folder was not found.
            Throw New Exception("插件命令执行失败：" & vbCrLf & Output)
        End Using
    End Sub

    ''' <summary>识别因构建脚本未被批准而失败的 pnpm 输出。</summary>
    Public Function LooksLikeBlockedBuild(ErrorText As String) As Boolean
        ' Needs the case-sensitive ERR_PNPM marker plus one of build, allowBuilds or prepare in
        ' any case.
        Return Not String.IsNullOrWhiteSpace(ErrorText) AndAlso ErrorText.Contains("ERR_PNPM") AndAlso
               (ErrorText.IndexOf("build", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                ErrorText.IndexOf("allowBuilds", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                ErrorText.IndexOf("prepare", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>为目标开启“允许全部构建”。</summary>
    Public Sub SetAllowAllBuilds(Target As PluginTarget)
        ' An empty key with AllowAll set turns on the global switch instead of adding a list
        ' entry.
        WritePluginBuildSetting(Target, "", True)
    End Sub

    ''' <summary>参数是否为直接交给 pnpm 执行的 add / install 命令。</summary>
    Private Function IsDirectPnpmInstall(Arguments As String) As Boolean
        ' The "add " check is not trimmed, so leading spaces fail it; for install, only the bare
        ' word counts and "install foo" does not.
        If Arguments.StartsWith("add ", StringComparison.OrdinalIgnoreCase) Then Return True
        Return Arguments.Trim.Equals("install", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>为 pnpm 命令追加延迟最低的 npm 源；已指定 --registry 或取不到源时原样返回。</summary>
    Private Function EnsureDirectPnpmRegistry(Arguments As String) As String
        ' A command that already names a registry is left untouched.
        If Arguments.IndexOf("--registry", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Arguments
        Try
            Dim Registry = OrderedNpmRegistriesByLatency().FirstOrDefault()
            If String.IsNullOrWhiteSpace(Registry) Then Return Arguments
            ' Appends the lowest-latency registry without its trailing slash, for example "add foo
            ' --registry <registry>". Any lookup error keeps the command as it was.
            Return Arguments.TrimEnd() & " --registry " & Registry.TrimEnd("/"c)
        Catch ex As Exception
            Logger.Warn(ex, "[PluginManage] 追加 pnpm registry 失败，沿用 pnpm 配置", LogBehavior.ToastIfDebug)
            Return Arguments
        End Try
    End Function

    ''' <summary>执行一条插件管理命令，输出写入操作日志（最多 100 行）；失败时 ErrorText 为最后 80 行输出。</summary>
    Private Function RunPluginProcess(Task As LoaderTask(Of Integer, Integer), Target As PluginTarget, Arguments As String, ByRef ErrorText As String) As Boolean
        If Target.IsNative Then
            ' The native runner is responsible for setting ErrorText itself, so it starts cleared.
            ErrorText = Nothing
            Return RunPluginProcessNative(Task, Target, Arguments, ErrorText)
        End If
        ' pnpm is ensured only for commands that call pnpm directly; dsh plugin subcommands do not
        ' need it here.
        If IsDirectPnpmInstall(Arguments) Then EnsurePnpm(Target.Distro)   'add / install 需要 pnpm
        ' A random id is put into the process environment so the stop script can confirm that a
        ' pid still belongs to this run before killing it.
        Dim PluginProcessId = Guid.NewGuid().ToString("N")
        ' For a "~/" path, the $HOME part stays outside QuoteBashArgument so the shell expands it;
        ' every other path is quoted whole.
        Dim ProgramPath = If(Target.Executable.StartsWith("~/"), """$HOME""/" & QuoteBashArgument(Target.Executable.Substring(2)), QuoteBashArgument(Target.Executable))
        'add / install 直接在 profile 目录中用 pnpm 执行，其余交给 dsh plugin 子命令。
        Dim BashScript = "printf '__DHSL_PLUGIN_PID__=%s\n' ""$$""; " &
            If(IsDirectPnpmInstall(Arguments),
               "export PATH=$HOME/.local/bin:$HOME/.local/share/pnpm:$PATH; export COREPACK_ENABLE_DOWNLOAD_PROMPT=0; cd """ & DshProfileDirForBashExpr(Target.Profile) & """ && pnpm " & EnsureDirectPnpmRegistry(Arguments),
               "export DSH_HOME=" & DshHomeForProfileBashExpr(Target.Profile) & "; exec " & ProgramPath & " plugin --profile " & QuoteBashArgument(Target.Profile) & " " & Arguments)
        ' env sets the run id, and setsid makes bash lead a new session, so the pid it prints
        ' first also names a process group that can be killed as a unit. --wait keeps setsid
        ' attached so the exit code reaches wsl.exe.
        Dim StartInfo As New ProcessStartInfo("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec env DHSL_PLUGIN_ID={PluginProcessId} setsid --wait bash -lc {QuoteWindowsArgument(BashScript)}") With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8
        }
        ApplyProxyEnv(StartInfo, True)
        Dim Report = PnpmProgressReceiver(Task)
        ' The queue exists only because StartPluginOperation created it for this key, so this
        ' runner must be reached through that method.
        Dim Output = OperationLogs(Target.Key)
        Dim Cancellation = Task.CreateCancellationToken
        Using Process As New Process With {.StartInfo = StartInfo}
            Dim HarnessPid As Integer
            ' One handler serves both stdout and stderr and runs on background threads; HarnessPid
            ' is shared with the Finally block through the closure.
            Dim OnOutput As DataReceivedEventHandler =
                Sub(s As Object, e As DataReceivedEventArgs)
                    ' Blank lines and the Nothing sent at end of stream are dropped before any
                    ' processing.
                    If String.IsNullOrWhiteSpace(e.Data) Then Return
                    ' Removes NUL characters and ANSI CSI escape sequences such as colour codes.
                    Dim Cleaned = Regex.Replace(e.Data.Replace(vbNullChar, ""), "\x1B\[[0-?]*[ -/]*[@-~]", "")
                    If Cleaned.StartsWith("__DHSL_PLUGIN_PID__=") Then
                        ' The marker prefix is 20 characters long. Its line is consumed here and
                        ' never logged or reported as progress.
                        Integer.TryParse(Cleaned.Substring(20), HarnessPid)
                        Return
                    End If
                    ' Masks token values; for example token=abc&x becomes token=***&x.
                    Cleaned = Regex.Replace(Cleaned, "(?i)(token=)[^\s&]+", "$1***")
                    Output.Enqueue(Cleaned)
                    Dim Dequeued As String = Nothing
                    ' Trims the queue to its last 100 lines.
                    While Output.Count > 100
                        Output.TryDequeue(Dequeued)
                    End While
                    Report(Cleaned)
                End Sub
            AddHandler Process.OutputDataReceived, OnOutput
            AddHandler Process.ErrorDataReceived, OnOutput
            Process.Start()
            Process.BeginOutputReadLine()
            Process.BeginErrorReadLine()
            ' Polls every 200 ms so cancellation and the 10-minute deadline are noticed between
            ' waits.
            Dim Deadline = Date.UtcNow.AddMinutes(10)
            Try
                Do Until Process.WaitForExit(200)
                    Cancellation.ThrowIfCancellationRequested()
                    If Date.UtcNow > Deadline Then Throw New TimeoutException("插件操作超过 10 分钟，已停止。请检查网络后重试。")
                Loop
                ' The parameterless WaitForExit also waits for the asynchronous output handlers to
                ' finish. Running it capped at 1 second lets the last lines reach the queue
                ' without a chance of hanging.
                Threading.Tasks.Task.Run(AddressOf Process.WaitForExit).Wait(1000)
                Cancellation.ThrowIfCancellationRequested()
                If Process.ExitCode <> 0 Then
                    ' ErrorText takes the last 80 of at most 100 queued lines.
                    ErrorText = String.Join(vbCrLf, Output.ToArray.Reverse.Take(80).Reverse)
                    Return False
                End If
                Return True
            Finally
                ' Cleanup runs on timeout, on cancellation, or on any exception while the process
                ' is still alive.
                If Not Process.HasExited OrElse Cancellation.IsCancellationRequested Then
                    ' Zero means the pid marker was never parsed, and the guard also keeps pid 1
                    ' out of the kill commands.
                    If HarnessPid > 1 Then
                        ' Sends TERM to the whole process group, waits 1 second, then sends KILL
                        ' only if the pid still carries this run's id. A pid reused by an
                        ' unrelated process is never signalled.
                        Dim StopScript = $"if grep -zqx 'DHSL_PLUGIN_ID={PluginProcessId}' /proc/{HarnessPid}/environ 2>/dev/null; then kill -TERM -- -{HarnessPid}; sleep 1; if grep -zqx 'DHSL_PLUGIN_ID={PluginProcessId}' /proc/{HarnessPid}/environ 2>/dev/null; then kill -KILL -- -{HarnessPid}; fi; fi"
                        RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec bash -lc {QuoteWindowsArgument(StopScript)}", 5000, False, True)
                    End If
                    ' Kills the local wsl.exe last, after the Linux side has been asked to stop.
                    If Not Process.HasExited Then Process.Kill()
                End If
            End Try
        End Using
    End Function

    ''' <summary>Windows 原生执行插件命令：add / install 直接用 pnpm，其余通过 dsh plugin 子命令并设置 DSH_HOME。</summary>
    Private Function RunPluginProcessNative(Task As LoaderTask(Of Integer, Integer), Target As PluginTarget, Arguments As String, ByRef ErrorText As String) As Boolean
        If IsDirectPnpmInstall(Arguments) Then
            Dim Node = FindWinNode()
            Dim Pnpm = ResolvePnpmInvocation(Node)
            ' An empty path means pnpm was not found. Returning False with a message, instead of
            ' throwing, lets ExecutePluginCommand end the retry loop, because FixGitBuildAllow
            ' finds no keys in that text.
            If Pnpm.Item1 = "" Then
                ErrorText = "未找到可用的 pnpm（github: 插件安装需要）。请先安装 pnpm，或改用 WSL 运行环境。"
                Return False
            End If
            Dim PluginDir = DshProfileDirForNative(Target.Profile)
            ' A missing profile folder is reported the same way, with no process started.
            If Not Directory.Exists(PluginDir) Then
                ErrorText = "插件环境目录不存在：" & PluginDir
                Return False
            End If
            Dim Output = OperationLogs(Target.Key)
            Dim Report = PnpmProgressReceiver(Task)
            ' Here progress receives the raw line before cleanup, blank lines are kept, and the
            ' queue keeps up to 200 lines rather than 100.
            Dim OnOutput As Action(Of String) =
                Sub(Raw As String)
                    Report(Raw)
                    Dim Cleaned = Regex.Replace(Raw.Replace(vbNullChar, ""), "\x1B\[[0-?]*[ -/]*[@-~]", "")
                    Output.Enqueue(Regex.Replace(Cleaned, "(?i)(token=)[^\s&]+", "$1***"))
                    Dim Dequeued As String = Nothing
                    While Output.Count > 200
                        Output.TryDequeue(Dequeued)
                    End While
                End Sub
            ' 600000 ms matches the 10-minute limit of the WSL path.
            Dim R = RunPnpmInDir(Pnpm.Item1, Pnpm.Item2, PluginDir, EnsureDirectPnpmRegistry(Arguments), 600000, Node, Task.CreateCancellationToken, Nothing, OnOutput, False)
            If R.Item1 <> 0 Then
                ErrorText = String.Join(vbCrLf, Output.ToArray.Reverse.Take(80).Reverse)
                Return False
            End If
            Return True
        End If
        ' Everything except add and install goes through the dsh plugin subcommand. DSH_HOME
        ' selects the profile's home and --profile selects the profile.
        Dim Info = FindWinDsh("")
        If Info Is Nothing Then Throw New Exception("尚未安装 Windows 原生 dsh。请到「下载 → 镜像版本」页完成安装。")
        Dim Node2 = FindWinNode()
        ' Arguments are appended as given, so they must already be valid command-line text.
        Dim Cmd = $"{QuoteWindowsArgument(Target.Executable)} plugin --profile {QuoteWindowsArgument(Target.Profile)} {Arguments}"
        Dim Output2 = OperationLogs(Target.Key)
        Dim Report2 = PnpmProgressReceiver(Task)
        Dim OnOutput2 As Action(Of String) =
            Sub(Raw As String)
                Report2(Raw)
                ' Unlike the pnpm branch, blank lines are reported but not logged.
                If Not String.IsNullOrWhiteSpace(Raw) Then
                    Dim Cleaned = Regex.Replace(Raw.Replace(vbNullChar, ""), "\x1B\[[0-?]*[ -/]*[@-~]", "")
                    Output2.Enqueue(Regex.Replace(Cleaned, "(?i)(token=)[^\s&]+", "$1***"))
                    Dim Dequeued As String = Nothing
                    While Output2.Count > 200
                        Output2.TryDequeue(Dequeued)
                    End While
                End If
            End Sub
        ' /d skips AutoRun commands. With /c, cmd.exe removes the outer quote pair and runs the
        ' inner command line, including its own quoted paths.
        Dim R2 = RunWinCapture("cmd.exe", "/d /c """ & Cmd & """", 600000, Node2, Info, New Dictionary(Of String, String) From {
            {"DSH_HOME", DshHomeForProcess(Target.Profile)}},
            Task.CreateCancellationToken, OnOutput2, Nothing)
        If R2.Item1 <> 0 Then
            ErrorText = String.Join(vbCrLf, Output2.ToArray.Reverse.Take(80).Reverse)
            Return False
        End If
        Return True
    End Function

    ''' <summary>识别可忽略的 pnpm 进度噪声行。</summary>
    Private Function IsPnpmNoiseLine(Line As String) As Boolean
        ' A Nothing line counts as empty and therefore as noise.
        Dim Trimmed = If(Line, "").Trim()
        If Trimmed = "" Then Return True
        '仅由破折号组成的进度线。
        If Trimmed.Replace("-", "").Trim() = "" Then Return True
        'pnpm 的失败状态行（pnpm: Failed ……）。
        If Regex.IsMatch(Trimmed, "^pnpm(-install)?:\s*(Failed|Error)", RegexOptions.IgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>从 pnpm 输出中提取 git 依赖构建白名单的完整来源键（包名@codeload 地址，可带 #path）。
    ''' 先去除控制序列和空白再匹配，以应对被换行打断的内容；匹配不到时返回空列表。</summary>
    Public Function ParseGitBuildAllowKeys(ErrorText As String) As List(Of String)
        Dim Keys As New List(Of String)
        ' Returns an empty list unless the text contains this specific pnpm error code.
        If String.IsNullOrWhiteSpace(ErrorText) OrElse Not ErrorText.Contains("ERR_PNPM_GIT_DEP_PREPARE_NOT_ALLOWED") Then Return Keys
        '去除 ANSI 控制序列；再去掉全部空白，以便匹配被换行打断的内容。
        Dim Tidy = Regex.Replace(ErrorText, "\x1B\[[0-?]*[ -/]*[@-~]", "")
        ' Whitespace is removed across the whole text so that keys wrapped over several lines join
        ' back into one string.
        Dim Compact = Regex.Replace(Tidy, "\s+", "")
        ' A source is a codeload tarball address with a 40-hex commit and an optional #path:
        ' suffix. The package part allows an optional @scope/ prefix.
        Dim Source = "https://codeload\.github\.com/[A-Za-z0-9_.-]+/[A-Za-z0-9_.-]+/tar\.gz/[a-fA-F0-9]{40}(?:#path:[A-Za-z0-9_./-]+)?"
        Dim Package = "(?:@[A-Za-z0-9_.-]+/)?[A-Za-z0-9_.-]+"
        Dim Quote = "[""']"
        '先取输出中已带引号的完整来源键。
        For Each Entry As Match In Regex.Matches(Compact, Quote & "(" & Package & "@" & Source & ")" & Quote)
            Keys.Add(Entry.Groups(1).Value)
        Next
        '再按每段错误中的包名与来源地址拼出来源键。
        For Each Section In Regex.Split(Tidy, "(?=ERR_PNPM_GIT_DEP_PREPARE_NOT_ALLOWED)")
            Dim SectionCompact = Regex.Replace(Section, "\s+", "")
            ' After whitespace removal, "git-hosted package 'x@…'" reads git-hostedpackage'x@…',
            ' which is why the literal pieces are concatenated without spaces.
            Dim NamedSource = Regex.Match(SectionCompact, "git-hosted" & "package" & Quote & "(" & Package & ")@[^""']+" & Quote)
            Dim FetchedSource = Regex.Match(SectionCompact, "fetched" & "from" & Quote & "(" & Source & ")" & Quote)
            If NamedSource.Success AndAlso FetchedSource.Success Then Keys.Add(NamedSource.Groups(1).Value & "@" & FetchedSource.Groups(1).Value)
        Next
        ' Duplicates from both passes collapse, and LINQ Distinct keeps the first-seen order for
        ' the dialog.
        Return Keys.Distinct(StringComparer.Ordinal).ToList
    End Function

    ''' <summary>若 pnpm 输出中有未被批准构建的依赖，询问用户是否加入当前环境的白名单并重试；加入后返回真。</summary>
    Public Function FixGitBuildAllow(ErrorText As String, Target As PluginTarget) As Boolean
        If String.IsNullOrWhiteSpace(ErrorText) OrElse Target Is Nothing Then Return False
        Dim Packages = ParseGitBuildAllowKeys(ErrorText)
        'ERR_PNPM_IGNORED_BUILDS 列出的包名也一并加入。
        If ErrorText.Contains("ERR_PNPM_IGNORED_BUILDS") Then
            Dim Match = Regex.Match(ErrorText, "Ignored build scripts:\s*([^\r\n]+)")
            If Match.Success Then
                For Each Piece In Match.Groups(1).Value.Split(","c)
                    Dim Name = Piece.Trim()
                    Dim At = Name.LastIndexOf("@"c)
                    If At > 0 Then Name = Name.Substring(0, At)
                    ' Only well-formed names are kept, so fragments of other text on that line are
                    ' ignored.
                    If Regex.IsMatch(Name, "^(?:@[A-Za-z0-9_.-]+/)?[A-Za-z0-9_.-]+$") Then Packages.Add(Name)
                Next
            End If
        End If
        Packages = Packages.Distinct().ToList()
        If Packages.Count = 0 Then Return False
        Dim Choice As Integer
        ' The dialog runs on the UI thread, and this worker waits for the answer; only a result of
        ' 1 goes on to write the keys.
        RunInUiWait(Sub() Choice = MyMsgBox("以下依赖需要运行构建脚本，是否将这些完整来源键加入当前环境白名单并重试？此操作会关闭该环境已有的「允许全部构建」，其他逐项白名单保留。" & vbCrLf & vbCrLf & String.Join(vbCrLf, Packages), "依赖构建批准", "加入白名单并重试", "取消", "", False, True, False, Nothing, Nothing, Nothing))
        If Choice <> 1 Then Return False
        ' Each key goes through a separate read-modify-write of pnpm-workspace.yaml.
        For Each Package In Packages
            AddAllowBuild(Target, Package)
        Next
        Return True
    End Function

    Private Sub AddAllowBuild(Target As PluginTarget, Key As String)
        WritePluginBuildSetting(Target, Key, False)
    End Sub

    ''' <summary>更新插件根目录 pnpm-workspace.yaml：AllowAll 时把"允许全部构建"设为 true 并取消逐项白名单，
    ''' 否则往逐项列表加入 Key 并关闭全量开关。</summary>
    Private Sub WritePluginBuildSetting(Target As PluginTarget, Key As String, AllowAll As Boolean)
        Dim WorkspacePath As String
        Dim Updated As String
        ' Native: a missing file is treated as empty, so the first key creates it, and it is
        ' written as UTF-8 without a BOM.
        If Target.IsNative Then
            WorkspacePath = Path.Combine(DshProfileDirForNative(Target.Profile), "pnpm-workspace.yaml")
            Updated = UpdatePnpmBuildSetting(If(File.Exists(WorkspacePath), File.ReadAllText(WorkspacePath), ""), Key, AllowAll)
            File.WriteAllText(WorkspacePath, Updated, New UTF8Encoding(False))
            Return
        End If
        Dim BashPath = DshProfileDirForBashExpr(Target.Profile) & "/pnpm-workspace.yaml"
        ' WSL: a missing file prints nothing, which again starts from empty text. A nonzero exit
        ' throws with the error output, before anything is written.
        Dim Read = RunInDistroBash(Target.Distro, "if [ -f " & BashPath & " ]; then cat " & BashPath & "; fi", 15000)
        If Read.Item1 <> 0 Then Throw New IOException("读取构建配置失败：" & Read.Item3)
        WriteDistroTextFile(Target.Distro, BashPath, UpdatePnpmBuildSetting(Read.Item2, Key, AllowAll))
    End Sub

    ''' <summary>解析 npm 包规格（包名[@版本]），支持带 scope 的包。不合法时 Name 为空，Message 给出原因。</summary>
    Public Function ParseNpmPluginSpec(Text As String) As (Name As String, Version As String, Message As String)
        Dim Spec As String = If(Text, "").Trim()
        If Spec = "" Then Return ("", "", "请输入 npm 包名。")
        Dim Name As String
        Dim Version As String = ""
        ' The last @ is the version separator candidate, since a scope @ can only come first.
        Dim VersionSign = Spec.LastIndexOf("@"c)
        '带 scope 的包以 @ 开头，只有 / 之后的 @ 才是版本分隔符。
        If Spec.StartsWith("@") AndAlso Spec.Contains("/") Then
            If VersionSign > Spec.IndexOf("/"c) Then
                Name = Spec.Substring(0, VersionSign)
                Version = Spec.Substring(VersionSign + 1)
            Else
                Name = Spec
            End If
        ElseIf VersionSign > 0 Then
            Name = Spec.Substring(0, VersionSign)
            Version = Spec.Substring(VersionSign + 1)
        Else
            Name = Spec
        End If
        If Not Regex.IsMatch(Name, "^(@[A-Za-z0-9-~][A-Za-z0-9-._~]*/)?[A-Za-z0-9-~][A-Za-z0-9-._~]*$") Then Return ("", "", "包名包含非法字符。")
        ' Only exact x.y.z versions with an optional suffix pass; ranges like ^1.2.0 and tags like
        ' latest are rejected.
        If Version <> "" AndAlso Not Regex.IsMatch(Version, "^\d+\.\d+\.\d+([-+][0-9A-Za-z.-]+)?$") Then Return ("", "", $"版本号 {Version} 不合法（应形如 1.2.3，可带 -rc.1 之类的预发布段）。")
        Return (Name, Version, "")
    End Function

    ''' <summary>npm 包名的 URL 形式：scoped 包的斜杠是路径分隔不是包名的一部分，整体编码会让 registry 找不到包。</summary>
    Private Function NpmPackageUrlName(Name As String) As String
        ' "@scope/pkg" becomes "@scope%2fpkg", keeping the @ literal and encoding the slash, with
        ' each part escaped on its own.
        If Name.StartsWith("@") AndAlso Name.Contains("/") Then
            Dim Parts = Name.Substring(1).Split("/"c)
            Return "@" & Uri.EscapeDataString(Parts(0)) & "%2f" & Uri.EscapeDataString(Parts(1))
        End If
        Return Uri.EscapeDataString(Name)
    End Function

    ''' <summary>在各 npm 源上查询包的 latest 版本，取其中最高者；都查不到时抛出异常。</summary>
    Public Function ResolveNpmLatestPluginVersion(Name As String) As String
        Dim Latest As String = ""
        ' Every candidate registry is queried rather than stopping at the first, so a mirror
        ' lagging behind cannot hide a newer release.
        For Each Registry In NpmRegistryCandidates()
            Try
                Dim Data = JObject.Parse(NetRequestByLoader($"{Registry.TrimEnd("/"c)}/{NpmPackageUrlName(Name)}/latest", 12000, True, False))
                Dim Version As String = Data("version")?.ToString
                If String.IsNullOrWhiteSpace(Version) Then Continue For
                If Latest = "" Then
                    Latest = Version
                Else
                    Try
                        ' The highest version wins; for example, 1.2.0 and 1.3.0 from two
                        ' registries give 1.3.0. A comparison error keeps the current pick.
                        If CompareDshPackageVersions(Version, Latest) > 0 Then Latest = Version
                    Catch
                    End Try
                End If
            Catch ex As Exception
                ' A failing registry is skipped silently unless the operation was cancelled.
                ex.ThrowIfCanceled
            End Try
        Next
        If Latest = "" Then Throw New Exception($"npm 源上查不到包 {Name}，请确认包名是否正确。")
        Return Latest
    End Function

    ''' <summary>目标实际运行的 dsh 版本：优先取实例的基底版本，其次是版本目录名，再次是 Windows 原生已安装的版本；查不到时返回空串。</summary>
    Public Function PluginRuntimeVersion(Target As PluginTarget) As String
        Try
            ' The instance's base version wins, then a version directory name that begins with
            ' x.y.z, returned whole and trimmed. For native targets, the installed version
            ' reported for the found dsh comes last.
            Dim Entry = CurrentEntry()
            If Entry IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(Entry.BaseVersion) Then Return Entry.BaseVersion.Trim()
                If Regex.IsMatch(If(Entry.DshVersionDir, ""), "^\d+\.\d+\.\d+") Then Return Entry.DshVersionDir.Trim()
            End If
            If Target.IsNative Then
                Dim Info = FindWinDsh("")
                If Info IsNot Nothing AndAlso Info.VersionDir <> "" Then
                    Dim V = GetWinDshInstalledVersion(Info.VersionDir)
                    If V <> "" Then Return V
                End If
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>宽松判断实际版本是否满足简单的版本要求：只取第一段；&gt;、&lt;、&lt;= 按字面比较，其余均按 &gt;= 处理；无法判断时视为满足。</summary>
    Private Function SimpleVersionSatisfies(Requirement As String, Actual As String) As Boolean
        Dim Req As String = If(Requirement, "").Trim()
        ' Empty, *, x and latest are always satisfied.
        If Req = "" OrElse Req = "*" OrElse Req = "x" OrElse Req.Equals("latest", StringComparison.OrdinalIgnoreCase) Then Return True
        ' Only the first clause is checked; for example, ">=1.2.0 <2.0.0" checks ">=1.2.0" and
        ' "^1.2.0 || ^2.0.0" checks "^1.2.0".
        Dim First = Req.Split({" ", "||"}, StringSplitOptions.None)(0).Trim()
        Dim CheckSign = ">="
        Dim CheckBase = First
        ' The two-character operators come first so that ">=1.0.0" is not read as ">" followed by
        ' "=1.0.0". The ^, ~ and = operators keep their sign but fall into the >= case.
        For Each Pref In {">=", "<=", ">", "<", "^", "~", "="}
            If First.StartsWith(Pref) Then
                CheckSign = Pref
                CheckBase = First.Substring(Pref.Length).Trim()
                Exit For
            End If
        Next
        ' For example, "^1.2.0" against actual 2.0.0 compares as >= and is satisfied.
        Dim CheckValue = Regex.Match(CheckBase, "\d+\.\d+\.\d+([-+][0-9A-Za-z.-]+)?").Value
        ' Requirements without a full x.y.z, such as "1.x", are treated as satisfied.
        If CheckValue = "" Then Return True
        Try
            Dim Cmp = CompareDshPackageVersions(Actual, CheckValue)
            Select Case CheckSign
                Case ">" : Return Cmp > 0
                Case "<" : Return Cmp < 0
                Case "<=" : Return Cmp <= 0
                Case Else : Return Cmp >= 0
            End Select
        Catch
            ' A comparison that throws is also treated as satisfied, so the check never blocks an
            ' install.
            Return True
        End Try
    End Function

    ''' <summary>预检插件 peerDependencies 中与 dsh 相关的依赖是否与当前 dsh 版本兼容；
    ''' 不兼容时返回警告文字，否则（或无法判断时）返回空串。Version 为空表示 latest。</summary>
    Public Function CheckNpmPluginPeerConflicts(Target As PluginTarget, Name As String, Version As String) As String
        Dim RuntimeDsh = PluginRuntimeVersion(Target)
        ' Without a known runtime version there is nothing to compare against, so no warning is
        ' produced.
        If RuntimeDsh = "" Then Return ""
        Try
            Dim Peers As JObject = Nothing
            ' latest uses the small /latest document. A specific version needs the full document,
            ' and a version missing from it leaves Peers Nothing and no warning.
            If Version = "" Then
                Peers = TryCast(FetchNpmPluginMeta(Name, "/latest")("peerDependencies"), JObject)
            Else
                Dim Meta = FetchNpmPluginMeta(Name, "")
                Dim Entry = TryCast(Meta?("versions")?(Version), JObject)
                Peers = TryCast(Entry?("peerDependencies"), JObject)
            End If
            If Peers Is Nothing Then Return ""
            For Each Peer In Peers.Properties()
                ' Only peers whose name contains "dsh", in any case, are checked; the first
                ' unsatisfied one produces the warning.
                If Peer.Name.ToLowerInvariant().Contains("dsh") AndAlso Not SimpleVersionSatisfies(Peer.Value.ToString(), RuntimeDsh) Then
                    Return $"插件 {Name}@{If(Version = "", "latest", Version)} 声明需要 {Peer.Name} {Peer.Value}，而当前实例的 dsh 是 {RuntimeDsh}，dsh 可能拒绝加载该插件。"
                End If
            Next
        Catch ex As Exception
            ex.ThrowIfCanceled
            Logger.Warn(ex, $"[PluginNpm] {Name} peer 兼容预检失败，跳过", LogBehavior.ToastIfDebug)
        End Try
        Return ""
    End Function

    ''' <summary>依次从各 npm 源读取包元数据（Suffix 为空时是完整文档），全部失败时抛出异常。</summary>
    Private Function FetchNpmPluginMeta(Name As String, Suffix As String) As JObject
        Dim LastEx As Exception = Nothing
        ' The first registry returning parseable JSON wins, in NpmRegistryCandidates order.
        For Each Registry In NpmRegistryCandidates()
            Try
                Return JObject.Parse(NetRequestByLoader($"{Registry.TrimEnd("/"c)}/{NpmPackageUrlName(Name)}{Suffix}", 12000, True, False))
            Catch ex As Exception
                ex.ThrowIfCanceled
                LastEx = ex
            End Try
        Next
        ' When every registry fails, the last error message is appended for diagnosis.
        Throw New Exception($"npm 源上查不到包 {Name}，请确认包名是否正确。" & If(LastEx IsNot Nothing, vbCrLf & LastEx.Message, ""))
    End Function

    ''' <summary>将 Windows 路径转为 WSL 路径：优先用 wslpath，失败时退回把 X:\… 转为 /mnt/x/…。</summary>
    Public Function WindowsToWslPath(Distro As String, WinPath As String) As String
        Try
            ' wslpath -a output is accepted only when it succeeds and starts with "/".
            Dim R = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Distro)} --exec wslpath -a {QuoteWindowsArgument(WinPath)}", 8000, False, True)
            Dim Line = If(R.Item2, "").Trim()
            If R.Item1 = 0 AndAlso Line.StartsWith("/") Then Return Line
        Catch
        End Try
        ' Fallback for drive paths: "D:\work\plug" becomes "/mnt/d/work/plug". UNC and relative
        ' paths throw.
        Dim M = Regex.Match(WinPath, "^([A-Za-z]):[\\/](.*)$")
        If Not M.Success Then Throw New Exception($"无法把路径转换为 WSL 路径：{WinPath}")
        Return "/mnt/" & M.Groups(1).Value.ToLowerInvariant() & "/" & M.Groups(2).Value.Replace("\"c, "/"c)
    End Function

    ''' <summary>读取所选文件夹 package.json 中的包名，用于核对安装结果。
    ''' Windows 原生直接读取；WSL 先转换路径再用 bash 读取。</summary>
    Public Function ReadLocalPluginName(Target As PluginTarget, FolderNativePath As String) As String
        Dim Name As String
        If Target.IsNative Then
            Dim PackageJson = Path.Combine(FolderNativePath, "package.json")
            If Not File.Exists(PackageJson) Then Throw New Exception("所选文件夹中没有 package.json，不是有效的插件目录。")
            Name = JObject.Parse(File.ReadAllText(PackageJson))("name")?.ToString
        Else
            Dim WslPath = WindowsToWslPath(Target.Distro, FolderNativePath)
            ' The WSL path is quoted as one argument. A missing file exits 1, which the check
            ' below turns into an exception.
            Dim BashExpr = "file=" & QuoteBashArgument(WslPath & "/package.json") & "; if [ -f ""$file"" ]; then cat ""$file""; else exit 1; fi"
            Dim R = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec bash -lc {QuoteWindowsArgument(BashExpr)}", 15000, False, True)
            If R.Item1 <> 0 Then Throw New Exception("无法读取所选文件夹的 package.json（WSL），请确认路径可从 WSL 访问。")
            Name = JObject.Parse(R.Item2)("name")?.ToString
        End If
        If String.IsNullOrWhiteSpace(Name) Then Throw New Exception("所选插件的 package.json 没有声明包名，无法核对安装结果。")
        Return Name
    End Function

    ''' <summary>读取 node_modules 中某插件实际安装的版本；找不到或解析失败时返回空串。</summary>
    Public Function ReadInstalledPluginVersion(Target As PluginTarget, PackageName As String) As String
        Try
            If Target.IsNative Then
                ' A scoped name maps to nested folders, so @scope/pkg is read from
                ' node_modules\@scope\pkg\package.json.
                Dim PackageJson = Path.Combine(DshProfileDirForNative(Target.Profile), "node_modules", PackageName.Replace("/"c, Path.DirectorySeparatorChar), "package.json")
                If Not File.Exists(PackageJson) Then Return ""
                Return JObject.Parse(File.ReadAllText(PackageJson))("version")?.ToString
            End If
            '包名含有不安全字符时不拼接进 shell 命令。
            If Not Regex.IsMatch(PackageName, "^[@A-Za-z0-9/._-]+$") Then Return ""
            ' A missing file prints {}, so the result is Nothing rather than an error.
            Dim BashExpr = "cat """ & DshProfileDirForBashExpr(Target.Profile) & "/node_modules/" & PackageName & "/package.json"" 2>/dev/null || printf '{}'"
            Dim R = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec bash -lc {QuoteWindowsArgument(BashExpr)}", 15000, False, True)
            If R.Item1 <> 0 Then Return ""
            Return JObject.Parse(R.Item2)("version")?.ToString
        Catch ex As Exception
            Logger.Warn(ex, $"[PluginManage] 读取 {PackageName} 的已解析版本失败", LogBehavior.ToastIfDebug)
            Return ""
        End Try
    End Function

    ''' <summary>执行 dsh plugin allow-version / disallow-version &lt;spec&gt;。</summary>
    Public Function RunPluginAllowVersion(Target As PluginTarget, Spec As String, Removing As Boolean) As (Integer, String, String)
        Dim SubCommand As String = If(Removing, "disallow-version", "allow-version")
        ' The native path sets DSH_HOME and quotes the spec for cmd.exe. Neither branch passes
        ' --profile, so the profile is chosen only through DSH_HOME.
        If Target.IsNative Then
            Dim Info = FindWinDsh("")
            If Info Is Nothing Then Throw New Exception("尚未安装 Windows 原生 dsh。")
            Dim Cmd = $"{QuoteWindowsArgument(Target.Executable)} plugin {SubCommand} {QuoteWindowsArgument(Spec)}"
            Return RunWinCapture("cmd.exe", "/c """ & Cmd & """", 60000, FindWinNode(), Info,
                New Dictionary(Of String, String) From {{"DSH_HOME", DshHomeForProcess(Target.Profile)}}, Nothing, Nothing, Nothing)
        End If
        ' Same $HOME handling as RunPluginProcess, so "~/" executables resolve inside the distro.
        Dim ProgramPath = If(Target.Executable.StartsWith("~/"), """$HOME""/" & QuoteBashArgument(Target.Executable.Substring(2)), QuoteBashArgument(Target.Executable))
        Dim Script = "export DSH_HOME=" & DshHomeForProfileBashExpr(Target.Profile) & "; " & ProgramPath & " plugin " & SubCommand & " " & QuoteBashArgument(Spec)
        Return RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec bash -lc {QuoteWindowsArgument(Script)}", 60000, False, True)
    End Function

    ''' <summary>读取目标的插件清单，并标记磁盘异常、可用更新与禁用状态。</summary>
    Public Function ReadInstalledPluginsWithUpdates(Target As PluginTarget) As List(Of InstalledPluginEntry)
        ' Order: re-read and cache the list, mark disk issues, query updates over the network for
        ' up to 25 plugins, then set disabled flags. All flags land on the cached list objects.
        Dim Result = ReadInstalledPlugins(Target)
        MarkPluginMountIssues(Target, Result)
        CheckPluginUpdates(Result)
        For Each P In Result
            P.Disabled = IsPluginDisabled(Target, P.Name)   '临时禁用的插件仍在清单中，只是挂载块已移出 cordis.patch.yml
        Next
        Return Result
    End Function

    ''' <summary>标记插件在磁盘上的异常：缺少 node_modules/&lt;包名&gt;/package.json 时为 MissingOnDisk，
    ''' package.json 不含 "dsh" 字段时为 NoDshMeta。失败时只记录日志。</summary>
    Public Sub MarkPluginMountIssues(Target As PluginTarget, Plugins As List(Of InstalledPluginEntry))
        ' Nothing to check for an empty list, and no error for a missing target.
        If Target Is Nothing OrElse Plugins Is Nothing OrElse Plugins.Count = 0 Then Return
        Try
            If Target.IsNative Then
                Dim NodeModulesDir = Path.Combine(DshProfileDirForNative(Target.Profile), "node_modules")
                For Each P In Plugins
                    ' A per-plugin error, such as invalid JSON, leaves that plugin's flags unset
                    ' and moves on to the next.
                    Try
                        Dim PackageJson = Path.Combine(NodeModulesDir, P.Name.Replace("/"c, Path.DirectorySeparatorChar), "package.json")
                        If Not File.Exists(PackageJson) Then
                            P.MissingOnDisk = True
                        Else
                            P.NoDshMeta = TryCast(JObject.Parse(File.ReadAllText(PackageJson))("dsh"), JObject) Is Nothing
                        End If
                    Catch
                    End Try
                Next
                Return
            End If
            '包名含有不安全字符时不拼接进 shell 命令。
            If Plugins.Any(Function(P) Not Regex.IsMatch(P.Name, "^[@A-Za-z0-9/._-]+$")) Then Return
            ' Names are single-quoted; the charset excludes quotes, so the quoting cannot be
            ' broken.
            Dim PackageList = String.Join(" ", Plugins.Select(Function(P) "'" & P.Name & "'"))
            '逐个检查 package.json 是否存在、是否包含 "dsh"，输出 包名<TAB>1/0/-。
            Dim Bash = "cd """ & DshProfileDirForBashExpr(Target.Profile) & """ || exit 9; for d in " & PackageList & "; do f=""node_modules/$d/package.json""; if [ -f ""$f"" ]; then if grep -q '""dsh""' ""$f""; then printf '%s\t1\n' ""$d""; else printf '%s\t0\n' ""$d""; fi; else printf '%s\t-\n' ""$d""; fi; done"
            Dim R = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Target.Distro)} --exec bash -lc {QuoteWindowsArgument(Bash)}", 20000, False, True)
            ' A nonzero exit, including 9 when the profile folder is missing, leaves every flag
            ' unset.
            If R.Item1 <> 0 Then Return
            For Each Line In If(R.Item2, "").Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                Dim Parts = Line.Split(vbTab)
                If Parts.Length < 2 Then Continue For
                Dim Plugin = Plugins.FirstOrDefault(Function(x) x.Name = Parts(0))
                If Plugin Is Nothing Then Continue For
                ' Code "1" means the package looks like a plugin, so nothing is set.
                Select Case Parts(1).Trim()
                    Case "-" : Plugin.MissingOnDisk = True   '未安装到磁盘
                    Case "0" : Plugin.NoDshMeta = True   '不是 dsh 插件
                End Select
            Next
        Catch ex As Exception
            Logger.Warn(ex, "[PluginManage] 标记僵尸依赖失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>查询前若干个插件的最新版本，与当前版本不同时记入 LatestVersion。</summary>
    Private Sub CheckPluginUpdates(Plugins As List(Of InstalledPluginEntry))
        ' Only the first 25 entries in dependency order are checked; a failure for one plugin is
        ' ignored.
        For Each P In Plugins.Take(UpdateCheckMaxCount)
            Try
                Dim Latest = QueryLatestPluginVersion(P)
                If Latest = "" Then Continue For
                Dim Current = ExtractSemVer(P.Version)
                Dim LatestVer = ExtractSemVer(Latest)
                ' Any difference between the extracted versions counts. For example, current
                ' "^1.2.3" gives 1.2.3 and latest "v1.3.0" gives 1.3.0, so LatestVersion becomes
                ' 1.3.0.
                If Current <> "" AndAlso LatestVer <> "" AndAlso Current <> LatestVer Then P.LatestVersion = LatestVer
            Catch
            End Try
        Next
    End Sub

    ''' <summary>查询插件的最新版本（GitHub 依赖取最新发布的标签，否则查 npm 官方源），结果缓存一段时间。</summary>
    Private Function QueryLatestPluginVersion(P As InstalledPluginEntry) As String
        Dim Entry As Tuple(Of DateTime, String) = Nothing
        ' Keyed by package name and local time, valid for 30 minutes. An empty result is cached
        ' too.
        If UpdateCheckCache.TryGetValue(P.Name, Entry) Then
            If (Date.Now - Entry.Item1).TotalMinutes < UpdateCheckTtlMinutes Then Return Entry.Item2
        End If
        Dim Latest As String = ""
        ' A dependency value containing "github" is checked against the repository's latest
        ' release. The pattern accepts both github:owner/repo and github.com/owner/repo forms.
        If P.Version.Contains("github") Then
            Dim GhMatch = Regex.Match(P.Version, "github(?:\.com/|:)([A-Za-z0-9_.-]+/[A-Za-z0-9_.-]+)")
            If GhMatch.Success Then
                Try
                    ' A GitHub failure is swallowed, so "" gets cached and is not retried within
                    ' the window.
                    Latest = PluginApi($"/repos/{GhMatch.Groups(1).Value}/releases/latest")("tag_name")?.ToString
                Catch
                End Try
            End If
        Else
            Dim Encoded As String
            If P.Name.StartsWith("@") AndAlso P.Name.Contains("/") Then
                Dim Parts = P.Name.Substring(1).Split("/"c)
                Encoded = "@" & Uri.EscapeDataString(Parts(0)) & "%2f" & Uri.EscapeDataString(Parts(1))
            Else
                Encoded = Uri.EscapeDataString(P.Name)
            End If
            ' Only the public npm registry is queried here, with an 8-second timeout. An npm
            ' failure throws past the cache write, so it is retried on the next check.
            Dim Resp = NetRequestByLoader($"https://registry.npmjs.org/{Encoded}/latest", 8000, True, False)
            Latest = JToken.Parse(Resp)("version")?.ToString
        End If
        If Latest Is Nothing Then Latest = ""
        UpdateCheckCache(P.Name) = Tuple.Create(Date.Now, Latest)
        Return Latest
    End Function

    ''' <summary>从版本串中提取首个 x.y.z 形式的版本号，找不到时返回空串。</summary>
    Private Function ExtractSemVer(Text As String) As String
        If Text Is Nothing Then Return ""
        ' Takes the first x.y.z anywhere in the text; for example, "github:o/r#v1.2.3" gives 1.2.3
        ' and "^1.2" gives "".
        Dim M = Regex.Match(Text, "\d+\.\d+\.\d+")
        Return If(M.Success, M.Value, "")
    End Function

    ''' <summary>打开插件所在文件夹，找不到时打开环境目录；WSL 环境则复制插件目录路径。</summary>
    Public Sub OpenPluginFolder(Target As PluginTarget, PackageName As String)
        If Target.IsNative Then
            Dim ProfileDir = DshProfileDirForNative(Target.Profile)
            Dim PluginDir = Path.Combine(ProfileDir, "node_modules", PackageName.Replace("/"c, Path.DirectorySeparatorChar))
            ' Opens the profile folder when the plugin folder does not exist.
            OpenExplorer(If(Directory.Exists(PluginDir), PluginDir, ProfileDir))
            Return
        End If
        ' A WSL path cannot be opened here, so the in-distro path is copied to the clipboard
        ' instead.
        Dim DisplayPath = DshProfileDirForBashDisplay(Target.Profile, Target.Distro) & "/node_modules/" & PackageName
        ClipboardSet(DisplayPath, False)
        Hint("已复制插件目录路径（WSL 环境内）。", HintType.Green, True)
    End Sub

    ''' <summary>将 cordis.patch.yml 切分为头部与各挂载块：以 "- " 开头的行开始一个新块，其后各行都归入该块。返回（头部文本，各块原文）。</summary>
    Private Function SplitPatchBlocks(Content As String) As (Preamble As String, Blocks As List(Of String))
        Dim Preamble As New Text.StringBuilder
        Dim Blocks As New List(Of String)
        Dim Block As New Text.StringBuilder
        Dim InBlock As Boolean = False
        ' CRs are removed first. Lines before the first "- " line form the preamble; after that,
        ' every line, blank or comment, belongs to the current block.
        For Each Line In Content.Replace(vbCr, "").Split(vbLf)
            If Line.StartsWith("- ") Then
                If InBlock Then
                    Blocks.Add(Block.ToString.TrimEnd())
                    Block.Clear()
                End If
            End If
            ' For example, "a: 1", "- x", "  name: p", "- y" gives preamble "a: 1" and the blocks
            ' "- x\n  name: p" and "- y".
            If Line.StartsWith("- ") OrElse InBlock Then
                InBlock = True
                ' AppendLine uses Environment.NewLine, so rebuilt text uses CRLF on Windows.
                Block.AppendLine(Line)
            Else
                Preamble.AppendLine(Line)
            End If
        Next
        If InBlock Then Blocks.Add(Block.ToString.TrimEnd())
        Return (Preamble.ToString, Blocks)
    End Function

    ''' <summary>从挂载块中提取缩进的 name: 字段值（所属包名），无法解析时返回空串。</summary>
    Private Function PatchBlockPackage(Block As String) As String
        ' The first indented name: line wins. Quotes and a trailing comment are stripped, so
        ' name: '@scope/pkg' # note gives @scope/pkg.
        Dim Match = Regex.Match(Block, "(?m)^[ \t]+name:[ \t]*['""]?([^'""#\r\n]+?)['""]?[ \t]*(#.*)?\r?$")
        If Not Match.Success Then Return ""
        Return Match.Groups(1).Value.Trim()
    End Function

    ''' <summary>临时禁用 / 启用插件：禁用时把该包的挂载块从 cordis.patch.yml 移到 dshl-disabled 下的保存文件，
    ''' 启用时再写回并删除保存文件。插件本身仍保留在 package.json 与 node_modules 中。</summary>
    Public Sub SetPluginDisabled(Target As PluginTarget, PackageName As String, Disabled As Boolean)
        If Target Is Nothing OrElse String.IsNullOrWhiteSpace(PackageName) Then Throw New Exception("插件环境或包名为空，无法操作。")
        ' WSL targets are also edited with File APIs, through the path DshProfileDirForAccess
        ' returns for that distro.
        Dim PatchPath = Path.Combine(DshProfileDirForAccess(Target.Profile, If(Target.IsNative, Nothing, Target.Distro)), "cordis.patch.yml")
        If Not File.Exists(PatchPath) Then Throw New Exception("该环境的 cordis.patch.yml 不存在，无法管理禁用状态。")
        Dim DisabledDir = DisabledMountDir(Target)
        Dim DisabledPath = Path.Combine(DisabledDir, DisabledMountFileName(PackageName))
        If Disabled Then
            Dim Parts = SplitPatchBlocks(File.ReadAllText(PatchPath))
            Dim KeptBlocks As New List(Of String)
            Dim MovedBlocks As New List(Of String)
            For Each Block In Parts.Blocks
                ' Matching is exact and case-sensitive against the block's name field.
                If PatchBlockPackage(Block).Equals(PackageName, StringComparison.Ordinal) Then
                    MovedBlocks.Add(Block)
                Else
                    KeptBlocks.Add(Block)
                End If
            Next
            ' When no block matches, the method throws before any file is written.
            If MovedBlocks.Count = 0 Then Throw New Exception($"在 cordis.patch.yml 中没有找到 {PackageName} 的挂载块。" & vbCrLf & "该插件可能没有注册任何功能挂载，无需禁用。")
            ' The new file is the preamble, then the kept blocks separated by blank lines, then
            ' one trailing newline; the original spacing between blocks is not kept.
            Dim NewPatch = Parts.Preamble.TrimEnd()
            If KeptBlocks.Count > 0 Then NewPatch = NewPatch.TrimEnd() & vbCrLf & vbCrLf & String.Join(vbCrLf & vbCrLf, KeptBlocks)
            If NewPatch.Trim() <> "" Then NewPatch &= vbCrLf
            ' The saved file is written before the patch is rewritten, so a failure in between
            ' leaves the blocks in both files instead of losing them.
            Directory.CreateDirectory(DisabledDir)
            File.WriteAllText(DisabledPath, "# package: " & PackageName & vbCrLf & String.Join(vbCrLf & vbCrLf, MovedBlocks) & vbCrLf, New Text.UTF8Encoding(False))
            File.WriteAllText(PatchPath, NewPatch, New Text.UTF8Encoding(False))
            Logger.Info($"[PluginManage] 已临时禁用插件 {PackageName}（移出 {MovedBlocks.Count} 个挂载块）→ {Target.Display}", LogBehavior.None)
            Return
        End If
        '启用：将保存的挂载块写回，再删除保存文件。
        If File.Exists(DisabledPath) Then
            ' The header line is removed and the blocks are appended at the end of the patch, not
            ' at their original position.
            Dim Restored = Regex.Replace(File.ReadAllText(DisabledPath), "(?m)^# package: .*\r?\n", "")
            Dim Current = File.ReadAllText(PatchPath).TrimEnd()
            File.WriteAllText(PatchPath, Current & vbCrLf & vbCrLf & Restored.TrimEnd() & vbCrLf, New Text.UTF8Encoding(False))
            File.Delete(DisabledPath)
            '保存目录为空时一并删除。
            Try
                ' The save folder is deleted once empty; errors here are ignored.
                If Directory.GetFiles(DisabledDir).Length = 0 Then Directory.Delete(DisabledDir)
            Catch
            End Try
            Logger.Info($"[PluginManage] 已重新启用插件 {PackageName}（挂载块移回 cordis.patch.yml）→ {Target.Display}", LogBehavior.None)
        End If
    End Sub

    ''' <summary>保存被禁用插件挂载块的目录（dshl-disabled，每插件一份文件）。</summary>
    Private Function DisabledMountDir(Target As PluginTarget) As String
        Return Path.Combine(DshProfileDirForAccess(Target.Profile, If(Target.IsNative, Nothing, Target.Distro)), "dshl-disabled")
    End Function

    ''' <summary>保存文件名：patch@包名.yml，其中 / 替换为 __，文件名非法字符替换为 _。</summary>
    Private Function DisabledMountFileName(PackageName As String) As String
        Dim Safe As New Text.StringBuilder
        For Each C As Char In PackageName
            ' For example, "@scope/pkg" gives "patch@@scope__pkg.yml".
            Safe.Append(If(C = "/"c, "__", If(System.IO.Path.GetInvalidFileNameChars().Contains(C), "_", C.ToString())))
        Next
        Return "patch@" & Safe.ToString() & ".yml"
    End Function

    ''' <summary>插件是否已被临时禁用（存在对应的保存文件）。</summary>
    Public Function IsPluginDisabled(Target As PluginTarget, PackageName As String) As Boolean
        If Target Is Nothing OrElse String.IsNullOrWhiteSpace(PackageName) Then Return False
        Try
            ' Disabled status is only the presence of the save file; its content is not checked.
            Return File.Exists(Path.Combine(DisabledMountDir(Target), DisabledMountFileName(PackageName)))
        Catch ex As Exception
            Logger.Warn(ex, $"检查插件禁用状态失败：{PackageName}", LogBehavior.ToastIfDebug)
            Return False
        End Try
    End Function

End Module
