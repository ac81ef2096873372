' Locates, installs and validates a Windows-native Node.js runtime and per-version dsh install
' trees, with no dependency on WSL. A portable Node is kept under the user's profile and is found
' before PATH and well-known install folders. dsh versions live as separate prefix directories
' across one or more version roots. The current root is searched first, then any remembered roots,
' then the default root. Installs take an install scope and a pnpm directory lock, try pnpm
' against each registry in latency order, and fall back to `npm install -g --prefix`. Every path
' ends in the same tree validation, and any child process is run through RunWinCapture, which
' injects PATH and DSH_HOME.
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModWinRuntime
    ''' <summary>
    ''' Only Node releases whose major version equals this value are picked by
    ''' ResolveLatestNodeVersion when the portable runtime is downloaded.
    ''' </summary>
    Private Const NodeMajorLine As Integer = 24
    ''' <summary>
    ''' Dist index roots tried in order by WinNodeInstallRun; each must list `v&lt;x.y.z&gt;/`
    ''' folders, and each folder must hold the zip and a SHASUMS256.txt.
    ''' </summary>
    Private ReadOnly NodeDistBases As String() = {"https://nodejs.org/dist/", "https://registry.npmmirror.com/-/binary/node/"}

    ''' <summary>
    ''' 为 Windows 原生 dsh 解析一个 npm 依赖包的实际目录。
    ''' </summary>
    ''' <remarks>
    ''' pnpm isolated 安装下，源码仅有符号链接，从包根目录向上查找父级目录无法命中依赖目录；
    ''' 此函数结合符号链接解析与祖先目录扫描，统一覆盖新旧版本树布局。
    ''' </remarks>
    Friend Function ResolveWinDshDependency(FromDirectory As String, PackageName As String) As String
        ' Starts from the given directory; if it holds a package.json, the real on-disk location
        ' of that manifest replaces it, so the ancestor scan below walks the real store tree
        ' rather than the link's own parents.
        Dim ProbeDirectory = IO.Path.GetFullPath(FromDirectory)
        Dim ManifestPath = IO.Path.Combine(ProbeDirectory, "package.json")
        If IO.File.Exists(ManifestPath) Then
            ' Opening the manifest itself yields a handle whose final path follows every link; the
            ' share flags let the file stay readable, writable and deletable by others while the
            ' handle is open.
            Using Handle As New IO.FileStream(ManifestPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                Dim SymlinkTarget As New Text.StringBuilder(32768)
                ' The API returns the needed length in characters. Zero means failure, and a value
                ' of at least the capacity means the 32768-character buffer was too small; both
                ' cases are treated as unresolvable.
                Dim ErrorCode = GetFinalPathNameByHandleW(Handle.SafeFileHandle, SymlinkTarget, CUInt(SymlinkTarget.Capacity), 0UI)
                If ErrorCode = 0UI OrElse ErrorCode >= CUInt(SymlinkTarget.Capacity) Then
                    Throw New IO.IOException("无法解析依赖包的实际目录。")
                End If
                Dim Path = SymlinkTarget.ToString()
                ' Final paths come back in extended-length form. For example,
                ' `\\?\UNC\srv\share\pkg\package.json` becomes `\\srv\share\pkg\package.json`, and
                ' `\\?\D:\store\pkg\package.json` becomes `D:\store\pkg\package.json`. Either way,
                ' the directory of the result is then used as the start of the scan.
                If Path.StartsWith("\\?\UNC\", StringComparison.OrdinalIgnoreCase) Then
                    Path = "\\" & Path.Substring(8)
                ElseIf Path.StartsWith("\\?\") Then
                    Path = Path.Substring(4)
                End If
                ProbeDirectory = IO.Path.GetDirectoryName(Path)
            End Using
        End If
        ' Walks from the probe directory up to the volume root. At each level it checks for the
        ' package's scoped folder under node_modules, and returns the first folder that exists, or
        ' Nothing once GetParent runs out of levels.
        Do
            Dim Candidate = IO.Path.Combine(ProbeDirectory, "node_modules", "@deepseek-ai", PackageName)
            If IO.Directory.Exists(Candidate) Then Return Candidate
            Dim Parent = IO.Directory.GetParent(ProbeDirectory)
            If Parent Is Nothing Then Return Nothing
            ProbeDirectory = Parent.FullName
        Loop
    End Function
    ''' <summary>
    ''' The Win32 call used above. Flags 0 asks for the normalized path with a drive-letter volume
    ''' name, and the return value is a length, not a success flag.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetFinalPathNameByHandleW", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Private Function GetFinalPathNameByHandleW(Handle As Microsoft.Win32.SafeHandles.SafeFileHandle, Path As Text.StringBuilder, Length As UInteger, Flags As UInteger) As UInteger
    End Function

    '=== Windows 原生运行端 ===

    ''' <summary>
    ''' Windows 原生 Node 运行环境的目录（%USERPROFILE%\.dsh-win\），完全脱离 WSL，
    ''' 承载启动器自管的便携版 Node.js。
    ''' </summary>
    Public ReadOnly Property WinRuntimeRoot As String
        Get
            ' All runtime-owned folders (node, prefix, versions) hang off this root, and it is
            ' recomputed on each access from the current profile folder.
            Return Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\.dsh-win\"
        End Get
    End Property
    Public ReadOnly Property WinNodeDir As String
        Get
            ' Portable Node is unpacked flat here, so node.exe and npm.cmd sit directly in this
            ' folder; FindWinNode and NpmCmdPathFor rely on that layout.
            Return WinRuntimeRoot & "node\"
        End Get
    End Property
    ''' <summary>dsh 安装前缀——兼容 prefix 根目录。版本库启用后，它是当前版本库内的一个实例目录。</summary>
    Public ReadOnly Property WinPrefixDir As String
        Get
            ' The single legacy prefix. FindWinDsh falls back to it when no named version
            ' resolves, and GetWinDshInstalledVersion reads it when no version name is given.
            Return WinRuntimeRoot & "prefix\"
        End Get
    End Property
    ''' <summary>dsh 版本库目录：每个直接子目录都是一个完整、可直接执行的 dsh 安装前缀。</summary>
    Public ReadOnly Property WinVersionsDir As String
        Get
            ' A stored root is re-validated on every read, so an invalid saved value throws
            ' ArgumentException here. SetWinVersionInstallRoot catches that case and falls back to
            ' the default.
            Dim Configured = Settings.Get(Of String)("WinVersionInstallRoot", Nothing)
            If Not String.IsNullOrWhiteSpace(Configured) Then Return NormalizeWinVersionRoot(Configured)
            Return DefaultWinVersionsDir
        End Get
    End Property

    Public ReadOnly Property DefaultWinVersionsDir As String
        Get
            ' Always ends with a backslash, like every root produced by NormalizeWinVersionRoot,
            ' so the case-insensitive string comparisons elsewhere can match roots directly.
            Return WinRuntimeRoot & "versions\"
        End Get
    End Property

    ''' <summary>
    ''' Builds the ordered search list of version roots. CurrentRoot, or the configured root, comes
    ''' first; then each remembered root that is not already present; then the default root if
    ''' missing. The order decides which root wins in ResolveWinVersionDirectory.
    ''' </summary>
    Friend Function WinVersionRoots(Optional CurrentRoot As String = Nothing) As List(Of String)
        Dim Result As New List(Of String) From {If(CurrentRoot, WinVersionsDir)}
        ' History is a JSON string array kept in settings. When deserialization gives Nothing, the
        ' loop sees an empty list; each entry is re-normalized, so an entry that no longer passes
        ' validation throws out of this function.
        For Each RootText In If(JsonConvert.DeserializeObject(Of List(Of String))(Settings.Get(Of String)("WinVersionRootHistory", Nothing)), New List(Of String))
            Dim Root = NormalizeWinVersionRoot(RootText)
            ' Duplicates are dropped case-insensitively, so `D:\V\` and `d:\v\` count as one root
            ' and the first occurrence keeps its place.
            If Not Result.Contains(Root, StringComparer.OrdinalIgnoreCase) Then Result.Add(Root)
        Next
        If Not Result.Contains(DefaultWinVersionsDir, StringComparer.OrdinalIgnoreCase) Then Result.Add(DefaultWinVersionsDir)
        Return Result
    End Function

    ''' <summary>
    ''' Turns user input into a canonical root ending with a backslash, or throws ArgumentException
    ''' with a message for the UI. It accepts only drive-letter absolute paths, and rejects percent
    ''' and exclamation characters, which the batch scripts built elsewhere would otherwise expand.
    ''' </summary>
    Friend Function NormalizeWinVersionRoot(Value As String) As String
        Dim Root = If(Value, "").Trim()
        If Not (Regex.IsMatch(Root, "^[A-Za-z]:[\\/]") AndAlso Not Root.Contains("%") AndAlso Not Root.Contains("!") AndAlso
           Not Root.Any(Function(c) Char.IsControl(c))) Then Throw New ArgumentException("请选择本地磁盘上的绝对目录（例如 D:\DSHL\Versions），目录不能包含 %、! 或控制字符。")
        ' After the drive prefix, any further colon is rejected, so forms such as alternate data
        ' stream names cannot pass.
        If Root.Substring(2).Contains(":") OrElse Root.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 Then Throw New ArgumentException("版本安装目录包含无效字符。")
        ' This first segment check runs on the raw text before GetFullPath, because full-path
        ' normalization can silently trim trailing dots and spaces. Only the `.` and `..` segments
        ' are exempt here.
        For Each SegmentText In Root.Substring(3).TrimEnd("\"c, "/"c).Split("\"c, "/"c)
            Dim Segment = SegmentText
            If Segment <> "." AndAlso Segment <> ".." AndAlso (Segment.EndsWith(".") OrElse Segment.EndsWith(" ")) Then Throw New ArgumentException("目录名称不能以点或空格结尾。")
        Next
        ' Example: `D:\DSHL\Versions/` becomes `D:\DSHL\Versions\`. Input such as `D:\` or
        ' `D:\a\..` normalizes to `D:\` and is rejected by the next check.
        Dim Full = IO.Path.GetFullPath(Root).TrimEnd("\"c) & "\"
        If Full.Equals(IO.Path.GetPathRoot(Full), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("不能直接将磁盘根目录作为版本安装目录，请选择专用子目录。")
        For Each SegmentText In Full.Substring(3).TrimEnd("\"c).Split("\"c)
            Dim Segment = SegmentText
            ' Second pass on the normalized path. It rejects reserved device names such as `NUL`,
            ' `com1.txt` or `LPT9`, plus any trailing dot or space left after resolving the `..`
            ' parts.
            If Segment.EndsWith(".") OrElse Segment.EndsWith(" ") OrElse
               Regex.IsMatch(Segment, "^(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(?:\.|$)", RegexOptions.IgnoreCase) Then
                Throw New ArgumentException("目录名称包含 Windows 保留名称或结尾的点、空格。")
            End If
        Next
        ' The version root must not overlap launcher-managed data. Both directions are checked, so
        ' a root inside the Node folder and a root that contains the portable Node folder are both
        ' refused.
        For Each ManagedPath In {ModDshHome.PackHomeRootNative(), ModDshHome.SharedHomeNative(), IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".dsh-dshl"), WinNodeDir, WinPrefixDir}
            Dim Managed = IO.Path.GetFullPath(ManagedPath).TrimEnd("\"c) & "\"
            If Full.StartsWith(Managed, StringComparison.OrdinalIgnoreCase) OrElse
               Managed.StartsWith(Full, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("版本安装目录不能与 Node 运行环境、整合包或会话数据目录重叠。")
            End If
        Next
        Dim SystemRoot = Environment.GetFolderPath(Environment.SpecialFolder.Windows).TrimEnd("\"c) & "\"
        ' Any folder under the Windows directory is refused, whatever its name.
        If Full.StartsWith(SystemRoot, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("请选择 Windows 系统目录之外的专用目录。")
        ' Walks from the chosen folder up to the drive root. Any existing level that is a reparse
        ' point (junction or symlink) rejects the path, so the root that is stored is the real
        ' directory. Levels that do not exist yet are skipped.
        Dim Current As New IO.DirectoryInfo(Full)
        While Current IsNot Nothing
            If Current.Exists AndAlso (Current.Attributes And IO.FileAttributes.ReparsePoint) <> 0 Then Throw New ArgumentException("版本安装目录不能经过目录链接或联接点，请选择磁盘上的实际目录。")
            Current = Current.Parent
        End While
        Return Full
    End Function

    ''' <summary>
    ''' Maps a version name to its directory across the roots, returning a path that ends with a
    ''' backslash. The name must be a single plain folder name, with no trimming slack, no dots-only
    ''' form, no invalid characters, no trailing dot and no reserved device name.
    ''' </summary>
    Friend Function ResolveWinVersionDirectory(Name As String, Roots As IEnumerable(Of String)) As String
        If String.IsNullOrWhiteSpace(Name) OrElse Name <> Name.Trim() OrElse Name = "." OrElse Name = ".." OrElse
           Name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 OrElse Name.EndsWith(".") OrElse
           Regex.IsMatch(Name, "^(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(?:\.|$)", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("无效的版本目录名。")
        End If
        Dim AllRoots = Roots.Select(Function(r) IO.Path.Combine(r, Name) & "\").ToList()
        If AllRoots.Count = 0 Then Throw New InvalidOperationException("没有配置版本安装目录。")
        ' Resolution order: the first root whose copy of the name holds dsh.cmd; else the first
        ' root where the folder exists; else the first root. Example: with roots `[D:\V\,
        ' C:\…\versions\]` and only the second holding `1.2.3\dsh.cmd`, the result is
        ' `C:\…\versions\1.2.3\`. A brand-new name lands in the current root.
        Dim Found = AllRoots.FirstOrDefault(Function(p) IO.File.Exists(p & "dsh.cmd"))
        If Found Is Nothing Then Found = If(AllRoots.FirstOrDefault(Function(p) IO.Directory.Exists(p)), AllRoots(0))
        Return Found
    End Function

    ''' <summary>
    ''' Switches where new versions are installed, without moving existing ones. Blank input means
    ''' the default root. The old roots go into history, so versions already installed there stay
    ''' visible.
    ''' </summary>
    Public Sub SetWinVersionInstallRoot(Value As String)
        Dim NewRoot = If(String.IsNullOrWhiteSpace(Value), DefaultWinVersionsDir, NormalizeWinVersionRoot(Value))
        Dim CurrentRoot As String
        Try
            CurrentRoot = WinVersionsDir
        Catch ex As ArgumentException
            CurrentRoot = DefaultWinVersionsDir
        End Try
        ' No-op only when the target is already in effect and no explicit root is stored. If the
        ' target equals the current root but a value is stored, the save still runs; this is how
        ' switching back to the default clears the stored value.
        If NewRoot.Equals(CurrentRoot, StringComparison.OrdinalIgnoreCase) AndAlso
           String.IsNullOrWhiteSpace(Settings.Get(Of String)("WinVersionInstallRoot", Nothing)) Then Exit Sub
        ' The switch is refused while a harness runs, a dsh install is active, or any taskbar
        ' loader is still loading, because those work against paths resolved from the current
        ' root.
        If HasRunningHarness OrElse HasActiveDshInstall OrElse LoaderTaskbar.Any(Function(l) l.State = ModBase.LoadState.Loading) Then
            Throw New InvalidOperationException("请先停止运行中的实例，并等待安装、导入和下载任务结束，再切换版本安装目录。")
        End If
        Dim Roots = WinVersionRoots(CurrentRoot)
        ' Nesting in either direction is refused. For example, new `D:\V\a\` with old `D:\V\`
        ' fails, and so does new `D:\` paired with an old root under it. An exact match is
        ' allowed.
        For Each OldRoot In Roots
            If Not NewRoot.Equals(OldRoot, StringComparison.OrdinalIgnoreCase) AndAlso
               (NewRoot.StartsWith(OldRoot, StringComparison.OrdinalIgnoreCase) OrElse OldRoot.StartsWith(NewRoot, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("新版本库不能放在已有版本库内部，也不能包含已有版本库，请选择独立目录。")
            End If
        Next
        ' Each version already present in the new root is resolved across the existing roots. If
        ' the same name resolves to a different installed directory, the two roots would shadow
        ' each other, so the switch is aborted.
        If IO.Directory.Exists(NewRoot) Then
            For Each Directory In IO.Directory.GetDirectories(NewRoot)
                If IO.File.Exists(IO.Path.Combine(Directory, "dsh.cmd")) Then
                    Dim Name = IO.Path.GetFileName(Directory)
                    Dim TargetDirectory = ResolveWinVersionDirectory(Name, Roots)
                    If IO.File.Exists(TargetDirectory & "dsh.cmd") AndAlso
                       Not TargetDirectory.Equals(Directory.TrimEnd("\"c) & "\", StringComparison.OrdinalIgnoreCase) Then
                        Throw New IO.IOException($"新目录与现有版本库包含同名版本「{Name}」，无法安全切换。请选择空目录或没有同名版本的目录。")
                    End If
                End If
            Next
        End If
        IO.Directory.CreateDirectory(NewRoot)
        ' Write probe: it creates a uniquely named file exclusively, writes and flushes one byte
        ' through to disk, and lets DeleteOnClose remove it. A root that cannot be written fails
        ' here, before any setting changes.
        Using ProbeFile As New IO.FileStream(IO.Path.Combine(NewRoot, ".dshl-write-" & Guid.NewGuid().ToString("N")),
                                              IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 1, IO.FileOptions.DeleteOnClose)
            ProbeFile.WriteByte(0)
            ProbeFile.Flush(True)
        End Using
        ' History is saved before the root setting, and it includes the root being left. Storing
        ' an empty string for the default root makes the early-exit test treat the default as
        ' unconfigured.
        SaveWinVersionRootSetting("WinVersionRootHistory", JsonConvert.SerializeObject(Roots))
        SaveWinVersionRootSetting("WinVersionInstallRoot", If(NewRoot.Equals(DefaultWinVersionsDir, StringComparison.OrdinalIgnoreCase), "", NewRoot))
        ' Cached dsh entries were built from the old root list, so they are rebuilt.
        InvalidateDshEntries()
        Logger.Info($"[WinRuntime] 版本安装目录已切换：{NewRoot}；已有版本保留原位置。", LogBehavior.None)
    End Sub

    ''' <summary>
    ''' Writes a value to the user's registry key, reads it back, and throws unless the read-back
    ''' matches exactly. Only after that check is the in-memory settings entry updated, so memory
    ''' never moves ahead of what was stored.
    ''' </summary>
    Private Sub SaveWinVersionRootSetting(Key As String, Value As String)
        Dim RegPath = $"HKEY_CURRENT_USER\Software\{RegFolder}"
        RegistryUtils.Write(RegPath, Key, Value)
        If CStr(RegistryUtils.TryRead(RegPath, Key, Nothing)) <> Value Then Throw New IO.IOException("版本安装目录设置未能保存，请检查当前用户的注册表写入权限。")
        Settings.Entries(Key).Set(Value, Nothing)
    End Sub

    ''' <summary>一个指定实例的目录（用于 KV 等）。</summary>
    Public Function WinVersionDir(VersionDir As String) As String
        ' Resolves against the full root list each time, so a version installed under an older
        ' root is still found after the root has been switched.
        Return ResolveWinVersionDirectory(VersionDir, WinVersionRoots(Nothing))
    End Function

    ''' <summary>定位可用的 Windows Node:优先私有便携 Node,否则找系统 PATH 上的 node。</summary>
    Public Function FindWinNode() As WinNodeInfo
        ' Search order: portable Node, then each path that `where node` prints, in order, then
        ' fixed install locations. The first candidate that runs `--version` and parses wins, even
        ' if its version is too low; callers check VersionOk.
        Dim PrivateExe = WinNodeDir & "node.exe"
        If IO.File.Exists(PrivateExe) Then
            Dim Info = ProbeWinNode(PrivateExe, True)
            If Info IsNot Nothing Then Return Info
        End If
        Try
            ' The PATH lookup runs with a 5-second limit, and any failure here silently falls
            ' through to the fixed locations.
            Dim Result = ModWsl.RunProcessCapture("where.exe", "node", 5000, False, False)
            If Result.Item1 = 0 Then
                For Each Line In Result.Item2.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Info = ProbeWinNode(Line.Trim(), False)
                    If Info IsNot Nothing Then Return Info
                Next
            End If
        Catch
        End Try
        For Each Known In {Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\nodejs\node.exe",
                      Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\nodejs\node.exe",
                       Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\nvm\current\node.exe",
                       Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\fnm_multishells"}
            ' Only entries ending in .exe are probed, and only when the file exists.
            If Known.EndsWith(".exe") AndAlso IO.File.Exists(Known) Then
                Dim Info = ProbeWinNode(Known, False)
                If Info IsNot Nothing Then Return Info
            End If
        Next
        Return Nothing
    End Function

    Private Function ProbeWinNode(ExePath As String, IsPrivate As Boolean) As WinNodeInfo
        Try
            ' Runs the binary with an 8-second limit. Output such as `v24.2.0` becomes Version
            ' 24.2.0 after trimming the leading `v`. A non-zero exit, unparsable output or any
            ' exception gives Nothing.
            Dim R = ModWsl.RunProcessCapture(ExePath, "--version", 8000, False, False)
            If R.Item1 <> 0 Then Return Nothing
            Dim Ver As Version = Nothing
            If Version.TryParse(R.Item2.Trim().TrimStart("v"c), Ver) Then
                Return New WinNodeInfo With {.ExePath = ExePath, .Version = Ver, .IsPrivate = IsPrivate}
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>枚举所有版本库里的 dsh 实例目录名（包含直接导入或历史遗留的系统安装结果）。</summary>
    Public Function ListWinDshVersions() As List(Of String)
        ' Collects version folder names from every root that exists. A folder counts only if it
        ' holds dsh.cmd, and names are deduplicated case-insensitively, so the copy in an earlier
        ' root hides later ones.
        Dim Result As New List(Of String)
        Try
            For Each Root In WinVersionRoots(Nothing)
                If Not IO.Directory.Exists(Root) Then Continue For
                Try
                    For Each Directory In IO.Directory.GetDirectories(Root)
                        Dim Name = IO.Path.GetFileName(Directory)
                        If IO.File.Exists(IO.Path.Combine(Directory, "dsh.cmd")) AndAlso
                           Not Result.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Result.Add(Name)
                    Next
                Catch ex As Exception
                    ' One unreadable root is logged and skipped, so the other roots are still
                    ' listed.
                    Logger.Warn(ex, $"[WinRuntime] 无法扫描版本目录：{Root}", LogBehavior.ToastIfDebug)
                End Try
            Next
            ' Sorted newest first. The package-version comparison is negated, so 1.10.0 sorts
            ' before 1.9.0. When that comparison throws or ties, as with non-version instance
            ' names, names fall back to reverse case-insensitive order.
            Result.Sort(Function(A, B)
                            Try
                                Dim UpdateComparison = ModHarness.CompareDshPackageVersions(A, B)
                                If UpdateComparison <> 0 Then Return -UpdateComparison
                            Catch
                            End Try
                            Return String.Compare(B, A, StringComparison.OrdinalIgnoreCase)
                        End Function)
        Catch ex As Exception
            Logger.Warn(ex, "[WinRuntime] 枚举原生 dsh 版本库失败", LogBehavior.ToastIfDebug)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns the user's saved selection if it still exists, matched case-insensitively after
    ''' trimming. Otherwise it returns the newest listed version, or an empty string when none is
    ''' installed.
    ''' </summary>
    Public Function BestWinDshVersion() As String
        Dim Versions = ListWinDshVersions()
        If Versions.Count = 0 Then Return ""
        Dim Selected = Settings.Get(Of String)("HarnessSelectedVersionWin", Nothing)
        If Not String.IsNullOrWhiteSpace(Selected) Then
            Dim Match = Versions.FirstOrDefault(Function(v) v.Equals(Selected.Trim(), StringComparison.OrdinalIgnoreCase))
            If Match IsNot Nothing Then Return Match
        End If
        Return Versions.First()
    End Function

    ''' <summary>定位原生 dsh。明确实例名时只解析该实例；未指定时启动器默认使用最高已安装版本。</summary>
    Public Function FindWinDsh(Optional VersionDir As String = "") As WinDshInfo
        ' Fallback chain: the named version (or the best one) in the version roots, then the
        ' legacy prefix, then the first `where dsh` hit. A PATH hit has no prefix directory and is
        ' marked as non-private.
        Dim Name = If(String.IsNullOrWhiteSpace(VersionDir), BestWinDshVersion(), VersionDir.Trim())
        If Not String.IsNullOrWhiteSpace(Name) Then
            Dim VersionPath = WinVersionDir(Name)
            If IO.File.Exists(VersionPath & "dsh.cmd") Then
                Return New WinDshInfo With {.CmdPath = VersionPath & "dsh.cmd", .PrefixDir = VersionPath, .VersionDir = Name, .IsPrivate = True}
            End If
        End If
        Dim LegacyCmd = WinPrefixDir & "dsh.cmd"
        If IO.File.Exists(LegacyCmd) Then Return New WinDshInfo With {.CmdPath = LegacyCmd, .PrefixDir = WinPrefixDir, .IsPrivate = True}
        Try
            Dim Result = ModWsl.RunProcessCapture("where.exe", "dsh", 5000, False, False)
            If Result.Item1 = 0 Then
                Dim Line = Result.Item2.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                If Not String.IsNullOrWhiteSpace(Line) Then Return New WinDshInfo With {.CmdPath = Line.Trim(), .PrefixDir = "", .IsPrivate = False}
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>Windows 原生状态摘要（供 UI 展示）。</summary>
    Public Function GetWinRuntimeStatus() As String
        Dim Node = FindWinNode()
        ' `Node.VersionOk` applies the dsh support rule, and the text below describes that rule
        ' for the user.
        Dim NodeText = If(Node Is Nothing, "Node.js：未检测到",
            If(Node.VersionOk, $"Node.js：{Node}", $"Node.js：版本过低（{Node}，需要 Node.js ≥22.18（22 线）或 ≥24.2（24 线））"))
        Dim Versions = ListWinDshVersions()
        Dim DshText As String
        If Versions.Count > 0 Then
            ' When the version roots hold any versions, the legacy and PATH lookups are not shown.
            DshText = $"dsh 版本库（{Versions.Count} 个）：{Versions.Join("、")}" & vbCrLf & $"当前使用：{BestWinDshVersion()}"
        Else
            Dim Dsh = FindWinDsh("")
            DshText = If(Dsh Is Nothing, "dsh：未安装", $"dsh：{Dsh}")
        End If
        Return NodeText & vbCrLf & DshText
    End Function

    ''' <summary>补全 Windows 原生环境所缺项：只检查 Node，不包括 dsh。</summary>
    Public Function WinEnvGap() As String
        ' Returns a list of missing items joined for display; an empty string means nothing is
        ' missing. Only the Node runtime is checked, so a machine with no dsh still counts as
        ' ready.
        Dim Missing As New List(Of String)
        Dim Node = FindWinNode()
        If Node Is Nothing Then
            Missing.Add("Node.js（未检测到）")
        ElseIf Not Node.VersionOk Then
            Missing.Add($"Node.js ≥22.18（22 线）或 ≥24.2（24 线）（当前 {Node.Version}）")
        End If
        Return String.Join("、", Missing)
    End Function

    ''' <summary>Windows 原生环境是否已准备好（用于 OnRunStart 守门）。</summary>
    Public Function IsWinEnvReady() As Boolean
        Return WinEnvGap() = ""
    End Function

    ''' <summary>创建补全 Windows 原生环境的 Loader：下载安装便携 Node；dsh 另行安装。</summary>
    Public Function CreateWinEnvCompleteLoader() As ModLoader.LoaderCombo(Of Integer)
        ' Alias kept so both entry points build the same single-task Node install loader.
        Return CreateWinRuntimeInstallLoader()
    End Function

    ''' <summary>指定端口是否已被监听（用于 dsh 启动前判断是否已在运行）。</summary>
    Public Function IsWinPortInUse(Port As Integer) As Boolean
        Try
            ' Checks only active TCP listeners on the given port, across all local addresses. If
            ' the enumeration fails, the port is reported as free.
            Return IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(e) e.Port = Port)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 让 Windows 原生子进程拿到启动运行所需的上下文 env:官方的 DSH_HOME 与 PATH 注入。
    ''' </summary>
    ''' <remarks>
    ''' PATH 把启动器私有 Node 的 bin 目录和包含 dsh.cmd 的目录前置,否则 bin.js 与内部
    ''' 逻辑里的 spawn('dsh') 可能解析到别的 nvm/fnm 版本,启动器判定的版本与真正执行的不一致。
    ''' </remarks>
    Public Sub ApplyWinRuntimeEnv(StartInfo As ProcessStartInfo, Node As WinNodeInfo, Dsh As WinDshInfo, Optional DshHome As String = Nothing)
        ' DSH_HOME is always set. An explicit home wins; otherwise the per-process default from
        ' the home module is used.
        StartInfo.EnvironmentVariables("DSH_HOME") = If(String.IsNullOrWhiteSpace(DshHome), ModDshHome.DshHomeForProcess(Nothing), DshHome)
        Dim Front As New List(Of String)
        ' Only a portable Node has its folder prepended. A system Node is already on PATH by its
        ' own install, so it is left where it is.
        If Node IsNot Nothing AndAlso Node.IsPrivate Then Front.Add(Node.BinDir)
        If Dsh IsNot Nothing AndAlso Dsh.CmdPath <> "" Then Front.Add(IO.Path.GetDirectoryName(Dsh.CmdPath))
        If Front.Count > 0 Then
            Dim OrigPath = StartInfo.EnvironmentVariables("PATH")
            ' Example: a Node bin folder A and a dsh.cmd folder B give `A;B;<old PATH>`. Distinct
            ' keeps a single copy when both are the same folder.
            StartInfo.EnvironmentVariables("PATH") = Front.Distinct().Join(";") & ";" & OrigPath
        End If
    End Sub

    ''' <summary>
    ''' 在 Windows 原生下运行一条命令并捕获输出(安装 / KV / 查询用)。
    ''' </summary>
    ''' <param name="Cancellation">外部取消令牌。</param>
    ''' <param name="OnOutput">
    ''' 每行输出到达时立即回调一次，用于向前端 UI 转发安装进度等实时事件。
    ''' </param>
    Public Function RunWinCapture(FileName As String, Arguments As String, TimeoutMs As Integer,
                                  Optional Node As WinNodeInfo = Nothing, Optional Dsh As WinDshInfo = Nothing,
                                  Optional ExtraEnv As Dictionary(Of String, String) = Nothing,
                                  Optional Cancellation As Threading.CancellationToken = Nothing,
                                  Optional OnOutput As Action(Of String) = Nothing,
                                  Optional BeforeStop As Action = Nothing) As (Integer, String, String)
        ' Throws before any process starts if the caller has already cancelled.
        Cancellation.ThrowIfCancellationRequested()
        Dim StartInfo As New ProcessStartInfo() With {
            .FileName = FileName, .Arguments = Arguments,
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True,
            .CreateNoWindow = True, .StandardOutputEncoding = Text.Encoding.UTF8, .StandardErrorEncoding = Text.Encoding.UTF8
        }
        ' Applied in this order: runtime env, the prompt switch, then proxy, then ExtraEnv. Later
        ' writes overwrite earlier ones, so ExtraEnv can override any of them.
        ApplyWinRuntimeEnv(StartInfo, Node, Dsh, Nothing)
        ' 关闭 Corepack 的下载确认提示，避免等待输入而卡死。
        StartInfo.EnvironmentVariables("COREPACK_ENABLE_DOWNLOAD_PROMPT") = "0"
        ' 注入代理设置。
        ModProxy.ApplyProxyEnv(StartInfo, False)
        If ExtraEnv IsNot Nothing Then
            For Each KV In ExtraEnv
                StartInfo.EnvironmentVariables(KV.Key) = KV.Value
            Next
        End If
        ' Standard input is redirected and closed at once, so a child that tries to read input
        ' sees end-of-file instead of waiting.
        Dim Proc = ModBase.StartProcess(StartInfo)
        Try
            Proc.StandardInput.Close()
        Catch
        End Try
        ' 线程安全：OutputDataReceived/ErrorDataReceived 在线程池上并发触发，
        ' StringBuilder 不是线程安全的，这里用锁保证。
        Dim Output = New Text.StringBuilder()
        ' Stderr lines are collected separately, but they reach OnOutput through the same callback
        ' as stdout lines. OnOutput runs outside the lock and may be called from two threads at
        ' once.
        Dim Err = New Text.StringBuilder()
        Dim SyncObj = New Object()
        AddHandler Proc.OutputDataReceived, Sub(s, e)
                                                If e.Data Is Nothing Then Return
                                                OnOutput?.Invoke(e.Data)
                                                SyncLock SyncObj
                                                    Output.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        AddHandler Proc.ErrorDataReceived, Sub(s, e)
                                               If e.Data Is Nothing Then Return
                                               OnOutput?.Invoke(e.Data)
                                               SyncLock SyncObj
                                                   Err.AppendLine(e.Data)
                                               End SyncLock
                                           End Sub
        ' Both asynchronous readers start before the wait loop, so a chatty child cannot fill a
        ' pipe buffer and stall.
        Proc.BeginOutputReadLine()
        Proc.BeginErrorReadLine()
        Try
            Dim Watch = Stopwatch.StartNew()
            ' Polls every 100 ms, so cancellation is noticed within about 100 ms and the timeout
            ' is measured with a stopwatch. On timeout, BeforeStop runs first, then the process
            ' tree is killed, and the result is exit code -1 with a timeout note appended to
            ' stderr.
            While Not Proc.WaitForExit(100)
                Cancellation.ThrowIfCancellationRequested()
                If Watch.ElapsedMilliseconds >= TimeoutMs Then
                    BeforeStop?.Invoke()
                    StopWinCaptureTree(Proc)
                    SyncLock SyncObj
                        Return (-1, Output.ToString(), Err.ToString() & vbLf & "等待进程退出超时（" & TimeoutMs & "ms）")
                    End SyncLock
                End If
            End While
            ' Cancellation is checked again after exit, so a cancel that arrived during the final
            ' poll still throws OperationCanceledException instead of returning a result.
            Cancellation.ThrowIfCancellationRequested()
            ' WaitForExit(timeout) 已返回但异步读可能还没把所有 Data 事件投完，
            ' 再调 WaitForExit() 等待事件队列处理完再返回。
            Task.Run(Sub() Proc.WaitForExit()).Wait(2000)
            ' Output is read under the lock so no handler can append while the strings are built.
            SyncLock SyncObj
                Return (Proc.ExitCode, Output.ToString(), Err.ToString())
            End SyncLock
        Finally
            ' Reached on cancellation or on any exception. A still-running child gets BeforeStop
            ' and then a tree kill, and the inner Finally makes sure the kill happens even if
            ' BeforeStop throws.
            If Not Proc.HasExited Then
                Try
                    BeforeStop?.Invoke()
                Finally
                    StopWinCaptureTree(Proc)
                End Try
            End If
            Try
                Proc.CancelOutputRead()
            Catch
            End Try
            Try
                Proc.CancelErrorRead()
            Catch
            End Try
            ' The readers are cancelled and the process is disposed on every exit path, including
            ' the timeout return.
            Proc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Kills the process and all its descendants, so nested shells and node children started by
    ''' cmd.exe do not outlive a cancelled or timed-out command.
    ''' </summary>
    Friend Sub StopWinCaptureTree(Proc As Process)
        Try
            If Proc.HasExited Then Return
            Dim TaskkillPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "taskkill.exe")
            ' `/T` includes child processes and `/F` forces termination; taskkill is taken from
            ' the system folder, not from PATH.
            Dim StartInfo As New ProcessStartInfo(TaskkillPath, $"/PID {Proc.Id} /T /F")
            StartInfo.UseShellExecute = False
            StartInfo.CreateNoWindow = True
            StartInfo.RedirectStandardOutput = True
            StartInfo.RedirectStandardError = True
            Using TaskkillProc = Process.Start(StartInfo)
                ' Both taskkill streams are drained in the background so a full pipe cannot block
                ' it; its exit is awaited for at most 5 seconds.
                TaskkillProc.StandardOutput.ReadToEndAsync()
                TaskkillProc.StandardError.ReadToEndAsync()
                TaskkillProc.WaitForExit(5000)
            End Using
            ' If taskkill did not end the root process, it is killed directly. The method then
            ' waits up to 5 seconds for the exit to be observed.
            If Not Proc.HasExited Then Proc.Kill()
            Proc.WaitForExit(5000)
        Catch ex As Exception
            ' A failure is logged, and a last direct Kill is attempted with its own errors
            ' ignored.
            Logger.Warn(ex, "停止安装进程树失败", LogBehavior.ToastIfDebug)
            Try
                If Not Proc.HasExited Then Proc.Kill()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>创建安装 Windows 原生运行时（私有便携 Node）的 Loader。</summary>
    Public Function CreateWinRuntimeInstallLoader() As ModLoader.LoaderCombo(Of Integer)
        ' A single weighted task running WinNodeInstallRun; the combo is shown in the UI.
        Dim InstallTask As New ModLoader.LoaderTask(Of Integer, Integer)("安装 Node.js 运行环境", AddressOf WinNodeInstallRun, Nothing, Threading.ThreadPriority.Normal) With {.ProgressWeight = 1}
        Return New ModLoader.LoaderCombo(Of Integer)("安装 Windows 原生 Node.js 运行环境", New ModLoader.LoaderBase() {InstallTask}) With {.Show = True}
    End Function

    Public Function CreateWinDshVersionInstallLoader(NpmVersion As String, Optional InstanceName As String = "") As ModLoader.LoaderCombo(Of Integer)

        ' A blank version gives the unversioned spec, which makes the install step resolve the
        ' newest published version.
        Dim PackageSpec = If(String.IsNullOrWhiteSpace(NpmVersion), "@deepseek-ai/dsh", $"@deepseek-ai/dsh@{NpmVersion.Trim()}")
        Dim ProgressText = If(String.IsNullOrWhiteSpace(NpmVersion), "最新版", NpmVersion.Trim())
        Dim InputSpec = If(String.IsNullOrWhiteSpace(InstanceName), PackageSpec, $"{InstanceName.Trim()}|{PackageSpec}")
        ' Node preparation runs first and returns at once when a usable Node with npm exists. The
        ' weights 6 and 4 give it 60% of the combined progress bar.
        Dim NodeTask As New ModLoader.LoaderTask(Of Integer, Integer)("准备 Node.js 运行环境", AddressOf WinNodeInstallRun, Nothing, Threading.ThreadPriority.Normal) With {.ProgressWeight = 6}
        Dim DshTask As New ModLoader.LoaderTask(Of String, Integer)($"安装 DeepSeek Harness {ProgressText}", AddressOf WinDshInstallRun, Function() InputSpec, Threading.ThreadPriority.Normal) With {.ProgressWeight = 4}
        Return New ModLoader.LoaderCombo(Of Integer)($"安装 Windows 原生 dsh（{ProgressText}）", New ModLoader.LoaderBase() {NodeTask, DshTask}) With {.Show = True}
    End Function

    ''' <summary>取某 Node 的 npm.cmd 路径。</summary>
    Friend Function NpmCmdPathFor(Node As WinNodeInfo) As String
        ' npm.cmd is expected beside node.exe. With no Node or an empty path the result is an
        ' empty string, which callers treat as "no npm".
        Return If(Node Is Nothing OrElse Node.BinDir = "", "", IO.Path.Combine(Node.BinDir, "npm.cmd"))
    End Function

    ''' <summary>下载并解压私有便携 Node 到 %USERPROFILE%\.dsh-win\node\。</summary>
    Private Sub WinNodeInstallRun(Loader As ModLoader.LoaderTask(Of Integer, Integer))
        ' The download is skipped only when the found Node meets the version rule and has npm.cmd
        ' beside it. A system Node without npm, or one that is too old, leads to a portable
        ' download that does not touch the system install.
        Dim Existing = FindWinNode()
        If Existing IsNot Nothing AndAlso Existing.VersionOk AndAlso IO.File.Exists(NpmCmdPathFor(Existing)) Then
            Logger.Info($"[WinRuntime] 已有可用 Node（含 npm），跳过下载：{Existing}", LogBehavior.None)
            Loader.Progress = 1.0
            Return
        ElseIf Existing IsNot Nothing Then
            Logger.Info($"[WinRuntime] 现有 Node 不可用（{Existing}，版本不满足或缺 npm），下载便携版到私有目录", LogBehavior.None)
        End If
        Loader.Progress = 0.05
        ' Each candidate is a tuple: zip URL, checksum-list URL and zip file name. A source whose
        ' index cannot be fetched or parsed is skipped, and URLs already listed are not added
        ' twice.
        Dim ZipUrls As New List(Of (String, String, String))
        For Each BaseUrl In NodeDistBases
            Try
                Dim VerStr = ResolveLatestNodeVersion(BaseUrl)
                Dim ZipName = $"node-v{VerStr}-win-x64.zip"
                Dim ZipUrl = $"{BaseUrl}v{VerStr}/{ZipName}"
                If Not ZipUrls.Any(Function(c) c.Item1 = ZipUrl) Then ZipUrls.Add((ZipUrl, $"{BaseUrl}v{VerStr}/SHASUMS256.txt", ZipName))
                Logger.Info($"[WinRuntime] Node 便携版候选地址（{NodeMajorLine} 线最新 v{VerStr}）：{ZipUrl}", LogBehavior.None)
            Catch ex As Exception
                Logger.Warn(ex, $"[WinRuntime] 从 {BaseUrl} 解析 Node 版本失败，尝试下一个源", LogBehavior.ToastIfDebug)
            End Try
        Next
        If ZipUrls.Count = 0 Then Throw New Exception("无法获取 Node.js 版本信息，请检查网络后重试。")
        ' One fixed temp path is reused for each attempt; the next candidate's download overwrites
        ' a failed earlier one.
        Dim ZipPath = ModBase.PathTemp & "dsh-win-node.zip"
        Dim Downloaded = False : Dim LastError As Exception = Nothing
        For Each Candidate In ZipUrls
            Try
                ' The download fills progress from 5% to 80%. A checksum mismatch counts as a
                ' failed source, and the next candidate is tried.
                DownloadWithProgress(Candidate.Item1, ZipPath, Loader, 0.05, 0.8)
                VerifyNodeZipChecksum(ZipPath, Candidate.Item2, Candidate.Item3)
                Downloaded = True : Exit For
            Catch ex As Exception
                LastError = ex
                Logger.Warn(ex, $"[WinRuntime] 从 {Candidate.Item1} 下载失败，尝试下一个源", LogBehavior.ToastIfDebug)
            End Try
        Next
        If Not Downloaded Then Throw New Exception("便携 Node 下载失败，请检查网络后重试。", LastError)
        Loader.Progress = 0.85
        ' Extraction goes to a fresh temp folder first, and the live Node folder is deleted only
        ' after extraction has succeeded.
        Dim TempDir = ModBase.PathTemp & "dsh-win-node\"
        If IO.Directory.Exists(TempDir) Then IO.Directory.Delete(TempDir, True)
        IO.Directory.CreateDirectory(TempDir)
        IO.Compression.ZipFile.ExtractToDirectory(ZipPath, TempDir)
        ' 解压到 WinNodeDir（移除 RootDir 层，将其内容上移）
        If IO.Directory.Exists(WinNodeDir) Then IO.Directory.Delete(WinNodeDir, True)
        IO.Directory.CreateDirectory(WinNodeDir)
        ' The archive holds a single top-level folder. Its contents are copied up one level, so
        ' node.exe lands directly in WinNodeDir, and the layout is rejected if node.exe is not
        ' there.
        Dim RootDir = IO.Directory.GetDirectories(TempDir).FirstOrDefault()
        If RootDir Is Nothing OrElse Not IO.File.Exists(IO.Path.Combine(RootDir, "node.exe")) Then Throw New Exception("便携 Node 压缩包结构异常，未找到 node.exe。")
        For Each F In IO.Directory.GetFiles(RootDir) : IO.File.Copy(F, IO.Path.Combine(WinNodeDir, IO.Path.GetFileName(F)), True) : Next
        For Each D In IO.Directory.GetDirectories(RootDir) : CopyDirectory(D, IO.Path.Combine(WinNodeDir, IO.Path.GetFileName(D))) : Next
        IO.Directory.Delete(TempDir, True)
        If IO.File.Exists(ZipPath) Then IO.File.Delete(ZipPath)
        ' The installed copy must run and pass the version rule; otherwise the install is reported
        ' as failed.
        Dim NodeCheck = ProbeWinNode(WinNodeDir & "node.exe", True)
        If NodeCheck Is Nothing OrElse Not NodeCheck.VersionOk Then Throw New Exception("便携 Node 安装后验证失败，请重试。")
        Logger.Info($"[WinRuntime] 便携 Node 安装完成：{NodeCheck}", LogBehavior.None)
        Loader.Progress = 1.0
    End Sub

    ''' <summary>按 SHASUMS256.txt 核对便携 Node 压缩包的 SHA-256。</summary>
    Private Sub VerifyNodeZipChecksum(ZipPath As String, SumsUrl As String, ZipName As String)
        Dim Sums = ModNet.NetRequestByLoader(SumsUrl, 20000, False, False)
        Dim Expected As String = Nothing
        For Each Line In Sums.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim Parts = Line.Trim().Split({" "c, "*"c}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length = 2 AndAlso Parts(1) = ZipName Then Expected = Parts(0) : Exit For
        Next
        If Expected Is Nothing Then Throw New IO.InvalidDataException($"SHASUMS256.txt 中没有 {ZipName} 的校验值。")
        Dim Actual As String
        Using Sha = Security.Cryptography.SHA256.Create(), Stream = IO.File.OpenRead(ZipPath)
            ' BitConverter produces uppercase pairs separated by dashes; removing the dashes gives
            ' plain hex, compared with the expected value case-insensitively.
            Actual = BitConverter.ToString(Sha.ComputeHash(Stream)).Replace("-", "")
        End Using
        If Not Actual.Equals(Expected, StringComparison.OrdinalIgnoreCase) Then Throw New IO.InvalidDataException("便携 Node 压缩包 SHA-256 校验不一致。")
    End Sub

    ''' <summary>从 Node.js dist 索引解析指定 Node 主线的最新版本号。</summary>
    Private Function ResolveLatestNodeVersion(Base As String) As String
        ' Scans the whole index page for `v<major>.<minor>.<patch>` strings, so any listing that
        ' names the versions works, whatever its markup.
        Dim Html = ModNet.NetRequestByLoader(Base, 20000, False, False)
        Dim Best As New Version(0, 0)
        For Each Match As Match In Regex.Matches(Html, "v(\d+\.\d+\.\d+)")
            Dim V As Version = Nothing
            ' Versions compare numerically by component. For example, 24.11.1 beats 24.9.0, and
            ' versions of other major lines are ignored.
            If Version.TryParse(Match.Groups(1).Value, V) AndAlso V.Major = NodeMajorLine AndAlso V > Best Then
                Best = V
            End If
        Next
        ' Version 0.0 stays in place only if no release of the required major line appeared.
        If Best = New Version(0, 0) Then Throw New Exception($"该源上没有找到 {NodeMajorLine} 线的可用版本。")
        ' Formatted with three components, for example `24.11.1`, matching the folder and zip
        ' names in the dist tree.
        Return Best.ToString(3)
    End Function

    ''' <summary>下载文件并按字节进度更新 Loader。</summary>
    Private Sub DownloadWithProgress(Url As String, TargetPath As String, Loader As ModLoader.LoaderTask(Of Integer, Integer), ProgressFrom As Double, ProgressTo As Double)
        Using Client As New Net.WebClient()
            Dim LastBytes As Long = 0
            AddHandler Client.DownloadProgressChanged, Sub(s, e)
                                                           ' Maps percentage into the given slice. Example: 50%
                                                           ' with the range 0.05 to 0.8 gives 0.05 + 0.5 × 0.75
                                                           ' = 0.425.
                                                           Loader.Progress = ProgressFrom + (e.ProgressPercentage / 100.0) * (ProgressTo - ProgressFrom)
                                                           ' Events report cumulative bytes, so the difference
                                                           ' from the previous event is passed on as new
                                                           ' traffic; clamping at zero guards against a count
                                                           ' that moves backwards.
                                                           Dim Delta = e.BytesReceived - LastBytes
                                                           LastBytes = e.BytesReceived
                                                           ModNetExternal.ReportExternalNetActivity(Math.Max(0L, Delta), 0)
                                                       End Sub
            ' Reports that one external transfer has started, before any bytes arrive.
            ModNetExternal.ReportExternalNetActivity(0L, 1)
            ' Blocks until the download finishes; a failure surfaces as an exception wrapped by
            ' the task.
            Client.DownloadFileTaskAsync(Url, TargetPath).Wait()
        End Using
    End Sub

    ''' <summary>递归复制目录。</summary>
    Private Sub CopyDirectory(Source As String, Target As String)
        ' Existing files in the target are overwritten; files already in the target that the
        ' source lacks are left in place.
        IO.Directory.CreateDirectory(Target)
        For Each F In IO.Directory.GetFiles(Source) : IO.File.Copy(F, IO.Path.Combine(Target, IO.Path.GetFileName(F)), True) : Next
        For Each D In IO.Directory.GetDirectories(Source) : CopyDirectory(D, IO.Path.Combine(Target, IO.Path.GetFileName(D))) : Next
    End Sub

    ''' <summary>截断文本至 MaxLength 字符，用于日志等场景。</summary>
    Private Function TruncateText(Text As String, MaxLength As Integer) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        ' A null or empty input gives an empty string; otherwise at most MaxLength characters are
        ' kept from the start.
        Return Text.Substring(0, Math.Min(Text.Length, MaxLength))
    End Function

    ''' <summary>读取已装 dsh 的版本号（未装返回空串）。</summary>
    Public Function GetWinDshInstalledVersion(Optional VersionDir As String = "") As String
        Try
            ' A blank name reads the legacy prefix; otherwise the named version is resolved across
            ' all roots. Any read or parse error returns an empty string.
            Dim PkgJson = (If(String.IsNullOrWhiteSpace(VersionDir), WinPrefixDir, WinVersionDir(VersionDir))) & "node_modules\@deepseek-ai\dsh\package.json"
            If Not IO.File.Exists(PkgJson) Then Return ""
            Dim Pkg = JObject.Parse(IO.File.ReadAllText(PkgJson))
            Return If(Pkg("version")?.ToString(), "").Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>判断已装版本是否符合预期版本（规范化 v 前缀比较）。</summary>
    Public Function WinDshVersionMatches(Installed As String, Wanted As String) As Boolean
        If String.IsNullOrWhiteSpace(Installed) OrElse String.IsNullOrWhiteSpace(Wanted) Then Return False
        ' Both sides are trimmed and lose leading `v`s before a case-insensitive comparison. For
        ' example, `v1.2.3` matches `1.2.3`, and a blank value never matches.
        Return Installed.Trim().TrimStart("v"c).Equals(Wanted.Trim().TrimStart("v"c), StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Successful pnpm probes keyed by entry point, arguments, Node path and the entry file's write
    ''' time, each mapped to the UTC time until which it is trusted. Failures are never stored here.
    ''' </summary>
    Private ReadOnly PnpmProbeCache As New Concurrent.ConcurrentDictionary(Of String, DateTime)

    Private Function ProbePnpmInvocation(Exe As String, Prefix As String, Node As WinNodeInfo) As Boolean
        ' The entry file's write time is part of the key, so replacing or updating the pnpm file
        ' produces a new key and forces a fresh probe.
        Dim CacheKey = $"{Exe}|{Prefix}|{Node?.ExePath}|{IO.File.GetLastWriteTimeUtc(Exe).Ticks}"
        Dim ValidUntil As DateTime
        If PnpmProbeCache.TryGetValue(CacheKey, ValidUntil) AndAlso DateTime.UtcNow < ValidUntil Then Return True
        Try
            ' Runs `<exe> <prefix> --version` through cmd.exe with a 15-second limit and the given
            ' Node's environment.
            Dim Probe = RunWinCapture("cmd.exe", $"/d /c ""{ModHarness.QuoteWindowsArgument(Exe)} {Prefix} --version""", 15000, Node, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' The trimmed output must be a bare semantic version, optionally with a pre-release or
            ' build suffix. Any warning lines mixed into the output make the probe fail.
            If Probe.Item1 <> 0 OrElse Not Regex.IsMatch(Probe.Item2.Trim(), "^\d+\.\d+\.\d+(?:[-+].*)?$") Then Return False
            ' A success is trusted for five minutes.
            PnpmProbeCache(CacheKey) = DateTime.UtcNow.AddMinutes(5)
            Logger.Info($"[Pnpm] 已验证 {Exe}，版本 {Probe.Item2.Trim()}", LogBehavior.None)
            Return True
        Catch ex As Exception
            ' Cancellation is rethrown; any other failure is logged and only marks this entry
            ' point as unusable.
            ex.ThrowIfCanceled()
            Logger.Warn(ex, $"[Pnpm] 入口不可用：{Exe}", LogBehavior.ToastIfDebug)
            Return False
        End Try
    End Function

    ''' <summary>查找可用的 pnpm 入口，返回（可执行文件, 前置参数）；找不到时返回空串。</summary>
    Public Function ResolvePnpmInvocation(Node As WinNodeInfo) As (String, String)
        ' Search order: fixed per-user locations, then `where` for .cmd, .exe and .bat in turn,
        ' then a Unix-style script run through node. Each candidate must pass the version probe
        ' before it is returned.
        Dim UserProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Dim LocalAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim AppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        For Each Candidate In {IO.Path.Combine(UserProfile, ".local", "bin", "pnpm.cmd"),
                               IO.Path.Combine(UserProfile, ".local", "bin", "pnpm.exe"),
                               IO.Path.Combine(LocalAppData, "pnpm", "pnpm.exe"),
                               IO.Path.Combine(AppData, "npm", "pnpm.cmd")}
            If IO.File.Exists(Candidate) AndAlso ProbePnpmInvocation(Candidate, "", Node) Then Return (Candidate, "")
        Next
        For Each Ext In {"cmd", "exe", "bat"}
            Try
                ' Runs with the given Node's PATH prefix, so the lookup sees the same PATH that a
                ' later pnpm call will use.
                Dim Result = RunWinCapture("cmd.exe", $"/d /c where pnpm.{Ext}", 15000, Node, Nothing, Nothing, Nothing, Nothing, Nothing)
                If Result.Item1 = 0 Then
                    Dim Line = Result.Item2.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                    If Not String.IsNullOrWhiteSpace(Line) AndAlso IO.File.Exists(Line.Trim()) AndAlso ProbePnpmInvocation(Line.Trim(), "", Node) Then
                        Return (Line.Trim(), "")
                    End If
                End If
            Catch ex As Exception
                Logger.Warn(ex, $"[WinRuntime] 查找 pnpm.{Ext} 失败", LogBehavior.ToastIfDebug)
            End Try
        Next
        ' A shebang script with no extension cannot be run by cmd.exe. It is handed to node.exe as
        ' the first argument instead, so the result is node.exe with the quoted script as the
        ' prefix arguments.
        Dim UnixEntry = IO.Path.Combine(UserProfile, ".local", "bin", "pnpm")
        If IO.File.Exists(UnixEntry) AndAlso Node IsNot Nothing AndAlso IO.File.Exists(Node.ExePath) Then
            Logger.Info("[WinRuntime] pnpm 只有 Unix 式入口，改用 node 直接执行", LogBehavior.None)
            If ProbePnpmInvocation(Node.ExePath, ModHarness.QuoteWindowsArgument(UnixEntry), Node) Then
                Return (Node.ExePath, ModHarness.QuoteWindowsArgument(UnixEntry))
            End If
        End If
        ' A pair of empty strings means no usable pnpm; the callers then skip the pnpm path.
        Return ("", "")
    End Function

    ''' <summary>创建一个 Windows 原生 dsh 版本目录下的 dsh.cmd 垫片（参照 npm bin shim）。</summary>
    Public Sub WriteWinDshShim(VersionDirPath As String)
        ' 必须用 CRLF：这是一个脚本，Windows cmd.exe 可能不接受 LF 行尾；
        ' %dp0%node.exe 优先用私有 node，若不存在则回退到系统 PATH 上的 node
        Dim Script = "@ECHO off" & vbCrLf &
                     "SETLOCAL" & vbCrLf &
                     "SET ""dp0=%~dp0""" & vbCrLf &
                     "IF EXIST ""%dp0%node.exe"" (" & vbCrLf &
                     "  SET ""_prog=%dp0%node.exe""" & vbCrLf &
                     ") ELSE (" & vbCrLf &
                     "  SET ""_prog=node""" & vbCrLf &
                     "  SET PATHEXT=%PATHEXT:;.JS;=;%" & vbCrLf &
                     ")" & vbCrLf &
                     "endLocal & goto #_undefined_# 2>NUL || title %COMSPEC% & ""%_prog%"" ""%dp0%node_modules\@deepseek-ai\dsh\lib\bin.js"" %*" & vbCrLf
        ' Written as UTF-8 without a byte-order mark, so cmd.exe does not read stray bytes before
        ' `@ECHO off`. Any existing dsh.cmd in the folder is overwritten.
        IO.File.WriteAllText(IO.Path.Combine(VersionDirPath, "dsh.cmd"), Script,
                             New Text.UTF8Encoding(False))
    End Sub

    Friend Function RunPnpmInDir(Exe As String, PrefixArgs As String, TargetDir As String,
                                 PnpmArgs As String, TimeoutMs As Integer, Node As WinNodeInfo,
                                 Optional Cancellation As Threading.CancellationToken = Nothing,
                                 Optional Dsh As WinDshInfo = Nothing,
                                 Optional OnOutput As Action(Of String) = Nothing,
                                 Optional DirectoryAlreadyLocked As Boolean = False) As (Integer, String, String)
        ' Takes the per-directory pnpm lock unless the caller already holds it. In VB, `Using
        ' Nothing` disposes nothing, so when DirectoryAlreadyLocked is true the block runs without
        ' any lock of its own.
        Using If(DirectoryAlreadyLocked, Nothing, ModPnpmOperations.AcquirePnpmDirectory(ModPnpmOperations.NativePnpmKey(TargetDir)))
            ' A short random suffix keeps parallel runs from sharing a script file.
            Dim ScriptPath = IO.Path.Combine(ModBase.PathTemp, $"dsh-pnpm-{Guid.NewGuid().ToString("N").Substring(0, 8)}.bat")
            Dim ScriptText = New Text.StringBuilder()
            ScriptText.AppendLine("@echo off")
            ' Switches the console to UTF-8 so output matches the UTF-8 decoding set up in
            ' RunWinCapture.
            ScriptText.AppendLine("chcp 65001 >nul")
            ScriptText.AppendLine("setlocal DisableDelayedExpansion")
            ' Percent signs are doubled because batch files expand them. If the directory change
            ' fails, the script exits with code 1 before pnpm can run in the wrong folder.
            ScriptText.AppendLine($"cd /d ""{TargetDir.Replace("%", "%%")}"" || exit /b 1")
            ' `call` is needed so control returns to this script when the entry point is itself a
            ' batch file, and the next line can pass on its exit code.
            ScriptText.AppendLine($"call ""{Exe}"" {PrefixArgs} {PnpmArgs}")
            ScriptText.AppendLine("exit /b %errorlevel%")
            IO.File.WriteAllText(ScriptPath, ScriptText.ToString(), New Text.UTF8Encoding(False))
            Try
                Return RunWinCapture("cmd.exe", $"/d /c ""{ScriptPath}""", TimeoutMs, Node, Dsh, Nothing, Cancellation, OnOutput, Nothing)
            Finally
                Try
                    IO.File.Delete(ScriptPath)
                Catch ex As Exception
                    Logger.Warn(ex, "清理临时 pnpm 脚本失败", LogBehavior.ToastIfDebug)
                End Try
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Lists core packages that cannot be resolved from the installed tree. It starts at the dsh
    ''' package, finds its base package, then resolves every package mounted by the base's patch
    ''' manifest, starting from the base directory.
    ''' </summary>
    Friend Function GetDshTreeMissingWin(PrefixDir As String) As List(Of String)
        Dim Missing As New List(Of String)
        Try
            Dim BasePath = ResolveWinDshDependency(IO.Path.Combine(PrefixDir, "node_modules", "@deepseek-ai", "dsh"), "dsh-base")
            ' A missing base, or a missing manifest in the base, is reported as a single missing
            ' item instead of a full scan.
            If BasePath Is Nothing Then Missing.Add("dsh-base") : Return Missing
            Dim ManifestPath = IO.Path.Combine(BasePath, "cordis.patch.yml")
            If Not IO.File.Exists(ManifestPath) Then Return New List(Of String) From {"dsh-base/cordis.patch.yml"}
            Dim MountedPackages = ModHarness.ParseDshMountedPackages(IO.File.ReadAllText(ManifestPath))
            ' An empty mount list is treated as unreadable, not as complete, so a manifest format
            ' that cannot be recognized does not pass validation.
            If MountedPackages.Count = 0 Then Throw New IO.IOException("版本树清单没有可识别的核心插件挂载项。")
            For Each PackageName In MountedPackages
                If ResolveWinDshDependency(BasePath, PackageName) Is Nothing Then Missing.Add(PackageName)
            Next
        Catch ex As Exception
            Logger.Warn(ex, "[WinRuntime] 无法确认版本树完整性", LogBehavior.ToastIfDebug)
            ' Every failure, including the empty-manifest case above, is rethrown as one
            ' IOException with the cause attached. Callers therefore get either a list or that
            ' exception.
            Throw New IO.IOException("无法检查 dsh 版本树，请检查文件权限或占用情况。", ex)
        End Try
        Return Missing
    End Function

    ''' <summary>
    ''' Returns the dsh package's version string untrimmed, or an empty string if the manifest is
    ''' missing or cannot be parsed; ValidateWinDshInstall compares this value exactly.
    ''' </summary>
    Friend Function ReadWinDshTreeVersion(PrefixDir As String) As String
        Try
            Dim ManifestPath = IO.Path.Combine(PrefixDir, "node_modules", "@deepseek-ai", "dsh", "package.json")
            If Not IO.File.Exists(ManifestPath) Then Return ""
            Dim Manifest = JObject.Parse(IO.File.ReadAllText(ManifestPath))
            Return If(Manifest("version")?.ToString(), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Re-adds a given dsh version into an existing prefix with pnpm. It returns True once a
    ''' registry's run exits with 0 and the tree validates, and False when there is no pnpm or every
    ''' registry fails.
    ''' </summary>
    Friend Function WinDshRepair(TargetDir As String, Version As String, Node As WinNodeInfo, Loader As ModLoader.LoaderBase) As Boolean
        ' The install scope keyed by the full target path and the pnpm directory lock are held for
        ' the whole repair and released together at the end.
        Using InstallScope = BeginDshInstall("win|" & IO.Path.GetFullPath(TargetDir)), PnpmScope = ModPnpmOperations.AcquirePnpmDirectory(ModPnpmOperations.NativePnpmKey(TargetDir))
            Dim Pnpm = ResolvePnpmInvocation(Node)
            If Pnpm.Item1 = "" Then Return False
            For Each Registry In OrderedNpmRegistriesByLatency()
                Dim Tarball = NpmTarballUrl(Registry, Version)
                Logger.Info($"[WinRuntime] 修复版本树：pnpm 补装 dsh {Version}（源 {Registry}）", LogBehavior.None)
                ' While pnpm runs, a slow heartbeat moves progress from 12% to 88% over about four
                ' minutes, and it is stopped whether the command succeeds or fails.
                Dim StopRepairHeartbeat = StartProgressHeartbeat(Loader, 0.12, 0.88, 240000)
                Dim Result As (Integer, String, String)
                Try
                    Result = RunPnpmInDir(Pnpm.Item1, Pnpm.Item2, TargetDir, $"add --prefer-offline=false --offline=false --registry {Registry} {Tarball}", 600000, Node, Loader.CreateCancellationToken(), Nothing, ModPnpmOperations.PnpmProgressReceiver(Loader), False)
                Finally
                    StopRepairHeartbeat()
                End Try
                ' Packages whose build scripts pnpm skipped are parsed from both streams. If any
                ' were skipped, the add is repeated with one `--allow-build=` flag per package;
                ' the repeat result replaces the first.
                Dim Ignored = ParseIgnoredBuilds(Result.Item2 & vbLf & Result.Item3)
                If Ignored.Any Then
                    Dim AllowBuilds = String.Join(" ", Ignored.Select(Function(Name) $"--allow-build={ModHarness.QuoteWindowsArgument(Name)}").ToArray())
                    Result = RunPnpmInDir(Pnpm.Item1, Pnpm.Item2, TargetDir, $"add --prefer-offline=false --offline=false --registry {Registry} {AllowBuilds} {Tarball}", 600000, Node, Loader.CreateCancellationToken(), Nothing, ModPnpmOperations.PnpmProgressReceiver(Loader), False)
                End If
                If Result.Item1 = 0 AndAlso ValidateWinDshInstall(TargetDir, Version) = "" Then Return True
                ' The failure summary re-runs validation to report the current state of the tree,
                ' then the next registry is tried.
                Logger.Warn(ModHarness.DshInstallFailure("pnpm 修复", Registry, Result.Item1, Result.Item2, Result.Item3, ValidateWinDshInstall(TargetDir, Version)), LogBehavior.ToastIfDebug)
            Next
            Return False
        End Using
    End Function

    ''' <summary>原生模式下安装（或更新）dsh。</summary>
    Friend Sub WinDshInstallRun(Loader As ModLoader.LoaderTask(Of String, Integer))
        ' A null loader input becomes an empty spec, which installs the newest version under an
        ' instance named after it.
        WinDshInstallRunWithSpec(Loader, If(Loader.Input, ""))
    End Sub

    ''' <summary>真正的安装逻辑，直接参数化（不依赖 Loader.Input），便于不打断运行循环地复用。</summary>
    ''' <param name="InputSpec">
    ''' 可带「实例名|」前缀的包规格，如 "@deepseek-ai/dsh@1.2.3"；不带版本号时安装最新版本。
    ''' </param>
    Friend Sub WinDshInstallRunWithSpec(Loader As ModLoader.LoaderBase, InputSpec As String)
        ' Splits the optional instance prefix at the first `|`. A leading `|` (index 0) is not
        ' treated as a separator.
        Dim InstanceName = ""
        Dim spec = If(InputSpec, "")
        Dim sepIndex = spec.IndexOf("|"c)
        If sepIndex > 0 Then
            InstanceName = spec.Substring(0, sepIndex).Trim()
            spec = spec.Substring(sepIndex + 1).Trim()
        End If
        Dim PackageName = If(String.IsNullOrWhiteSpace(spec), "@deepseek-ai/dsh", spec)
        Dim VersionSpec = ""
        Dim At = PackageName.LastIndexOf("@"c)
        If At > 0 Then VersionSpec = PackageName.Substring(At + 1).Trim()
        Dim Node = FindWinNode()
        ' Requires a runnable Node that meets the version rule and has npm.cmd beside it. npm is
        ' needed even when pnpm will do the install, because it resolves the newest version and
        ' serves as the fallback installer.
        If Node Is Nothing OrElse Not Node.VersionOk Then Throw New Exception("没有可用的 Node.js，无法安装 dsh。请先补全 Node.js 运行环境。")
        Dim Npm = NpmCmdPathFor(Node)
        If Npm = "" OrElse Not IO.File.Exists(Npm) Then Throw New Exception($"未找到 npm（预期位置 {If(Npm = "", Node.ExePath, Npm)}）。Node 安装不完整（常见原因：此前下载被中断），请重试安装，启动器会自动重新下载完整的便携 Node。")
        Dim Version = VersionSpec
        If Version = "" Then
            Loader.Progress = 0.05
            ' Only reached when no version was given; the newest version across all registries is
            ' used.
            Version = ResolveWinDshLatestVersion(Npm, Node, Loader.CreateCancellationToken())
            If Version = "" Then Throw New Exception("无法获取 dsh 最新版本号，请检查网络后重试。")
        End If
        Version = ModHarness.NormalizeDshPackageVersion(Version)
        ' Without a given name, the instance folder is named after the normalized version; for
        ' example, version 1.2.3 installs into a folder named `1.2.3`.
        Dim EffectiveName = If(InstanceName <> "", InstanceName, Version)
        Dim NameError = ModDshEntry.ValidateInstanceName(EffectiveName)
        If NameError <> "" Then Throw New ArgumentException(NameError)
        ' Resolved before locking. An existing folder with this name under any root is reused; a
        ' new name goes into the current root.
        Dim TargetDir = WinVersionDir(EffectiveName)
        Using InstallScope = BeginDshInstall("win|" & IO.Path.GetFullPath(TargetDir)), PnpmScope = ModPnpmOperations.AcquirePnpmDirectory(ModPnpmOperations.NativePnpmKey(TargetDir))
            Loader.CreateCancellationToken().ThrowIfCancellationRequested()
            ' An existing dsh.cmd blocks the install unless the folder holds this exact version
            ' and fails validation. That case is treated as an interrupted install and is resumed
            ' in place.
            If IO.File.Exists(TargetDir & "dsh.cmd") Then
                If Not CanResumeWinDshInstall(TargetDir, Version) Then Throw New Exception($"已存在名为「{EffectiveName}」的实例。请换个名字，或先删除旧实例。")
                Logger.Info($"[WinRuntime] 继续修复同版本的未完成安装：{EffectiveName}", LogBehavior.None)
            End If
            IO.Directory.CreateDirectory(TargetDir)
            Loader.Progress = 0.1
            Dim pnpmFailureSummary = ""
            Dim pnpmSucceeded = False
            Dim Pnpm = ResolvePnpmInvocation(Node)
            Dim PnpmExe = Pnpm.Item1
            Dim PnpmPrefixArgs = Pnpm.Item2
            ' pnpm is tried first against each registry in latency order. The first run that exits
            ' with 0 and validates writes the dsh.cmd shim, which pnpm does not create in the
            ' prefix root, and then skips past the npm path to the final checks.
            If PnpmExe <> "" Then
                For Each Registry In OrderedNpmRegistriesByLatency()
                    Dim PnpmTarball = NpmTarballUrl(Registry, Version)
                    Dim TimeoutMs = 900000
                    Logger.Info($"[WinRuntime] 用 pnpm 安装 dsh {Version}（源 {Registry}）", LogBehavior.None)
                    ' pnpm 通道只靠转发输出获得进度，下载日志稀少时会像卡住一样；
                    ' 起一个 12%→88% 的慢速心跳，让 UI 在此期间也能稳步前进。
                    Dim StopPnpmHeartbeat = StartProgressHeartbeat(Loader, 0.12, 0.88, 240000)
                    ' Builds whose scripts were skipped are retried once with explicit allow
                    ' flags, as in the repair method, before validation.
                    Dim pnpmResult As (Integer, String, String)
                    Try
                        pnpmResult = RunPnpmInDir(PnpmExe, PnpmPrefixArgs, TargetDir, $"add --prefer-offline=false --offline=false --registry {Registry} {PnpmTarball}", TimeoutMs, Node, Loader.CreateCancellationToken(), Nothing, ModPnpmOperations.PnpmProgressReceiver(Loader), False)
                    Finally
                        StopPnpmHeartbeat()
                    End Try
                    Dim PnpmIgnored = ParseIgnoredBuilds(pnpmResult.Item2 & vbLf & pnpmResult.Item3)
                    If PnpmIgnored.Any Then
                        Dim AllowBuilds = String.Join(" ", PnpmIgnored.Select(Function(n) $"--allow-build={ModHarness.QuoteWindowsArgument(n)}").ToArray())
                        Logger.Warn($"[WinRuntime] 允许构建脚本：{PnpmIgnored.Join("、")}", LogBehavior.ToastIfDebug)
                        pnpmResult = RunPnpmInDir(PnpmExe, PnpmPrefixArgs, TargetDir, $"add --prefer-offline=false --offline=false --registry {Registry} {AllowBuilds} {PnpmTarball}", TimeoutMs, Node, Loader.CreateCancellationToken(), Nothing, ModPnpmOperations.PnpmProgressReceiver(Loader), False)
                    End If
                    Dim PnpmValidation = ValidateWinDshInstall(TargetDir, Version)
                    If pnpmResult.Item1 = 0 AndAlso PnpmValidation = "" Then
                        WriteWinDshShim(TargetDir)
                        pnpmSucceeded = True
                        Logger.Info("[WinRuntime] pnpm 安装完成，已生成 dsh.cmd 垫片", LogBehavior.None)
                        Exit For
                    End If
                    ' The latest pnpm failure is kept so that, if npm also fails, the final error
                    ' still has a summary.
                    pnpmFailureSummary = ModHarness.DshInstallFailure("pnpm", Registry, pnpmResult.Item1, pnpmResult.Item2, pnpmResult.Item3, PnpmValidation)
                    Logger.Warn($"[WinRuntime] {pnpmFailureSummary}", LogBehavior.ToastIfDebug)
                Next
                If pnpmSucceeded Then GoTo InstallValidation
            End If
            ' Fallback: `npm install -g --prefix` puts a dsh.cmd in the prefix root itself, so no
            ' shim is written on this path.
            Dim Registries = OrderedNpmRegistriesByLatency()
            Dim lastFailureSummary As String = pnpmFailureSummary
            For i = 0 To Registries.Count - 1
                Dim Registry = Registries(i)
                Dim timeoutMs = 900000
                ' The whole command runs inside one `cmd /c` with a raised Node heap limit. The
                ' prefix is quoted and has its trailing backslash removed, because `\"` would
                ' otherwise escape the closing quote.
                Dim cmdText = $"/c ""set NODE_OPTIONS=--max-old-space-size=8192 && {ModHarness.QuoteWindowsArgument(Npm)} install -g --prefix {ModHarness.QuoteWindowsArgument(TargetDir.TrimEnd("\"c))} {NpmTarballUrl(Registry, Version)} {NpmCommonArgs(Registry)}"""
                Logger.Info($"[WinRuntime] 安装 dsh {Version}（源 {Registry}，上限 {timeoutMs \ 1000} 秒）", LogBehavior.None)
                ' npm 可能长时间只在下载或写缓存而没有输出：以外部网络活动与缓存增长作为活动信号。
                Dim stopHeartbeat = StartProgressHeartbeat(Loader, 0.12, 0.88, timeoutMs)
                ' Activity trackers are reset and started before npm runs, so the heartbeat sees
                ' only this attempt's network and cache growth, and both are stopped whether npm
                ' succeeds or fails.
                ResetExternalNetActivity()
                Dim stopTrack = StartCacheGrowthTracker(True, "")
                Dim result As (Integer, String, String)
                Try
                    result = RunWinCapture("cmd.exe", cmdText, timeoutMs, Node, Nothing, Nothing, Loader.CreateCancellationToken(), ModPnpmOperations.PnpmProgressReceiver(Loader), Nothing)
                Finally
                    stopTrack()
                    stopHeartbeat()
                End Try
                Dim validationFailure = ValidateWinDshInstall(TargetDir, Version)
                ' The pnpm success flag doubles as the overall success flag here, so the throw
                ' below covers both install paths.
                If result.Item1 = 0 AndAlso validationFailure = "" Then pnpmSucceeded = True : Exit For
                lastFailureSummary = ModHarness.DshInstallFailure("npm", Registry, result.Item1, result.Item2, result.Item3, validationFailure)
                Logger.Warn($"[WinRuntime] 源 {Registry} 安装失败：{lastFailureSummary}", LogBehavior.ToastIfDebug)
                ' A hint about switching sources is shown only when another registry remains.
                If i < Registries.Count - 1 Then ModMain.Hint("当前源安装失败，正在换源重试……", ModMain.HintType.Red, True)
            Next
            If Not pnpmSucceeded Then Throw New Exception("安装 dsh 失败，完整输出见日志：" & TruncateText(lastFailureSummary, 2000))
' Both install paths meet here. The checks confirm dsh.cmd exists and every core package resolves
' before the instance is registered.
InstallValidation:
            Loader.CreateCancellationToken().ThrowIfCancellationRequested()
            Loader.Progress = 0.9
            If Not IO.File.Exists(TargetDir & "dsh.cmd") Then Throw New Exception("dsh 安装后未找到可执行文件，请重试。")
            Dim Missing = GetDshTreeMissingWin(TargetDir)
            If Missing.Count > 0 Then Throw New Exception($"dsh {Version} 安装不完整（缺少 {Missing.Count} 个核心插件包，常见原因：安装中断或内存不足）。请删除该实例后重试安装。")
            ' The new instance is selected, and its base version is recorded under the `ver:`
            ' entry key.
            ModDshEntry.SelectNewInstanceEntry(EffectiveName)
            ModDshEntry.SaveEntryBaseVer("ver:" & EffectiveName, Version)
            Logger.Info($"[WinRuntime] dsh {Version} 安装完成（实例「{EffectiveName}」：{TargetDir}）", LogBehavior.None)
            Loader.Progress = 1.0
        End Using
        ' A new version that supports the launcher link gets the bundled link plugin right away;
        ' the version itself is installed either way.
        Try
            ' Runs after the Using block, so the install scope and pnpm lock are already released.
            ' A failure here is only logged, and the installed version stays in place.
            If ModLauncherLink.SupportsLauncherPlugin(Version) Then ModLauncherLink.InstallNewNativeLauncherPlugin(EffectiveName)
        Catch ex As Exception
            Logger.Warn(ex, "[WinRuntime] 为新版本安装启动器连接插件失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>解析 npm 当前最新 dsh 版本。</summary>
    Private Function ResolveWinDshLatestVersion(NpmCmd As String, Node As WinNodeInfo, Cancellation As Threading.CancellationToken) As String
        Dim Result As String = Nothing
        ' Queries every registry, not just the fastest, and keeps the highest version reported, so
        ' one stale mirror cannot win. The last non-empty output line is the one taken as the
        ' version.
        For Each Registry In OrderedNpmRegistriesByLatency()
            Try
                Dim R = RunWinCapture("cmd.exe", $"/c ""{ModHarness.QuoteWindowsArgument(NpmCmd)} view @deepseek-ai/dsh version {NpmCommonArgs(Registry)}""", 60000, Node, Nothing, Nothing, Cancellation, Nothing, Nothing)
                If R.Item1 = 0 Then
                    Dim Candidate = ModHarness.NormalizeDshPackageVersion(R.Item2.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault())
                    If Result Is Nothing OrElse ModHarness.CompareDshPackageVersions(Candidate, Result) > 0 Then Result = Candidate
                End If
            Catch ex As Exception
                ' Cancellation is rethrown; any other per-registry failure is logged and that
                ' registry is skipped.
                ex.ThrowIfCanceled()
                Logger.Warn(ex, $"[WinRuntime] 从 {Registry} 查询 dsh 最新版本号失败", LogBehavior.ToastIfDebug)
            End Try
        Next
        ' An empty string means no registry answered, and the caller turns that into an error.
        Return If(Result, "")
    End Function

    ''' <summary>验证刚安装完的 dsh。</summary>
    Friend Function ValidateWinDshInstall(TargetDir As String, ExpectedVersion As String) As String
        ' Returns an empty string when the install is good, or else the first problem found: a
        ' missing bin.js, a version mismatch, or missing core packages. The tree check can also
        ' throw IOException.
        If Not IO.File.Exists(IO.Path.Combine(TargetDir, "node_modules", "@deepseek-ai", "dsh", "lib", "bin.js")) Then Return "未找到 dsh 的启动文件 lib/bin.js。"
        Dim ActualVersion = ReadWinDshTreeVersion(TargetDir)
        ' The version string must match exactly, with no trimming and no `v` handling. An
        ' unreadable manifest shows as "cannot read".
        If ActualVersion <> ExpectedVersion Then Return $"版本核对失败：预期 {ExpectedVersion}，实际 {If(ActualVersion = "", "无法读取", ActualVersion)}。"
        Dim Missing = GetDshTreeMissingWin(TargetDir)
        Return If(Missing.Count = 0, "", "版本树不完整，缺少：" & String.Join("、", Missing))
    End Function

    Friend Function CanResumeWinDshInstall(TargetDir As String, ExpectedVersion As String) As Boolean
        ' True only for a folder that already holds this exact version but fails validation. A
        ' complete install of the same version, or a different version, is never resumed.
        Return ReadWinDshTreeVersion(TargetDir) = ExpectedVersion AndAlso ValidateWinDshInstall(TargetDir, ExpectedVersion) <> ""
    End Function

    ''' <summary>原生 Node.js 运行时信息（启动器自管的便携式 Windows Node.js）。</summary>
    Public Class WinNodeInfo
        ''' <summary>node.exe 的完整路径。</summary>
        Public ExePath As String = ""
        ''' <summary>Node.js 版本号。</summary>
        Public Version As Version
        ''' <summary>是否为启动器下载的私有运行时（对立面：用户自己安装的）。</summary>
        Public IsPrivate As Boolean
        ''' <summary>node.exe 所在的目录。</summary>
        Public ReadOnly Property BinDir As String
            Get
                ' An empty ExePath gives an empty BinDir, which NpmCmdPathFor treats as having no
                ' npm.
                Return If(ExePath <> "", IO.Path.GetDirectoryName(ExePath), "")
            End Get
        End Property
        ''' <summary>Node.js 版本是否满足 dsh 的运行要求。</summary>
        Public ReadOnly Property VersionOk As Boolean
            Get
                ' Delegates the support rule to the harness module; a Version left unset by the
                ' object initializer is passed through as it is.
                Return ModHarness.IsNodeSupportedByDsh(Version)
            End Get
        End Property
        Public Overrides Function ToString() As String
            ' Shows the version with a `v` prefix, whether the runtime is portable or system, and
            ' the path.
            Return If(ExePath = "", "未安装", $"v{Version}（{If(IsPrivate, "私有便携", "系统")}，{ExePath}）")
        End Function
    End Class

    ''' <summary>原生 Windows dsh 实例信息。</summary>
    Public Class WinDshInfo
        ''' <summary>dsh.cmd 的完整路径。</summary>
        Public CmdPath As String = ""
        ''' <summary>dsh 所在的安装目录（前缀目录）。</summary>
        Public PrefixDir As String = ""
        ''' <summary>版本库中的实例目录名。</summary>
        Public VersionDir As String = ""
        ''' <summary>是否为启动器自己安装的私有实例（对立面：用户从 PATH 中找到的系统安装）。</summary>
        Public IsPrivate As Boolean
        ''' <summary>
        ''' A version folder name takes priority over the portable/system label, so instances from
        ''' the version roots show which version they are.
        ''' </summary>
        Public Overrides Function ToString() As String
            If CmdPath = "" Then Return "未安装"
            Dim Scope = If(IsPrivate, "私有", "系统")
            If VersionDir <> "" Then Scope = $"版本库 {VersionDir}"
            Return $"{Scope}（{CmdPath}）"
        End Function
    End Class
End Module
