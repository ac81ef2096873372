Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModDspack

    ''' <summary>
    ''' IsDspackArchive accepts an archive only when this entry exists and its JSON has format
    ''' "dspack", and BuildDspackZip writes an entry with the same name. Import detection and export
    ''' output both depend on this name.
    ''' </summary>
    Public Const DspackMarkerName As String = "dspack.json"
    ''' <summary>
    ''' FindArchiveEntry looks for this name at the archive root. IsExcludedForPack drops any file
    ''' with this name from a profile scan, so an old manifest inside a profile never reaches
    ''' overrides/ next to the newly built one.
    ''' </summary>
    Public Const DspackManifestName As String = "manifest.json"

    ''' <summary>判断失败输出是否为 pnpm 锁文件同步错误。</summary>
    Friend Function CanRetryDspackLockfile(Output As String) As Boolean
        ' The word boundaries stop a code from matching inside a longer token. These are the
        ' lockfile mismatch errors after which the installer retries once with
        ' --no-frozen-lockfile. The caller passes stdout and stderr joined together, so the code
        ' is found in either stream.
        Return Regex.IsMatch(Output, "\bERR_PNPM_(NO_LOCKFILE|OUTDATED_LOCKFILE|LOCKFILE_BREAKING_CHANGE|FROZEN_LOCKFILE_WITH_OUTDATED_LOCKFILE|LOCKFILE_CONFIG_MISMATCH)\b")
    End Function

    ''' <summary>判断 pnpm 是否因 node_modules 下的 _tmp_ 临时目录不存在而修复缓存时失败。</summary>
    Friend Function CanRetryDspackTemporaryDirectory(Output As String) As Boolean
        ' All parts must sit on one line ([^\r\n]*): ERR_PNPM_ENOENT, then scandir, then a path
        ' through node_modules into a folder ending in _tmp_ plus digits and a nested
        ' node_modules, followed by a quote, whitespace or end of input. For example
        ' "ERR_PNPM_ENOENT ... scandir '/p/node_modules/x_tmp_12/node_modules'" matches. The same
        ' error on any other path does not trigger the retry.
        Return Regex.IsMatch(Output, "ERR_PNPM_ENOENT[^\r\n]*scandir[^\r\n]*[\\/]node_modules[\\/][^\r\n]*_tmp_\d+[\\/]node_modules(?:['""\s]|$)")
    End Function

    ''' <summary>
    ''' The test uses the converted package.json dependencies, which leave out vendor: entries. A
    ''' profile pack whose only dependencies are vendor tarballs therefore skips pnpm install. A
    ''' dshhome pack never runs it.
    ''' </summary>
    Friend Function NeedsDspackDependencyInstall(Manifest As DspackManifest) As Boolean
        Return Manifest.PackType = "profile" AndAlso CoordsToPackageDeps(Manifest.Dependencies).HasValues
    End Function

    ''' <summary>
    ''' A field may be a plain string or an object keyed by language. Keys are tried in the fixed
    ''' order zh-CN, zh, en, default, and then the first property is used. For example
    ''' {"en":"Tools","fr":"Outils"} gives "Tools". A missing token, an array or a number gives "".
    ''' </summary>
    Private Function LocalizedText(Token As JToken) As String
        If Token Is Nothing Then Return ""
        If Token.Type = JTokenType.String Then Return Token.ToString()
        Dim Obj = TryCast(Token, JObject)
        If Obj Is Nothing Then Return ""
        For Each Key In {"zh-CN", "zh", "en", "default"}
            If Obj(Key) IsNot Nothing Then Return Obj(Key).ToString()
        Next
        Dim Any = Obj.Properties().FirstOrDefault()
        Return If(Any Is Nothing, "", Any.Value.ToString())
    End Function

    ''' <summary>
    ''' One downloadable resource. Path is relative to the staging files/ folder, and Urls lists
    ''' alternative sources for the same file. When Sha256 is not empty it becomes the download
    ''' checker. ParseDspackManifest rejects an entry that has no path or no URL.
    ''' </summary>
    Public Class DspackFileEntry
        Public Path As String = ""
        Public Sha256 As String = ""
        Public Size As Long = 0
        Public Urls As New List(Of String)
    End Class

    Public Class DspackManifest
        Public ManifestVersion As Integer = 5
        Public PackType As String = "profile"
        Public Name As String = ""
        Public Version As String = ""
        Public DisplayName As String = ""
        Public Description As String = ""
        Public Author As String = ""
        Public DshVersion As String = ""
        Public ProfileName As String = "pack"
        Public Bundles As New List(Of String)
        Public Dependencies As New Dictionary(Of String, String)
        Public DefaultProfile As String = ""
        Public Files As New List(Of DspackFileEntry)
        Public Services As New List(Of DspackServiceDef)
        Public Settings As JObject = Nothing
    End Class

    ''' <summary>
    ''' A service copied from manifest services[]. Port 0 means the service has no port, and
    ''' PortAutoBump is accepted only together with a real port. HealthPath, ReadyTimeoutMs (90000
    ''' ms, that is 90 s) and Required keep these defaults when the manifest leaves them out.
    ''' </summary>
    Public Class DspackServiceDef
        Public Name As String = ""
        Public Command As String = ""
        Public Args As New List(Of String)
        Public Env As New Dictionary(Of String, String)
        Public Port As Integer = 0
        Public HealthPath As String = "/api/health"
        Public ReadyTimeoutMs As Integer = 90000
        Public Required As Boolean = True
        Public PortAutoBump As Boolean = False
    End Class

    ''' <summary>解析并校验 manifest.json，支持 v3、v4 和 v5。</summary>
    Public Function ParseDspackManifest(Json As JObject) As DspackManifest
        If Json Is Nothing Then Throw New Exception("manifest.json 不是有效的 JSON 对象。")
        Dim Manifest As New DspackManifest
        ' ToObject(Of Integer) gives a nullable, so a missing field is Nothing and fails the range
        ' check on the next line. Only 3, 4 and 5 pass.
        Dim ManifestVersion = Json("manifestVersion")?.ToObject(Of Integer)()
        If Not ManifestVersion.HasValue OrElse ManifestVersion.Value < 3 OrElse ManifestVersion.Value > 5 Then Throw New Exception($"仅支持 manifest v3/v4/v5 的整合包（当前 manifestVersion：{If(ManifestVersion Is Nothing, "缺失", ManifestVersion.ToString())}）。")
        Manifest.ManifestVersion = ManifestVersion.Value
        ' Only v5 reads "type"; v3 and v4 always parse as profile packs.
        If Manifest.ManifestVersion = 5 Then
            Dim Type = Json("type")?.ToString()
            If Type <> "profile" AndAlso Type <> "dshhome" Then Throw New Exception("manifest v5 的 type 必须是 profile 或 dshhome。")
            Manifest.PackType = Type
        End If
        Manifest.Name = Json("name")?.ToString()
        Manifest.Version = Json("version")?.ToString()
        ' The name must be non-empty and use only letters, digits, "-" and "_", so it cannot hold
        ' path separators or spaces. For example "my-pack" passes, while "my pack" or "../x"
        ' throws.
        If String.IsNullOrEmpty(Manifest.Name) OrElse Not Regex.IsMatch(Manifest.Name, "^[A-Za-z0-9_-]+$") Then Throw New Exception("整合包 name 含非法字符（仅允许字母、数字、连字符与下划线）。")
        If String.IsNullOrEmpty(Manifest.Version) Then Throw New Exception("整合包缺少 version。")
        Manifest.DisplayName = LocalizedText(Json("displayName"))
        Manifest.Description = LocalizedText(Json("description"))
        Manifest.Author = If(Json("author")?.ToString(), "")
        Manifest.DshVersion = If(Json("dshVersion")?.ToString(), "")
        If Manifest.PackType = "profile" Then
            ' A missing profileName becomes "pack". The same character rule applies because the
            ' value becomes a folder name and is placed into bash command lines.
            Manifest.ProfileName = If(Json("profileName")?.ToString(), "pack")
            If Not Regex.IsMatch(Manifest.ProfileName, "^[A-Za-z0-9_-]+$") Then Throw New Exception("profileName 含非法字符。")
            ' v5 only requires these keys to exist. A non-array bundles value or a non-object
            ' dependencies value still parses as empty through the TryCast calls below.
            If Manifest.ManifestVersion = 5 Then
                If Json("bundles") Is Nothing Then Throw New Exception("profile 形态缺少 bundles 数组。")
                If Json("dependencies") Is Nothing Then Throw New Exception("profile 形态缺少 dependencies 对象。")
            End If
            For Each Bnd In If(TryCast(Json("bundles"), JArray), New JArray())
                Manifest.Bundles.Add(Bnd.ToString())
            Next
            Dim DepsObj = TryCast(Json("dependencies"), JObject)
            If DepsObj IsNot Nothing Then
                ' Each dependency value is kept as text. Later, CoordsToPackageDeps turns the
                ' pairs into package.json form, and pairs with a vendor: value are taken out for
                ' the vendor step.
                For Each Prop In DepsObj.Properties()
                    Manifest.Dependencies(Prop.Name) = Prop.Value.ToString()
                Next
            End If
        End If
        ' A dshhome pack is a snapshot of a whole home. It needs a defaultProfile and at least one
        ' profile, and its profiles may not be named web or headless. The profiles object is only
        ' checked here; it is not stored.
        If Manifest.PackType = "dshhome" Then
            Manifest.DefaultProfile = If(Json("defaultProfile")?.ToString(), "")
            Dim ProfilesObj = TryCast(Json("profiles"), JObject)
            If String.IsNullOrEmpty(Manifest.DefaultProfile) OrElse ProfilesObj Is Nothing OrElse Not ProfilesObj.Properties().Any Then Throw New Exception("dshhome 形态缺少 defaultProfile 或 profiles。")
            If ProfilesObj.Property("web") IsNot Nothing OrElse ProfilesObj.Property("headless") IsNot Nothing Then Throw New Exception("dshhome 形态的 profiles 不得包含 web / headless（规范硬约束）。")
        End If
        For Each SvcToken In If(TryCast(Json("services"), JArray), New JArray())
            ' Name and command are trimmed, so values made only of whitespace count as missing. A
            ' missing port gives 0, a missing healthPath gives "/api/health" and a missing
            ' required gives True. Value(Of T) throws on values it cannot convert, and that
            ' surfaces as a parse failure.
            Dim Svc = New DspackServiceDef With {.Name = If(SvcToken("name")?.ToString(), "").Trim(), .Command = If(SvcToken("command")?.ToString(), "").Trim(), .Port = If(SvcToken("port") Is Nothing, 0, SvcToken("port").Value(Of Integer)()), .HealthPath = If(SvcToken("healthPath")?.ToString(), "/api/health"), .Required = If(SvcToken("required") Is Nothing, True, SvcToken("required").Value(Of Boolean)())}
            If SvcToken("readyTimeoutMs") IsNot Nothing Then Svc.ReadyTimeoutMs = SvcToken("readyTimeoutMs").Value(Of Integer)()
            If SvcToken("portAutoBump") IsNot Nothing Then Svc.PortAutoBump = SvcToken("portAutoBump").Value(Of Boolean)()
            If Svc.Name = "" Then Throw New Exception("services[] 条目缺少 name。")
            If Svc.Command = "" Then Throw New Exception($"services[] 的 {Svc.Name} 缺少 command。")
            ' Zero is the "no port" value. Any other number must lie between 1 and 65535, so 70000
            ' or -1 throws.
            If Svc.Port <> 0 AndAlso (Svc.Port < 1 OrElse Svc.Port > 65535) Then Throw New Exception($"services[] 的 {Svc.Name} 端口非法。")
            If Svc.PortAutoBump AndAlso Svc.Port = 0 Then Throw New Exception($"services[] 的 {Svc.Name} 声明了 portAutoBump 但没有 port。")
            For Each ArgToken In If(TryCast(SvcToken("args"), JArray), New JArray())
                Svc.Args.Add(ArgToken.ToString())
            Next
            Dim EnvObj = TryCast(SvcToken("env"), JObject)
            If EnvObj IsNot Nothing Then
                For Each Prop In EnvObj.Properties()
                    Svc.Env(Prop.Name) = Prop.Value?.ToString()
                Next
            End If
            Manifest.Services.Add(Svc)
        Next
        ' A non-object settings value becomes Nothing, and both settings merge paths then skip it
        ' entirely.
        Manifest.Settings = TryCast(Json("settings"), JObject)
        For Each FileToken In If(TryCast(Json("files"), JArray), New JArray())
            Dim FileObj = TryCast(FileToken, JObject)
            ' A non-object item in files[] is skipped silently. An object item without path or
            ' urls throws two lines below.
            If FileObj Is Nothing Then Continue For
            ' A missing size parses as 0.
            Dim Entry = New DspackFileEntry With {.Path = If(FileObj("path")?.ToString(), ""), .Sha256 = If(FileObj("sha256")?.ToString(), ""), .Size = If(FileObj("size")?.ToObject(Of Long)(), 0L)}
            For Each Url In If(TryCast(FileObj("urls"), JArray), New JArray())
                Entry.Urls.Add(Url.ToString())
            Next
            If Entry.Path = "" OrElse Not Entry.Urls.Any Then Throw New Exception("files[] 条目缺少 path 或 urls。")
            Manifest.Files.Add(Entry)
        Next
        Return Manifest
    End Function

    ''' <summary>判断 ZIP 顶层是否含 dspack.json 标识。</summary>
    Public Function IsDspackArchive(Archive As ZipArchive) As Boolean
        ' A missing, unreadable or non-JSON marker returns False rather than throwing, so a plain
        ' ZIP can be passed on to other handlers.
        Dim MarkerEntry = FindArchiveEntry(Archive, DspackMarkerName)
        If MarkerEntry Is Nothing Then Return False
        Try
            Dim Marker As JToken = MarkerEntry.Open().ReadString(Encoding.UTF8).DeserializeJson()
            ' The ?. makes a marker without "format" compare as Nothing, which returns False.
            Return Marker("format")?.ToString() = "dspack"
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GetEntry tries the exact stored name first. The fallback scans all entries, turns
    ''' backslashes into slashes and strips any number of leading "./". For example
    ''' ".\manifest.json" becomes "./manifest.json" and then "manifest.json", which matches. Nested
    ''' names such as "sub/manifest.json" never match, so lookup stays at the archive root.
    ''' </summary>
    Private Function FindArchiveEntry(Archive As ZipArchive, Name As String) As ZipArchiveEntry
        If Archive Is Nothing OrElse String.IsNullOrWhiteSpace(Name) Then Return Nothing
        Dim DirectEntry = Archive.GetEntry(Name)
        If DirectEntry IsNot Nothing Then Return DirectEntry
        Return Archive.Entries.FirstOrDefault(Function(E)
                                                  Dim Normalized = E.FullName.Replace("\"c, "/"c)
                                                  Do While Normalized.StartsWith("./", StringComparison.Ordinal)
                                                      Normalized = Normalized.Substring(2)
                                                  Loop
                                                  Return String.Equals(Normalized, Name, StringComparison.Ordinal)
                                              End Function)
    End Function

    ''' <summary>
    ''' Maps a drive path to its WSL mount: "C:\Temp\x" becomes "/mnt/c/Temp/x". Paths without a
    ''' drive letter only have their separators swapped.
    ''' </summary>
    Private Function WinToWslPath(WinPath As String) As String
        Dim P = WinPath.Replace("\"c, "/"c)
        If P.Length >= 2 AndAlso Char.IsLetter(P(0)) AndAlso P(1) = ":"c Then
            Return "/mnt/" & Char.ToLowerInvariant(P(0)) & P.Substring(2)
        End If
        Return P
    End Function

    ''' <summary>
    ''' Wraps text in bash single quotes, closing and reopening the quote around each embedded
    ''' quote: it's becomes 'it'\''s'. Inside single quotes, $, spaces and globs are not expanded by
    ''' bash.
    ''' </summary>
    Private Function QuoteShell(Arg As String) As String
        Return "'" & Arg.Replace("'", "'\''") & "'"
    End Function

    ''' <summary>将 ZIP 中 Prefix 下的条目解压到 TargetDir，自动防御路径穿越。</summary>
    Private Sub ExtractEntries(FileAddress As String, Prefix As String, TargetDir As String)
        Directory.CreateDirectory(TargetDir)
        ' The root is normalized with GetFullPath so that the containment check compares it with
        ' equally normalized target paths.
        Dim RootPath = Path.GetFullPath(TargetDir)
        Using Archive = FileUtils.OpenZip(FileAddress)
            For Each Entry As ZipArchiveEntry In Archive.Entries
                ' Directory entries have an empty Name and are skipped; folders are created on
                ' demand from the file paths.
                If String.IsNullOrEmpty(Entry.Name) Then Continue For
                Dim Inner As String = Entry.FullName
                If Prefix <> "" Then
                    If Not Inner.StartsWith(Prefix, StringComparison.Ordinal) Then Continue For
                    Inner = Inner.Substring(Prefix.Length)
                End If
                ' Names that reduce to nothing, ".", or ".." after the prefix is cut would point
                ' at the root itself, so they are ignored.
                If Inner = "" OrElse Inner = "." OrElse Inner = ".." Then Continue For
                Dim TargetPath = Path.GetFullPath(Path.Combine(RootPath, Inner.Replace("/"c, Path.DirectorySeparatorChar)))
                ' GetFullPath collapses "a/../../x" to a path outside RootPath, which fails this
                ' test. Testing against the root plus a separator also stops a sibling such as
                ' "Staging2" from passing as a child of "Staging". One bad entry aborts the
                ' extraction, but entries processed before it are already on disk.
                If Not TargetPath.StartsWith(RootPath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("整合包包含越界路径，已拒绝：" & Entry.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(TargetPath))
                ' Overwrite is on, so repeated extraction into the same folder replaces existing
                ' files.
                Entry.ExtractToFile(TargetPath, True)
            Next
        End Using
    End Sub

    ''' <summary>将 ZIP 解压到临时暂存目录，避免用户看到未校验的中间文件。</summary>
    Friend Function CreateDspackExtractLoader(FileAddress As String, Staging As String) As LoaderTask(Of String, Integer)
        ' The progress weight grows with archive size, one unit per 6 MiB with a minimum of 1. For
        ' example a 30 MiB pack weighs 5 and a 2 MiB pack weighs 1.
        Return New LoaderTask(Of String, Integer)("解压整合包文件", Sub(Task)
                                                              ExtractEntries(FileAddress, "", Staging)
                                                              Task.Progress = 1
                                                          End Sub, Nothing) With {
            .ProgressWeight = Math.Max(1, FileUtils.GetInfo(FileAddress).Length / 1024 / 1024 / 6),
            .Block = True
        }
    End Function

    ''' <summary>
    ''' Writes the package.json that pnpm installs from. Its fields are the name
    ''' "dsh-profile-&lt;profile&gt;", private, the dependencies converted from manifest
    ''' coordinates, and dsh.profile.bundles in manifest order. It runs in the import task after
    ''' extraction, so it replaces any package.json extracted from the archive root. The file is
    ''' written without a BOM.
    ''' </summary>
    Private Sub WriteProfilePackageJson(Staging As String, Manifest As DspackManifest, Profile As String)
        Dim Pkg As New JObject
        Pkg("name") = "dsh-profile-" & Profile
        Pkg("private") = True
        Pkg("dependencies") = CoordsToPackageDeps(Manifest.Dependencies)
        Dim BundlesArr As New JArray
        For Each Bnd In Manifest.Bundles
            BundlesArr.Add(Bnd)
        Next
        Pkg("dsh") = New JObject From {
            {"profile", New JObject From {{"bundles", BundlesArr}}}
        }
        File.WriteAllText(Path.Combine(Staging, "package.json"), Pkg.ToString(), New UTF8Encoding(False))
    End Sub

    ''' <summary>将 manifest v4 依赖坐标转换为 package.json dependencies 映射。</summary>
    Private Function CoordsToPackageDeps(Deps As Dictionary(Of String, String)) As JObject
        Dim Result As New JObject
        If Deps Is Nothing Then Return Result
        For Each Pair In Deps
            Dim Key As String = Pair.Key
            Dim Source As String = If(Pair.Value, "latest")
            If Source.StartsWith("vendor:", StringComparison.OrdinalIgnoreCase) Then Continue For
            If Key.StartsWith("github:", StringComparison.OrdinalIgnoreCase) Then
                Dim Body = Key.Substring(7)
                Dim SourcePath = ""
                Dim PathMarker = "#path:/"
                Dim PathIndex = Body.IndexOf(PathMarker)
                If PathIndex >= 0 Then
                    SourcePath = Body.Substring(PathIndex + PathMarker.Length)
                    Body = Body.Substring(0, PathIndex)
                End If
                Dim FragmentIndex = Body.IndexOf("#"c)
                If FragmentIndex >= 0 Then Body = Body.Substring(0, FragmentIndex)
                Dim Slash = Body.LastIndexOf("/"c)
                ' With no slash, Slash is -1 and the substring is the whole body. The empty check
                ' covers a body that ends in "/".
                Dim PkgName = Body.Substring(Slash + 1)
                If PkgName = "" Then PkgName = Body
                ' An empty value and "latest" (in any case) add no fragment, so pnpm resolves the
                ' default branch.
                Dim Frag = If(Source <> "" AndAlso Not Source.Equals("latest", StringComparison.OrdinalIgnoreCase), "#" & Source, "")
                Source = "github:" & Body & Frag & If(SourcePath <> "", "&path:" & SourcePath, "")
                Key = PkgName
            End If
            Result(Key) = Source
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Builds and starts one import job. The steps that need the user run here, synchronously, and
    ''' throw before any task exists: reading the manifest, the environment checks, the version and
    ''' overwrite prompts, and the duplicate-job check. A user cancel throws
    ''' OperationCanceledException. The remaining work is queued as tasks in a fixed order: optional
    ''' dsh install, extraction, resource downloads, copying into the environment, pnpm install,
    ''' vendor tarballs, bundle check, then the finish step.
    ''' </summary>
    Public Function InstallPackDspack(FileAddress As String, Archive As ZipArchive) As LoaderCombo(Of String)
        Dim ManifestJson As JObject
        Try
            Dim ManifestEntry = FindArchiveEntry(Archive, DspackManifestName)
            If ManifestEntry Is Nothing Then Throw New Exception("manifest.json 不在整合包根目录。")
            ' A JSON root that is not an object fails the CType. Like a missing entry, it is
            ' rethrown as a "missing valid manifest" error with the original exception as the
            ' inner one.
            ManifestJson = CType(ManifestEntry.Open().ReadString(Encoding.UTF8).DeserializeJson(), JObject)
        Catch ex As Exception
            Throw New Exception(".dspack 缺少有效的 manifest.json。", ex)
        End Try
        Dim Manifest = ParseDspackManifest(ManifestJson)
        ' Computed from the archive before extraction. It decides whether the staged home/ folder
        ' is later merged into the pack home.
        Dim HasHomeFolder = Archive.Entries.Any(Function(E) E.FullName.Replace("\"c, "/"c).StartsWith("home/", StringComparison.Ordinal))
        Dim VersionDir As ModWsl.WslDistro = ModWsl.SelectedDistro
        Dim NeedV As String = ""
        ' The mode is read once and captured by every task closure, so all steps use the same mode
        ' even if the setting changes while the job runs.
        Dim IsNativeImport = ModHarness.IsWinRuntimeMode()
        If IsNativeImport Then
            If ModWinRuntime.FindWinDsh() Is Nothing Then Throw New Exception("尚未安装 Windows 原生 dsh。请到「下载 → 镜像版本」页完成安装。")
        Else
            ' WSL mode needs a selected distro that reports ready; a native import instead needs a
            ' Windows dsh install.
            If VersionDir Is Nothing OrElse Not VersionDir.IsReady Then Throw New Exception("没有可用的 Harness 运行环境。请先到「下载 → 镜像版本」页安装 WSL 环境的 dsh。")
        End If
        Dim TargetInstanceDir As String = Nothing
        Dim AutoInstallVersion As String = ""
        If Not String.IsNullOrEmpty(Manifest.DshVersion) Then
            ' A leading "v" is removed, so "v1.4.0" and "1.4.0" compare equal. When no installed
            ' instance matches, the user may choose to install that version first.
            ' AutoInstallVersion then feeds both the install task and the finish step.
            NeedV = Manifest.DshVersion.TrimStart("v"c)
            TargetInstanceDir = FindInstanceDirWithVersion(NeedV, IsNativeImport, VersionDir)
            If TargetInstanceDir Is Nothing Then
                ' Any dialog result other than 1 counts as a refusal and cancels the whole import.
                If MyMsgBox($"该整合包需要 dsh {Manifest.DshVersion}，当前{If(IsNativeImport, " Windows 原生环境", "发行版 " & VersionDir.Name)}尚未安装。" & vbCrLf & "是否自动安装该版本后继续导入？", "需要 dsh 版本", "自动安装并继续", "取消") <> 1 Then Throw New OperationCanceledException
                AutoInstallVersion = NeedV
            End If
        End If
        ' For a dshhome pack the profile is its defaultProfile; for a profile pack it is
        ' profileName. This one value names the pack home, the profile folder, the pnpm lock key
        ' and the selected entry.
        Dim Profile = If(Manifest.PackType = "dshhome", Manifest.DefaultProfile, Manifest.ProfileName)
        If Manifest.PackType = "dshhome" Then
            Dim TargetName = If(IsNativeImport, ModDshHome.NormalHomeNative(), VersionDir.Name & " 中 " & ModDshHome.NormalHomeBash())
            If MyMsgBox($"这是整个 DSH_HOME 的快照（{Manifest.DisplayName}），导入将覆盖 {TargetName} 下的同名文件。继续？", "导入 dshhome 整合包", "继续", "取消") <> 1 Then Throw New OperationCanceledException
        Else
            ' Looks for an existing profile folder in both the pack home and the normal home. In
            ' WSL a test command echoes "exists", and the output is searched for that word. Only
            ' an existing profile triggers the overwrite prompt below.
            Dim ProfileExists = If(IsNativeImport, Directory.Exists(Path.Combine(ModDshHome.PackHomeNative(Profile), "profiles", Profile)) OrElse Directory.Exists(Path.Combine(ModWsl.DshProfileRoot(), Profile)), ModWsl.RunInDistroBash(VersionDir.Name, $"test -d {ModHarness.QuoteBashArgument(ModDshHome.PackHomeBash(Profile))}/profiles/{ModHarness.QuoteBashArgument(Profile)} -o -d {ModHarness.QuoteBashArgument(ModDshHome.NormalHomeBash())}/profiles/{ModHarness.QuoteBashArgument(Profile)} && echo exists", 15000).Item2.Contains("exists"))
            If ProfileExists AndAlso MyMsgBox($"profile {Profile} 已存在，导入将覆盖其中的同名文件。继续？", "导入整合包", "继续", "取消") <> 1 Then Throw New OperationCanceledException
        End If
        Dim Tasks As New List(Of LoaderBase)
        ' The dsh install task goes first so that later steps find the requested version. The WSL
        ' branch also selects the new instance entry and stores its base version under
        ' "ver:<version>". FindInstanceDirWithVersion consults that value on later imports.
        If AutoInstallVersion <> "" Then
            If IsNativeImport Then
                Dim NodeInfo = ModWinRuntime.FindWinNode()
                ' A native auto-install stops here, before any task is queued, when Node.js is
                ' missing or fails the version check.
                If NodeInfo Is Nothing OrElse Not NodeInfo.VersionOk Then Throw New Exception("自动安装 dsh 需要 Node.js ≥22.18（22 线）或 ≥24.2（24 线）。请先在「设置 → 启动」页补全运行环境。")
                Dim WinInst = AutoInstallVersion & "|@deepseek-ai/dsh@" & AutoInstallVersion
                Tasks.Add(New LoaderTask(Of Integer, Integer)($"安装 dsh {AutoInstallVersion}", Sub(Task) ModWinRuntime.WinDshInstallRunWithSpec(Task, WinInst), Nothing) With {.ProgressWeight = 6})
            Else
                Tasks.Add(New LoaderTask(Of String, Integer)($"安装 dsh {AutoInstallVersion}", Sub(Task)
                                                                                                InstallDshVersionWsl(VersionDir.Name, AutoInstallVersion, AutoInstallVersion, Task)
                                                                                                ModDshEntry.SelectNewInstanceEntry(AutoInstallVersion)
                                                                                                ModDshEntry.SaveEntryBaseVer("ver:" & AutoInstallVersion, AutoInstallVersion)
                                                                                                Task.Progress = 1
                                                                                            End Sub, Nothing) With {.ProgressWeight = 6})
            End If
        End If
        ' One temp staging folder is shared by every step through closures. Extraction, downloads
        ' into files/, the package.json write, the copy into the environment and the vendor lookup
        ' all use paths under it.
        Dim StagingDir = RequestTaskTempFolder()
        Tasks.Add(CreateDspackExtractLoader(FileAddress, StagingDir))
        Dim FileDownloads As New List(Of ModNet.NetFile)
        Dim FilesRoot = Path.GetFullPath(Path.Combine(StagingDir, "files"))
        For Each FileEntry In Manifest.Files
            Dim Local = Path.GetFullPath(Path.Combine(FilesRoot, FileEntry.Path.Replace("/"c, Path.DirectorySeparatorChar)))
            ' Manifest resource paths get the same containment test as ZIP entries, so "../x"
            ' throws before anything is downloaded.
            If Not Local.StartsWith(FilesRoot.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("整合包包含越界路径，已拒绝：" & FileEntry.Path)
            Dim Checker As FileChecker = Nothing
            ' Without a sha256 the download has no checker; with one, FileChecker.Hash holds the
            ' expected value.
            If FileEntry.Sha256 <> "" Then Checker = New FileChecker With {.Hash = FileEntry.Sha256}
            FileDownloads.Add(New ModNet.NetFile(FileEntry.Urls.ToArray, Local, Checker, True))
        Next
        ' The step weighs 1.5 per file, so ten resources weigh 15.
        If FileDownloads.Any Then Tasks.Add(New ModNet.LoaderDownload("下载整合包资源文件", FileDownloads) With {.ProgressWeight = FileDownloads.Count * 1.5})
        Tasks.Add(New LoaderTask(Of String, Integer)("导入到 dsh 环境", Sub(Task)
                                                                        ' The generated package.json is written into staging
                                                                        ' before the copy, so both the native and the WSL
                                                                        ' path copy it instead of the archive's own file.
                                                                        If Manifest.PackType = "profile" Then WriteProfilePackageJson(StagingDir, Manifest, Profile)
                                                                        If IsNativeImport Then
                                                                            ImportPackNative(StagingDir, Manifest, Profile, HasHomeFolder)
                                                                        Else
                                                                            ' In WSL mode each step is a bash fragment, the
                                                                            ' fragments are joined with &&, and staging is
                                                                            ' reached through its /mnt path. Most copies end in
                                                                            ' "2>/dev/null || true", so a missing source such as
                                                                            ' an absent overrides/ folder does not break the
                                                                            ' chain. The package.json copy has no such fallback.
                                                                            Dim WslStaging = WinToWslPath(StagingDir)
                                                                            Dim Steps As New List(Of String)
                                                                            Dim ProfileDirBashForMerge As String = Nothing
                                                                            Dim MergeBase As String = Nothing
                                                                            Dim MergeOurs As String = Nothing
                                                                            If Manifest.PackType = "dshhome" Then
                                                                                Dim HomeBash = ModDshHome.NormalHomeBash()
                                                                                ' A dshhome pack copies overrides straight into the
                                                                                ' normal home and only appends settings sections. No
                                                                                ' profile folder or patch merge is involved.
                                                                                Steps.Add($"mkdir -p {QuoteShell(HomeBash)} && cp -r {QuoteShell(WslStaging & "/overrides/.")} {QuoteShell(HomeBash)}/ 2>/dev/null || true")
                                                                                If Manifest.Settings IsNot Nothing Then
                                                                                    Dim SettingsMerge = BuildPackSettingsMergeBash(HomeBash, Manifest.Settings)
                                                                                    If SettingsMerge <> "" Then Steps.Add(SettingsMerge)
                                                                                End If
                                                                            Else
                                                                                Dim HomeBash = ModDshHome.PackHomeBash(Profile)
                                                                                Dim ProfileDir = $"{HomeBash}/profiles/{Profile}"
                                                                                ProfileDirBashForMerge = ProfileDir
                                                                                ' The current cordis.patch.yml and the last saved
                                                                                ' manifest are read before the overrides copy
                                                                                ' replaces them. Called after the copy, it would
                                                                                ' lose the local edits that MergePatchAfterImport
                                                                                ' keeps.
                                                                                ReadPatchMergeInputs(ProfileDir, VersionDir.Name, MergeBase, MergeOurs)
                                                                                Steps.Add($"mkdir -p {QuoteShell(ProfileDir)} && cp -r {QuoteShell(WslStaging & "/overrides/.")} {QuoteShell(ProfileDir)}/ 2>/dev/null || true")
                                                                                Steps.Add($"cp {QuoteShell(WslStaging & "/package.json")} {QuoteShell(ProfileDir)}/package.json")
                                                                                Steps.Add($"cp {QuoteShell(WslStaging & "/pnpm-workspace.yaml")} {QuoteShell(ProfileDir)}/ 2>/dev/null || true")
                                                                                Steps.Add($"cp {QuoteShell(WslStaging & "/pnpm-lock.yaml")} {QuoteShell(ProfileDir)}/ 2>/dev/null || true")
                                                                                If HasHomeFolder Then
                                                                                    ' Skills shipped under home/skills belong to the
                                                                                    ' profile. They go to <profile>/.dsh/skills and are
                                                                                    ' then deleted from staging, so the home copy below
                                                                                    ' does not also put them into the pack home.
                                                                                    Steps.Add($"if [ -d {QuoteShell(WslStaging & "/home/skills")} ]; then mkdir -p {QuoteShell(ProfileDir)}/.dsh && cp -r {QuoteShell(WslStaging & "/home/skills")} {QuoteShell(ProfileDir)}/.dsh/ && rm -rf {QuoteShell(WslStaging & "/home/skills")}; fi")
                                                                                    ' When the pack home already has settings.yaml or
                                                                                    ' .credentials.yaml, the staged copy is deleted so
                                                                                    ' the home copy keeps the existing file. A fresh
                                                                                    ' home receives the pack's version.
                                                                                    Steps.Add($"for f in settings.yaml .credentials.yaml; do if [ -f {QuoteShell(HomeBash)}/""$f"" ]; then rm -f {QuoteShell(WslStaging & "/home")}/""$f""; fi; done")
                                                                                    Steps.Add($"cp -r {QuoteShell(WslStaging & "/home/.")} {QuoteShell(HomeBash)}/ 2>/dev/null || true")
                                                                                End If
                                                                                Dim NormalHomeBash = ModDshHome.NormalHomeBash()
                                                                                ' Files and skills the pack home still lacks are
                                                                                ' copied from the normal home. Existing ones are
                                                                                ' never overwritten.
                                                                                Steps.Add($"for f in settings.yaml .credentials.yaml AGENTS.md; do if [ ! -f {QuoteShell(HomeBash)}/""$f"" ] && [ -f {QuoteShell(NormalHomeBash)}/""$f"" ]; then cp {QuoteShell(NormalHomeBash)}/""$f"" {QuoteShell(HomeBash)}/""$f""; fi; done")
                                                                                Steps.Add($"if [ ! -d {QuoteShell(HomeBash)}/skills ] && [ -d {QuoteShell(NormalHomeBash)}/skills ]; then cp -r {QuoteShell(NormalHomeBash)}/skills {QuoteShell(HomeBash)}/skills; fi")
                                                                                ' Settings sections are appended after seeding, so
                                                                                ' they go into whichever settings.yaml the home ends
                                                                                ' up with.
                                                                                If Manifest.Settings IsNot Nothing Then
                                                                                    Dim SettingsMerge = BuildPackSettingsMergeBash(HomeBash, Manifest.Settings)
                                                                                    If SettingsMerge <> "" Then Steps.Add(SettingsMerge)
                                                                                End If
                                                                            End If
                                                                            Dim CopyTarget = If(Manifest.PackType = "dshhome", ModDshHome.NormalHomeBash(), $"{ModDshHome.PackHomeBash(Profile)}/profiles/{Profile}")
                                                                            ' Downloaded resources are copied last, so they
                                                                            ' replace files of the same name that came from
                                                                            ' overrides/.
                                                                            If Manifest.Files.Any Then Steps.Add($"cp -r {QuoteShell(WslStaging & "/files/.")} {QuoteShell(CopyTarget)}/ 2>/dev/null || true")
                                                                            Dim Cmd = String.Join(" && ", Steps)
                                                                            ' Everything runs in one bash call with a 300000 ms
                                                                            ' (5 min) timeout. A nonzero exit throws with the
                                                                            ' third tuple item in the message.
                                                                            Dim Result = RunInDistroBash(VersionDir.Name, Cmd, 300000)
                                                                            If Result.Item1 <> 0 Then Throw New Exception($"导入失败（退出码 {Result.Item1}）：{Result.Item3}")
                                                                            ' The merge happens only for profile packs, and only
                                                                            ' after the copy has succeeded.
                                                                            If ProfileDirBashForMerge IsNot Nothing Then MergePatchAfterImport(ProfileDirBashForMerge, VersionDir.Name, MergeBase, MergeOurs)
                                                                        End If
                                                                        Task.Progress = 1
                                                                    End Sub, Nothing) With {.ProgressWeight = 2})
        ' Both branches use the same retry ladder. First comes a frozen install. On a lockfile
        ' error, one --no-frozen-lockfile attempt follows. Then, on the _tmp_ scandir error, one
        ' more attempt runs with whichever lockfile policy was used last. The output of every
        ' failed attempt builds up in LockfileDiagnostics for the final error message.
        If NeedsDspackDependencyInstall(Manifest) Then
            Tasks.Add(New LoaderTask(Of String, Integer)("安装整合包依赖", Sub(Task)
                                                                       If IsNativeImport Then
                                                                           Dim ProfileDir = ModDshHome.DshProfileDirForNative(Profile)
                                                                           Dim NodeInfo = ModWinRuntime.FindWinNode()
                                                                           Dim DshInfo = ModWinRuntime.FindWinDsh()
                                                                           Dim Invocation = ModWinRuntime.ResolvePnpmInvocation(NodeInfo)
                                                                           ' pnpm is resolved from the Node install found; an
                                                                           ' empty command means no pnpm was found, and the
                                                                           ' step fails before any install.
                                                                           If String.IsNullOrWhiteSpace(Invocation.Item1) Then Throw New Exception("未找到 pnpm。请先安装 Windows 版 pnpm，再重新导入整合包。")
                                                                           Dim CancellationToken = Task.CreateCancellationToken()
                                                                           Task.Progress = 0.1
                                                                           Dim Result = ModWinRuntime.RunPnpmInDir(Invocation.Item1, Invocation.Item2, ProfileDir, "install --frozen-lockfile", 600000, NodeInfo, CancellationToken, DshInfo, ModPnpmOperations.PnpmProgressReceiver(Task), True)
                                                                           Dim LockfileDiagnostics = ""
                                                                           If Result.Item1 <> 0 AndAlso CanRetryDspackLockfile(Result.Item2 & vbLf & Result.Item3) Then
                                                                               LockfileDiagnostics = $"首次锁文件安装（退出码 {Result.Item1}）：{vbCrLf}{Result.Item2}{vbCrLf}{Result.Item3}"
                                                                               Task.Progress = 0.2
                                                                               Result = ModWinRuntime.RunPnpmInDir(Invocation.Item1, Invocation.Item2, ProfileDir, "install --no-frozen-lockfile", 600000, NodeInfo, CancellationToken, DshInfo, ModPnpmOperations.PnpmProgressReceiver(Task), True)
                                                                           End If
                                                                           If Result.Item1 <> 0 AndAlso CanRetryDspackTemporaryDirectory(Result.Item2 & vbLf & Result.Item3) Then
                                                                               ' Cancellation is checked before starting another
                                                                               ' install that may take up to ten minutes.
                                                                               CancellationToken.ThrowIfCancellationRequested()
                                                                               ' LockfileDiagnostics is still empty only when the
                                                                               ' lockfile retry did not run. In that case the
                                                                               ' frozen policy is kept; otherwise the retry stays
                                                                               ' with --no-frozen-lockfile.
                                                                               Dim RetryCommand = If(LockfileDiagnostics = "", "install --frozen-lockfile", "install --no-frozen-lockfile")
                                                                               LockfileDiagnostics &= $"{vbCrLf}临时目录失败（退出码 {Result.Item1}）：{vbCrLf}{Result.Item2}{vbCrLf}{Result.Item3}"
                                                                               Task.Progress = 0.3
                                                                               Logger.Info("[Dspack] pnpm 临时依赖目录缺失，保留锁文件策略重试一次", LogBehavior.None)
                                                                               Result = ModWinRuntime.RunPnpmInDir(Invocation.Item1, Invocation.Item2, ProfileDir, RetryCommand, 600000, NodeInfo, CancellationToken, DshInfo, ModPnpmOperations.PnpmProgressReceiver(Task), True)
                                                                           End If
                                                                           If Result.Item1 <> 0 Then Throw New Exception($"依赖安装失败（退出码 {Result.Item1}）：{vbCrLf}{Result.Item2}{vbCrLf}{Result.Item3}{vbCrLf}{LockfileDiagnostics}")
                                                                       Else
                                                                           ' Puts the user-level bin and pnpm folders first on
                                                                           ' PATH. It sets COREPACK_ENABLE_DOWNLOAD_PROMPT=0 so
                                                                           ' that Corepack does not stop to ask before
                                                                           ' downloading. It then changes into the profile
                                                                           ' folder; if that cd fails, the && chain stops
                                                                           ' before pnpm runs.
                                                                           Dim InstallBase = $"export PATH=""$HOME/.local/bin:$HOME/.local/share/pnpm:$PATH""; export COREPACK_ENABLE_DOWNLOAD_PROMPT=0; cd {QuoteBashArgument(ModDshHome.PackHomeBash(Profile) & "/profiles/" & Profile)} && "
                                                                           Dim CancellationToken = Task.CreateCancellationToken()
                                                                           Task.Progress = 0.1
                                                                           Dim Result = RunDshInstallWsl(VersionDir.Name, InstallBase & "pnpm install --frozen-lockfile", 600000, CancellationToken, ModPnpmOperations.PnpmProgressReceiver(Task))
                                                                           Dim LockfileDiagnostics = ""
                                                                           If Result.Item1 <> 0 AndAlso CanRetryDspackLockfile(Result.Item2 & vbLf & Result.Item3) Then
                                                                               LockfileDiagnostics = $"首次锁文件安装（退出码 {Result.Item1}）：{vbCrLf}{Result.Item2}{vbCrLf}{Result.Item3}"
                                                                               Task.Progress = 0.2
                                                                               Result = RunDshInstallWsl(VersionDir.Name, InstallBase & "pnpm install --no-frozen-lockfile", 600000, CancellationToken, ModPnpmOperations.PnpmProgressReceiver(Task))
                                                                           End If
                                                                           If Result.Item1 <> 0 AndAlso CanRetryDspackTemporaryDirectory(Result.Item2 & vbLf & Result.Item3) Then
                                                                               CancellationToken.ThrowIfCancellationRequested()
                                                                               Dim RetryCommand = If(LockfileDiagnostics = "", "install --frozen-lockfile", "install --no-frozen-lockfile")
                                                                               LockfileDiagnostics &= $"{vbCrLf}临时目录失败（退出码 {Result.Item1}）：{vbCrLf}{Result.Item2}{vbCrLf}{Result.Item3}"
                                                                               Task.Progress = 0.3
                                                                               Logger.Info("[Dspack] pnpm 临时依赖目录缺失，保留锁文件策略重试一次", LogBehavior.None)
                                                                               Result = RunDshInstallWsl(VersionDir.Name, InstallBase & "pnpm " & RetryCommand, 600000, CancellationToken, ModPnpmOperations.PnpmProgressReceiver(Task))
                                                                           End If
                                                                           ' The WSL error names the distro and folder, and
                                                                           ' CorepackDownloadHint receives all collected output
                                                                           ' to add a hint to the message.
                                                                           If Result.Item1 <> 0 Then Throw New Exception($"依赖安装失败（退出码 {Result.Item1}，执行：发行版 {VersionDir.Name} 内 {ModDshHome.PackHomeBash(Profile)}/profiles/{Profile} 下的 pnpm install）：{vbCrLf}{Result.Item2}{vbCrLf}{Result.Item3}{vbCrLf}{LockfileDiagnostics}{ModWsl.CorepackDownloadHint(Result.Item2 & Result.Item3 & LockfileDiagnostics)}")
                                                                       End If
                                                                       Task.Progress = 1
                                                                   End Sub, Nothing) With {.ProgressWeight = 3})
        End If
        ' vendor: dependencies never reach pnpm, because CoordsToPackageDeps drops them. This step
        ' unpacks them into node_modules after the install, and it requires the pack to ship
        ' vendor/vendor.json and each tarball.
        Dim VendorPacks = Manifest.Dependencies.Where(Function(P) If(P.Value, "").StartsWith("vendor:", StringComparison.OrdinalIgnoreCase)).ToList()
        If VendorPacks.Any Then
            If Manifest.PackType = "dshhome" Then Throw New Exception("vendor: 直挂依赖仅支持 profile 形态整合包。")
            Tasks.Add(New LoaderTask(Of String, Integer)("安装 vendor 直挂包", Sub(Task)
                                                                 Dim ClosureFile = Path.Combine(StagingDir, "vendor", "vendor.json")
                                                                 If Not File.Exists(ClosureFile) Then Throw New Exception("整合包声明了 vendor: 依赖，但缺少 vendor/vendor.json 清单。")
                                                                 Dim Closure = JObject.Parse(File.ReadAllText(ClosureFile))
                                                                 Dim ClosureArray = TryCast(Closure("packages"), JArray)
                                                                 If ClosureArray Is Nothing Then Throw New Exception("vendor/vendor.json 缺少 packages 数组。")
                                                                 For Each P In VendorPacks
                                                                     Dim VFile = P.Value.Substring(7)
                                                                     ' An entry is found by its file field. Its name must
                                                                     ' then equal the dependency key, and its sha256 must
                                                                     ' match the tarball. For example "my-lib":
                                                                     ' "vendor:my-lib-1.0.0.tgz" needs a packages[]
                                                                     ' object with file "my-lib-1.0.0.tgz" and name
                                                                     ' "my-lib".
                                                                     Dim Entry = ClosureArray.OfType(Of JObject)().FirstOrDefault(Function(E) If(E("file")?.ToString(), "") = VFile)
                                                                     If Entry Is Nothing Then Throw New Exception($"vendor/vendor.json 中找不到 {P.Key} 引用的 {VFile}。")
                                                                     If If(Entry("name")?.ToString(), "") <> P.Key Then Throw New Exception($"vendor 条目 {VFile} 的包名与依赖声明（{P.Key}）不一致。")
                                                                     Dim ExpectedHash = If(Entry("sha256")?.ToString(), "")
                                                                     If ExpectedHash = "" Then Throw New Exception($"vendor 条目 {VFile} 缺少 sha256。")
                                                                     Dim VendorFile = Path.Combine(StagingDir, "vendor", VFile)
                                                                     If Not File.Exists(VendorFile) Then Throw New Exception($"整合包缺少 vendor/{VFile}。")
                                                                     Dim Actual As String
                                                                     Using Sha = New Security.Cryptography.SHA256Managed()
                                                                         ' The hash is rendered as lowercase hex without
                                                                         ' dashes, and the expected value is lowercased too,
                                                                         ' so a checksum written in uppercase still matches.
                                                                         Actual = BitConverter.ToString(Sha.ComputeHash(File.ReadAllBytes(VendorFile))).Replace("-", "").ToLowerInvariant()
                                                                     End Using
                                                                     If Actual <> ExpectedHash.ToLowerInvariant() Then Throw New Exception($"vendor/{VFile} 的 sha256 校验不符（期望 {ExpectedHash}，实际 {Actual}），整合包可能已损坏。")
                                                                     ' Rejects empty, "." and ".." segments in the
                                                                     ' package name, as in "../x" or "a//b", before the
                                                                     ' name becomes part of a target path.
                                                                     If P.Key.Split("/"c, "\"c).Any(Function(S) S = "" OrElse S = "." OrElse S = "..") Then Throw New Exception($"vendor 依赖名 {P.Key} 含非法路径段。")
                                                                     If IsNativeImport Then
                                                                         Dim ModulesRoot = Path.GetFullPath(Path.Combine(ModDshHome.DshProfileDirForNative(Profile), "node_modules"))
                                                                         Dim PkgTarget = Path.Combine(ModulesRoot, P.Key.Replace("/"c, Path.DirectorySeparatorChar))
                                                                         ' The resolved target must also sit under
                                                                         ' node_modules plus a separator.
                                                                         If Not Path.GetFullPath(PkgTarget).StartsWith(ModulesRoot.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New Exception($"vendor 依赖名 {P.Key} 指向 node_modules 之外。")
                                                                         Directory.CreateDirectory(PkgTarget)
                                                                         Dim NodeInfo = ModWinRuntime.FindWinNode()
                                                                         Dim DshInfo = ModWinRuntime.FindWinDsh()
                                                                         ' tar runs with --strip-components=1, so the
                                                                         ' tarball's top-level folder is dropped and its
                                                                         ' contents land directly in node_modules/<name>.
                                                                         ' Each tarball has a 120000 ms timeout.
                                                                         Dim Tarred As (Integer, String, String) = ModWinRuntime.RunWinCapture("cmd.exe", $"/c ""tar -xzf {QuoteWindowsArgument(VendorFile)} -C {QuoteWindowsArgument(PkgTarget)} --strip-components=1""", 120000, NodeInfo, DshInfo)
                                                                         If Tarred.Item1 <> 0 Then Throw New Exception($"vendor/{VFile} 解包失败（退出码 {Tarred.Item1}）：{Tarred.Item2}{Tarred.Item3}")
                                                                     Else
                                                                         Dim PkgTarget = $"{ModDshHome.PackHomeBash(Profile)}/profiles/{Profile}/node_modules/{P.Key}"
                                                                         ' The WSL branch creates the folder and unpacks in
                                                                         ' one bash command, reading the tarball through its
                                                                         ' /mnt path.
                                                                         Dim Tarred = RunInDistroBash(VersionDir.Name, $"mkdir -p {QuoteShell(PkgTarget)} && tar -xzf {QuoteShell(WinToWslPath(VendorFile))} -C {QuoteShell(PkgTarget)} --strip-components=1", 120000)
                                                                         If Tarred.Item1 <> 0 Then Throw New Exception($"vendor/{VFile} 解包失败（退出码 {Tarred.Item1}）：{Tarred.Item3}")
                                                                     End If
                                                                 Next
                                                                 Task.Progress = 1
                                                             End Sub, Nothing) With {.ProgressWeight = 1})
        End If
        If Manifest.PackType = "profile" Then
            ' Each declared bundle that is also a dependency must have an installed package.json
            ' containing the text "bundle"; the base bundle is exempt. The test is a plain
            ' substring search, not a JSON parse. All failing bundles are collected and reported
            ' in one error.
            Tasks.Add(New LoaderTask(Of String, Integer)("校验整合包层栈", Sub(Task)
                                                             Dim Missing As New List(Of String)
                                                             For Each Bnd In Manifest.Bundles
                                                                 ' Bundles not listed in dependencies are not
                                                                 ' installed by this pack, so they cannot be checked
                                                                 ' here.
                                                                 If Bnd = "@deepseek-ai/dsh-base" OrElse Not Manifest.Dependencies.ContainsKey(Bnd) Then Continue For
                                                                 Dim HasPatch As Boolean
                                                                 If IsNativeImport Then
                                                                     Dim PkgJson = Path.Combine(ModDshHome.DshProfileDirForNative(Profile), "node_modules", Bnd.Replace("/"c, Path.DirectorySeparatorChar), "package.json")
                                                                     HasPatch = File.Exists(PkgJson) AndAlso File.ReadAllText(PkgJson).Contains("""bundle""")
                                                                 Else
                                                                     ' grep prints nothing for a missing file, so only
                                                                     ' the echoed "ok" counts as success.
                                                                     HasPatch = RunInDistroBash(VersionDir.Name, $"grep -q '""bundle""' {QuoteBashArgument(ModDshHome.PackHomeBash(Profile) & "/profiles/" & Profile)}/node_modules/{QuoteShell(Bnd)}/package.json 2>/dev/null && echo ok", 15000).Item2.Contains("ok")
                                                                 End If
                                                                 If Not HasPatch Then Missing.Add(Bnd)
                                                             Next
                                                             If Missing.Any Then Throw New Exception($"层栈校验失败，以下 bundle 缺失 dsh.bundle.patch 声明：{String.Join(", ", Missing)}")
                                                             Task.Progress = 1
                                                         End Sub, Nothing) With {.ProgressWeight = 0.5})
        End If
        Tasks.Add(New LoaderTask(Of String, String)("完成导入", Sub(Task)
                                                            Dim SelectedInstance As String
                                                            ' Chooses the instance to bind. With no pinned
                                                            ' version it is the current selection. With a match
                                                            ' it is the matched directory, which may be an empty
                                                            ' string for the native default install. Otherwise
                                                            ' it is the auto-installed version.
                                                            If String.IsNullOrWhiteSpace(Manifest.DshVersion) Then
                                                                SelectedInstance = GetSelectedVersionDir()
                                                            ElseIf TargetInstanceDir IsNot Nothing Then
                                                                SelectedInstance = TargetInstanceDir
                                                            Else
                                                                SelectedInstance = AutoInstallVersion
                                                            End If
                                                            Dim Name = If(Manifest.DisplayName <> "", Manifest.DisplayName, Manifest.Name)
                                                            BindPackEntry(Profile, Name, SelectedInstance, If(Manifest.Version, ""))
                                                            ' The new pack becomes the selected entry, and the
                                                            ' current profile is then set to the dshhome default
                                                            ' or to the pack's own profile.
                                                            Settings.Set("HarnessSelectedEntry", "pack:" & Profile)
                                                            If Manifest.PackType = "dshhome" AndAlso Not String.IsNullOrEmpty(Manifest.DefaultProfile) Then SetCurrentDshProfile(Manifest.DefaultProfile)
                                                            If Manifest.PackType = "profile" Then SetCurrentDshProfile(Profile)
                                                            ' Stores the manifest JSON as imported. Its patch
                                                            ' field becomes the merge base for the next import
                                                            ' of this profile.
                                                            WriteServiceManifest(FileAddress, Profile, ManifestJson)
                                                            ' Cached entries are cleared first so that
                                                            ' ListDshEntries sees the new entry. A failure while
                                                            ' applying the upstream is only logged.
                                                            InvalidateDshEntries()
                                                            Try
                                                                Dim ImportedKey = NormalizeEntryKey("pack:" & Profile)
                                                                Dim Imported = ListDshEntries().FirstOrDefault(Function(E) E.EntryKey = ImportedKey)
                                                                If Imported IsNot Nothing Then ApplyEntryUpstream(Imported)
                                                            Catch ex As Exception
                                                                Logger.Warn(ex, $"[Dspack] 导入后重新应用 {Profile} 的自定义上游失败（启动时会再试）", LogBehavior.ToastIfDebug)
                                                            End Try
                                                            Logger.Info($"[Dspack] 整合包导入完成：{Manifest.Name} {Manifest.Version} → 环境 {Profile}", LogBehavior.None)
                                                            Hint($"整合包「{Name}」导入完成，已切换为当前版本，重启 Harness 实例后生效！", HintType.Green)
                                                        End Sub, Nothing) With {.ProgressWeight = 0.1, .Show = False})
        Dim LoaderName = $"dspack 整合包导入：{Manifest.Name} "
        ' Refuses a second import of the same pack while a loader with the same name is loading or
        ' waiting. Because this check runs after the prompts, it throws before any task is
        ' started.
        If LoaderTaskbar.Any(Function(l)
                                 Return l.Name = LoaderName AndAlso (l.State = ModBase.LoadState.Loading OrElse l.State = ModBase.LoadState.Waiting)
                             End Function) Then
            Hint("该整合包正在导入中！", HintType.Red)
            Throw New OperationCanceledException
        End If
        ' Wraps every step in one task that first takes the pnpm directory lock for this target.
        ' For a profile pack it also refuses to run while a Harness instance of that profile is
        ' loading or running. The steps run inside a recovery object: Prepare comes before them,
        ' and Commit is reached only when every step returns. A dshhome pack runs the steps under
        ' the first lock alone.
        Dim RunPackImport As New LoaderTask(Of String, Integer)("导入与校验整合包", Sub(Task)
                                                                                     Dim pnpmTarget As New ModPluginExperience.PluginTarget()
                                                                                     pnpmTarget.IsNative = IsNativeImport
                                                                                     pnpmTarget.Distro = If(VersionDir?.Name, "")
                                                                                     pnpmTarget.Profile = Profile
                                                                                     Using ModPnpmOperations.AcquirePnpmDirectory(ModPnpmOperations.PluginPnpmKey(pnpmTarget))
                                                                                         If IsNativeImport AndAlso Manifest.PackType = "profile" Then
                                                                                             Dim homeDir = ModDshHome.PackHomeNative(Profile)
                                                                                             ' A native profile import takes a second lock, on
                                                                                             ' the profile folder itself, and restores Harness
                                                                                             ' sessions before checking for running instances.
                                                                                             Using ModPnpmOperations.AcquirePnpmDirectory(ModPnpmOperations.NativePnpmKey(Path.Combine(homeDir, "profiles", Profile)))
                                                                                                 EnsureHarnessSessionsRestored()
                                                                                                 ' The watcher list stays locked only for the check;
                                                                                                 ' the import itself runs outside the lock.
                                                                                                 SyncLock HarnessWatcherList
                                                                                                     If HarnessWatcherList.Any(Function(w) w.Options.Profile = Profile AndAlso (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running)) Then Throw New Exception("请先停止此整合包实例，再覆盖导入。")
                                                                                                 End SyncLock
                                                                                                 Using recovery As New ModPnpmOperations.NativePackRecovery(homeDir, Profile)
                                                                                                     recovery.Prepare()
                                                                                                     RunPnpmImportSteps(Tasks, Task, Manifest.Name)
                                                                                                     recovery.Commit()
                                                                                                 End Using
                                                                                             End Using
                                                                                         ElseIf Not IsNativeImport AndAlso Manifest.PackType = "profile" Then
                                                                                             SyncLock HarnessWatcherList
                                                                                                 If HarnessWatcherList.Any(Function(w) w.Options.Profile = Profile AndAlso (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running)) Then Throw New Exception("请先停止此整合包实例，再覆盖导入。")
                                                                                             End SyncLock
                                                                                             Using recovery As New ModPnpmOperations.WslPackRecovery(VersionDir.Name, ModDshHome.PackHomeBash(Profile, VersionDir.Name), Profile)
                                                                                                 recovery.Prepare(Task.CreateCancellationToken())
                                                                                                 RunPnpmImportSteps(Tasks, Task, Manifest.Name)
                                                                                                 recovery.Commit()
                                                                                             End Using
                                                                                         Else
                                                                                             RunPnpmImportSteps(Tasks, Task, Manifest.Name)
                                                                                         End If
                                                                                     End Using
                                                                                 End Sub, Nothing)
        ' The combo holds only RunPackImport. It is started with the pack name and then registered
        ' on the task bar, and the caller gets it back to track progress.
        Dim Temp As New LoaderCombo(Of String)(LoaderName, {RunPackImport}) With {.Show = True}
        Temp.Start(Manifest.Name)
        LoaderTaskbarAdd(Temp)
        RefreshTaskButton()
        Return Temp
    End Function

    ''' <summary>
    ''' Saves the imported manifest JSON as .dshl-manifest.json in the profile folder. Writing is
    ''' best effort: errors are logged and the import still completes. In WSL mode nothing is
    ''' written when no distro is selected.
    ''' </summary>
    Private Sub WriteServiceManifest(FileAddress As String, Profile As String, ManifestJson As JObject)
        If ManifestJson Is Nothing OrElse String.IsNullOrWhiteSpace(Profile) Then Return
        Try
            Dim Content = ManifestJson.ToString(Formatting.Indented) & vbLf
            If ModHarness.IsWinRuntimeMode() Then
                Dim NativeDir = ModDshHome.DshProfileDirForNative(Profile)
                Directory.CreateDirectory(NativeDir)
                File.WriteAllText(Path.Combine(NativeDir, ".dshl-manifest.json"), Content, New UTF8Encoding(False))
            Else
                Dim Dist = ModWsl.SelectedDistro
                If Dist Is Nothing Then Return
                ModDshEntry.WriteDistroTextFile(Dist.Name, ModDshHome.PackHomeBash(Profile) & "/profiles/" & Profile & "/.dshl-manifest.json", Content)
            End If
        Catch ex As Exception
            Logger.Warn(ex, $"写入 {Profile} 的服务声明失败（不影响导入）", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the inputs of the three-way patch merge. Ours is the profile's current
    ''' cordis.patch.yml, and Base is the patch field of the manifest saved by the previous import.
    ''' DistroName Nothing means a Windows path. Base is set only when Ours exists, and it is ""
    ''' when the saved manifest has no patch field. On any error the values already read are kept
    ''' and the error is logged.
    ''' </summary>
    Private Sub ReadPatchMergeInputs(ProfileDir As String, DistroName As String, ByRef Base As String, ByRef Ours As String)
        Base = Nothing
        Ours = Nothing
        Try
            Dim ManifestJson As String = Nothing
            If DistroName Is Nothing Then
                Dim PatchFile = Path.Combine(ProfileDir, "cordis.patch.yml")
                If File.Exists(PatchFile) Then Ours = File.ReadAllText(PatchFile)
                Dim ManifestFile = Path.Combine(ProfileDir, ".dshl-manifest.json")
                If File.Exists(ManifestFile) Then ManifestJson = File.ReadAllText(ManifestFile)
            Else
                ' The marker is echoed only when the file exists. An existing empty patch file
                ' therefore gives Ours = "", while a missing file leaves Ours as Nothing. The
                ' content is the text after the marker with leading line breaks removed.
                Dim Probe = RunInDistroBash(DistroName, $"if [ -f {QuoteShell(ProfileDir & "/cordis.patch.yml")} ]; then echo {"__DSHL_PATCH__"}; cat {QuoteShell(ProfileDir & "/cordis.patch.yml")}; fi", 15000)
                Dim MarkerIdx = Probe.Item2.IndexOf("__DSHL_PATCH__", StringComparison.Ordinal)
                If Probe.Item1 = 0 AndAlso MarkerIdx >= 0 Then Ours = Probe.Item2.Substring(MarkerIdx + "__DSHL_PATCH__".Length).TrimStart(ControlChars.Cr, ControlChars.Lf)
                Dim ManifestResult = RunInDistroBash(DistroName, $"cat {QuoteShell(ProfileDir & "/.dshl-manifest.json")} 2>/dev/null || true", 15000)
                If Not String.IsNullOrWhiteSpace(ManifestResult.Item2) Then ManifestJson = ManifestResult.Item2
            End If
            ' The saved manifest is read only when a local patch exists, since without Ours there
            ' is nothing to merge.
            If Ours IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(ManifestJson) Then Base = If(JObject.Parse(ManifestJson)("patch")?.ToString(), "")
        Catch ex As Exception
            Logger.Warn(ex, "[Dspack] 读取 cordis.patch.yml 合并输入失败，按无基准处理", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the new pack's files are in place. Without Ours there is no local content to
    ''' keep, and the incoming patch stays. Otherwise MergePatchForPackUpdate combines the base,
    ''' local and incoming texts. A failure is logged and the pack's version is left in place.
    ''' </summary>
    Private Sub MergePatchAfterImport(ProfileDir As String, DistroName As String, Base As String, Ours As String)
        If Ours Is Nothing Then Return
        Try
            Dim Incoming As String
            If DistroName Is Nothing Then
                Dim PatchFile = Path.Combine(ProfileDir, "cordis.patch.yml")
                Incoming = If(File.Exists(PatchFile), File.ReadAllText(PatchFile), "")
            Else
                Incoming = RunInDistroBash(DistroName, $"cat {QuoteShell(ProfileDir & "/cordis.patch.yml")} 2>/dev/null || true", 15000).Item2
            End If
            Dim Merged = MergePatchForPackUpdate(Base, Ours, Incoming)
            ' The file is rewritten only when the merged text differs from the incoming text after
            ' CR characters and trailing whitespace are removed, so a merge that changes nothing
            ' leaves the file untouched.
            If Merged.Replace(vbCr, "").TrimEnd() = Incoming.Replace(vbCr, "").TrimEnd() Then Return
            If DistroName Is Nothing Then
                File.WriteAllText(Path.Combine(ProfileDir, "cordis.patch.yml"), Merged, New UTF8Encoding(False))
            Else
                ModDshEntry.WriteDistroTextFile(DistroName, QuoteShell(ProfileDir & "/cordis.patch.yml"), Merged)
            End If
            Logger.Info($"[Dspack] 已合并 cordis.patch.yml（保留本机改动与启动器写入的配置，基准{If(Base Is Nothing, "缺失", "可用")}）", LogBehavior.None)
        Catch ex As Exception
            Logger.Warn(ex, "[Dspack] 合并 cordis.patch.yml 失败，保留新包版本", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Native mode returns the first installed version directory whose version matches. Failing
    ''' that, it checks the default install, returning "" when that matches and Nothing when nothing
    ''' does. WSL mode compares each installed version name without a leading "v", or the base
    ''' version stored for the entry "ver:&lt;name&gt;".
    ''' </summary>
    Private Function FindInstanceDirWithVersion(NeedV As String, IsNative As Boolean, Distro As ModWsl.WslDistro) As String
        If IsNative Then
            For Each Dir As String In ModWinRuntime.ListWinDshVersions()
                If ModWinRuntime.WinDshVersionMatches(ModWinRuntime.GetWinDshInstalledVersion(Dir), NeedV) Then Return Dir
            Next
            Return If(ModWinRuntime.WinDshVersionMatches(ModWinRuntime.GetWinDshInstalledVersion(""), NeedV), "", Nothing)
        End If
        For Each v In Distro.InstalledDshVersions
            If v.TrimStart("v"c) = NeedV Then Return v
            Dim entryBase = ModDshEntry.GetEntryBaseVer("ver:" & v)
            If entryBase <> "" AndAlso entryBase.TrimStart("v"c) = NeedV Then Return v
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The native counterpart of the WSL bash steps, in the same order. It reads the patch inputs,
    ''' copies overrides and root files, handles home/, seeds from the normal home, appends
    ''' settings, merges the patch, and copies downloaded files last.
    ''' </summary>
    Private Sub ImportPackNative(Staging As String, Manifest As DspackManifest, Profile As String, HasHomeFolder As Boolean)
        Dim NormalDir = ModDshHome.NormalHomeNative()
        If Manifest.PackType = "dshhome" Then
            CopyDirContents(Path.Combine(Staging, "overrides"), NormalDir)
            If Manifest.Settings IsNot Nothing Then MergePackSettingsNative(Path.Combine(NormalDir, "settings.yaml"), Manifest.Settings)
        Else
            Dim HomeDir = ModDshHome.PackHomeNative(Profile)
            Dim ProfileDir = Path.Combine(HomeDir, "profiles", Profile)
            Dim PatchBase As String = Nothing, PatchOurs As String = Nothing
            ' This must run before the overrides copy, which replaces cordis.patch.yml.
            ReadPatchMergeInputs(ProfileDir, Nothing, PatchBase, PatchOurs)
            CopyDirContents(Path.Combine(Staging, "overrides"), ProfileDir)
            CopyFileIfExists(Path.Combine(Staging, "package.json"), Path.Combine(ProfileDir, "package.json"))
            CopyFileIfExists(Path.Combine(Staging, "pnpm-workspace.yaml"), Path.Combine(ProfileDir, "pnpm-workspace.yaml"))
            CopyFileIfExists(Path.Combine(Staging, "pnpm-lock.yaml"), Path.Combine(ProfileDir, "pnpm-lock.yaml"))
            ' Same rules as the WSL path: shipped skills move into the profile's .dsh/skills and
            ' leave staging. A staged seed file is dropped when the pack home already has one.
            If HasHomeFolder Then
                Dim SkillsSrc = Path.Combine(Staging, "home", "skills")
                If Directory.Exists(SkillsSrc) Then
                    CopyDirContents(SkillsSrc, Path.Combine(ProfileDir, ".dsh", "skills"))
                    Directory.Delete(SkillsSrc, True)
                End If
                For Each SeedFile In {"settings.yaml", ".credentials.yaml"}
                    Dim NewSeed = Path.Combine(Staging, "home", SeedFile)
                    If File.Exists(NewSeed) AndAlso File.Exists(Path.Combine(HomeDir, SeedFile)) Then File.Delete(NewSeed)
                Next
                CopyDirContents(Path.Combine(Staging, "home"), HomeDir)
            End If
            ' Copies files the pack home still lacks from the normal home before settings are
            ' appended.
            ModDshHome.SeedPackHomeFromNormal(HomeDir)
            If Manifest.Settings IsNot Nothing Then MergePackSettingsNative(Path.Combine(HomeDir, "settings.yaml"), Manifest.Settings)
            MergePatchAfterImport(ProfileDir, Nothing, PatchBase, PatchOurs)
        End If
        If Manifest.Files.Any Then
            ' Resources go to the normal home for dshhome packs and to the profile folder
            ' otherwise, after all other copies.
            Dim FilesTarget = If(Manifest.PackType = "dshhome", NormalDir, Path.Combine(ModDshHome.PackHomeNative(Profile), "profiles", Profile))
            CopyDirContents(Path.Combine(Staging, "files"), FilesTarget)
        End If
    End Sub

    ''' <summary>
    ''' Recursive copy that overwrites existing files. A reparse point anywhere it looks (source
    ''' folder, existing target folder, source file or existing target file) aborts with an
    ''' IOException. A missing source folder is a silent no-op, so optional folders such as
    ''' overrides/ may be absent.
    ''' </summary>
    Private Sub CopyDirContents(Src As String, Dst As String)
        If Not Directory.Exists(Src) Then Return
        If (File.GetAttributes(Src) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("导入源目录为链接：" & Src)
        If Directory.Exists(Dst) AndAlso (File.GetAttributes(Dst) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("导入目标目录为链接：" & Dst)
        Directory.CreateDirectory(Dst)
        For Each FilePath In Directory.GetFiles(Src)
            Dim DstFilePath = Path.Combine(Dst, Path.GetFileName(FilePath))
            If (File.GetAttributes(FilePath) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("导入源文件为链接：" & FilePath)
            If File.Exists(DstFilePath) AndAlso (File.GetAttributes(DstFilePath) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("导入目标文件为链接：" & DstFilePath)
            File.Copy(FilePath, DstFilePath, True)
        Next
        For Each SubDir In Directory.GetDirectories(Src)
            CopyDirContents(SubDir, Path.Combine(Dst, Path.GetFileName(SubDir)))
        Next
    End Sub

    ''' <summary>
    ''' Copies one optional file with the same link checks; an absent source does nothing.
    ''' </summary>
    Private Sub CopyFileIfExists(Src As String, Dst As String)
        If File.Exists(Src) Then
            If (File.GetAttributes(Src) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("导入源文件为链接：" & Src)
            If File.Exists(Dst) AndAlso (File.GetAttributes(Dst) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("导入目标文件为链接：" & Dst)
            File.Copy(Src, Dst, True)
        End If
    End Sub

    ''' <summary>
    ''' Appends each object-valued settings section to settings.yaml when no top-level key with that
    ''' name exists. Existing sections are left alone, with no deep merge. The file is re-read for
    ''' every section, and a newline is added before the block unless the file is empty. For example
    ''' {"ui":{"theme":"dark"}} appends "ui:", "  theme: dark".
    ''' </summary>
    Private Sub MergePackSettingsNative(TargetPath As String, Settings As JObject)
        For Each sect In Settings.Properties()
            If Not (TypeOf sect.Value Is JObject) Then Continue For
            Dim Existing = If(File.Exists(TargetPath), File.ReadAllText(TargetPath), "")
            If Not TopLevelYamlSectionExists(Existing, sect.Name) Then
                Dim lines = String.Join(vbLf, JTokenToYamlLines(sect.Value, "  "))
                Dim Block = If(Existing = "", "", vbLf) & sect.Name & ":" & If(lines = "", "", vbLf & lines) & vbLf
                Directory.CreateDirectory(Path.GetDirectoryName(TargetPath))
                File.AppendAllText(TargetPath, Block, New UTF8Encoding(False))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The bash version of MergePackSettingsNative: one command per object section, joined with
    ''' &amp;&amp;. Each block is Base64-encoded so YAML quotes and newlines pass through the
    ''' command line unchanged. A block is appended only when grep finds no line starting with
    ''' "&lt;key&gt;:". The result is "" when there are no object sections, and callers skip it.
    ''' </summary>
    Private Function BuildPackSettingsMergeBash(HomeBash As String, Settings As JObject) As String
        Dim cmds As New List(Of String)
        For Each sect In Settings.Properties()
            If Not (TypeOf sect.Value Is JObject) Then Continue For
            Dim yamlFile = QuoteShell(HomeBash & "/settings.yaml")
            Dim lines = String.Join(vbLf, JTokenToYamlLines(sect.Value, "  "))
            Dim block = sect.Name & ":" & If(lines = "", "", vbLf & lines) & vbLf
            Dim Encoded = Convert.ToBase64String(New UTF8Encoding(False).GetBytes(block))
            cmds.Add($"if ! grep -q {QuoteShell("^" & Regex.Escape(sect.Name) & ":")} {yamlFile} 2>/dev/null; then printf '%s' {QuoteShell(Encoded)} | base64 -d >> {yamlFile}; fi")
        Next
        Return String.Join(" && ", cmds)
    End Function

    ''' <summary>
    ''' Emits YAML lines for a JSON token, indenting two spaces per level. Nested objects and arrays
    ''' get a "key:" line followed by their children. An object inside an array is rendered one
    ''' level deeper, and its first line is rewritten to begin with "- ": [{"a":1,"b":2}] at indent
    ''' "  " gives "  - a: 1" and "    b: 2". An empty object yields only its "key:" line.
    ''' </summary>
    Private Function JTokenToYamlLines(Token As JToken, Indent As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim Obj = TryCast(Token, JObject)
        If Obj IsNot Nothing Then
            For Each Prop In Obj.Properties()
                If TypeOf Prop.Value Is JObject OrElse TypeOf Prop.Value Is JArray Then
                    Result.Add($"{Indent}{Prop.Name}:")
                    Result.AddRange(JTokenToYamlLines(Prop.Value, Indent & "  "))
                Else
                    Result.Add($"{Indent}{Prop.Name}: {YamlScalar(Prop.Value)}")
                End If
            Next
        ElseIf TypeOf Token Is JArray Then
            For Each item In CType(Token, JArray)
                If TypeOf item Is JObject Then
                    Dim SubLines = JTokenToYamlLines(item, Indent & "  ")
                    ' An empty object inside an array produces no lines, so it is left out of the
                    ' YAML list.
                    If SubLines.Count > 0 Then
                        Result.Add(Indent & "- " & SubLines(0).TrimStart())
                        Result.AddRange(SubLines.Skip(1))
                    End If
                Else
                    Result.Add($"{Indent}- {YamlScalar(item)}")
                End If
            Next
        Else
            Result.Add(Indent & YamlScalar(Token))
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Numbers and booleans use the invariant culture, so decimals print with "." whatever the
    ''' locale. An empty string becomes a pair of double quotes. Text made only of letters, digits,
    ''' "_", "." and "-" stays bare. Anything else is double-quoted with backslash, quote and LF
    ''' escaped, so say hi becomes "say hi".
    ''' </summary>
    Private Function YamlScalar(Token As JToken) As String
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return "null"
        If Token.Type = JTokenType.Boolean OrElse Token.Type = JTokenType.Integer OrElse Token.Type = JTokenType.Float Then Return CType(Token, JValue).ToString(Nothing, System.Globalization.CultureInfo.InvariantCulture)
        Dim S As String = Token.ToString()
        If S = "" Then Return """"""
        If Regex.IsMatch(S, "^[A-Za-z0-9_.-]+$") Then Return S
        Return """" & S.Replace("\", "\\").Replace("""", "\""").Replace(vbLf, "\n") & """"
    End Function

    ''' <summary>判断 YAML 作为顶层区块的 key 是否已存在。</summary>
    Private Function TopLevelYamlSectionExists(Text As String, Key As String) As Boolean
        For Each Line In Text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If Line.Length = 0 OrElse Line(0) = " "c OrElse Line(0) = ControlChars.Tab OrElse Line(0) = "#"c Then Continue For
            If Line.StartsWith(Key & ":", StringComparison.Ordinal) AndAlso (Line.Length = Key.Length + 1 OrElse Line(Key.Length + 1) = " "c) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Workspace content for new profiles. The profile folder is the only workspace package,
    ''' installs use pnpm's hoisted node_modules layout, and peer dependencies are not installed
    ''' automatically.
    ''' </summary>
    Private Function PnpmWorkspaceText() As String
        Return "packages:" & vbLf & "  - ." & vbLf & vbLf & "nodeLinker: hoisted" & vbLf & "autoInstallPeers: false" & vbLf
    End Function

    Private Sub WritePnpmWorkspaceFile(Path As String)
        ' An existing workspace file is kept as it is.
        If Not File.Exists(Path) Then File.WriteAllText(Path, PnpmWorkspaceText(), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Creates an empty profile whose bundle stack depends on the template. gui and web add the
    ''' web-app bundle, and headless adds the headless bundle. tui, or any template not listed,
    ''' keeps only the base bundle. The method writes package.json, an empty patch list "[]" and
    ''' pnpm-workspace.yaml, and fails when package.json already exists. Distro Nothing targets the
    ''' Windows profile root; otherwise files go under ~/.dsh/profiles inside the distro.
    ''' </summary>
    Public Function CreateDshProfile(Profile As String, Distro As ModWsl.WslDistro, Optional Template As String = "gui") As String
        If String.IsNullOrWhiteSpace(Profile) Then Throw New Exception("profile 名不能为空。")
        If Not ModDshEntry.IsValidProfileName(Profile) Then Throw New Exception("profile 名不能包含斜杠，也不能是 . 、.. 或 node_modules。")
        Dim Bundles As New JArray From {"@deepseek-ai/dsh-base"}
        Select Case Template.ToLowerInvariant()
            Case "gui", "web" : Bundles.Add("@deepseek-ai/dsh-web-app")
            Case "headless" : Bundles.Add("@deepseek-ai/dsh-headless")
            Case "tui" ' 仅 dsh-base
        End Select
        Dim Pkg As New JObject
        Pkg("name") = "dsh-profile-" & Profile
        Pkg("private") = True
        Pkg("dependencies") = New JObject
        Pkg("dsh") = New JObject From {{"profile", New JObject From {{"bundles", Bundles}}}}
        If Distro Is Nothing Then
            Dim NativeDir = Path.Combine(ModWsl.DshProfileRoot(), Profile)
            If File.Exists(Path.Combine(NativeDir, "package.json")) Then Throw New Exception($"profile {Profile} 已存在。")
            Directory.CreateDirectory(NativeDir)
            File.WriteAllText(Path.Combine(NativeDir, "package.json"), Pkg.ToString(Formatting.None), New UTF8Encoding(False))
            File.WriteAllText(Path.Combine(NativeDir, "cordis.patch.yml"), "[]" & vbLf, New UTF8Encoding(False))
            WritePnpmWorkspaceFile(Path.Combine(NativeDir, "pnpm-workspace.yaml"))
            Return Profile
        Else
            Dim Exists = RunInDistroBash(Distro.Name, $"test -f ~/.dsh/profiles/{QuoteShell(Profile)}/package.json && echo exists", 15000).Item2.Contains("exists")
            If Exists Then Throw New Exception($"profile {Profile} 已存在。")
            ' The JSON and the workspace text are Base64-encoded and decoded inside bash, so their
            ' quotes and newlines need no shell escaping.
            Dim PkgB64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(Pkg.ToString(Formatting.None)))
            Dim WsB64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(PnpmWorkspaceText()))
            Dim Cmd = $"mkdir -p ~/.dsh/profiles/{QuoteShell(Profile)} && echo {PkgB64} | base64 -d > ~/.dsh/profiles/{QuoteShell(Profile)}/package.json && printf '[]\n' > ~/.dsh/profiles/{QuoteShell(Profile)}/cordis.patch.yml && echo {WsB64} | base64 -d > ~/.dsh/profiles/{QuoteShell(Profile)}/pnpm-workspace.yaml"
            Dim Result = RunInDistroBash(Distro.Name, Cmd, 30000)
            ' The command chain stops at the first failing part, and its stderr appears in the
            ' error message.
            If Result.Item1 <> 0 Then Throw New Exception($"新建 profile 失败（退出码 {Result.Item1}）：{Result.Item3}")
            Return Profile
        End If
    End Function

    ''' <summary>
    ''' Every path segment is checked, so a match anywhere excludes the file: "node_modules/x/a.js",
    ''' "src/.env" and "conf/settings.yaml" are all dropped. Segments must match exactly, so
    ''' ".env.local" passes.
    ''' </summary>
    Friend Function IsExcludedForPack(Rel As String) As Boolean
        For Each Part In Rel.Replace("\"c, "/"c).Split("/"c)
            Select Case Part
                Case "node_modules", "dist", "build", "coverage", ".cache", ".git", ".turbo", ".pnpm-store", "cordis.yml", DspackManifestName, "package-lock.json", "yarn.lock", ".env", ".npmrc", ".netrc", ".credentials.yaml", ".anonymous-user-id", "settings.yaml", ".dshl-pack-env"
                    Return True
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns profile-relative paths with forward slashes. The prefix is built with a backslash,
    ''' matching Windows and UNC roots. A missing root gives an empty list.
    ''' </summary>
    Private Function ScanProfileForPack(UncRoot As String) As List(Of String)
        Dim Result As New List(Of String)
        If Not Directory.Exists(UncRoot) Then Return Result
        Dim Prefix = UncRoot.TrimEnd("\"c) & "\"
        For Each p In ModPnpmOperations.EnumeratePackFiles(UncRoot, "")
            Dim Rel = p.Substring(Prefix.Length).Replace("\"c, "/"c)
            If Not IsExcludedForPack(Rel) Then Result.Add(Rel)
        Next
        Return Result
    End Function

    Private Function DshHomeRoot(Profile As String, Optional Distro As ModWsl.WslDistro = Nothing) As String
        Return ModDshHome.DshHomeForProfileAccess(Profile, Distro?.Name)
    End Function

    ''' <summary>
    ''' Optional home-level content. Skills come from the profile's .dsh/skills, and agent presets
    ''' come from the home root. Both are keyed by their ZIP path under home/, and on import
    ''' home/skills is moved back into the profile's .dsh.
    ''' </summary>
    Private Function ScanHomeForPack(Distro As ModWsl.WslDistro, Profile As String, IncludeSkills As Boolean, IncludeAgentPresets As Boolean) As List(Of KeyValuePair(Of String, String))
        Dim Result As New List(Of KeyValuePair(Of String, String))
        Dim Home = DshHomeRoot(Profile, Distro)
        If IncludeSkills Then ScanHomeSegmentForPack(Path.Combine(Home, "profiles", Profile, ".dsh"), "skills", "home/skills", Result)
        If IncludeAgentPresets Then ScanHomeSegmentForPack(Home, ".agent-presets", "home/.agent-presets", Result)
        Return Result
    End Function

    ''' <summary>
    ''' Pairs each included file's ZIP name (ZipPrefix, a slash, then the relative path) with its
    ''' full source path, applying the same exclusions as the profile scan.
    ''' </summary>
    Private Sub ScanHomeSegmentForPack(Home As String, Segment As String, ZipPrefix As String, Result As List(Of KeyValuePair(Of String, String)))
        Dim Dir = Path.Combine(Home, Segment)
        If Not Directory.Exists(Dir) Then Return
        Dim Prefix = Dir.TrimEnd("\"c) & "\"
        For Each p In ModPnpmOperations.EnumeratePackFiles(Dir, "")
            Dim Rel = p.Substring(Prefix.Length).Replace("\"c, "/"c)
            If IsExcludedForPack(Rel) Then Continue For
            Result.Add(New KeyValuePair(Of String, String)(ZipPrefix & "/" & Rel, p))
        Next
    End Sub

    ''' <summary>
    ''' The reverse of CoordsToPackageDeps, used for export.
    ''' "github:owner/repo#v1.2&amp;path:pkgs/a" becomes key "github:owner/repo#path:/pkgs/a" with
    ''' value "v1.2", and a value with no fragment gives "latest". The package.json key of a github:
    ''' entry is dropped; other entries keep their name and value.
    ''' </summary>
    Private Function PackageDepsToCoords(Deps As JObject) As JObject
        Dim Result As New JObject
        If Deps Is Nothing Then Return Result
        For Each Prop In Deps.Properties()
            Dim Value = If(Prop.Value?.ToString(), "")
            If Value.StartsWith("github:", StringComparison.OrdinalIgnoreCase) Then
                Dim Body = Value.Substring(7)
                Dim SourcePath = ""
                Dim PathIdx = Body.IndexOf("&path:")
                If PathIdx >= 0 Then
                    SourcePath = Body.Substring(PathIdx + 6)
                    Body = Body.Substring(0, PathIdx)
                End If
                Dim HashIdx = Body.IndexOf("#")
                Dim RepoPath = If(HashIdx >= 0, Body.Substring(0, HashIdx), Body)
                Dim Frag = If(HashIdx >= 0, Body.Substring(HashIdx + 1), "")
                Dim Owner = "github:" & RepoPath & If(SourcePath <> "", "#path:/" & SourcePath, "")
                Result(Owner) = If(Frag <> "", Frag, "latest")
            Else
                Result(Prop.Name) = Value
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Builds a v5 profile manifest from a profile's package.json. The name comes from PackName or
    ''' the package name, with "dsh-profile-" and "dsh-" removed, lowercased, and each run of other
    ''' characters turned into "-". For example "dsh-profile-My_Pack" gives "my-pack", and an empty
    ''' result falls back to the profile. The version falls back to the package version, then to
    ''' "1.0.0". bundles and dependencies are always written, because ParseDspackManifest requires
    ''' both for v5 profiles.
    ''' </summary>
    Private Function BuildProfileManifest(Profile As String, Pkg As JObject, Patch As String, Optional PackName As String = "", Optional PackVersion As String = "", Optional DisplayName As String = "", Optional Author As String = "", Optional Description As String = "", Optional DshVersion As String = "", Optional ProfileName As String = "", Optional Icon As String = "") As JObject
        Dim RawName = If(String.IsNullOrWhiteSpace(PackName), If(Pkg("name")?.ToString(), "dsh-profile-" & Profile), PackName)
        Dim Name = RawName.Replace("dsh-profile-", "").Replace("dsh-", "")
        Name = Regex.Replace(Name.ToLowerInvariant(), "[^a-z0-9-]+", "-").Trim("-"c)
        If Name = "" Then Name = Profile
        Dim BundlesArr As New JArray
        ' Walks dsh.profile.bundles through null-safe casts. Any missing level leaves the value
        ' Nothing, and then no bundles are copied.
        Dim PkgBundles = TryCast(TryCast(Pkg("dsh"), JObject)?("profile"), JObject)?("bundles")
        If TypeOf PkgBundles Is JArray Then
            For Each b In CType(PkgBundles, JArray)
                If TypeOf b Is JValue AndAlso Not String.IsNullOrWhiteSpace(b.ToString()) Then BundlesArr.Add(b.ToString())
            Next
        End If
        Dim Manifest As New JObject
        Manifest("manifestVersion") = 5
        Manifest("type") = "profile"
        Manifest("name") = Name
        Manifest("version") = If(String.IsNullOrWhiteSpace(PackVersion), If(Pkg("version")?.ToString(), "1.0.0"), PackVersion)
        Manifest("profileName") = If(Not String.IsNullOrWhiteSpace(ProfileName), ProfileName, Profile)
        Manifest("bundles") = BundlesArr
        Manifest("dependencies") = PackageDepsToCoords(TryCast(Pkg("dependencies"), JObject))
        If Not String.IsNullOrWhiteSpace(DisplayName) Then Manifest("displayName") = DisplayName
        If Not String.IsNullOrWhiteSpace(Description) Then Manifest("description") = Description
        If Not String.IsNullOrWhiteSpace(Author) Then Manifest("author") = Author
        If Not String.IsNullOrWhiteSpace(DshVersion) Then Manifest("dshVersion") = DshVersion
        If Not String.IsNullOrWhiteSpace(Icon) Then Manifest("icon") = Icon
        ' The current cordis.patch.yml travels in the manifest. After import it is stored in
        ' .dshl-manifest.json and becomes the base of the next patch merge.
        If Not String.IsNullOrWhiteSpace(Patch) Then Manifest("patch") = Patch
        Return Manifest
    End Function

    ''' <summary>
    ''' Writes a fresh archive after deleting any existing output. The root machine files
    ''' (package.json, pnpm-workspace.yaml and pnpm-lock.yaml, matched case-insensitively) go to the
    ''' ZIP root, and all other profile files go under overrides/. Home files use their prepared
    ''' home/ names, and files deleted since the scan are skipped. The manifest and format marker
    ''' are written last.
    ''' </summary>
    Private Function BuildDspackZip(UncRoot As String, Manifest As JObject, Files As List(Of String), HomeFiles As List(Of KeyValuePair(Of String, String)), OutPath As String) As String
        Dim RootFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"package.json", "pnpm-workspace.yaml", "pnpm-lock.yaml"}
        If File.Exists(OutPath) Then File.Delete(OutPath)
        Using Zip = ZipFile.Open(OutPath, ZipArchiveMode.Create)
            For Each FilePath In Files
                Dim Src = Path.Combine(UncRoot, FilePath.Replace("/"c, Path.DirectorySeparatorChar))
                If Not File.Exists(Src) Then Continue For
                Dim EntryName = If(RootFiles.Contains(FilePath), FilePath, "overrides/" & FilePath)
                Zip.CreateEntryFromFile(Src, EntryName, CompressionLevel.Optimal)
            Next
            For Each HomePair In HomeFiles
                If File.Exists(HomePair.Value) Then Zip.CreateEntryFromFile(HomePair.Value, HomePair.Key, CompressionLevel.Optimal)
            Next
            WriteZipText(Zip, DspackManifestName, Manifest.ToString(Formatting.Indented) & vbLf)
            ' The format field of this marker is what IsDspackArchive checks on import.
            WriteZipText(Zip, DspackMarkerName, "{""format"":""dspack"",""version"":3}" & vbLf)
        End Using
        Return OutPath
    End Function

    ''' <summary>
    ''' Writes text as a ZIP entry in UTF-8 without a BOM. The Using block closes the writer and
    ''' entry stream before the next entry is created, which ZipArchive in Create mode requires.
    ''' </summary>
    Private Sub WriteZipText(Zip As ZipArchive, EntryName As String, Content As String)
        Using s = Zip.CreateEntry(EntryName).Open(), w = New StreamWriter(s, New UTF8Encoding(False))
            w.Write(Content)
        End Using
    End Sub

    ''' <summary>
    ''' Reads .dshpkcfg from the profile folder. A blank profile, a missing file and unreadable JSON
    ''' all give Nothing.
    ''' </summary>
    Public Function LoadWorkspaceConfig(Distro As ModWsl.WslDistro, Profile As String) As JObject
        If String.IsNullOrWhiteSpace(Profile) Then Return Nothing
        Try
            Dim cfgFile = Path.Combine(ModDshHome.DshProfileDirForAccess(Profile, Distro?.Name), ".dshpkcfg")
            If Not File.Exists(cfgFile) Then Return Nothing
            Return File.ReadAllText(cfgFile, Encoding.UTF8).DeserializeJson(Of JObject)()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overwrites .dshpkcfg with indented JSON; a failure is only logged.
    ''' </summary>
    Public Sub SaveWorkspaceConfig(Distro As ModWsl.WslDistro, Profile As String, Config As JObject)
        If String.IsNullOrWhiteSpace(Profile) OrElse Config Is Nothing Then Return
        Try
            Dim cfgFile = Path.Combine(ModDshHome.DshProfileDirForAccess(Profile, Distro?.Name), ".dshpkcfg")
            File.WriteAllText(cfgFile, Config.ToString(Formatting.Indented) & vbLf, New UTF8Encoding(False))
        Catch ex As Exception
            Logger.Warn(ex, "保存工作区配置失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Exports a profile as &lt;name&gt;-&lt;version&gt;.dspack in OutDir and returns the archive
    ''' path. It fails when neither the profile scan nor the home scan finds any files.
    ''' </summary>
    Public Function ExportProfileToDspack(Profile As String, Distro As ModWsl.WslDistro, OutDir As String, Optional PackName As String = "", Optional PackVersion As String = "", Optional DisplayName As String = "", Optional Author As String = "", Optional Description As String = "", Optional DshVersion As String = "", Optional ProfileName As String = "", Optional Icon As String = "", Optional IncludeSkills As Boolean = False, Optional IncludeAgentPresets As Boolean = False) As String
        Dim Dir = ModDshHome.DshProfileDirForAccess(Profile, Distro?.Name)
        Dim PkgFile = Path.Combine(Dir, "package.json")
        If Not File.Exists(PkgFile) Then Throw New Exception($"读取 profile {Profile} 的 package.json 失败。")
        Dim Pkg As JObject = File.ReadAllText(PkgFile, Encoding.UTF8).DeserializeJson(Of JObject)()
        Dim Patch As String = ""
        Dim PatchFile = Path.Combine(Dir, "cordis.patch.yml")
        If File.Exists(PatchFile) Then Patch = File.ReadAllText(PatchFile, Encoding.UTF8)
        Dim Manifest = BuildProfileManifest(Profile, Pkg, Patch, PackName, PackVersion, DisplayName, Author, Description, DshVersion, ProfileName, Icon)
        Dim Name = Manifest("name").ToString()
        Dim Version = Manifest("version").ToString()
        Dim Files = ScanProfileForPack(Dir)
        Dim HomeFiles = ScanHomeForPack(Distro, Profile, IncludeSkills, IncludeAgentPresets)
        If Files.Count = 0 AndAlso HomeFiles.Count = 0 Then Throw New Exception($"profile {Profile} 没有可打包的文件。")
        Directory.CreateDirectory(OutDir)
        Dim OutPath = Path.Combine(OutDir, $"{Name}-{Version}.dspack")
        Return BuildDspackZip(Dir, Manifest, Files, HomeFiles, OutPath)
    End Function

    Public Function ExportProfileToRepo(Profile As String, Distro As ModWsl.WslDistro, OutDir As String, Optional PackName As String = "", Optional PackVersion As String = "", Optional DisplayName As String = "", Optional Author As String = "", Optional Description As String = "", Optional DshVersion As String = "", Optional ProfileName As String = "", Optional Icon As String = "", Optional IncludeSkills As Boolean = False, Optional IncludeAgentPresets As Boolean = False) As String
        Dim Dir = ModDshHome.DshProfileDirForAccess(Profile, Distro?.Name)
        Dim PkgFile = Path.Combine(Dir, "package.json")
        If Not File.Exists(PkgFile) Then Throw New Exception($"读取 profile {Profile} 的 package.json 失败。")
        Dim Pkg As JObject = File.ReadAllText(PkgFile, Encoding.UTF8).DeserializeJson(Of JObject)()
        Dim Patch As String = ""
        Dim PatchFile = Path.Combine(Dir, "cordis.patch.yml")
        If File.Exists(PatchFile) Then Patch = File.ReadAllText(PatchFile, Encoding.UTF8)
        Dim Manifest = BuildProfileManifest(Profile, Pkg, Patch, PackName, PackVersion, DisplayName, Author, Description, DshVersion, ProfileName, Icon)
        Dim Name = Manifest("name").ToString()
        Dim Files = ScanProfileForPack(Dir)
        Dim HomeFiles = ScanHomeForPack(Distro, Profile, IncludeSkills, IncludeAgentPresets)
        If Files.Count = 0 AndAlso HomeFiles.Count = 0 Then Throw New Exception($"profile {Profile} 没有可打包的文件。")
        Dim RepoDir = Path.Combine(OutDir, Name)
        Directory.CreateDirectory(RepoDir)
        Dim RootFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"package.json", "pnpm-workspace.yaml", "pnpm-lock.yaml"}
        For Each FilePath In Files
            Dim Src = Path.Combine(Dir, FilePath.Replace("/"c, Path.DirectorySeparatorChar))
            If Not File.Exists(Src) Then Continue For
            ' Root machine files keep their place and the rest goes under overrides\, the same
            ' split BuildDspackZip uses.
            Dim Dst = Path.Combine(RepoDir, If(RootFiles.Contains(FilePath), FilePath, "overrides\" & FilePath.Replace("/"c, Path.DirectorySeparatorChar)))
            Directory.CreateDirectory(Path.GetDirectoryName(Dst))
            File.Copy(Src, Dst, True)
        Next
        For Each HomePair In HomeFiles
            If Not File.Exists(HomePair.Value) Then Continue For
            Dim Dst = Path.Combine(RepoDir, HomePair.Key.Replace("/"c, Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(Dst))
            File.Copy(HomePair.Value, Dst, True)
        Next
        File.WriteAllText(Path.Combine(RepoDir, DspackManifestName), Manifest.ToString(Formatting.Indented) & vbLf, New UTF8Encoding(False))
        File.WriteAllText(Path.Combine(RepoDir, "README.md"), BuildRepoReadme(Manifest, Files.Count, HomeFiles.Count), New UTF8Encoding(False))
        File.WriteAllText(Path.Combine(RepoDir, ".dspackignore"), DspackIgnoreText(), New UTF8Encoding(False))
        File.WriteAllText(Path.Combine(RepoDir, ".gitignore"), "release/" & vbLf, New UTF8Encoding(False))
        Dim ReleaseDir = Path.Combine(RepoDir, "release")
        ' The archive is rebuilt by scanning the profile again, not from the files just copied
        ' into the folder.
        Dim OutPath = ExportProfileToDspack(Profile, Distro, ReleaseDir, PackName, PackVersion, DisplayName, Author, Description, DshVersion, ProfileName, Icon, IncludeSkills, IncludeAgentPresets)
        ' The hash covers the finished archive; the sidecar holds the hash, two spaces, then the
        ' archive's file name.
        Dim Sha = ComputeSha256(OutPath)
        File.WriteAllText(OutPath & ".sha256", Sha & "  " & Path.GetFileName(OutPath) & vbLf, New UTF8Encoding(False))
        RunGit(RepoDir, "init")
        RunGit(RepoDir, "add -A")
        RunGit(RepoDir, $"commit -m ""export:{Name}@{Manifest("version").ToString()}""")
        Return RepoDir
    End Function

    ''' <summary>
    ''' Renders README markdown from the manifest. Missing displayName, description, dshVersion and
    ''' author use fixed fallback texts, and empty bundle or dependency lists get a placeholder
    ''' line.
    ''' </summary>
    Private Function BuildRepoReadme(Manifest As JObject, FileCount As Integer, Optional HomeFileCount As Integer = 0) As String
        Dim Name = Manifest("name").ToString()
        Dim Version = Manifest("version").ToString()
        Dim DisplayName = If(Manifest("displayName")?.ToString(), Name)
        Dim Description = If(Manifest("description")?.ToString(), "（无描述）")
        Dim DshVersion = If(Manifest("dshVersion")?.ToString(), "未钉定（安装端兜底）")
        Dim Author = If(Manifest("author")?.ToString(), "—")
        Dim bundles As New List(Of String)
        Dim bundlesArr = TryCast(Manifest("bundles"), JArray)
        If bundlesArr IsNot Nothing Then
            For Each b In bundlesArr
                bundles.Add($"- `{b}`")
            Next
        End If
        If bundles.Count = 0 Then bundles.Add("（无）")
        Dim deps As New List(Of String)
        Dim depsObj = TryCast(Manifest("dependencies"), JObject)
        If depsObj IsNot Nothing Then
            For Each prop In depsObj.Properties()
                deps.Add($"- `{prop.Name}` @ `{prop.Value}`")
            Next
        End If
        If deps.Count = 0 Then deps.Add("（无）")
        Return String.Join(vbLf, {
            $"# {DisplayName}", "", Description, "",
            $"> 由 DSH PackForge 生成 · manifest v{Manifest("manifestVersion")} · type=profile", "",
            "## 元信息", "",
            "| 字段 | 值 |", "| --- | --- |",
            $"| 整合包 | `{Name}` v`{Version}` |",
            $"| DSH 版本 | {DshVersion} |",
            $"| 作者 | {Author} |",
            $"| 层栈 | {bundles.Count} 个 bundle |",
            $"| 依赖 | {deps.Count} 个 |", "",
            "## 层栈（bundles）", "",
            String.Join(vbLf, bundles), "",
            "## 依赖（坐标 → 固定版本）", "",
            String.Join(vbLf, deps), "",
            "## 文件清单", "",
            $"源 Profile 共 {FileCount} 个文件。",
            "打包时机器文件进根目录，其余进 overrides/。",
            If(HomeFileCount > 0, $"附带 home 级内容 {HomeFileCount} 个文件（skills / agent 预设，进 home/）。", "附带 home 级内容：无。"), "",
            "## 使用", "",
            "- 重打包生成 .dspack（产物输出到 release/）",
            $"- 安装：`dspack install release/{Name}-{Version}.dspack`", ""})
    End Function

    ''' <summary>
    ''' Ignore rules written into exported folders. They cover build outputs, lockfiles of other
    ''' package managers, pack artifacts, and patterns for keys, credentials and tokens.
    ''' </summary>
    Private Function DspackIgnoreText() As String
        Return String.Join(vbLf, {
            "# DSH PackForge 打包忽略规则（自动生成）", "",
            "node_modules/", "dist/", "build/", "coverage/", ".cache/", ".turbo/", ".pnpm-store/", "",
            "cordis.yml", DspackManifestName, "*.dspack", "*.tgz", "*.zip", "",
            "package-lock.json", "yarn.lock", "",
            "*.key", "*.pem", "*.p12", "*.pfx", "*.crt", "*.der", "*.asc",
            ".env", ".env.*", ".npmrc", ".netrc", ".dshl-pack-env",
            "*.credentials", "credentials*.yml",
            "id_rsa*", "id_ed25519*", "id_ecdsa*", "secrets*.json", "secrets*.yml",
            "*api_key*", "*token*", "",
            ".git/", ".dspackignore", "release/", "README.md", ""})
    End Function

    ''' <summary>
    ''' Streams the file through SHA-256 and returns lowercase hex without dashes, the same format
    ''' as the vendor tarball check.
    ''' </summary>
    Private Function ComputeSha256(FilePath As String) As String
        Using S = File.OpenRead(FilePath), Sha = Security.Cryptography.SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(S)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Runs git in RepoDir and waits up to 30 s. The exit code and output are not read, and only an
    ''' exception while starting git is logged.
    ''' </summary>
    Private Sub RunGit(RepoDir As String, Args As String)
        Try
            Using p = Process.Start(New ProcessStartInfo With {.FileName = "git", .Arguments = Args, .WorkingDirectory = RepoDir, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True})
                p.WaitForExit(30000)
            End Using
        Catch ex As Exception
            Logger.Warn(ex, $"git 命令失败：{Args}", LogBehavior.ToastIfDebug)
        End Try
    End Sub

End Module
