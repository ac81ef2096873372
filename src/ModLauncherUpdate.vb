' Checks an HTTPS update source for a newer launcher release, downloads and verifies its zip
' package, and hands installation to a PowerShell script embedded in the assembly.
' CheckLauncherUpdate fetches latest.json on a background thread and ParseLauncherRelease turns it
' into a LauncherRelease. DownloadLauncherUpdate then chains a download with a verify step that
' extracts the package through PrepareLauncherPackage and writes a plan.json. PendingPlan and
' IsUpdateWaitingRestart are set only when that chain finishes, and ApplyPendingLauncherUpdate
' needs both before it launches the script. The plan path is kept in settings so
' ReportLauncherUpdateResult can show the script's outcome on a later automatic check.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Public Module ModLauncherUpdate

    ''' <summary>
    ''' Url, Hash and Size stay unset when the release has no asset named DSHL-update.zip, so
    ''' callers test Url for Nothing before downloading.
    ''' </summary>
    Public Class LauncherRelease
        Public Version As Version
        Public Tag As String
        Public Notes As String
        Public Url As String
        Public Hash As String
        Public Size As Long
    End Class

    ''' <summary>
    ''' Nothing means unknown, either not yet checked or the last check failed; True means the
    ''' running version is at least the published one.
    ''' </summary>
    Public LauncherNewest As Boolean? = Nothing
    Public DefaultUpdateBase As String = "https://updates.example/dshl"
    ''' <summary>
    ''' Holds 1 while a check thread runs and 0 otherwise, and is only swapped through Interlocked
    ''' so two checks never overlap.
    ''' </summary>
    Private Checking As Integer = 0
    Private DownloadTask As LoaderCombo(Of Integer)
    ''' <summary>
    ''' Set only when download and verification both finish, and read by ApplyPendingLauncherUpdate.
    ''' </summary>
    Private PendingPlan As String

    Public Function NormalizeUpdateBase(Value As String) As String
        Dim Result = If(Value, "").Trim().TrimEnd("/"c)
        If String.IsNullOrEmpty(Result) Then Result = DefaultUpdateBase
        ' Requires https, a host of letters, digits, dots, underscores or hyphens, an optional
        ' port and a plain path, so query strings, user info and other schemes are rejected.
        If Not Regex.IsMatch(Result, "^https://[A-Za-z0-9_.\-]+(?::[0-9]+)?(/[A-Za-z0-9_./\-]*)?$") Then Throw New Exception("请在设置中填写更新源地址，格式为 https://域名/路径。")
        Return Result
    End Function

    Public Function ParseLauncherRelease(Data As JObject, Base As String) As LauncherRelease
        ' Drafts, prereleases and tags that do not parse all return Nothing, which the callers
        ' treat as an invalid release.
        If If(Data("draft")?.Value(Of Boolean)(), False) OrElse If(Data("prerelease")?.Value(Of Boolean)(), False) Then Return Nothing
        Dim TagName = Data("tag_name")?.ToString()
        Dim Parsed As Version = Nothing
        If TagName Is Nothing OrElse Not Version.TryParse(TagName.TrimStart("v"c, "V"c), Parsed) Then Return Nothing
        Dim Result As New LauncherRelease With {.Version = Parsed, .Tag = TagName, .Notes = If(Data("body")?.ToString(), "暂无更新说明。")}
        ' If several assets share the expected name, the last one overwrites the earlier values.
        For Each Asset In If(TryCast(Data("assets"), JArray), New JArray())
            If Asset("name")?.ToString() <> "DSHL-update.zip" Then Continue For
            Dim Url = Asset("browser_download_url")?.ToString(), Digest = Asset("digest")?.ToString()
            If Url Is Nothing OrElse Not Url.StartsWith(Base & "/", StringComparison.OrdinalIgnoreCase) Then Throw New Exception("更新包地址不属于所选更新源。")
            If Digest Is Nothing OrElse Not Regex.IsMatch(Digest, "^sha256:[a-fA-F0-9]{64}$") Then Throw New Exception("更新包缺少 SHA256 校验信息，请发布者重新上传安装包。")
            ' Substring(7) drops the "sha256:" prefix and leaves the 64 hex characters checked
            ' above.
            Result.Url = Url : Result.Hash = Digest.Substring(7) : Result.Size = Asset("size").Value(Of Long)()
        Next
        Return Result
    End Function

    Public Sub CheckLauncherUpdate(Optional Manual As Boolean = False)
        ' Automatic checks first report the outcome of any update applied since the last run.
        If Not Manual Then ReportLauncherUpdateResult()
        ' Once a verified package is waiting, no new check runs; a manual check only offers the
        ' restart again.
        If IsUpdateWaitingRestart Then
            If Manual Then RunInUi(Sub() OfferLauncherRestart(), False)
            Return
        End If
        Dim Attempt = 1
        If Not Manual AndAlso Attempt >= 2 Then Return
        ' Only the thread that moves Checking from 0 to 1 proceeds; the Finally block resets it
        ' after success, early return or failure.
        If Interlocked.CompareExchange(Checking, 1, 0) <> 0 Then
            If Manual Then Hint("正在检查更新，请稍候。", HintType.Blue, True)
            Return
        End If
        RunInNewThread(
        Sub()
            Try
                Dim Base = NormalizeUpdateBase(Settings.Get(Of String)("LauncherUpdateRepository", Nothing))
                Dim Json = JObject.Parse(NetRequestByLoader(Base & "/latest.json", 45000, True, True))
                Dim Release = ParseLauncherRelease(Json, Base)
                If Release Is Nothing Then Throw New Exception("发布版本号无效，请使用 v主版本.次版本.修订号.构建号，且发布为正式版。")
                Dim Current = Assembly.GetExecutingAssembly().GetName().Version
                ' Using >= 0 means a running build newer than the published one also counts as
                ' newest.
                LauncherNewest = CompareLauncherVersions(Current, Release.Version) >= 0
                If LauncherNewest.Value Then
                    If Manual Then Hint("当前已是最新版本（" & Current.ToString() & "）。", HintType.Green, True)
                    Return
                End If
                If Release.Url Is Nothing Then Throw New Exception("发现新版本 " & Release.Tag & "，但发布中缺少 DSHL-update.zip 安装包。")
                RunInUi(Sub()
                            If Not Manual AndAlso Attempt = 0 Then
                                DownloadLauncherUpdate(Release)
                            ElseIf MyMsgBox("当前版本：" & Current.ToString() & vbCrLf & "新版本：" & Release.Tag & vbCrLf & vbCrLf & Release.Notes.Substring(0, Math.Min(Release.Notes.Length, 1800)), "发现启动器更新", "下载更新", "稍后", "", False, True, False, Nothing, Nothing, Nothing) = 1 Then
                                DownloadLauncherUpdate(Release)
                            End If
                        End Sub, False)
            Catch ex As Exception
                ' A failed check leaves the state unknown instead of keeping a stale answer.
                LauncherNewest = Nothing
                Logger.Warn(ex, "检查启动器更新失败", LogBehavior.ToastIfDebug)
                If Manual Then Hint("检查更新失败：" & ex.Message, HintType.Red, True)
            Finally
                Interlocked.Exchange(Checking, 0)
            End Try
        End Sub, "检查启动器更新", ThreadPriority.Normal)
    End Sub

    Public Function CompareLauncherVersions(A As Version, B As Version) As Integer
        Dim Left = New Version(A.Major, A.Minor, Math.Max(0, A.Build), Math.Max(0, A.Revision))
        Dim Right = New Version(B.Major, B.Minor, Math.Max(0, B.Build), Math.Max(0, B.Revision))
        Return Left.CompareTo(Right)
    End Function

    ''' <summary>拉取当前运行版本的更新说明，供"暂停更新"弹窗回退兜底文案用。任何异常返回 ""。</summary>
    Public Function FetchLauncherNotesForCurrent() As String
        Try
            Dim Base = NormalizeUpdateBase(Settings.Get(Of String)("LauncherUpdateRepository", Nothing))
            Dim Json = JObject.Parse(NetRequestByLoader(Base & "/latest.json", 45000, True, True))
            Dim Release = ParseLauncherRelease(Json, Base)
            If Release Is Nothing Then Return ""
            If CompareLauncherVersions(Assembly.GetExecutingAssembly().GetName().Version, Release.Version) <> 0 Then Return ""
            Return If(Release.Notes, "").Trim()
        Catch ex As Exception
            Logger.Warn(ex, "拉取当前版本更新说明失败（更新弹窗回退兜底文案）", LogBehavior.ToastIfDebug)
            Return ""
        End Try
    End Function

    Public Function UpdateFileHash(FileName As String) As String
        Using Stream = File.OpenRead(FileName)
            Using Sha = SHA256.Create()
                ' Produces 64 lowercase hex characters without dashes, the same form as the
                ' release digest.
                Return BitConverter.ToString(Sha.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    Public Function PrepareLauncherPackage(ZipPath As String, Stage As String, ExpectedHash As String, ExpectedVersion As Version) As JArray
        ' The whole zip is hashed before it is opened, so an altered download is never extracted.
        If Not String.Equals(UpdateFileHash(ZipPath), ExpectedHash, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("更新包校验失败，请重新下载。")
        Directory.CreateDirectory(Stage)
        Dim Files As New JArray()
        Dim Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim TotalSize As Long
        Using Archive = ZipFile.OpenRead(ZipPath)
            For Each Entry In Archive.Entries
                Dim Name = Entry.FullName
                ' The name pattern allows no slash or backslash, so every entry lands directly in
                ' Stage; the case-insensitive set treats "A.dll" and "a.dll" as duplicates.
                If Not Regex.IsMatch(Name, "^[A-Za-z0-9 _.\-]+$") OrElse Name = "." OrElse Name = ".." OrElse Not Names.Add(Name) Then Throw New Exception("更新包包含重复文件或非法路径。")
                ' Only the launcher executable, its config and JSON files and .dll files may be
                ' replaced; any other entry fails the whole package.
                If Name <> "PCL-Deepseek-Harness-Launcher.exe" AndAlso Not Name.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) AndAlso Name <> "PCL-Deepseek-Harness-Launcher.exe.config" AndAlso
                   Name <> "PCL-Deepseek-Harness-Launcher.runtimeconfig.json" AndAlso Name <> "PCL-Deepseek-Harness-Launcher.deps.json" Then Throw New Exception("更新包包含不允许替换的文件：" & Name)
                ' The declared uncompressed sizes are summed before each extraction, so the
                ' 536870912-byte (512 MiB) cap stops the loop before an oversized entry is
                ' written.
                TotalSize += Entry.Length
                If TotalSize > 536870912L Then Throw New Exception("更新包解压后过大。")
                Dim Target = Path.Combine(Stage, Name)
                Entry.ExtractToFile(Target, False)
                ' Each extracted file's own hash goes into the plan alongside its name.
                Files.Add(New JObject From {{"name", Name}, {"sha256", UpdateFileHash(Target)}})
            Next
        End Using
        ' This throws if the package has no launcher assembly (the .dll beside the app host),
        ' so a package without one fails verification.
        Dim Identity = AssemblyName.GetAssemblyName(Path.Combine(Stage, "PCL-Deepseek-Harness-Launcher.dll"))
        ' The extracted assembly must carry the launcher's name and the exact version named in the
        ' release, compared with the same normalisation as the update check.
        If Identity.Name <> "PCL-Deepseek-Harness-Launcher" OrElse CompareLauncherVersions(Identity.Version, ExpectedVersion) <> 0 Then Throw New Exception("更新包的程序身份或版本与发布信息不一致。")
        Return Files
    End Function

    Private Sub DownloadLauncherUpdate(Release As LauncherRelease)
        ' A download already loading or waiting is not started twice.
        If DownloadTask IsNot Nothing AndAlso (DownloadTask.State = LoadState.Loading OrElse DownloadTask.State = LoadState.Waiting) Then
            Hint("更新包正在下载，可在任务管理中查看。", HintType.Blue, True)
            Return
        End If
        ' Each attempt gets a fresh GUID folder, so files from an earlier attempt cannot mix with
        ' this one.
        Dim Stage = Path.Combine(Paths.Base, "DSHL", "LauncherUpdate", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Stage)
        Dim ZipPath = Path.Combine(Stage, "update.zip"), PlanPath = Path.Combine(Stage, "plan.json")
        ' Weights of 9 and 1 make the download account for most of the combined progress.
        Dim Download As New LoaderDownload("下载启动器更新", {New NetFile({Release.Url}, ZipPath, Nothing, False)}) With {.ProgressWeight = 9}
        Dim Verify As New LoaderTask(Of Integer, Integer)("校验启动器更新",
        Sub(Task As LoaderTask(Of Integer, Integer))
            ' The downloaded size must equal the size published for the asset before the hash is
            ' even computed.
            If New FileInfo(ZipPath).Length <> Release.Size Then Throw New Exception("更新包大小不一致，请重新下载。")
            ' A new subfolder per verify run keeps ExtractToFile, which refuses to overwrite, from
            ' failing on files left by a previous run.
            Dim StageDir = Path.Combine(Stage, "stage-" & Guid.NewGuid().ToString("N"))
            Dim Files = PrepareLauncherPackage(ZipPath, StageDir, Release.Hash, Release.Version)
            ' The plan names the install folder without a trailing backslash, the staged files
            ' with their hashes, and the running executable's file name.
            Dim Plan As New JObject From {{"target", Paths.Base.TrimEnd("\"c)}, {"stage", StageDir}, {"files", Files}, {"exe", Path.GetFileName(Environment.ProcessPath)}}
            File.WriteAllText(PlanPath, Plan.ToString(), Encoding.UTF8)
        End Sub, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 1}
        DownloadTask = New LoaderCombo(Of Integer)("更新启动器至 " & Release.Tag, New LoaderBase() {Download, Verify}) With {.Show = True}
        AddHandler DownloadTask.OnStateChangedUi, Sub(l As LoaderBase, State As LoadState, OldState As LoadState)
                                                      If State = LoadState.Finished Then
                                                          PendingPlan = PlanPath
                                                          IsUpdateWaitingRestart = True
                                                          OfferLauncherRestart()
                                                      ElseIf State = LoadState.Failed Then
                                                          Hint("更新下载或校验失败，当前版本未被修改。可在任务管理中重试。", HintType.Red, True)
                                                      End If
                                                  End Sub
        DownloadTask.Start(0, False)
        LoaderTaskbarAdd(DownloadTask)
        FrmMain?.BtnExtraDownload.ShowRefresh()
    End Sub

    Private Sub OfferLauncherRestart()
        ' The first button restarts now; the other leaves the update pending with the flag still
        ' set.
        If MyMsgBox("更新包已校验完成。重启启动器后应用更新，现有设置会保留。", "更新已就绪", "立即重启", "退出时更新", "", False, True, False, Nothing, Nothing, Nothing) = 1 Then UpdateRestart(True)
    End Sub

    Public Sub ApplyPendingLauncherUpdate(Restart As Boolean)
        ' Does nothing unless a verified plan exists.
        If Not IsUpdateWaitingRestart OrElse PendingPlan Is Nothing Then Return
        ' A restart is refused while downloads are running, and the update stays pending.
        If Restart AndAlso HasDownloadingTask(False) Then
            Hint("还有任务正在执行，请等待任务结束后再点击检查更新以重启。", HintType.Blue, True)
            Return
        End If
        Try
            Dim Plan = JObject.Parse(File.ReadAllText(PendingPlan))
            ' The current process id and the restart choice are added to the plan before the
            ' script reads it.
            Plan("pid") = Process.GetCurrentProcess().Id : Plan("restart") = Restart
            File.WriteAllText(PendingPlan, Plan.ToString(), Encoding.UTF8)
            Dim Script = Path.Combine(Path.GetDirectoryName(PendingPlan), "apply.ps1")
            Using S = Assembly.GetExecutingAssembly().GetManifestResourceStream("DSHL.Update.ps1")
                Using R As New StreamReader(S)
                    ' The script is written as UTF-8 with a byte order mark, which Windows
                    ' PowerShell needs to read non-ASCII text correctly.
                    File.WriteAllText(Script, R.ReadToEnd(), New UTF8Encoding(True))
                End Using
            End Using
            ' Saving the plan path lets ReportLauncherUpdateResult find the script's result files
            ' on a later run.
            Settings.Set("LauncherLastUpdatePlan", PendingPlan, Nothing)
            ' PowerShell is started by full path from the system folder instead of a PATH lookup.
            Dim PowerShell As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "WindowsPowerShell", "v1.0", "powershell.exe")
            Process.Start(New ProcessStartInfo(PowerShell, "-NoProfile -NonInteractive -ExecutionPolicy Bypass -File " & QuoteWindowsArgument(Script) & " -PlanPath " & QuoteWindowsArgument(PendingPlan)) With {.UseShellExecute = False, .CreateNoWindow = True, .WindowStyle = ProcessWindowStyle.Hidden})
            ' Clearing the flag stops the script from being launched again for the same plan.
            IsUpdateWaitingRestart = False
            If Restart Then FrmMain.EndProgram(False)
        Catch ex As Exception
            Logger.Error(ex, "无法启动更新程序", LogBehavior.Toast)
        End Try
    End Sub

    Private Sub ReportLauncherUpdateResult()
        ' Result files are looked up in the folder that holds the recorded plan.
        Dim PlanPath = Settings.Get(Of String)("LauncherLastUpdatePlan", Nothing)
        If String.IsNullOrWhiteSpace(PlanPath) Then Return
        Dim Directory = Path.GetDirectoryName(PlanPath)
        ' error.txt wins over result.txt when both exist.
        If File.Exists(Path.Combine(Directory, "error.txt")) Then
            RunInUi(Sub() MyMsgBox(File.ReadAllText(Path.Combine(Directory, "error.txt")), "更新失败", "确定", "", "", False, True, False, Nothing, Nothing, Nothing), False)
        ElseIf File.Exists(Path.Combine(Directory, "result.txt")) Then
            If File.Exists(Path.Combine(Directory, "restart-error.txt")) Then
                RunInUi(Sub() MyMsgBox(File.ReadAllText(Path.Combine(Directory, "restart-error.txt")), "更新已完成", "确定", "", "", False, True, False, Nothing, Nothing, Nothing), False)
            Else
                Hint("启动器更新已完成。", HintType.Green, True)
            End If
        Else
            ' With neither file present the setting is kept, so a later check can report the
            ' result once it appears.
            Return
        End If
        ' Clearing the setting makes each result appear only once.
        Settings.Set("LauncherLastUpdatePlan", "", Nothing)
    End Sub

End Module
