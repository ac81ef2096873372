' Resolves where the dsh homes live as Windows native paths, as bash paths inside a WSL distro,
' and as UNC paths that reach into that distro. It chooses between a shared home, an independent
' home and per-profile pack homes according to the stored DshHomeMode setting. Profile helpers
' check for marker files or directories to decide whether a profile runs from its pack home or
' from the normal home. On a mode change the migration routine moves profile directories, the
' shared node_modules and credential files between homes, then invalidates dsh entries. The
' credential helpers read the installed parser source to choose the flat or version-1 layout, back
' up the credentials file, then rewrite it.
Imports MeloongCore
Imports MeloongCore.Extensions

Public Module ModDshHome

#Region "DSH_HOME 根目录（原生路径）"

    ''' <summary>
    ''' 隔离模式：普通 home 使用 %USERPROFILE%\.dsh-dshl，不读写普通版本的
    ''' 凭据 / 设置 / skill / 全局 node_modules。启动器自身的主题、语言、
    ''' 背景图等设置不会被隔离，那是两个版本共享的。
    ''' </summary>
    Public Enum DshHomeModes
        Common = 0
        Independent = 1
    End Enum

    Public Function GetDshHomeMode() As DshHomeModes
        Try
            ' Any stored value other than 1 reads as Common, and so does any exception while
            ' reading, so Common is the fallback mode.
            Return If(Settings.Get(Of Integer)("DshHomeMode", Nothing) = 1, DshHomeModes.Independent, DshHomeModes.Common)
        Catch
            Return DshHomeModes.Common
        End Try
    End Function

    Public Sub SetDshHomeMode(Mode As DshHomeModes)
        ' The enum is stored as its integer so the comparison with 1 in GetDshHomeMode round-trips
        ' Independent.
        Settings.Set("DshHomeMode", CInt(Mode), Nothing)
    End Sub

    ''' <summary>
    ''' Nothing means not yet resolved; once filled it is never reset in this module, so a later
    ''' change to DSH_HOME in the process is not seen.
    ''' </summary>
    Private SharedHomeNativeCache As String = Nothing

    ''' <summary>
    ''' 解析系统环境变量 DSH_HOME（只接受绝对路径），结果会被缓存；未设置或无法解析时使用 %USERPROFILE%\.dsh。
    ''' </summary>
    Public Function SharedHomeNative() As String
        If SharedHomeNativeCache IsNot Nothing Then Return SharedHomeNativeCache
        Dim homeNative As String = Nothing
        Try
            ' A missing variable becomes "" before trimming, and a relative value such as
            ' "tools\home" fails IsPathRooted, so both fall through to the default.
            Dim homeEnv As String = If(Environment.GetEnvironmentVariable("DSH_HOME"), "").Trim()
            If homeEnv <> "" AndAlso IO.Path.IsPathRooted(homeEnv) Then
                ' GetFullPath normalizes, for example "D:\a\..\home" to "D:\home"; if it throws,
                ' the Catch clears the value so the default is used.
                homeNative = IO.Path.GetFullPath(homeEnv)
                Logger.Info($"[DshHome] 检测到系统 DSH_HOME，共享 home 使用：{homeNative}")
            End If
        Catch ex As Exception
            Logger.Warn(ex, "[DshHome] 系统 DSH_HOME 值无法解析，共享 home 回退默认位置", LogBehavior.ToastIfDebug)
            homeNative = Nothing
        End Try
        If homeNative Is Nothing Then homeNative = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".dsh")
        SharedHomeNativeCache = homeNative
        Return homeNative
    End Function

    ''' <summary>
    ''' 普通版本在隔离模式下使用的 home（Windows 侧）。
    ''' </summary>
    Private Function StandaloneHomeNative() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".dsh-dshl")
    End Function

    ''' <summary>
    ''' 整合包/dev 预设的真实运行 home 共用根目录。每个 profile 名再追加一层：
    ''' <c>.dsh-packs/&lt;profile&gt;/</c>。
    ''' </summary>
    Public Function PackHomeRootNative() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".dsh-packs")
    End Function

    '''<summary>获取 Windows 侧某个整合包或 dev 预设的运行 home。</summary>
    Public Function PackHomeNative(Profile As String) As String
        Return IO.Path.Combine(PackHomeRootNative(), Profile)
    End Function

    ''' <summary>
    ''' Windows 侧普通版本使用的 home：隔离模式下为独立 home，否则为跟随系统 DSH_HOME 的共享 home。
    ''' </summary>
    Public Function NormalHomeNative() As String
        ' The mode is read on every call, so a mode switch takes effect at once; only the shared
        ' path itself is cached.
        Return If(GetDshHomeMode() = DshHomeModes.Independent, StandaloneHomeNative(), SharedHomeNative())
    End Function
#End Region

#Region "DSH_HOME 根目录（bash 路径，WSL 侧）"

    ''' <summary>
    ''' 探测某 WSL 发行版<b>默认用户</b>的 home 路径。WSL 的默认用户
    ''' （<c>wsl -d X</c> 直接进入、启动器实际使用的用户）可能不是 root——
    ''' dsh / bashrc 都装在这个默认用户的 home 里，旧的 <c>/root/.dsh</c>
    ''' 路径推导会在非 root 默认用户的发行版里让启动器读到空目录。
    ''' 探测结果缓存，失败按 root 处理（旧行为）以保证启动器启动不被探测卡住。
    ''' </summary>
    Private ReadOnly HomeBaseCache As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Probes each distro name once (case-insensitively) and caches the $HOME its default user
    ''' prints; a blank name returns "/root" without touching the cache.
    ''' </summary>
    Public Function WslHomeBase(DistroName As String) As String
        If String.IsNullOrWhiteSpace(DistroName) Then Return "/root"
        Dim cached As String = Nothing
        If HomeBaseCache.TryGetValue(DistroName, cached) Then Return cached
        Dim home As String = ""
        Try
            ' 发行版存在且可启动时，这只是一次极快的调用，硬超时 10 秒只用于防止发行版挂死
            Dim r = ModWsl.RunProcessCapture("wsl.exe", $"-d {ModHarness.QuoteWindowsArgument(DistroName)} --exec bash -lc {ModHarness.QuoteWindowsArgument("printf %s ""$HOME""")}", 10000, False, True)
            ' Output is trusted only when the exit code in Item1 is 0.
            If r.Item1 = 0 Then home = r.Item2.Trim()
        Catch ex As Exception
            Logger.Warn(ex, $"探测 {DistroName} 默认用户 home 失败，按 /root 处理", LogBehavior.ToastIfDebug)
        End Try
        ' Empty output, error text or any other non-absolute result becomes "/root", and that
        ' fallback is cached too, so a distro unreachable at first probe stays "/root" for the
        ' process.
        If Not home.StartsWith("/") Then home = "/root"
        ' The cache must be filled before the check below, because HomeBaseUnc calls back into
        ' this function; with the cache set, that call returns at once instead of probing or
        ' recursing again.
        HomeBaseCache(DistroName) = home
        Logger.Info($"[DshHome] {DistroName} 默认用户 home：{home}")
        ' === 非 root 默认用户的旧数据提示：绝不自动迁移（跨用户复制需要 sudo） ===
        If home <> "/root" AndAlso
           Not IO.Directory.Exists(HomeBaseUnc(DistroName) & "\.dsh") AndAlso
           IO.Directory.Exists("\\wsl.localhost\" & DistroName & "\root\.dsh") Then
            Logger.Warn($"[DshHome] {DistroName} 默认用户不是 root，但旧数据在 /root/.dsh。数据不会自动迁移（跨用户需要 sudo）；如需保留，请在发行版内执行：sudo cp -r /root/.dsh {home}/ && sudo chown -R $(whoami) {home}/.dsh", LogBehavior.ToastIfDebug)
        End If
        Return home
    End Function

    ''' <summary>
    ''' WSL 发行版中 Bash 版本的共享 home 位于 <c>~/.dsh</c>。
    ''' </summary>
    ''' <param name="DistroName">
    ''' WSL 发行版名称。为 <c>Nothing</c> 时使用 <see cref="ModWsl.SelectedDistro"/>。
    ''' 安装流程刚创建发行版、还没有选中时应显式传入发行版名。
    ''' </param>
    Public Function SharedHomeBash(Optional DistroName As String = Nothing) As String
        ' With no name and no selected distro the name is Nothing, so WslHomeBase returns "/root"
        ' and this yields "/root/.dsh".
        Return WslHomeBase(If(DistroName, ModWsl.SelectedDistro?.Name)) & "/.dsh"
    End Function

    ''' <summary>WSL 发行版中普通版本的隔离 home。</summary>
    Public Function StandaloneHomeBash(Optional DistroName As String = Nothing) As String
        Return WslHomeBase(If(DistroName, ModWsl.SelectedDistro?.Name)) & "/.dsh-dshl"
    End Function

    ''' <summary>WSL 发行版中所有整合包和 dev 预设的运行 home 的共用根目录。</summary>
    Public Function PackHomeRootBash(Optional DistroName As String = Nothing) As String
        Return WslHomeBase(If(DistroName, ModWsl.SelectedDistro?.Name)) & "/.dsh-packs"
    End Function

    ''' <summary>
    ''' WSL 普通版本需要使用的路径。整体在隔离模式下，它指向普通版本的
    ''' <see cref="StandaloneHomeBash"/>；否则指向跨版本共享的 <see cref="SharedHomeBash"/>。
    ''' </summary>
    Public Function NormalHomeBash(Optional DistroName As String = Nothing) As String
        Return If(GetDshHomeMode() = DshHomeModes.Independent, StandaloneHomeBash(DistroName), SharedHomeBash(DistroName))
    End Function

    Public Function PackHomeBash(Profile As String, Optional DistroName As String = Nothing) As String
        ' The profile name is appended verbatim after "/".
        Return PackHomeRootBash(DistroName) & "/" & Profile
    End Function

    Private Function HomeBaseUnc(DistroName As String) As String
        Return "\\wsl.localhost\" & DistroName & WslHomeBase(DistroName).Replace("/"c, "\"c)
    End Function

    Public Function SharedHomeUnc(DistroName As String) As String
        Return HomeBaseUnc(DistroName) & "\.dsh"
    End Function

    Public Function StandaloneHomeUnc(DistroName As String) As String
        Return HomeBaseUnc(DistroName) & "\.dsh-dshl"
    End Function

    Public Function PackHomeRootUnc(DistroName As String) As String
        Return HomeBaseUnc(DistroName) & "\.dsh-packs"
    End Function

    Public Function PackHomeUnc(DistroName As String, Profile As String) As String
        Return IO.Path.Combine(PackHomeRootUnc(DistroName), Profile)
    End Function

    Public Function NormalHomeUnc(DistroName As String) As String
        ' Follows the mode on every call, like NormalHomeNative, but through the distro's UNC
        ' root.
        Return If(GetDshHomeMode() = DshHomeModes.Independent, StandaloneHomeUnc(DistroName), SharedHomeUnc(DistroName))
    End Function

    ''' <summary>
    ''' 判断某 profile 是否实际运行在 Windows 侧的私有包 home：
    ''' <c>&lt;PackHome&gt;/profiles/&lt;name&gt;</c> 下存在 package.json 或 .dshpkcfg。
    ''' </summary>
    Public Function IsProfileInPackHomeNative(Profile As String) As Boolean
        ' A blank profile is never a pack profile, so callers fall back to the normal home.
        If String.IsNullOrWhiteSpace(Profile) Then Return False
        Try
            ' Looks at <PackRoot>\<Profile>\profiles\<Profile>, the same layout
            ' MigrateHomesOnRoots moves pack profiles into.
            Dim d = IO.Path.Combine(PackHomeNative(Profile), "profiles", Profile)
            Return IO.File.Exists(IO.Path.Combine(d, "package.json")) OrElse
                   IO.File.Exists(IO.Path.Combine(d, ".dshpkcfg"))
        Catch
            ' Invalid path characters in the profile name end up here and count as not a pack
            ' profile.
            Return False
        End Try
    End Function

    ''' <summary>Windows native 侧某 profile 的实际 home。</summary>
    Public Function DshHomeForProfileNative(Profile As String) As String
        Return If(IsProfileInPackHomeNative(Profile), PackHomeNative(Profile), NormalHomeNative())
    End Function

    Public Function DshProfileDirForNative(Profile As String) As String
        Return IO.Path.Combine(DshHomeForProfileNative(Profile), "profiles", Profile)
    End Function

    ''' <summary>发送给 dsh 的运行时环境变量锚定此 profile 的实际 home。</summary>
    Public Function DshHomeForProcess(Optional Profile As String = Nothing) As String
        ' Gives the same result as DshHomeForProfileNative, since a blank profile already tests
        ' False there; the explicit check only avoids the call.
        Return If(Not String.IsNullOrWhiteSpace(Profile) AndAlso IsProfileInPackHomeNative(Profile),
                  PackHomeNative(Profile), NormalHomeNative())
    End Function

    ''' <summary>
    ''' WSL 侧按目录是否存在判断某 profile 实际所在 home 的 bash 表达式，可内联到一条命令中。
    ''' </summary>
    Public Function DshHomeForProfileBashExpr(Profile As String) As String
        ' Paths are built now from the selected distro, but the -d test runs later in the shell;
        ' for profile "p" with home "/root" this is $([ -d /root/.dsh-packs/p/profiles/p ] && echo
        ' /root/.dsh-packs/p || echo /root/.dsh).
        Return $"$([ -d {PackHomeBash(Profile)}/profiles/{Profile} ] && echo {PackHomeBash(Profile)} || echo {NormalHomeBash()})"
    End Function

    Public Function DshProfileDirForBashExpr(Profile As String) As String
        Return DshHomeForProfileBashExpr(Profile) & "/profiles/" & Profile
    End Function

    ''' <summary>
    ''' 便于跨环境访问某 profile home。Windows 运行时或未指定发行版时使用 native 目录；
    ''' WSL 运行时通过 UNC 检查包 home 中该 profile 的 package.json，不存在时回退普通目录。
    ''' </summary>
    Public Function DshHomeForProfileAccess(Profile As String, Optional DistroName As String = Nothing) As String
        ' Without a profile, the normal home is returned: native when no distro is given, UNC
        ' otherwise.
        If String.IsNullOrWhiteSpace(Profile) Then Return If(String.IsNullOrEmpty(DistroName), NormalHomeNative(), NormalHomeUnc(DistroName))
        ' In Windows runtime mode the distro is ignored and the native rules apply.
        If String.IsNullOrEmpty(DistroName) OrElse ModHarness.IsWinRuntimeMode() Then Return DshHomeForProfileNative(Profile)
        Try
            ' Unlike the native check, only package.json counts here; a failure reaching the share
            ' is swallowed and leads to the normal home.
            If IO.File.Exists(IO.Path.Combine(PackHomeUnc(DistroName, Profile), "profiles", Profile, "package.json")) Then
                Return PackHomeUnc(DistroName, Profile)
            End If
        Catch
        End Try
        Return NormalHomeUnc(DistroName)
    End Function

    Public Function DshProfileDirForAccess(Profile As String, Optional DistroName As String = Nothing) As String
        Return IO.Path.Combine(DshHomeForProfileAccess(Profile, DistroName), "profiles", Profile)
    End Function

    ''' <summary>
    ''' Windows 访问入口可以为验证使用 UNC；需要展示真实 Linux 时，将 UNC 还原回同一 WSL
    ''' 内的 Linux 绝对路径，不能把 UNC 字符串的反斜杠误当成 Linux 路径。
    ''' </summary>
    Public Function DshProfileDirForBashDisplay(Profile As String, Optional DistroName As String = Nothing) As String
        Dim home = DshHomeForProfileAccess(Profile, DistroName)
        If home.StartsWith("\\wsl.localhost\", StringComparison.OrdinalIgnoreCase) Then
            Dim rest = home.Substring("\\wsl.localhost\".Length)
            Dim separator = rest.IndexOf("\"c) ' 第一个分隔符之前是发行版名，随后是 Linux 绝对路径
            home = If(separator >= 0, rest.Substring(separator).Replace("\"c, "/"c), home.Replace("\"c, "/"c))
        End If
        Return home & "/profiles/" & Profile
    End Function
#End Region

#Region "DSH_HOME 切换与旧数据迁移"

    ''' <summary>
    ''' 把 home 归位到当前模式应有的布局：整合包 profile 一律到 <c>~/.dsh-packs/&lt;name&gt;</c>；
    ''' 普通版本 profile 随模式在共享 home 与隔离 home 之间迁移。已有目标 profile 时跳过，不覆盖。
    ''' </summary>
    Public Sub MigrateDshHomes(Log As Action(Of String))
        ' A null logger falls back to Logger.Info so the loops below can call Log unconditionally.
        If Log Is Nothing Then Log = Sub(T) Logger.Info(T)
        Try
            If ModHarness.IsWinRuntimeMode() Then
                'Windows 运行时在 native 侧迁移，否则在所选 WSL 发行版内迁移。
                MigrateHomesOnRoots(SharedHomeNative(), StandaloneHomeNative(), PackHomeRootNative(), Log)
            Else
                Dim distro = ModWsl.SelectedDistro
                ' With no distro selected nothing is migrated, but the entries below are still
                ' invalidated.
                If distro IsNot Nothing Then MigrateHomesOnRoots(SharedHomeUnc(distro.Name), StandaloneHomeUnc(distro.Name), PackHomeRootUnc(distro.Name), Log)
            End If
            ' Runs only after migration finishes; if migration throws, the Catch skips it.
            ModDshEntry.InvalidateDshEntries()
        Catch ex As Exception
            Logger.Warn(ex, "DSH_HOME 迁移失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in order: pack profiles leave both normal homes, then normal profiles move,
    ''' then node_modules, then credentials. Earlier steps empty the folders that later checks
    ''' inspect.
    ''' </summary>
    Private Sub MigrateHomesOnRoots(SharedHome As String, StandaloneHome As String, PackRoot As String, Log As Action(Of String))
        '普通版本现在在两种模式下都会运行，因此切换的目标跟随模式，而不是固定跟随系统变量。
        Dim activeNormal = If(GetDshHomeMode() = DshHomeModes.Independent, StandaloneHome, SharedHome)
        ' When both homes are the same string, active and other coincide and the early return
        ' below ends the normal-profile phase.
        Dim otherNormal = If(activeNormal = SharedHome, StandaloneHome, SharedHome)
        ' 带 .dshpkcfg 的整合包 profile 归位到各自的独立包 home。
        For Each h In {SharedHome, StandaloneHome}
            For Each dir As String In ListProfileDirs(IO.Path.Combine(h, "profiles"))
                ' Profiles without .dshpkcfg are left for the normal-profile loop.
                If Not IO.File.Exists(IO.Path.Combine(dir, ".dshpkcfg")) Then Continue For
                Dim name = IO.Path.GetFileName(dir)
                Dim target = IO.Path.Combine(PackRoot, name, "profiles", name)
                ' An existing target is kept and the old directory stays; the later loop skips it
                ' again because of its .dshpkcfg.
                If IO.Directory.Exists(target) Then
                    Log($"[DSH_HOME] 整合包 {name} 的独立目录已存在，跳过旧目录归位（{dir}）")
                    Continue For
                End If
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                ' Credentials are seeded from the home the profile came from before the move;
                ' existing files in the pack home are not overwritten.
                CopyDshCredentials(h, IO.Path.Combine(PackRoot, name))
                ' Directory.Move needs source and target on the same volume; any exception escapes
                ' to MigrateDshHomes' Catch, leaving later profiles unmoved.
                IO.Directory.Move(dir, target)
                Log($"[DSH_HOME] 整合包 {name} 已迁移到独立 home：{target}")
            Next
        Next
        Dim normalProfilesTo = IO.Path.Combine(otherNormal, "profiles")
        Dim activeProfilesTo = IO.Path.Combine(activeNormal, "profiles")
        ' Plain string equality: identical paths mean there is nowhere to move normal profiles.
        If Equals(normalProfilesTo, activeProfilesTo) Then Return
        ' 普通 profile 从另一个普通 home 迁移到当前模式的 home。
        For Each dir As String In ListProfileDirs(normalProfilesTo)
            Dim name = IO.Path.GetFileName(dir)
            If IO.File.Exists(IO.Path.Combine(dir, ".dshpkcfg")) Then Continue For ' 整合包已在上面归位
            Dim target = IO.Path.Combine(activeProfilesTo, name)
            ' An existing profile at the target wins; the source copy is left in the other home
            ' untouched.
            If IO.Directory.Exists(target) Then
                Log($"[DSH_HOME] 目标已存在 profile {name}，跳过迁移（{dir}）")
                Continue For
            End If
            IO.Directory.CreateDirectory(activeProfilesTo)
            IO.Directory.Move(dir, target)
            Log($"[DSH_HOME] profile {name} 已迁移：{dir} → {target}")
        Next
        ' profile 全部迁出后，旧 profiles 目录的 node_modules 只要目标侧还没有，
        ' 就作为这些 profile 的共享依赖一并搬过去，免除重新 pnpm install
        Dim oldNm = IO.Path.Combine(normalProfilesTo, "node_modules")
        Dim newNm = IO.Path.Combine(activeProfilesTo, "node_modules")
        ' node_modules moves only once no profile directory is left in the old folder, e.g. one
        ' profile skipped above gives Count 1 and the dependencies stay with it.
        If IO.Directory.Exists(oldNm) AndAlso Not IO.Directory.Exists(newNm) AndAlso
           ListProfileDirs(normalProfilesTo).Count = 0 Then
            IO.Directory.Move(oldNm, newNm)
            Log($"[DSH_HOME] 已迁移普通 home 的共享 node_modules：{newNm}")
        End If
        '隔离模式下的普通 home 还没有凭据时，从另一个普通 home 带入。
        If GetDshHomeMode() = DshHomeModes.Independent AndAlso Not IO.File.Exists(IO.Path.Combine(activeNormal, ".credentials.yaml")) Then
            CopyDshCredentials(otherNormal, activeNormal)
        End If
    End Sub

    ''' <summary>
    ''' Lists immediate subdirectories except one named exactly "node_modules" (case-sensitive); a
    ''' missing or unreadable root yields an empty list, so callers see no profiles.
    ''' </summary>
    Private Function ListProfileDirs(Root As String) As List(Of String)
        Dim result As New List(Of String)
        Try
            If Not IO.Directory.Exists(Root) Then Return result
            For Each d In IO.Directory.GetDirectories(Root)
                If IO.Path.GetFileName(d) <> "node_modules" Then result.Add(d)
            Next
        Catch ex As Exception
            Logger.Warn(ex, $"枚举 profile 目录失败：{Root}", LogBehavior.ToastIfDebug)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies the three named files only where the target lacks them, and the skills folder only
    ''' when the target has none. Failures are logged and swallowed, so a partial copy can remain
    ''' while migration goes on.
    ''' </summary>
    Private Sub CopyDshCredentials(SourceHome As String, TargetHome As String)
        Try
            If String.IsNullOrWhiteSpace(SourceHome) OrElse String.IsNullOrWhiteSpace(TargetHome) Then Return
            IO.Directory.CreateDirectory(TargetHome)
            For Each f In {"settings.yaml", ".credentials.yaml", "AGENTS.md"}
                Dim src = IO.Path.Combine(SourceHome, f), dst = IO.Path.Combine(TargetHome, f)
                If IO.File.Exists(src) AndAlso Not IO.File.Exists(dst) Then IO.File.Copy(src, dst)
            Next
            ' 这是用户本地安装的 skill；首次建立另一个 home 时整套带上。已有目标目录时保留该 home 的正常内容。
            Dim skillsSrc = IO.Path.Combine(SourceHome, "skills"), skillsDst = IO.Path.Combine(TargetHome, "skills")
            If IO.Directory.Exists(skillsSrc) AndAlso Not IO.Directory.Exists(skillsDst) Then
                CopyDirectoryRecursive(skillsSrc, skillsDst)
                Logger.Info($"[DSH_HOME] 已把本地技能目录带入新 home：{skillsDst}")
            End If
        Catch ex As Exception
            Logger.Warn(ex, "复制 dsh 凭据/设置/技能失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Sub CopyDirectoryRecursive(Src As String, Dst As String)
        IO.Directory.CreateDirectory(Dst)
        For Each f In IO.Directory.GetFiles(Src)
            ' Files are overwritten here, but only inside a skills folder that did not exist
            ' before the copy started.
            IO.File.Copy(f, IO.Path.Combine(Dst, IO.Path.GetFileName(f)), True)
        Next
        For Each d In IO.Directory.GetDirectories(Src)
            CopyDirectoryRecursive(d, IO.Path.Combine(Dst, IO.Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>导入/重新安装时把常见的本机 dsh 凭据、设置与技能种进私包 home。</summary>
    Public Sub SeedPackHomeFromNormal(PackHome As String)
        ' Always seeds from the native normal home, whatever the runtime mode.
        CopyDshCredentials(NormalHomeNative(), PackHome)
    End Sub

    ''' <summary>
    ''' 按凭据解析器源码判断其能力：True 表示只读扁平布局，False 表示读取 version: 1 布局，无法判断时为 Nothing。
    ''' </summary>
    Public Function DetectLegacyCredentialsSource(Source As String) As Boolean?
        ' Versioned markers are tested first, so source text that matches both sets counts as
        ' versioned (False).
        If String.IsNullOrWhiteSpace(Source) Then Return Nothing
        If Source.Contains("this build reads version 1") OrElse Source.Contains("pre-release flat layout") Then Return False
        If Source.Contains("Object.entries(root)") AndAlso Source.Contains("must be a string") Then Return True
        Return Nothing
    End Function

    ''' <summary>
    ''' 读取安装目录中实际使用的凭据解析器源码；pnpm 布局下存在多份且能力不一致时返回空字符串。
    ''' </summary>
    Public Function ReadCredentialsParserSource(PrefixDir As String) As String
        If String.IsNullOrWhiteSpace(PrefixDir) Then Return ""
        Dim relPath = IO.Path.Combine("node_modules", "@deepseek-ai", "dsh-credentials-local", "lib", "index.js")
        Dim directPath = IO.Path.Combine(PrefixDir, relPath)
        ' A direct node_modules install wins and the .pnpm store is not consulted.
        If IO.File.Exists(directPath) Then Return IO.File.ReadAllText(directPath)
        Dim pnpmDir = IO.Path.Combine(PrefixDir, "node_modules", ".pnpm")
        If Not IO.Directory.Exists(pnpmDir) Then Return ""
        Dim sources As New List(Of String)
        ' Every store directory whose name starts with the package prefix is checked at the same
        ' relative path.
        For Each pkgDir In IO.Directory.EnumerateDirectories(pnpmDir, "@deepseek-ai+dsh-credential*")
            Dim candidate = IO.Path.Combine(pkgDir, relPath)
            If IO.File.Exists(candidate) Then sources.Add(IO.File.ReadAllText(candidate))
        Next
        If sources.Count = 0 Then Return ""
        Dim firstKind = DetectLegacyCredentialsSource(sources(0))
        ' All copies must classify the same, non-Nothing way; one flat and one versioned copy give
        ' "", which EnsureCredentialsLayoutForDsh treats as unknown.
        If Not firstKind.HasValue OrElse sources.Any(Function(s) Not Nullable.Equals(DetectLegacyCredentialsSource(s), firstKind)) Then Return ""
        Return sources(0)
    End Function

    Public Sub EnsureCredentialsLayoutForDsh(CredFile As String, DshVersion As String,
                                            Optional Log As Action(Of String) = Nothing,
                                            Optional ParserSource As String = Nothing)
        ' A missing file is left missing. An unknown parser stops before any read, and conversion
        ' exceptions reach the caller before any write.
        If Not IO.File.Exists(CredFile) Then Return
        Dim isLegacy = DetectLegacyCredentialsSource(ParserSource)
        If Not isLegacy.HasValue Then
            Log?.Invoke("[凭据] 无法确认实际凭据解析器能力，保留原文件，不按版本号猜测格式。")
            Return
        End If
        Dim txt = IO.File.ReadAllText(CredFile)
        Dim newTxt = If(isLegacy.Value, ConvertCredentialsToFlatLayout(txt),
                        ConvertCredentialsToVersionedLayout(txt))
        ' When no change is needed, no backup is made and nothing is written.
        If txt = newTxt Then Return
        ' The GUID in "N" form makes each backup name unique, and Copy with overwrite False never
        ' replaces an earlier backup.
        Dim bak = CredFile & ".dshl-bak-" & Guid.NewGuid().ToString("N")
        IO.File.Copy(CredFile, bak, False)
        ' UTF8Encoding(False) writes the file without a byte-order mark.
        IO.File.WriteAllText(CredFile, newTxt, New Text.UTF8Encoding(False))
        Log?.Invoke($"[凭据] 已按实际解析器转换为{If(isLegacy.Value, "扁平", "version: 1")}布局，原文件已独立备份。")
    End Sub

    ''' <summary>
    ''' Acts only when a top-level "refs:" line exists. For example "version: 1\nrefs:\n  K: v\n"
    ''' drops the version line, uses refs: to enter the block, and unindents the entry, giving "K:
    ''' v\n".
    ''' </summary>
    Public Function ConvertCredentialsToFlatLayout(Text As String) As String
        If String.IsNullOrWhiteSpace(Text) Then Return Text
        Dim rows = StringExtensions.Split(Text.Replace(vbCr, ""), vbLf, False)
        If Not rows.Any(Function(r) System.Text.RegularExpressions.Regex.IsMatch(r, "^refs:")) Then Return Text
        Dim o As New List(Of String)
        Dim b = ""
        For Each r In rows
            If System.Text.RegularExpressions.Regex.IsMatch(r, "^version:") Then Continue For
            If System.Text.RegularExpressions.Regex.IsMatch(r, "^(refs|records):") Then
                b = If(r.StartsWith("refs:"), "refs", "records")
                Dim inline = r.Substring(r.IndexOf(":"c) + 1).Trim()
                ' Inline content after refs: or records:, other than nothing, {} or a comment,
                ' cannot be flattened line by line.
                If inline <> "" AndAlso inline <> "{}" AndAlso Not inline.StartsWith("#") Then
                    Throw New Exception("凭据包含无法安全转换的内联内容，原文件未修改。")
                End If
            ElseIf r.Trim() = "" OrElse r.TrimStart().StartsWith("#") Then
                ' Blank and comment lines are kept but left-trimmed, so indented comments become
                ' top-level.
                o.Add(r.TrimStart())
            ElseIf b = "records" Then
                ' Any entry under records aborts; the exception comes before any output, so the
                ' file stays untouched.
                Throw New Exception("此凭据包含新版授权 records，不能无损降级给旧版 dsh；请为旧版使用独立环境。")
            ElseIf b = "refs" AndAlso System.Text.RegularExpressions.Regex.IsMatch(r, "^  [A-Za-z_][A-Za-z0-9_]*: +[^|>]") Then
                o.Add(r.Substring(2))
            Else
                Throw New Exception("凭据布局无法安全拍平，原文件未修改。")
            End If
        Next
        ' Output uses LF endings, with trailing blank space trimmed and one final LF.
        Return String.Join(vbLf, o).TrimEnd() & vbLf
    End Function

    Public Function ConvertCredentialsToVersionedLayout(Text As String) As String
        If String.IsNullOrWhiteSpace(Text) Then Return Text
        '文本编辑器可能在跨环境传递时给文件开头添一个不可见的零宽度空格，拆行前去掉它；
        '已是 version 布局时只把误加引号的 version 行纠正掉：
        Dim rows = StringExtensions.Split(Text.TrimStart(ChrW(&HFEFF)).Replace(vbCr, ""), vbLf, False)
        ' Text that already has a refs: or records: header is only normalized, e.g. version: "1"
        ' becomes "version: 1 ". The regex runs on the original Text, so its line endings are
        ' kept.
        If rows.Any(Function(r) System.Text.RegularExpressions.Regex.IsMatch(r, "^(refs|records):")) Then
            Return System.Text.RegularExpressions.Regex.Replace(Text, "(?m)^version: *[""']1[""'] *(?=\r?$|#)", "version: 1 ")
        End If
        ' The canonical header comes first; each remaining line, blank and comment lines included,
        ' gets a two-space indent under refs.
        Dim o As New List(Of String) From {"version: 1", "refs:"}
        For Each r In rows
            '跳过源文件原本的 version 行（无论引号书写）：上方已写好规范 version: 1
            If System.Text.RegularExpressions.Regex.IsMatch(r, "^version: *(?:1|[""']1[""']) *(?:#.*)?$") Then Continue For
            ' Each other line must be a flat "K: v" pair with an inline value; for example "K: v"
            ' becomes "  K: v", and anything else throws before the file is written.
            If r.Trim() <> "" AndAlso Not r.TrimStart().StartsWith("#") AndAlso
               Not System.Text.RegularExpressions.Regex.IsMatch(r, "^[A-Za-z_][A-Za-z0-9_]*: +[^|>]") Then
                Throw New Exception("凭据不是可安全迁移的扁平格式，原文件未修改。")
            End If
            o.Add("  " & r)
        Next
        ' Trimming removes the indented blank lines at the end, then one LF is appended.
        Return String.Join(vbLf, o).TrimEnd() & vbLf
    End Function
#End Region

End Module
