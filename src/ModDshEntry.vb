' Enumerates selectable dsh launch units for the active runtime (Windows-native or a selected WSL
' distribution), stores per-unit metadata in one JSON setting, and edits the dsh files that carry
' upstream settings. BuildEntries merges version instances, a PATH install, pack profiles and
' distribution folders with metadata read through GetEntryMeta. ListDshEntries caches that list
' for two seconds, and metadata writers call InvalidateDshEntries so the next read rebuilds it.
' Keys carry a runtime scope prefix; bare legacy keys are scoped on read and migrated in the
' store. Upstreams are written globally to settings.yaml and .credentials.yaml, or per entry as
' marked cordis.patch.yml blocks that pack-update merges preserve.
Imports System.IO
Imports System.Text
Imports MeloongCore
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Module-level state (the entry cache, its lock and the backfill guard set) is shared by every
''' caller, while the metadata store lives only in the "DshEntryMeta" setting and is reparsed on
''' every read.
''' </summary>
Public Module ModDshEntry

#Region "DshEntry 对象"

    ''' <summary>从 WSL 或 Runtime 枚举出来的一个可选单元。</summary>
    Public Class DshEntry
        ''' <summary>稳定标识，带作用域前缀，如「ver:目录名」「sys:global」「pack:环境」「dist:名称」。</summary>
        Public EntryKey As String
        ''' <summary>"ver"（多版本实例）、"sys"（系统自装）、"pack"（整合包环境）或 "dist"（环境库）。</summary>
        Public Kind As String
        ''' <summary>版本目录名（~/.dsh-versions 下的目录名）。</summary>
        Public DshVersionDir As String
        ''' <summary>dsh 运行环境 profile 名。</summary>
        Public Profile As String
        ''' <summary>用户自定义别名；为空时显示时回退到 dsh 版本。</summary>
        Public AliasText As String
        ''' <summary>整合包名（若此条目绑定了整合导入的环境）。</summary>
        Public PackName As String
        ''' <summary>整合包声明的版本号（manifest version 字段）；用于与
        ''' 我的整合包库条目比对 "有无新版" 角标。仅 Pack 条目有值。</summary>
        Public PackVersion As String = ""
        ''' <summary>此条目所指 dsh 的版本号（如 9.23.0）。</summary>
        Public BaseVersion As String = ""
        ''' <summary>Dist 条目所对应的 dsh-distribution 完整文件夹路径（不是子文件夹名）。</summary>
        Public FolderPath As String = ""

        ''' <summary>是否来自已安装的整合包（区分于普通自建环境 profile）。</summary>
        Public ReadOnly Property IsPack As Boolean
            Get
                Return Kind = "pack"
            End Get
        End Property
        ''' <summary>是否为系统自装 dsh（PATH 上有但不在版本库管理下）。</summary>
        Public ReadOnly Property IsSystem As Boolean
            Get
                Return Kind = "sys"
            End Get
        End Property

        ''' <summary>显示用文本：自定义 alias 优先，否则整合包名 > profile。</summary>
        Public ReadOnly Property Display As String
            Get
                ' A non-blank alias always wins; otherwise the kind decides. Example: a sys entry
                ' with BaseVersion "9.23.0" shows "dsh 9.23.0（系统自装）", one with a blank BaseVersion
                ' shows "dsh（系统自装）", and a ver entry falls through to "dsh " plus its directory
                ' name.
                If Not String.IsNullOrWhiteSpace(AliasText) Then Return AliasText
                If IsPack Then Return If(String.IsNullOrWhiteSpace(PackName), Profile, PackName)
                ' Dist entries reuse PackName for the name that BuildEntries took from the
                ' distribution descriptor or folder.
                If Kind = "dist" Then Return If(String.IsNullOrWhiteSpace(PackName), "未命名整合包", PackName)
                If IsSystem Then Return If(String.IsNullOrWhiteSpace(BaseVersion), "dsh（系统自装）", $"dsh {BaseVersion}（系统自装）")
                Return "dsh " & DshVersionDir
            End Get
        End Property

        ''' <summary>副文本：dsh 版本 / 整合包版本 / 环境 / 上游 / 插件数，以 " · " 连接。
        ''' 整行 tooltip 也读这段。</summary>
        Public ReadOnly Property Info As String
            Get
                ' Parts are joined with " · ". Example: a ver entry with BaseVersion "9.23.0",
                ' Profile "work", no upstream and PluginCount 3 yields "dsh 9.23.0 · 环境 work · 3
                ' 个插件".
                Dim Parts As New List(Of String)
                '所用 dsh 版本：系统自装的语义（PATH 提供、非版本库管理）必须带上，
                '不能误导成普通版本；其余类型先亮 dsh 版本本身。
                If IsSystem Then
                    Parts.Add(If(String.IsNullOrWhiteSpace(BaseVersion), "系统自装（PATH 提供，非版本库管理）", $"系统自装 {BaseVersion}（PATH 提供，非版本库管理）"))
                Else
                    ' For non-system entries the shown version falls back from BaseVersion to the
                    ' directory name, and then to "默认" when both are blank.
                    Parts.Add("dsh " & If(String.IsNullOrWhiteSpace(BaseVersion), If(String.IsNullOrWhiteSpace(DshVersionDir), "默认", DshVersionDir), BaseVersion))
                End If
                '整合包版本紧跟其后；版本若本身带 v 不叠写成"vv"。
                If Kind = "dist" Then
                    ' Dist entries return early, so profile, upstream and plugin parts never
                    ' appear for them; their BaseVersion holds the descriptor version, not a dsh
                    ' version.
                    If Not String.IsNullOrWhiteSpace(BaseVersion) Then Parts.Add("版本 " & BaseVersion)
                    Parts.Add("dsh-distribution 环境库 · 不作为启动单位")
                    Return String.Join(" · ", Parts)
                End If
                ' Example: PackVersion " v1.2 " becomes "整合包 v1.2", because spaces and any leading
                ' v or V are removed before the single "v" is prepended.
                If IsPack AndAlso Not String.IsNullOrWhiteSpace(PackVersion) Then Parts.Add("整合包 v" & PackVersion.Trim().TrimStart("v"c, "V"c))
                Parts.Add("环境 " & Profile)
                If UpstreamSet Then Parts.Add("自定义上游")
                ' A count of 0 and the unset value -1 both render as "无插件"; only positive counts
                ' are shown as a number.
                If PluginCount > 0 Then
                    Parts.Add($"{PluginCount} 个插件")
                Else
                    Parts.Add("无插件")
                End If
                Return String.Join(" · ", Parts)
            End Get
        End Property

        ''' <summary>此条目是否设置了自定义上游（baseURL / Key）。</summary>
        Public UpstreamSet As Boolean = False

        ''' <summary>此条目对应环境的插件数。默认 -1 表示未统计。</summary>
        Public PluginCount As Integer = -1
    End Class

    ''' <summary>某个条目的持久化元数据。</summary>
    Private Class EntryMeta
        ''' <summary>
        ''' Each field mirrors one property of the entry's JSON object in the store: alias, profile,
        ''' version, packName, baseVer, upstreamUrl, upstreamKey and packVersion. GetEntryMeta fills
        ''' absent properties with "", so no field is Nothing after a read.
        ''' </summary>
        Public AliasText As String = ""
        Public Profile As String = ""
        Public VersionDir As String = ""
        Public PackName As String = ""
        ''' <summary>版本条目持久化的 dsh 版本号（如 "9.23.0"）。</summary>
        Public BaseVer As String = ""
        ''' <summary>用户设置的自定义上游 baseURL。</summary>
        Public UpstreamUrl As String = ""
        ''' <summary>用户设置的自定义上游 Key（写入 .credentials.yaml）。</summary>
        Public UpstreamKey As String = ""
        ''' <summary>条目对应环境安装时记录的整合包版本，供"有新版"角标与我的整合包库比对。</summary>
        Public PackVersion As String = ""
    End Class

#End Region

#Region "枚举：BuildEntries"

    ''' <summary>
    ''' Lifetime of a cached entry list in milliseconds; within this window ListDshEntries returns
    ''' the same list without touching WSL or the file system.
    ''' </summary>
    Private Const EntriesCacheMs As Integer = 2000
    ''' <summary>dsh 内置的 profile，不作为整合包条目收录。</summary>
    Public ReadOnly DshBuiltinProfiles As String() = {"web", "headless", "tui", "acp", "sdk", "sdk-minimal"}
    ''' <summary>
    ''' Nothing marks the cache as invalid; InvalidateDshEntries clears only this reference and
    ''' leaves EntriesCacheTime as it is.
    ''' </summary>
    Private EntriesCache As List(Of DshEntry) = Nothing
    Private EntriesCacheTime As Date = Date.MinValue
    ''' <summary>
    ''' Guards both the cache reference and its timestamp. BuildEntries runs while this lock is
    ''' held, so concurrent callers wait for a single rebuild instead of each starting their own.
    ''' </summary>
    Private ReadOnly EntriesCacheLock As New Object

    ''' <summary>清除条目缓存，下次枚举重新构建。</summary>
    Public Sub InvalidateDshEntries()
        SyncLock EntriesCacheLock
            EntriesCache = Nothing
        End SyncLock
    End Sub

    ''' <summary>枚举当前可选条目（短时缓存）。</summary>
    Public Function ListDshEntries() As List(Of DshEntry)
        SyncLock EntriesCacheLock
            ' The cached list instance itself is returned, so every caller shares one list object.
            If EntriesCache IsNot Nothing AndAlso (Date.Now - EntriesCacheTime).TotalMilliseconds < EntriesCacheMs Then Return EntriesCache
            EntriesCache = BuildEntries()
            EntriesCacheTime = Date.Now
            Return EntriesCache
        End SyncLock
    End Function

    ''' <summary>构建可选条目：多版本实例（一版本一条）+ 系统自装一条 + 已安装整合包的每个环境 + 环境库；<b>不收录内置 profile</b>。</summary>
    Private Function BuildEntries() As List(Of DshEntry)
        Dim Entries As New List(Of DshEntry)

        ' The lists start empty so that a failed enumeration still lets the sys and dist branches
        ' below run. In WSL mode with no selected distribution, both lists stay empty.
        Dim Versions As New List(Of String)
        Dim Profiles As New List(Of String)
        Try
            If IsWinRuntimeMode() Then
                Versions = ModWinRuntime.ListWinDshVersions()
                Profiles = ModWsl.ListDshProfilesNative()
            Else
                Dim Distro = ModWsl.SelectedDistro
                If Distro IsNot Nothing Then
                    Versions = ModWsl.ListDshVersionDirs(Distro.Name)
                    Profiles = ModWsl.ListDshProfiles(Distro.Name)
                End If
            End If
        Catch ex As Exception
            Logger.Warn(ex, "枚举 dsh 环境条目失败", LogBehavior.ToastIfDebug)
        End Try

        '——① 多版本实例：每个版本目录一条。
        Dim IsPrimaryVersion As Boolean = True
        ' The first version in enumeration order is marked primary, so that ResolveVersionProfile
        ' can let it inherit the last-launched profile when no version has been selected yet.
        For Each Version In Versions
            If String.IsNullOrWhiteSpace(Version) Then Continue For
            ' Example: with distribution "main" selected and directory "9.23.0", the key becomes
            ' "wsl:main:ver:9.23.0"; in Windows mode it would be "win:ver:9.23.0".
            Dim EntryKey = $"{EntryScopePrefix()}ver:{Version}"
            Dim Meta = GetEntryMeta(EntryKey)
            ' BaseVersion falls back to the directory name when no version was saved. UpstreamSet
            ' is true when either the saved URL or the saved key is non-blank.
            Entries.Add(New DshEntry With {
                .EntryKey = EntryKey, .Kind = "ver", .DshVersionDir = Version,
                .Profile = ResolveVersionProfile(EntryKey, Version, IsPrimaryVersion),
                .AliasText = Meta.AliasText, .UpstreamSet = Not String.IsNullOrWhiteSpace(Meta.UpstreamUrl & Meta.UpstreamKey),
                .BaseVersion = If(String.IsNullOrWhiteSpace(Meta.BaseVer), Version, Meta.BaseVer)})
            IsPrimaryVersion = False
        Next

        '——② 系统自装版本：仅当没有任何 ver 版本时呈现。
        '无 ver 实例时，dsh 只能从 PATH 取用：呈现为系统自装（sys）。
        If Not Entries.Any(Function(x) x.Kind = "ver") Then
            ' Nothing means no PATH install was found. An empty string means one was found without
            ' a known version, which Display and Info render as a bare "系统自装".
            Dim SysVer As String = Nothing
            If IsWinRuntimeMode() Then
                If ModWinRuntime.FindWinDsh("") IsNot Nothing Then SysVer = ""
            Else
                Dim Distro = ModWsl.SelectedDistro
                If Distro IsNot Nothing AndAlso Distro.HasDsh Then SysVer = Distro.DshVersion
            End If
            If SysVer IsNot Nothing Then
                Dim Meta = GetEntryMeta($"{EntryScopePrefix()}sys:global")
                Entries.Add(New DshEntry With {.EntryKey = $"{EntryScopePrefix()}sys:global", .Kind = "sys",
                    .DshVersionDir = "", .Profile = "system", '系统自装 profile 记为 "system" 以示区分
                    .AliasText = Meta.AliasText, .BaseVersion = SysVer, .UpstreamSet = Not String.IsNullOrWhiteSpace(Meta.UpstreamUrl & Meta.UpstreamKey)})
            End If
        End If

        '——③ 整合包绑定的环境；不收录内置 profile 与版本同名的 profile。
        For Each P In Profiles
            ' Profiles named like a version directory are skipped because each ver entry already
            ' defaults its profile to its directory name, and dsh built-in profiles are never
            ' offered as packs.
            If String.IsNullOrWhiteSpace(P) OrElse Versions.Contains(P) OrElse DshBuiltinProfiles.Contains(P) Then Continue For
            Dim EntryKey = $"{EntryScopePrefix()}pack:{P}"
            Dim Meta = GetEntryMeta(EntryKey)
            ' A pack without a saved version directory follows whichever version is currently
            ' selected. A missing stored PackVersion triggers a one-time manifest read through
            ' BackfillPackVersion.
            Entries.Add(New DshEntry With {.EntryKey = EntryKey, .Kind = "pack", .Profile = P,
                .DshVersionDir = If(String.IsNullOrWhiteSpace(Meta.VersionDir), GetSelectedVersionDir(), Meta.VersionDir),
                .UpstreamSet = Not String.IsNullOrWhiteSpace(Meta.UpstreamUrl & Meta.UpstreamKey),
                .AliasText = Meta.AliasText, .PackName = Meta.PackName,
                .PackVersion = If(String.IsNullOrWhiteSpace(Meta.PackVersion), BackfillPackVersion(EntryKey, P), Meta.PackVersion)})
        Next

        '——④ 环境库整合包：FolderPath 指向完整 dist 文件夹（绝对路径）。
        Try
            ' Dist entries never get a profile or a version directory. A descriptor that failed to
            ' load still yields an entry, with a marked name and an empty version, so the folder
            ' stays visible.
            For Each D In ModDistribution.ListInstalledDistributions()
                Dim ShowName = D.Name : Dim DistVer = ""
                If D.LoadError IsNot Nothing Then
                    ShowName = D.Name & "（描述符读取失败）"
                Else
                    ShowName = If(String.IsNullOrEmpty(D.Descriptor.DisplayName), D.Name, D.Descriptor.DisplayName)
                    DistVer = If(D.Descriptor.Version, "")
                End If
                Dim EntryKey = $"{EntryScopePrefix()}dist:{D.Name}"
                Dim Meta = GetEntryMeta(EntryKey)
                Entries.Add(New DshEntry With {.EntryKey = EntryKey, .Kind = "dist",
                    .DshVersionDir = "", .Profile = "", .AliasText = Meta.AliasText, .PackName = ShowName,
                    .BaseVersion = DistVer, .FolderPath = D.Folder})
            Next
        Catch ex As Exception
            Logger.Warn(ex, "枚举环境库整合包失败", LogBehavior.ToastIfDebug)
        End Try

        '填充每条目的插件数
        For Each Entry In Entries
            ' Counts are filled after all kinds have been added; entries with a blank Profile,
            ' such as dist entries, get 0.
            Entry.PluginCount = EntryPluginCount(Entry)
        Next

        Return Entries
    End Function

    ''' <summary>决定某个版本实例的启动环境 profile（一版本一实例，钉死其一）。<br/>
    ''' 已钉过则直接返回；否则默认为目录名本身，若为当前选中的版本则尝试沿用上次启动的 profile，结果随即持久化。</summary>
    Private Function ResolveVersionProfile(EntryKey As String, VersionDir As String, IsPrimaryVersion As Boolean) As String
        ' Example: on first sight of "9.23.0", if it is the selected version and
        ' HarnessLastProfile is "work" (an existing profile), "work" is pinned; otherwise "9.23.0"
        ' is pinned. Because the result is saved, later calls return it unchanged even if the
        ' selection or the last profile changes.
        Dim Meta = GetEntryMeta(EntryKey)
        If Not String.IsNullOrWhiteSpace(Meta.Profile) Then Return Meta.Profile
        '新实例首次可见时继承当前环境，降低切版本时的心智跳变；该值随后钉死。
        Dim Resolved = VersionDir
        Dim CurrentVersion = GetSelectedVersionDir()
        ' With an empty selection, only the primary (first enumerated) version may inherit, so at
        ' most one instance picks up the last profile in that case.
        If VersionDir = CurrentVersion OrElse (CurrentVersion = "" AndAlso IsPrimaryVersion) Then
            Dim LastProfile = If(Settings.Get(Of String)("HarnessLastProfile"), "").Trim()
            ' The last profile is ignored when it equals the directory name or no longer exists;
            ' the directory name is then kept.
            If LastProfile <> "" AndAlso LastProfile <> VersionDir AndAlso ProfileExists(LastProfile) Then
                Resolved = LastProfile
            End If
        End If
        SaveEntryMeta(EntryKey, Resolved, Nothing, Nothing, Nothing)
        Return Resolved
    End Function

    ''' <summary>读取即时共享的版本选择，兼容待清理的 WSL 旧键。</summary>
    Public Function GetSelectedVersionDir() As String
        ' Windows mode reads its own key first and falls back to the WSL key when that is blank;
        ' in WSL mode the fallback rereads the same key.
        Dim Dir = Settings.Get(Of String)(If(IsWinRuntimeMode(), "HarnessSelectedVersionWin", "HarnessSelectedVersion"))
        If String.IsNullOrWhiteSpace(Dir) Then Dir = Settings.Get(Of String)("HarnessSelectedVersion")
        Return If(Dir, "").Trim()
    End Function

    ''' <summary>切换即时启动使用的 dsh 版本。</summary>
    Public Sub SetSelectedVersionDir(Dir As String)
        ' The value is stored trimmed, with Nothing stored as "". The cache is cleared because
        ' ResolveVersionProfile, pack version directories and CurrentEntry all depend on this
        ' selection.
        Settings.Set(If(IsWinRuntimeMode(), "HarnessSelectedVersionWin", "HarnessSelectedVersion"), If(Dir, "").Trim())
        InvalidateDshEntries()
    End Sub

    ''' <summary>当前运行环境的条目键前缀（无激活发行版时为 <c>wsl:none:</c>）。</summary>
    Public Function EntryScopePrefix() As String
        ' Example: "win:" in Windows mode, "wsl:main:" for distribution "main", and "wsl:none:"
        ' when WSL mode has no selected distribution.
        If IsWinRuntimeMode() Then Return "win:"
        Dim Distro = ModWsl.SelectedDistro
        Return $"wsl:{If(Distro Is Nothing, "none", Distro.Name)}:"
    End Function

    ''' <summary>把旧裸键规范到当前作用域，绝对带范围键保持不变。</summary>
    Public Function NormalizeEntryKey(K As String) As String
        ' Example: with distribution "main", "ver:9.23.0" becomes "wsl:main:ver:9.23.0".
        ' "win:ver:9.23.0" is returned as it is, and blank input returns "".
        If String.IsNullOrWhiteSpace(K) Then Return ""
        If K.StartsWith("win:") OrElse K.StartsWith("wsl:") Then Return K
        ' With no distribution there is no real scope, so bare keys stay bare instead of being
        ' tied to "wsl:none:"; MigrateBareEntryKeys moves them once a distribution is selected.
        If Not IsWinRuntimeMode() AndAlso ModWsl.SelectedDistro Is Nothing Then Return K
        Return EntryScopePrefix() & K
    End Function

#End Region

#Region "当前条目"

    ''' <summary>读取已选条目键（HarnessSelectedEntry），规范到当前作用域。</summary>
    Public Function GetCurrentEntryKey() As String
        '读取时规范化：当前 WSL 的旧裸键在用户点击前不被改写，同时可跟当前条目匹配。
        Return NormalizeEntryKey(If(Settings.Get(Of String)("HarnessSelectedEntry"), "").Trim())
    End Function

    ''' <summary>获取当前条目（若无任何可选条目则返回 Nothing）。按优先级：已选条目 → 当前版本 → 首个 ver / sys 条目。</summary>
    Public Function CurrentEntry() As DshEntry
        Dim Entries = ListDshEntries()
        If Entries Is Nothing OrElse Entries.Count = 0 Then Return Nothing

        ' A pinned key that matches no enumerated entry, for example one from another runtime
        ' scope, is ignored, and selection falls through to the version choice.
        Dim FirstPinned = GetCurrentEntryKey()
        If FirstPinned <> "" Then
            Dim Found = Entries.FirstOrDefault(Function(x) x.EntryKey = FirstPinned)
            If Found IsNot Nothing Then Return Found
        End If

        '若有当前版本，优先选它
        Dim CurrentVersion = GetSelectedVersionDir()
        If CurrentVersion <> "" Then
            ' Only the ver entry built for the selected directory can match here; sys, pack and
            ' dist entries are reached only through the pinned key or the final fallback.
            Dim VersionEntry = Entries.FirstOrDefault(Function(x) x.EntryKey = $"{EntryScopePrefix()}ver:{CurrentVersion}")
            If VersionEntry IsNot Nothing Then Return VersionEntry

        End If
        '无落锚：取首个版本实例或系统自装条目。
        Return Entries.FirstOrDefault(Function(x) x.Kind = "ver" OrElse x.Kind = "sys")
    End Function

    ''' <summary>设置当前条目，并同时更新版本目录选定；同时刷新当前 profile 与端口。</summary>
    Public Sub SetCurrentEntry(Entry As DshEntry)
        If Entry Is Nothing Then Exit Sub
        Settings.Set("HarnessSelectedEntry", Entry.EntryKey)
        ' Sys and dist entries have no version directory, so selecting them keeps the previous
        ' version selection.
        If Not String.IsNullOrWhiteSpace(Entry.DshVersionDir) Then SetSelectedVersionDir(Entry.DshVersionDir)
        SetCurrentDshProfile(Entry.Profile)
        SyncPortForEntry(Entry.EntryKey)
        ' The cache is cleared last so that the next CurrentEntry read is rebuilt after all the
        ' settings above have been written.
        InvalidateDshEntries()
    End Sub

    ''' <summary>当前条目的 profile（未选择时返回空）。</summary>
    Public Function CurrentEntryProfile() As String
        Dim E = CurrentEntry()
        Return If(E Is Nothing, "", E.Profile)
    End Function

#End Region

#Region "Profile 可用性"

    ''' <summary>判断指定 profile 是否在 dsh 运行环境的 profiles 下存在（目录且含 package.json）。</summary>
    Public Function ProfileExists(Profile As String) As Boolean
        If String.IsNullOrWhiteSpace(Profile) Then Return False
        Try
            If Not IsWinRuntimeMode() AndAlso ModWsl.SelectedDistro IsNot Nothing Then
                ' Inside WSL the check runs through bash, and success needs both exit code 0 and
                ' the echoed marker. Any exception from either path counts as absent.
                Dim R = ModWsl.RunInDistroBash(ModWsl.SelectedDistro.Name, $"test -f {ModDshHome.DshProfileDirForBashExpr(Profile)}/package.json && echo exists", 15000)
                Return R.Item1 = 0 AndAlso R.Item2.Contains("exists")
            End If
            ' This native check is used in Windows mode and also in WSL mode when no distribution
            ' is selected.
            Return File.Exists(Path.Combine(ModDshHome.DshProfileDirForNative(Profile), "package.json"))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>确保指定条目的 profile 在 dsh 运行环境中存在，必要时自动创建。<br/>
    ''' 用于启动前的前置检查：即使没有"+添加插件环境"就使用不存在的 profile 来启动，也会自动建好。</summary>
    ''' <returns>实际可用的 profile 名（可能为 "web" 默认值）。</returns>
    Public Function EnsureEntryProfile(Entry As DshEntry) As String
        ' A missing entry or a blank profile falls back to "web", one of the dsh built-in
        ' profiles, which is then checked and created like any other.
        If Entry Is Nothing Then Return "web"
        Dim Profile = Entry.Profile
        If String.IsNullOrWhiteSpace(Profile) Then Profile = "web"
        If ProfileExists(Profile) Then Return Profile
        '不存在：自动创建
        Try
            ' In WSL mode the selected distribution is passed so that creation happens inside it;
            ' Windows mode passes Nothing.
            ModDspack.CreateDshProfile(Profile, If(IsWinRuntimeMode(), Nothing, ModWsl.SelectedDistro), "gui")
            Logger.Info($"[DshEntry] 已为条目 {Entry.EntryKey} 自动创建插件环境：{Profile}", LogBehavior.None)
        Catch ex As Exception
            '已存在 = 并发或竞态，属于正常
            If ex.Message.Contains("已存在") Then Return Profile
            If Not ProfileExists(Profile) Then
                Throw New Exception($"自动创建插件环境 {Profile} 失败：{ex.Message}")
            End If
        End Try
        InvalidateDshEntries()
        Return Profile
    End Function

    ''' <summary>读取条目 profile 下 package.json 的 dependencies 数（即插件数）。<br/>
    ''' 读取失败时返回 0。</summary>
    Public Function EntryPluginCount(Entry As DshEntry) As Integer
        ' Example: a package.json of {"dependencies":{"a":"1","b":"2"}} counts 2. A missing file,
        ' missing or non-object dependencies, or unparsable JSON all count 0.
        If Entry Is Nothing OrElse String.IsNullOrWhiteSpace(Entry.Profile) Then Return 0
        Try
            Dim PackageJson = Path.Combine(ModDshHome.DshProfileDirForNative(Entry.Profile), "package.json")
            If Not File.Exists(PackageJson) Then Return 0
            Dim Root = JObject.Parse(File.ReadAllText(PackageJson))
            Dim Deps = TryCast(Root("dependencies"), JObject)
            Return If(Deps Is Nothing, 0, Deps.Properties().Count)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>校验 profile 名合法性（非空、不含路径分隔符等）。</summary>
    Public Function IsValidProfileName(Name As String) As Boolean
        ' Checks run on the trimmed name, so " web " passes as "web". Path separators and the
        ' exact names ".", ".." and "node_modules" are refused.
        If String.IsNullOrWhiteSpace(Name) Then Return False
        Dim N = Name.Trim()
        If N.Contains("/") OrElse N.Contains("\") Then Return False
        If N = "." OrElse N = ".." OrElse N = "node_modules" Then Return False
        Return True
    End Function

#End Region

#Region "条目元数据存储"

    ''' <summary>加载元数据存储（JObject）；解析失败时安全返回空对象。</summary>
    Private Function LoadMetaStore() As JObject
        ' An empty or unparsable setting yields a fresh empty object; the next save by any writer
        ' then replaces the unreadable value.
        Try
            Dim Json = Settings.Get(Of String)("DshEntryMeta")
            If String.IsNullOrWhiteSpace(Json) Then Return New JObject
            Dim Store = JObject.Parse(Json)
            '把旧版按裸键存的记录就地迁入当前作用域，之后所有写读都走绝对键。
            MigrateBareEntryKeys(Store)
            Return Store
        Catch ex As Exception
            Logger.Warn(ex, "解析条目元数据失败，按空处理", LogBehavior.ToastIfDebug)
            Return New JObject
        End Try
    End Function

    ''' <summary>把仍是旧裸键的条目元数据迁入当前作用域（幂等；仅发行版就绪时触发）。</summary>
    Private Sub MigrateBareEntryKeys(Store As JObject)
        ' Without a scope, NormalizeEntryKey returns the bare key itself, and the copy-then-remove
        ' below would delete the record; this guard keeps such keys until a scope exists.
        If Not IsWinRuntimeMode() AndAlso ModWsl.SelectedDistro Is Nothing Then Return
        Dim BareKeys = Store.Properties().Select(Function(p) p.Name).
                    Where(Function(n) Not n.StartsWith("win:") AndAlso Not n.StartsWith("wsl:")).ToList()
        If BareKeys.Count = 0 Then Return
        ' A bare record replaces any scoped record already stored under the same target key.
        ' Example: "pack:x" under distribution "main" moves to "wsl:main:pack:x".
        For Each Key In BareKeys
            Store(NormalizeEntryKey(Key)) = Store(Key)
            Store.Remove(Key)
        Next
        SaveMetaStore(Store)
        Logger.Info($"[DshEntry] 已将 {BareKeys.Count} 条旧格式条目元数据迁入作用域 {EntryScopePrefix()}", LogBehavior.None)
    End Sub

    Private Sub SaveMetaStore(Store As JObject)
        ' Every writer reloads, modifies and saves the complete object, so the whole store is
        ' rewritten as one compact JSON value.
        Settings.Set("DshEntryMeta", Store.ToString(Formatting.None))
    End Sub

#End Region

#Region "每条目 LAN 分享读写"

    ''' <summary>读取指定条目是否已开启局域网访问。</summary>
    Public Function GetEntryLanAccess(EntryKey As String) As Boolean
        Dim Store = LoadMetaStore()
        Dim E = TryCast(Store(NormalizeEntryKey(EntryKey)), JObject)
        If E IsNot Nothing Then
            Dim V As Boolean
            ' A stored JSON boolean prints as "True" or "False", which Boolean.TryParse accepts;
            ' anything else, or a missing entry, reads as disabled.
            If Boolean.TryParse(If(E("lanAccess")?.ToString(), ""), V) Then Return V
        End If
        Return False
    End Function

    ''' <summary>持久化指定条目的局域网访问开关。</summary>
    Public Sub SetEntryLanAccess(EntryKey As String, Enabled As Boolean)
        Dim Store = LoadMetaStore()
        Dim Key = NormalizeEntryKey(EntryKey)
        ' A missing entry object is created, so the flag can be stored before any other metadata
        ' exists for that key.
        Dim E = TryCast(Store(Key), JObject)
        If E Is Nothing Then
            E = New JObject
            Store(Key) = E
        End If
        E("lanAccess") = Enabled
        SaveMetaStore(Store)
    End Sub

#End Region

#Region "条目元数据读写"

    ''' <summary>读取指定条目的元数据。</summary>
    Private Function GetEntryMeta(EntryKey As String) As EntryMeta
        Dim Meta As New EntryMeta
        ' Blank keys return all-empty metadata without reading the store. Read failures are logged
        ' and return whatever fields were filled before the failure.
        If String.IsNullOrWhiteSpace(EntryKey) Then Return Meta
        EntryKey = NormalizeEntryKey(EntryKey)
        Try
            Dim Store = LoadMetaStore()
            Dim E = TryCast(Store(EntryKey), JObject)
            If E Is Nothing Then Return Meta
            Meta.AliasText = If(E("alias")?.ToString(), "")
            Meta.Profile = If(E("profile")?.ToString(), "")
            Meta.VersionDir = If(E("version")?.ToString(), "")
            Meta.PackName = If(E("packName")?.ToString(), "")
            Meta.BaseVer = If(E("baseVer")?.ToString(), "")
            Meta.UpstreamUrl = If(E("upstreamUrl")?.ToString(), "")
            Meta.UpstreamKey = If(E("upstreamKey")?.ToString(), "")
            Meta.PackVersion = If(E("packVersion")?.ToString(), "")
        Catch ex As Exception
            Logger.Warn(ex, $"读取条目元数据失败：{EntryKey}", LogBehavior.ToastIfDebug)
        End Try
        Return Meta
    End Function

    ''' <summary>写入指定条目的元数据；各项仅在传值时写，Nothing 忽略（不修改原值）。</summary>
    Private Sub SaveEntryMeta(EntryKey As String, Profile As String, AliasText As String, PackName As String, VersionDir As String,
                              Optional BaseVer As String = Nothing, Optional UpstreamUrl As String = Nothing, Optional UpstreamKey As String = Nothing, Optional PackVersion As String = Nothing)
        If String.IsNullOrWhiteSpace(EntryKey) Then Exit Sub
        EntryKey = NormalizeEntryKey(EntryKey)
        Try
            Dim Store = LoadMetaStore()
            Dim E = TryCast(Store(EntryKey), JObject)
            If E Is Nothing Then
                E = New JObject
                Store(EntryKey) = E
            End If
            ' Nothing leaves a property untouched. For profile, version, baseVer and the upstream
            ' fields, an empty string is stored as an empty value; for alias, packName and
            ' packVersion, an empty string deletes the property.
            If Profile IsNot Nothing Then E("profile") = Profile
            If VersionDir IsNot Nothing Then E("version") = VersionDir
            If BaseVer IsNot Nothing Then E("baseVer") = BaseVer
            If UpstreamUrl IsNot Nothing Then E("upstreamUrl") = UpstreamUrl
            If UpstreamKey IsNot Nothing Then E("upstreamKey") = UpstreamKey
            If AliasText IsNot Nothing Then
                If AliasText = "" Then E.Remove("alias") Else E("alias") = AliasText
            End If
            If PackName IsNot Nothing Then
                If PackName = "" Then E.Remove("packName") Else E("packName") = PackName
            End If
            If PackVersion IsNot Nothing Then
                If PackVersion = "" Then E.Remove("packVersion") Else E("packVersion") = PackVersion
            End If
            ' Write failures are only logged, so callers are not told when nothing was saved.
            SaveMetaStore(Store)
        Catch ex As Exception
            Logger.Warn(ex, $"写入条目元数据失败：{EntryKey}", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>绑定"新建实例"按钮选择的目录：把即时选择切到该目录，再把它设为该实例的启动环境（profile=同名）并存为当前条目。</summary>
    Public Sub SelectNewInstanceEntry(DirName As String)
        If String.IsNullOrWhiteSpace(DirName) Then Exit Sub
        ' The key is saved unscoped; GetCurrentEntryKey scopes it on every read, so CurrentEntry
        ' can match the ver entry for this directory.
        Settings.Set("HarnessSelectedEntry", "ver:" & DirName.Trim())
        SetSelectedVersionDir(DirName)
        '新建实例：profile 钉死为实例目录名。
        SetCurrentDshProfile(DirName.Trim())
        SyncPortForEntry("ver:" & DirName.Trim())
        InvalidateDshEntries()
    End Sub

#End Region

#Region "条目 alias / 自定义上游"

    ''' <summary>把 UI 上的上游地址规范化为 dsh 官方上游所需格式。</summary>
    Public Function NormalizeUpstreamUrlForDsh(Url As String, Optional MessagesApi As Boolean = False) As String
        ' Input is trimmed and stripped of trailing slashes before the comparison. Three
        ' recognized forms of one endpoint (its root, "/v1" and "/anthropic", compared
        ' case-insensitively) collapse to the root, or to the "/anthropic" path when MessagesApi
        ' is set. Any other address is returned as normalized.
        Dim Normalized = If(Url, "").Trim().TrimEnd("/"c)
        If Normalized.Equals("https://api.deepseek.com", StringComparison.OrdinalIgnoreCase) OrElse
           Normalized.Equals("https://api.deepseek.com/v1", StringComparison.OrdinalIgnoreCase) OrElse
           Normalized.Equals("https://api.deepseek.com/anthropic", StringComparison.OrdinalIgnoreCase) Then
            Return If(MessagesApi, "https://api.deepseek.com/anthropic", "https://api.deepseek.com")
        End If
        Return Normalized
    End Function

    ''' <summary>
    ''' 只按整段 section 增量覆盖全局 settings.yaml：删旧覆盖项，其余 section 原样保留。
    ''' </summary>
    Public Function BuildDefaultUpstreamSettings(Content As String, Url As String, Optional MessagesProvider As Boolean = False) As String
        ' Both provider sections are rewritten in turn on the evolving text. The api-key provider
        ' always gets the messages form of the address; the other provider gets it only when
        ' MessagesProvider is set.
        Dim NewContent = Content
        For Each ProviderName In {"llm-deepseek", "llm-deepseek-api-key"}
            Dim ProviderUrl = NormalizeUpstreamUrlForDsh(Url, MessagesProvider OrElse ProviderName = "llm-deepseek-api-key")
            ' Lines are split again on each pass because the previous pass may have rewritten the
            ' content.
            Dim Lines = MeloongCore.Extensions.StringExtensions.Split(NewContent.Replace(vbCr, ""), vbLf, False).ToList()
            ' The header must stand alone, optionally followed by a comment. A header with an
            ' inline value is caught on the next line and rejected instead of being rewritten.
            Dim Section = Lines.FindIndex(Function(L) System.Text.RegularExpressions.Regex.IsMatch(L, "^" & ProviderName & ":\s*(?:#.*)?$"))
            If Section < 0 Then
                If Lines.Any(Function(L) L.StartsWith(ProviderName & ":")) Then Throw New Exception("上游配置使用了内联格式，已保留原配置，请先改为分行格式。")
                ' A missing section is appended at the end through UpsertYamlSection. When
                ' apiKeyEnv is also wanted, the second call replaces that fresh section with one
                ' that holds both fields.
                NewContent = UpsertYamlSection(NewContent, ProviderName, New List(Of String) From {$"  baseURL: {JsonConvert.SerializeObject(ProviderUrl)}"})
                If Not MessagesProvider OrElse ProviderName = "llm-deepseek-api-key" Then
                    NewContent = UpsertYamlSection(NewContent, ProviderName, New List(Of String) From {$"  baseURL: {JsonConvert.SerializeObject(ProviderUrl)}", "  apiKeyEnv: DEEPSEEK_API_KEY"})
                End If
            Else
                ' The section body covers the following lines that are blank, indented or start
                ' with "#", and stops at the next unindented key.
                Dim SectionEnd = Section + 1
                While SectionEnd < Lines.Count AndAlso (Lines(SectionEnd).Trim() = "" OrElse Lines(SectionEnd).StartsWith(" ") OrElse Lines(SectionEnd).StartsWith("#"))
                    SectionEnd += 1
                End While
                ' Iterating backwards keeps the indices valid while lines are removed. Only the
                ' managed fields are removed, plus protocol lines when MessagesProvider is set;
                ' other keys in the section stay.
                For i = SectionEnd - 1 To Section + 1 Step -1
                    If Lines(i).StartsWith("  baseURL:") OrElse Lines(i).StartsWith("  apiKeyEnv:") OrElse
                   (MessagesProvider AndAlso Lines(i).StartsWith("  protocol:")) Then Lines.RemoveAt(i)
                Next
                ' Example: for section "llm-deepseek:" holding "  protocol: x" and "  timeout: 5",
                ' with MessagesProvider set, the result is the header, then the baseURL line, then
                ' "  timeout: 5". JSON quoting makes baseURL a double-quoted YAML string.
                Lines.Insert(Section + 1, $"  baseURL: {JsonConvert.SerializeObject(ProviderUrl)}")
                If Not MessagesProvider OrElse ProviderName = "llm-deepseek-api-key" Then Lines.Insert(Section + 2, "  apiKeyEnv: DEEPSEEK_API_KEY")
                NewContent = String.Join(vbLf, Lines)
            End If
        Next
        ' The output always uses LF line endings, with trailing whitespace trimmed and exactly one
        ' final newline.
        Return NewContent.TrimEnd() & vbLf
    End Function

    ''' <summary>识别当前版本实际提供上游的 provider 插件；系统自装同样适用。</summary>
    Private Function EntryUpstreamProvider(Entry As DshEntry) As String
        ' Located is the install prefix of the entry's dsh. In Windows mode it comes from the
        ' Windows lookup; in WSL mode it is the version directory under the distribution home,
        ' reached through the \\wsl.localhost share. A blank result stops before any file is
        ' touched.
        Dim Located As String
        If IsWinRuntimeMode() Then
            Located = ModWinRuntime.FindWinDsh(Entry.DshVersionDir)?.PrefixDir
        Else
            Dim Distro = ModWsl.SelectedDistro
            If Distro Is Nothing Then Throw New Exception("请先选择运行环境。")
            Located = "\\wsl.localhost\" & Distro.Name & ModDshHome.WslHomeBase(Distro.Name).Replace("/", "\") &
                "\.dsh-versions\" & Entry.DshVersionDir
        End If
        If String.IsNullOrWhiteSpace(Located) Then Throw New Exception("无法确认实际上游插件，未修改自定义上游。")

        ' The search covers the prefix itself and each pnpm store directory for the plugin
        ' packages, since pnpm keeps packages under node_modules/.pnpm.
        Dim Roots As New List(Of String) From {Located}
        Dim PnpmDir = Path.Combine(Located, "node_modules", ".pnpm")
        If Directory.Exists(PnpmDir) Then Roots.AddRange(Directory.EnumerateDirectories(PnpmDir, "@deepseek-ai+dsh-llm*"))
        ' The api-key plugin wins whenever it exists in any root. The main plugin counts only if
        ' its entry script mentions "/chat/completions". If neither matches, the method throws,
        ' and nothing has been written yet at that point.
        For Each Root In Roots
            If File.Exists(Path.Combine(Root, "node_modules", "@deepseek-ai", "dsh-llm-deepseek-api-key", "lib", "index.js")) Then Return "llm-deepseek-api-key"
        Next
        For Each Root In Roots
            Dim MainIndex = Path.Combine(Root, "node_modules", "@deepseek-ai", "dsh-llm-deepseek", "lib", "index.js")
            If File.Exists(MainIndex) AndAlso File.ReadAllText(MainIndex).Contains("/chat/completions") Then Return "llm-deepseek"
        Next
        Throw New Exception("无法识别当前版本的上游协议，未修改自定义上游。")
    End Function

    ''' <summary>把启动器里已保存的默认上游写入所有 dsh home 的 settings.yaml 与 .credentials.yaml：
    ''' 原生 home（Windows 直写）与 WSL 内的 home（经 bash 写入）都覆盖。</summary>
    Public Sub ApplyDefaultUpstreamToDsh()
        ' Either value may be empty: an empty URL skips settings.yaml and an empty key skips
        ' .credentials.yaml, but at least one of them is required.
        Dim Url = (If(Settings.Get(Of String)("AssistantApiUrl"), "")).Trim()
        Dim Key = (If(Settings.Get(Of String)("AssistantApiKey"), "")).Trim()
        If Url = "" AndAlso Key = "" Then Throw New Exception("请先填写 API 地址或 API Key。")
        ' The provider is detected once, from the current entry, and the resulting settings form
        ' is applied to every home.
        Dim MessagesProvider = EntryUpstreamProvider(CurrentEntry()) = "llm-deepseek-api-key"
        Dim HomeCount = 0

        '原生：普通 home 与各整合包 home 的 Windows settings/credentials 都写。
        Dim NativeHomes As New List(Of String) From {ModDshHome.NormalHomeNative()}
        Try
            ' Only pack-home subdirectories that contain a "profiles" folder count as homes.
            ' Enumeration errors are swallowed so that the normal home is still written.
            If Directory.Exists(ModDshHome.PackHomeRootNative()) Then
                For Each D In Directory.GetDirectories(ModDshHome.PackHomeRootNative())
                    If Directory.Exists(Path.Combine(D, "profiles")) Then NativeHomes.Add(D)
                Next
            End If
        Catch
        End Try
        ' Each home is written on its own; a failure is logged and the loop continues, so
        ' HomeCount counts only homes whose writes all completed.
        For Each NHome In NativeHomes
            Try
                Directory.CreateDirectory(NHome)
                If Url <> "" Then
                    Dim SettingsPath = NHome & "\settings.yaml"
                    ' Both files are written as UTF-8 without a byte-order mark.
                    File.WriteAllText(SettingsPath, BuildDefaultUpstreamSettings(ReadTextIfExists(SettingsPath), Url, MessagesProvider), New UTF8Encoding(False))
                End If
                If Key <> "" Then
                    Dim CredentialsPath = NHome & "\.credentials.yaml"
                    File.WriteAllText(CredentialsPath, UpsertCredentialRef(ReadTextIfExists(CredentialsPath), "DEEPSEEK_API_KEY", Key), New UTF8Encoding(False))
                End If
                HomeCount += 1
            Catch ex As Exception
                Logger.Warn(ex, $"写入 {NHome} 的默认上游失败", LogBehavior.ToastIfDebug)
            End Try
        Next

        Dim Distro = ModWsl.SelectedDistro
        ' WSL homes are written whenever a distribution is selected, even in Windows runtime mode,
        ' so both sides end up with the same upstream.
        If Distro IsNot Nothing Then
            '枚举普通 home 与各整合包 home，全量覆盖。
            Dim Homes As New List(Of String) From {ModDshHome.NormalHomeBash(Nothing)}
            Try
                Dim RootUnc = ModDshHome.PackHomeRootUnc(Distro.Name)
                If Directory.Exists(RootUnc) Then
                    For Each D In Directory.GetDirectories(RootUnc)
                        If Directory.Exists(Path.Combine(D, "profiles")) Then Homes.Add(ModDshHome.PackHomeBash(Path.GetFileName(D), Nothing))
                    Next
                End If
            Catch
            End Try

            For Each Home In Homes
                Try
                    If Url <> "" Then
                        ' The file is read through bash with "|| true", so a missing file yields
                        ' empty text instead of a failure.
                        Dim settingsContent = ModWsl.RunInDistroBash(Distro.Name, $"cat {ModHarness.QuoteBashArgument(Home)}/settings.yaml 2>/dev/null || true", 15000).Item2
                        WriteDistroTextFile(Distro.Name, Home & "/settings.yaml", BuildDefaultUpstreamSettings(settingsContent, Url, MessagesProvider))
                    End If
                    If Key <> "" Then
                        Dim credentialsContent = ModWsl.RunInDistroBash(Distro.Name, $"cat {ModHarness.QuoteBashArgument(Home)}/.credentials.yaml 2>/dev/null || true", 15000).Item2
                        WriteDistroTextFile(Distro.Name, Home & "/.credentials.yaml", UpsertCredentialRef(credentialsContent, "DEEPSEEK_API_KEY", Key))
                    End If
                    HomeCount += 1
                Catch ex As Exception
                    Logger.Warn(ex, $"写入 {Distro.Name} 内 {Home} 的默认上游失败", LogBehavior.ToastIfDebug)
                End Try
            Next
        End If

        ' The method throws only when not a single home could be written.
        If HomeCount = 0 Then Throw New Exception("没有可用的 DSH_HOME 可写入（WSL 未就绪且原生 home 不可写）。")
        Logger.Info($"[DshEntry] 默认上游已写入 {HomeCount} 个 home（原生 + WSL 全覆盖；{If(Url <> "", "baseURL", "")}{If(Key <> "", " +Key", "")}）", LogBehavior.None)
    End Sub

    ''' <summary>通用读文件辅助：本地，不存在或失败返回空。</summary>
    Private Function ReadTextIfExists(Path As String) As String
        Try
            If File.Exists(Path) Then Return File.ReadAllText(Path)
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>把文本写入发行版内部的 <paramref name="LinuxPath"/>：经 base64 + bash 单次落盘；失败时抛出异常。</summary>
    Public Sub WriteDistroTextFile(DistroName As String, LinuxPath As String, Content As String)
        ' Base64 carries the content through the shell unquoted, since its alphabet holds no
        ' characters bash treats specially. A non-zero exit code becomes an exception.
        Dim B64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(Content))
        Dim R = ModWsl.RunInDistroBash(DistroName, $"echo {B64} | base64 -d > {LinuxPath}", 15000)
        If R.Item1 <> 0 Then Throw New Exception($"写入 {LinuxPath} 失败（错误码 {R.Item1}）。")
    End Sub

    ''' <summary>settings.yaml 段落的最小增量覆盖：删掉所有同名顶层段，追加一个新的单段。其它段原样保留。</summary>
    Private Function UpsertYamlSection(Content As String, Section As String, BodyLines As List(Of String)) As String
        ' Every top-level section whose line starts with Section plus ":" is dropped, together
        ' with its body, and one fresh section is appended at the end. Example: "a:\n  x: 1\nb: 2"
        ' with Section "a" becomes "b: 2", then "a:", then the body lines.
        Dim Kept As New List(Of String)
        Dim Skipping = False
        For Each L In (Content.Replace(vbCrLf, vbLf)).Split(vbLf)
            ' Comment lines never count as top level, so a comment does not end a section that is
            ' being skipped; it is dropped along with it.
            Dim IsTopLevel = L.Length > 0 AndAlso Not L.StartsWith(" ") AndAlso Not L.StartsWith(vbTab) AndAlso Not L.TrimStart().StartsWith("#")
            If Skipping Then
                '跳过目标段的空行与子行；遇到下一个顶层段时停止跳过
                If L.Trim() = "" OrElse Not IsTopLevel Then Continue For
                Skipping = False
            End If
            If Not Skipping AndAlso IsTopLevel AndAlso L.StartsWith(Section & ":") Then
                '进入目标段：丢弃整段
                Skipping = True
                Continue For
            End If
            Kept.Add(L)
        Next
        '去掉末尾多余空行，追加目标段
        While Kept.Count > 0 AndAlso Kept(Kept.Count - 1).Trim() = "" : Kept.RemoveAt(Kept.Count - 1) : End While
        ' Trailing blank lines were trimmed first, so the appended section directly follows the
        ' last kept line.
        Kept.Add(Section & ":")
        Kept.AddRange(BodyLines)
        Return String.Join(vbLf, Kept) & vbLf
    End Function

    ''' <summary>把 <paramref name="Key"/>: "Value" upsert 到 .credentials.yaml 的 refs 段。
    ''' 不使用 YAML 解析器，做有界行级处理：无版本标签的旧扁平文件迁移为 version: 1 + refs 布局；
    ''' 有标签则在 refs 段原位 upsert，版本非 1 则拒绝。</summary>
    Private Function UpsertCredentialRef(Content As String, Key As String, Value As String) As String
        ' The name is validated before the content is touched; only names that dsh accepts are
        ' written.
        If Not IsValidCredentialRefName(Key) Then Throw New ArgumentException($"凭据引用名 {Key} 不符合 dsh 要求（ASCII 字母 / 数字 / 下划线，且不能以数字开头）。")
        ' Example: for key KEY, the value a"b becomes the line   KEY: "a\"b". Backslashes are
        ' doubled before quotes are escaped, so the two escapes do not interfere.
        Dim Bare = $"  {Key}: ""{Value.Replace("\", "\\").Replace("""", "\""")}"""
        ' A leading byte-order mark is removed, and CRLF or CR endings become LF before the line
        ' analysis.
        Dim Norm = (If(Content, "")).TrimStart(ChrW(&HFEFF)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).TrimEnd(vbLf)
        Dim Lines As New List(Of String)
        If Norm.Trim() <> "" Then Lines.AddRange(Norm.Split(vbLf))
        ' A version written as a quoted "1" or '1' is first passed to
        ' ModDshHome.ConvertCredentialsToVersionedLayout, and the upsert is retried on its result.
        If Lines.Any(Function(L) System.Text.RegularExpressions.Regex.IsMatch(L, "^version: *[""']1[""']")) Then
            Return UpsertCredentialRef(ModDshHome.ConvertCredentialsToVersionedLayout(Content), Key, Value)
        End If
        Dim VersionIdx = FindTopLevelLine(Lines, "version:")
        ' No top-level version line means the legacy flat layout, whose lines move under a new
        ' refs section with two-space indentation. Example: "A: x" plus key B becomes "version:
        ' 1", "refs:", "  A: x" and the quoted B line.
        If VersionIdx < 0 Then
            Dim NewLines As New List(Of String) From {"version: 1", "refs:"}
            Dim AssignedExisting As Boolean = False
            For Each Ln In Lines
                Dim Trimmed = Ln.Trim()
                ' Indented lines, YAML directives or document markers, and lines that are not a
                ' valid name with a value all abort the migration rather than rewrite content the
                ' line scan cannot interpret.
                If Ln.StartsWith(" ") OrElse Ln.StartsWith(vbTab) Then
                    Throw New Exception($"凭据文件 .credentials.yaml 含有缩进内容，不是启动器能安全迁移的旧扁平布局，请先备份并手动整理该文件。")
                ElseIf Trimmed.StartsWith("%") OrElse Trimmed.StartsWith("---") OrElse Trimmed.StartsWith("...") Then
                    Throw New Exception("凭据文件 .credentials.yaml 含有 YAML 指令行，不是启动器能安全迁移的旧扁平布局，请先备份并手动整理该文件。")
                ElseIf Trimmed = "" OrElse Trimmed.StartsWith("#") Then
                    NewLines.Add(If(Ln = "", "", "  " & Ln))
                Else
                    Dim ColonIdx = Ln.IndexOf(":"c)
                    Dim ExistingKey = (If(ColonIdx < 0, Ln, Ln.Substring(0, ColonIdx))).Trim()
                    Dim ExistingVal = (If(ColonIdx < 0, "", Ln.Substring(ColonIdx + 1))).Trim()
                    If Not IsValidCredentialRefName(ExistingKey) OrElse ExistingVal = "" Then
                        Throw New Exception($"凭据文件 .credentials.yaml 里有一行启动器无法识别：{Trimmed}。" & vbCrLf & "请先备份该文件，再把它改成 refs: 段下的「引用名: ""值""」形式（引用名只能用字母、数字、下划线）。")
                    End If
                    ' The first line for the same key is replaced by the new value in its
                    ' position; later duplicates of that key are dropped.
                    If ExistingKey = Key Then
                        If Not AssignedExisting Then
                            NewLines.Add(Bare)
                            AssignedExisting = True
                        End If
                    Else
                        NewLines.Add("  " & Ln)
                    End If
                End If
            Next
            If Not AssignedExisting Then NewLines.Add(Bare)
            Return String.Join(vbLf, NewLines) & vbLf
        End If
        Dim VerColon = Lines(VersionIdx).IndexOf(":"c)
        ' Only a version value of exactly 1 is accepted; anything else throws without changing the
        ' file.
        If VerColon < 0 OrElse Lines(VersionIdx).Substring(VerColon + 1).Trim() <> "1" Then
            Throw New Exception("凭据文件 .credentials.yaml 声明的版本不是 1（当前 dsh 只认 version: 1），请先备份并手动检查该文件。")
        End If
        Dim RefsIdx = FindTopLevelLine(Lines, "refs:")
        If RefsIdx < 0 Then
            ' A versioned file without refs gets the section inserted right after the version
            ' line, holding only the new entry.
            Lines.Insert(VersionIdx + 1, "refs:") : Lines.Insert(VersionIdx + 2, Bare)
        Else
            '在 refs 段范围内 upsert（到下一顶层键止）
            Dim RefsEnd = Lines.Count
            ' The refs body ends at the next unindented non-comment line; comment lines at column
            ' 0 stay inside it.
            For i = RefsIdx + 1 To Lines.Count - 1
                Dim RefLine = Lines(i)
                If RefLine.Length > 0 AndAlso Not RefLine.StartsWith(" ") AndAlso Not RefLine.StartsWith(vbTab) AndAlso Not RefLine.TrimStart().StartsWith("#") Then
                    RefsEnd = i : Exit For
                End If
            Next
            For i = RefsIdx + 1 To RefsEnd - 1
                ' An existing entry is replaced in place and the method returns at once; otherwise
                ' the new entry becomes the first line under refs.
                If Lines(i).TrimStart().StartsWith(Key & ":") Then Lines(i) = Bare : Return String.Join(vbLf, Lines) & vbLf
            Next
            Lines.Insert(RefsIdx + 1, Bare)
        End If
        Return String.Join(vbLf, Lines) & vbLf
    End Function

    ''' <summary>
    ''' Returns the index of the first unindented line that starts with Prefix, or -1; indented
    ''' lines inside sections never match.
    ''' </summary>
    Private Function FindTopLevelLine(Lines As List(Of String), Prefix As String) As Integer
        For i = 0 To Lines.Count - 1
            Dim Ln = Lines(i)
            If Ln.Length > 0 AndAlso Not Ln.StartsWith(" ") AndAlso Not Ln.StartsWith(vbTab) AndAlso Ln.StartsWith(Prefix) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>校验凭据引用名：ASCII 字母或下划线开头，其余为 ASCII 字母、数字、下划线。</summary>
    Private Function IsValidCredentialRefName(RefName As String) As Boolean
        ' Example: "_A1" and "KEY_2" are valid, while "2KEY", "KEY-2" and "" are not. Only the
        ' explicit ASCII ranges pass, so non-ASCII letters are rejected.
        If RefName = "" Then Return False
        If Not IsAsciiLetter(RefName(0)) AndAlso RefName(0) <> "_"c Then Return False
        For Each ch In RefName
            If Not IsAsciiLetter(ch) AndAlso (ch < "0"c OrElse ch > "9"c) AndAlso ch <> "_"c Then Return False
        Next
        Return True
    End Function

    Private Function IsAsciiLetter(c As Char) As Boolean
        Return (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c)
    End Function

    ''' <summary>注销指定条目的全部元数据记录。</summary>
    Public Sub RemoveEntryMeta(EntryKey As String)
        If String.IsNullOrWhiteSpace(EntryKey) Then Exit Sub
        EntryKey = NormalizeEntryKey(EntryKey)
        Try
            Dim Store = LoadMetaStore()
            ' An absent key returns without saving or clearing the cache.
            If Store(EntryKey) Is Nothing Then Exit Sub
            Store.Remove(EntryKey)
            SaveMetaStore(Store)
            InvalidateDshEntries()
        Catch ex As Exception
            Logger.Warn(ex, $"注销条目元数据失败：{EntryKey}", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>写入条目绑定的 dsh 版本号（安装成功时调用）。</summary>
    Public Sub SaveEntryBaseVer(EntryKey As String, BaseVer As String)
        ' An empty or Nothing version is stored as "", which BuildEntries treats as unset and
        ' replaces with the directory name.
        SaveEntryMeta(EntryKey, Nothing, Nothing, Nothing, Nothing, If(BaseVer, "").Trim())
        InvalidateDshEntries()
    End Sub

    ''' <summary>读取条目持久化的 dsh 版本号（未锁定则 ""）。</summary>
    Public Function GetEntryBaseVer(EntryKey As String) As String
        Return GetEntryMeta(EntryKey).BaseVer
    End Function

    ''' <summary>校验"新建实例"的条目名：非空、首尾无空格、不含文件名非法字符、不以点开头、不超过 64 字符。合法返回 ""，不合法返回具体原因。</summary>
    Public Function ValidateInstanceName(Name As String) As String
        ' Rules are checked in order, and the message of the first failing rule is returned.
        ' Comparing with Trim rejects leading or trailing whitespace, while spaces inside the name
        ' are allowed.
        If String.IsNullOrWhiteSpace(Name) Then Return "名字不能为空。"
        If Name <> Name.Trim() Then Return "名字首尾不能有空格。"
        If Name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return "名字不能包含 \ / : * ? "" < > | 这些字符。"
        If Name.StartsWith(".") Then Return "名字不能以点开头。"
        If Name.Length > 64 Then Return "名字太长了（最多 64 个字符）。"
        Return ""
    End Function

    ''' <summary>获取条目 alias。</summary>
    Public Function GetEntryAlias(EntryKey As String) As String
        Return GetEntryMeta(EntryKey).AliasText
    End Function

    ''' <summary>设置条目 alias。</summary>
    Public Sub SetEntryAlias(EntryKey As String, AliasText As String)
        ' An alias that is blank after trimming removes the alias property, so Display returns to
        ' its fallback.
        SaveEntryMeta(EntryKey, Nothing, If(AliasText, "").Trim(), Nothing, Nothing)
        InvalidateDshEntries()
    End Sub

    ''' <summary>设置条目的自定义上游（baseURL + Key），不立即写库，由 ApplyEntryUpstream 落地。</summary>
    Public Sub SetEntryUpstream(EntryKey As String, Url As String, Key As String)
        ' Both values are written every time. Empty strings clear them, which makes UpstreamSet
        ' false and lets ApplyEntryUpstream remove the managed blocks.
        SaveEntryMeta(EntryKey, Nothing, Nothing, Nothing, Nothing, Nothing, If(Url, "").Trim(), If(Key, "").Trim())
        InvalidateDshEntries()
    End Sub

    ''' <summary>把条目的自定义上游配置写入该版本 profile 的 cordis.patch.yml；已有整合包提供的 llm-deepseek 时保持原样并拒绝自定义。</summary>
    Public Sub ApplyEntryUpstream(Entry As DshEntry)
        ' Entries without a profile, such as dist entries, are skipped.
        If Entry Is Nothing OrElse String.IsNullOrWhiteSpace(Entry.Profile) Then Exit Sub
        Dim Meta = GetEntryMeta(Entry.EntryKey)
        ' Example: profile "my-pack" gives the ref name "DSHL_KEY_MY_PACK"; every character that
        ' is not an ASCII letter or digit becomes "_".
        Dim WsKeyEnv = "DSHL_KEY_" & String.Concat(Entry.Profile.ToUpperInvariant().Select(Function(c) If(Char.IsAsciiLetterOrDigit(c), c, "_"c)))

        Dim IsWin = IsWinRuntimeMode()
        ' Read failures leave OldText empty, so the file is then rebuilt from the managed block
        ' alone.
        Dim OldText As String = ""
        Try
            If IsWin Then
                Dim PatchPath = Path.Combine(ModDshHome.DshProfileDirForNative(Entry.Profile), "cordis.patch.yml")
                If File.Exists(PatchPath) Then OldText = File.ReadAllText(PatchPath)
            Else
                Dim Distro = ModWsl.SelectedDistro
                If Distro Is Nothing Then Exit Sub
                OldText = ModWsl.RunInDistroBash(Distro.Name, "cat " & ModDshHome.DshProfileDirForBashExpr(Entry.Profile) & "/cordis.patch.yml 2>/dev/null || true", 15000).Item2
            End If
        Catch ex As Exception
            Logger.Warn(ex, $"读取 {Entry.Profile} 的 cordis.patch.yml 失败，按空处理", LogBehavior.ToastIfDebug)
        End Try

        Dim HasCustomUpstream = Not String.IsNullOrWhiteSpace(Meta.UpstreamUrl & Meta.UpstreamKey)
        ' AndAlso binds tighter than OrElse, so this is true when either upstream block exists
        ' without the managed marker; such a block is treated as pack-provided and the file is
        ' left alone.
        Dim HasPackUpstream = PatchBlockExists(OldText, "llm-deepseek") AndAlso Not IsPatchBlockManaged(OldText, "llm-deepseek") OrElse
            PatchBlockExists(OldText, "llm-deepseek-api-key") AndAlso Not IsPatchBlockManaged(OldText, "llm-deepseek-api-key")
        If HasPackUpstream Then
            Logger.Warn($"[DshEntry] {Entry.Profile} 的 cordis.patch.yml 自带 llm-deepseek 配置（整合包提供），保持原样不动", LogBehavior.ToastIfDebug)
            If HasCustomUpstream Then RunInUi(
                Sub() ModMain.Hint($"「{Entry.Display}」自带上游配置（整合包提供），已按整合包优先；在这里设置的自定义上游对该版本不生效。", ModMain.HintType.Blue, True))
            Exit Sub
        End If

        ' The provider is probed only when a custom upstream is set. When clearing, the fixed id
        ' is never used, because both ids are removed anyway.
        Dim Provider = If(HasCustomUpstream, EntryUpstreamProvider(Entry), "llm-deepseek")
        Dim NewText As String
        If HasCustomUpstream Then
            Dim Content As New List(Of String)
            If Not String.IsNullOrWhiteSpace(Meta.UpstreamUrl) Then Content.Add("baseURL: " & JsonConvert.SerializeObject(NormalizeUpstreamUrlForDsh(Meta.UpstreamUrl, Provider = "llm-deepseek-api-key")))
            If Not String.IsNullOrWhiteSpace(Meta.UpstreamKey) Then Content.Add("apiKeyEnv: " & WsKeyEnv)
            ' Only the block for the detected provider is kept, and a managed block under the
            ' other id is removed, so at most one managed upstream block remains. With both fields
            ' set, it holds baseURL and apiKeyEnv set to the derived ref name.
            NewText = UpsertPatchBlock(RemovePatchBlock(OldText, If(Provider = "llm-deepseek", "llm-deepseek-api-key", "llm-deepseek")), Provider, Content)
        Else
            ' Clearing removes only managed blocks; RemovePatchBlock returns unmanaged ones
            ' untouched.
            NewText = RemovePatchBlock(RemovePatchBlock(OldText, "llm-deepseek"), "llm-deepseek-api-key")
        End If

        ' An unchanged patch is not rewritten, except when a key is set: the key lives in
        ' .credentials.yaml and may have changed while the patch text did not.
        If NewText = OldText AndAlso Not (HasCustomUpstream AndAlso Not String.IsNullOrWhiteSpace(Meta.UpstreamKey)) Then Exit Sub
        Try
            If IsWin Then
                File.WriteAllText(Path.Combine(ModDshHome.DshProfileDirForNative(Entry.Profile), "cordis.patch.yml"), NewText, New UTF8Encoding(False))
                If HasCustomUpstream AndAlso Not String.IsNullOrWhiteSpace(Meta.UpstreamKey) Then
                    ' The key is stored, under the derived ref name that apiKeyEnv points to, in
                    ' the home that owns this profile; the patch itself holds only the name.
                    Dim CredentialsPath = Path.Combine(ModDshHome.DshHomeForProfileNative(Entry.Profile), ".credentials.yaml")
                    File.WriteAllText(CredentialsPath, UpsertCredentialRef(ReadTextIfExists(CredentialsPath), WsKeyEnv, Meta.UpstreamKey), New UTF8Encoding(False))
                End If
            Else
                Dim Distro = ModWsl.SelectedDistro
                Dim CredentialsPath = ModDshHome.DshHomeForProfileBashExpr(Entry.Profile) & "/.credentials.yaml"
                WriteDistroTextFile(Distro.Name, ModDshHome.DshProfileDirForBashExpr(Entry.Profile) & "/cordis.patch.yml", NewText)
                If HasCustomUpstream AndAlso Not String.IsNullOrWhiteSpace(Meta.UpstreamKey) Then
                    Dim CredentialsContent = ModWsl.RunInDistroBash(Distro.Name, $"cat {CredentialsPath} 2>/dev/null || true", 15000).Item2
                    WriteDistroTextFile(Distro.Name, CredentialsPath, UpsertCredentialRef(CredentialsContent, WsKeyEnv, Meta.UpstreamKey))
                End If
            End If
            Logger.Info($"[DshEntry] 已{If(HasCustomUpstream, "应用", "清除")} {Entry.Profile} 的自定义上游配置", LogBehavior.None)
        Catch ex As Exception
            Throw New Exception($"写入自定义上游配置失败：{ex.Message}")
        End Try
    End Sub

#End Region

#Region "cordis.patch.yml 块状 upsert"
    '把自定义上游作为一个以 "# DSHL-MANAGED" 标记的 patches 块写入 cordis.patch.yml，
    '块内只放上游字段（baseURL/apiKeyEnv），整合包块与注释一律原样保留。
    '托管块全部删完时整文件落档为 "[]"。

    Private Const PatchManagedMark As String = "# DSHL-MANAGED"

    ''' <summary>判断一行是否为 patches 列表的顶层条目行（"- " 打头或裸 "-"）。</summary>
    Private Function IsPatchTopLevelEntry(Line As String) As Boolean
        ' Only unindented dash lines count, so nested list items under config never start a new
        ' block.
        Return Line.StartsWith("- ") OrElse Line.Trim = "-"
    End Function

    ''' <summary>在 patches 列表行集合中找到 id 为 BlockId 的块，返回（id 行下标, 下一个顶层条目行下标）；
    ''' 找不到返回 (-1, -1)。</summary>
    Private Function FindPatchBlock(Lines As List(Of String), BlockId As String) As (Start As Integer, [End] As Integer)
        ' The id must appear on the entry line itself, exactly as "- id: X" after trimming; a
        ' block whose id sits on a later indented line is not found here.
        Dim Target = "- " & "id: " & BlockId
        Dim IdLine = -1
        For i = 0 To Lines.Count - 1
            If Lines(i).Trim = Target Then
                IdLine = i
                Exit For
            End If
        Next
        If IdLine < 0 Then Return (-1, -1)
        ' The block runs up to the line before the next top-level entry, or to the end of the
        ' text.
        Dim [End] = Lines.Count
        For i = IdLine + 1 To Lines.Count - 1
            If IsPatchTopLevelEntry(Lines(i)) Then
                [End] = i
                Exit For
            End If
        Next
        Return (IdLine, [End])
    End Function

    ''' <summary>cordis.patch.yml 中是否存在 id 为 BlockId 的块。</summary>
    Public Function PatchBlockExists(Text As String, BlockId As String) As Boolean
        Return FindPatchBlock(NormalizePatchLines(Text), BlockId).Start >= 0
    End Function

    ''' <summary>指定 id 的块是否为启动器托管（上方紧邻 "# DSHL-MANAGED" 标记）。</summary>
    Public Function IsPatchBlockManaged(Text As String, BlockId As String) As Boolean
        ' Blank lines between the marker and the entry are allowed; any other line in between,
        ' including a different comment, makes the block unmanaged.
        Dim Lines = NormalizePatchLines(Text)
        Dim Block = FindPatchBlock(Lines, BlockId)
        If Block.Start < 0 Then Return False
        Dim i = Block.Start - 1
        While i >= 0 AndAlso Lines(i).Trim = ""
            i -= 1
        End While
        Return i >= 0 AndAlso Lines(i).Trim = PatchManagedMark
    End Function

    ''' <summary>把文本拆成行（去掉 \r），Nothing 视为空文本。</summary>
    Private Function NormalizePatchLines(Text As String) As List(Of String)
        ' Splitting keeps empty strings, so Nothing or "" gives a list with one empty line.
        Return If(Text, "").Replace(vbCr, "").Split({vbLf}, StringSplitOptions.None).ToList()
    End Function

    ''' <summary>把 BlockId 的 patch 块作为 "# DSHL-MANAGED" 标记块 upsert 进 cordis.patch.yml，
    ''' config 下各项为 ConfigLines。旧文本只有空行或 "[]" 时整文件只含新块；
    ''' 已有同 id 块时整体替换进原位（紧邻的旧标记一并覆盖），不存在则追加到末尾。</summary>
    Private Function UpsertPatchBlock(OldText As String, BlockId As String, ConfigLines As List(Of String)) As String
        ' Example: id "llm-deepseek" with the single config line baseURL: "u" yields "#
        ' DSHL-MANAGED", "- id: llm-deepseek", "  config:" and "    baseURL: \"u\"".
        Dim NewMarkedBlock As New List(Of String) From {PatchManagedMark, "- " & "id: " & BlockId, "  " & "config:"}
        For Each Line In ConfigLines
            NewMarkedBlock.Add("    " & Line)
        Next

        Dim OldLines = NormalizePatchLines(OldText)
        ' A file holding only blank lines or the empty list "[]" is replaced outright, since a
        ' block appended after "[]" would not form one YAML list.
        If Not OldLines.Any(Function(Line) Line.Trim <> "" AndAlso Line.Trim <> "[]") Then
            Return String.Join(vbLf, NewMarkedBlock) & vbLf
        End If

        Dim Block = FindPatchBlock(OldLines, BlockId)
        If Block.Start < 0 Then
            While OldLines.Count > 0 AndAlso OldLines(OldLines.Count - 1).Trim = ""
                OldLines.RemoveAt(OldLines.Count - 1)
            End While
            OldLines.AddRange(NewMarkedBlock)
            Return String.Join(vbLf, OldLines) & vbLf
        End If

        ' Replacement starts at the marker above the existing block when there is one, so the old
        ' marker does not stay above the new one.
        Dim start = Block.Start
        Dim j = Block.Start - 1
        While j >= 0 AndAlso OldLines(j).Trim = ""
            j -= 1
        End While
        If j >= 0 AndAlso OldLines(j).Trim = PatchManagedMark Then start = j

        Dim almost As New List(Of String)
        almost.AddRange(OldLines.Take(start))
        almost.AddRange(NewMarkedBlock)
        almost.AddRange(OldLines.Skip(Block.End))
        Return String.Join(vbLf, almost)
    End Function

    ''' <summary>把 BlockId 的 patch 块从 cordis.patch.yml 摘除，连带其上方紧邻的 "# DSHL-MANAGED"
    ''' 标记一并摘除；不是启动器托管的块原样保留（返回原文本）。</summary>
    Private Function RemovePatchBlock(OldText As String, BlockId As String) As String
        ' An unmanaged block, or a missing one, returns the original text unchanged.
        If Not IsPatchBlockManaged(OldText, BlockId) Then Return OldText
        Dim OldLines = NormalizePatchLines(OldText)
        Dim Block = FindPatchBlock(OldLines, BlockId)
        If Block.Start < 0 Then Return OldText
        Dim start = Block.Start
        Dim j = Block.Start - 1
        While j >= 0 AndAlso OldLines(j).Trim = ""
            j -= 1
        End While
        If j >= 0 AndAlso OldLines(j).Trim = PatchManagedMark Then start = j

        Dim Almost = OldLines.Take(start).ToList()
        Almost.AddRange(OldLines.Skip(Block.End))
        While Almost.Count > 0 AndAlso Almost(Almost.Count - 1).Trim = ""
            Almost.RemoveAt(Almost.Count - 1)
        End While
        ' With nothing left, the file becomes "[]", an empty YAML list, so it stays a valid patch
        ' list.
        If Not Almost.Any(Function(Line) Line.Trim <> "") Then Return "[]" & vbLf
        Return String.Join(vbLf, Almost) & vbLf
    End Function

    ''' <summary>整合包更新时三方合并 cordis.patch.yml：<paramref name="OursText"/> 是当前本地文件，
    ''' <paramref name="TheirsText"/> 是新版整合包的文件，<paramref name="BaseText"/> 是旧版整合包的文件（可为 Nothing）。
    ''' 块按 id（无 id 块以正文作键）配对：按 theirs 顺序逐块决定，启动器托管或本地改过的块保留 ours，否则采用 theirs；
    ''' theirs 新增的块加入，本地已删除的块不再加回；随后追加 theirs 没有、但为托管或本地改过的 ours 块。
    ''' 结果无实质内容时收敛为 "[]\n"。</summary>
    Public Function MergePatchForPackUpdate(BaseText As String, OursText As String, TheirsText As String) As String
        ' Example: base has block A with body v1, ours has A edited to v2, and theirs has A with
        ' v3. Ours differs from base, so v2 is kept; had ours still matched v1, theirs' v3 would
        ' be taken.
        Dim Result As String
        Dim Ours = SplitPatchBlocks(OursText)
        Dim Theirs = SplitPatchBlocks(TheirsText)
        Dim Base = If(BaseText Is Nothing, Nothing, SplitPatchBlocks(BaseText))
        ' For duplicate keys, the first block is used in lookups.
        Dim OursByKey = Ours.GroupBy(Function(Entry) Entry.Key).ToDictionary(Function(Group) Group.Key, Function(Group) Group.First().Value)
        Dim BaseByKey = Base?.GroupBy(Function(Entry) Entry.Key).ToDictionary(Function(Group) Group.Key, Function(Group) Group.First().Value)
        Dim TheirsBlocks = New HashSet(Of String)(Theirs.Select(Function(Entry) Entry.Key))
        ' 启动器自行管理的上游块 id
        Dim PclIndependent = Function(Id As String) Id = "llm-deepseek" OrElse Id = "llm-deepseek-api-key"
        ' True when ours holds a managed block under either upstream id.
        Dim OursIsManaged = Ours.Any(Function(Entry) PclIndependent(Entry.Key) AndAlso PatchBlockIsManaged(Entry.Value))

        Dim Merged As New List(Of String)
        ' 按 theirs 顺序逐块决定采用 ours 还是 theirs
        For Each Entry In Theirs
            Dim OursEntry As List(Of String) = Nothing

            ' ours 已有托管的上游块时，跳过 ours 没有的非托管上游块
            If OursIsManaged AndAlso PclIndependent(Entry.Key) AndAlso Not OursByKey.ContainsKey(Entry.Key) AndAlso Not PatchBlockIsManaged(Entry.Value) Then Continue For

            ' A block that ours lacks is added only when base also lacks it, so blocks deleted
            ' locally stay deleted.
            If OursByKey.TryGetValue(Entry.Key, OursEntry) Then
                Dim useOurs As Boolean = False
                ' Without base text there is nothing to detect edits against, so unmanaged ours
                ' blocks then give way to theirs.
                If PatchBlockIsManaged(OursEntry) Then
                    useOurs = True
                ElseIf BaseByKey IsNot Nothing Then ' 自定义手改检查
                    Dim OursBase As List(Of String) = Nothing
                    ' Ours is kept when base lacks the key, meaning the block was added locally,
                    ' or when its body differs from base.
                    useOurs = Not BaseByKey.TryGetValue(Entry.Key, OursBase) OrElse Not PatchBlockSame(OursEntry, OursBase)
                End If
                Merged.AddRange(If(useOurs, OursEntry, Entry.Value))
            ElseIf BaseByKey Is Nothing OrElse Not BaseByKey.ContainsKey(Entry.Key) Then
                ' ours 没有、基底也没有：theirs 新增的块
                Merged.AddRange(Entry.Value)
            End If
        Next

        ' ours 拥有的未匹配块
        For Each Entry In Ours
            ' Blocks that only ours has are appended after all of theirs' blocks, in ours order.
            If TheirsBlocks.Contains(Entry.Key) Then Continue For

            Dim Managed As Boolean = PatchBlockIsManaged(Entry.Value)

            ' Managed blocks are kept. Unmanaged upstream-id blocks are kept when there is no base
            ' text, when base lacks them, or when they differ from base. Every other unmatched
            ' unmanaged block is dropped.
            If Not Managed AndAlso PclIndependent(Entry.Key) Then ' 自定义手改检查
                Dim BaseEntry As List(Of String) = Nothing
                Managed = BaseByKey Is Nothing OrElse Not BaseByKey.TryGetValue(Entry.Key, BaseEntry) OrElse Not PatchBlockSame(Entry.Value, BaseEntry)
            End If

            ' 非托管且未被本地修改的块不再保留
            If Not Managed Then Continue For

            Merged.AddRange(Entry.Value)
        Next

        ' Trailing blank lines are trimmed; if only comments and blank lines remain, the result
        ' collapses to "[]" with a newline.
        While Merged.Count > 0 AndAlso Merged(Merged.Count - 1).Trim = "" : Merged.RemoveAt(Merged.Count - 1) : End While
        Result = If(Merged.Any(Function(Line) Not Line.TrimStart().StartsWith("#") AndAlso Line.Trim() <> ""), String.Join(vbLf, Merged) & vbLf, "[]" & vbLf)

        Return Result
    End Function

    ''' <summary>把 patch 文本按 patches 顶层条目（"- " 打头）分块，块内带上方紧邻的注释行与块正文，顺序保留。
    ''' 每个元素：Key = 块 id（无 id 则为 "#" & 正文），Value = 块的行。</summary>
    Private Function SplitPatchBlocks(Text As String) As List(Of KeyValuePair(Of String, List(Of String)))
        ' Blank lines and column-0 comments are buffered. At the next top-level entry, the buffer
        ' minus its leading blanks becomes the head of that block, which is how a managed marker
        ' stays with the block below it.
        Dim Result As New List(Of KeyValuePair(Of String, List(Of String)))
        Dim Current As List(Of String) = Nothing
        Dim CommentBuffer As New List(Of String)

        For Each Line In NormalizePatchLines(Text)
            If IsPatchTopLevelEntry(Line) Then
                Current = New List(Of String)(CommentBuffer.SkipWhile(Function(x) x.Trim = ""))
                CommentBuffer.Clear()

                Current.Add(Line)
                ' Keys are filled in after the loop, once each block's lines are complete.
                Result.Add(New KeyValuePair(Of String, List(Of String))("", Current))
            ElseIf Line.Trim = "" OrElse Line.StartsWith("#") Then
                CommentBuffer.Add(Line)
            ElseIf Current IsNot Nothing Then
                ' A buffered comment between body lines is flushed into the current block when
                ' another body line follows. Indented comments start with spaces, so they count as
                ' body lines, and lines still buffered after the last body line join no block.
                Current.AddRange(CommentBuffer)
                CommentBuffer.Clear()
                Current.Add(Line)
            Else
                ' 第一个条目之前的非注释行（如 "[]"）连同其上的注释一并丢弃
                CommentBuffer.Clear()
            End If
        Next

        For i = 0 To Result.Count - 1
            ' 按块内容取 id 作为键
            Result(i) = New KeyValuePair(Of String, List(Of String))(PatchBlockId(Result(i).Value), Result(i).Value)
        Next

        Return Result
    End Function

    ''' <summary>给块取 id：条目行上的 "- id: x"，或两格缩进的 "  id: x"；
    ''' 没有则取 "#" & 正文。</summary>
    Private Function PatchBlockId(Lines As List(Of String)) As String
        ' Example: "- id: 'abc'" gives abc, and "- name: x" followed by "  id: abc" gives abc
        ' through the second pass. A block with neither gets "#" plus its body, so identical
        ' unnamed blocks share one key.
        For Each Line In Lines
            Dim Trimmed = Line.Trim()
            ' The first pass stops after the entry line, so leading comment lines are checked
            ' there and body lines are left to the second pass.
            If Trimmed.StartsWith("- ") Then Trimmed = Trimmed.Substring(2).Trim()
            If Trimmed.StartsWith("id:") Then Return Trimmed.Substring(3).Trim().Trim("'"c, """"c)
            If IsPatchTopLevelEntry(Line) Then Exit For
        Next
        For Each Line In Lines
            If Line.StartsWith("  id:") Then Return Line.Substring(5).Trim().Trim("'"c, """"c)
        Next
        ' 无 id 的块以正文作键
        Return "#" & PatchBlockBody(Lines)
    End Function

    ''' <summary>把块中非空、非托管标记的行去尾空白后拼接，用于比较与作键。</summary>
    Private Function PatchBlockBody(Lines As List(Of String)) As String
        ' Blank lines, marker lines and trailing spaces are ignored, so adding or removing the
        ' marker or changing spacing does not count as an edit in PatchBlockSame.
        Return String.Join(vbLf, Lines.Where(Function(Line) Line.Trim <> "" AndAlso Line.Trim <> PatchManagedMark).Select(Function(Line) Line.TrimEnd()))
    End Function

    Private Function PatchBlockSame(A As List(Of String), B As List(Of String)) As Boolean
        Return PatchBlockBody(A) = PatchBlockBody(B)
    End Function

    ''' <summary>块是否为启动器托管（含 "# DSHL-MANAGED" 标记行）。</summary>
    Private Function PatchBlockIsManaged(Lines As List(Of String)) As Boolean
        ' A marker line anywhere in the block counts. IsPatchBlockManaged, which works on whole
        ' text, instead requires the marker directly above the entry.
        Return Lines.Any(Function(Line) Line.Trim = PatchManagedMark)
    End Function

#End Region

#Region "条目元数据查找"

    ''' <summary>绑定整合导入的环境到新条目或更新已有条目的元数据；<paramref name="PackVersion"/> 记入条目，
    ''' 使整合包库"有新版"角标无需读清单。</summary>
    Public Sub BindPackEntry(Profile As String, PackName As String, VersionDir As String, Optional PackVersion As String = Nothing)
        ' SaveEntryMeta scopes the bare "pack:" key, which matches the key BuildEntries builds for
        ' this profile. Nothing for PackVersion leaves any stored version untouched.
        SaveEntryMeta($"pack:{Profile}", Profile, Nothing, PackName, VersionDir, Nothing, Nothing, Nothing, PackVersion)
    End Sub

    ''' <summary>防重入守卫：每条目最多补读一次（无论成败）。</summary>
    Private ReadOnly BackfillTried As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>整合包版本号补读：条目元数据无记录时，读 profile 下的 manifest 取 version，
    ''' 读到就写入条目元数据。没有清单或无 version 字段则返回 ""。</summary>
    ''' <remarks>每条目仅尝试一次。</remarks>
    Private Function BackfillPackVersion(EntryKey As String, Profile As String) As String
        ' The normalized key is recorded before reading and the set is never cleared, so each
        ' entry is tried at most once per process, whether the read fails or finds nothing. Only
        ' the Add is locked; the read runs outside the lock.
        SyncLock BackfillTried
            If Not BackfillTried.Add(NormalizeEntryKey(EntryKey)) Then Return ""
        End SyncLock
        Try
            Dim ManifestPath = ""
            If IsWinRuntimeMode() Then
                ManifestPath = Path.Combine(ModDshHome.DshProfileDirForNative(Profile), ".dshl-manifest.json")
            Else
                Dim Distro = ModWsl.SelectedDistro
                If Distro Is Nothing Then Return ""
                '从 Windows 侧直接访问发行版内的 profile 目录
                ManifestPath = Path.Combine(ModDshHome.DshProfileDirForAccess(Profile, Distro.Name), ".dshl-manifest.json")
            End If
            If Not File.Exists(ManifestPath) Then Return ""
            Dim Version = (If(JObject.Parse(File.ReadAllText(ManifestPath))("version")?.ToString(), "")).Trim()
            ' Once the version is saved, later builds read it from metadata and no longer call
            ' this method for that entry.
            If Version <> "" Then SaveEntryMeta(EntryKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Version)
            Return Version
        Catch ex As Exception
            Logger.Warn(ex, $"补读 {Profile} 的整合包版本失败", LogBehavior.ToastIfDebug)
            Return ""
        End Try
    End Function

#End Region

End Module
