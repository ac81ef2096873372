' Detects whether WSL is usable for running the Harness, lists its distros and probes each one for
' a Node version and installed dsh trees, and can install the missing pieces in order.
' RefreshWslEnvironment fills the shared WslStatus and WslDistros, which SelectedDistro,
' SelectBestDistro, WslEnvGap and the profile listing read afterwards. Commands reach WSL through
' RunProcessCapture, either wrapped by RunInDistro or through a login bash by RunInDistroBash. The
' install loader runs five steps in a fixed order. Each step first checks whether its work is
' already done, so a repeated run skips finished steps.
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Threading
Imports MeloongCore
Imports MeloongCore.Extensions

Public Module ModWsl

    ''' <summary>
    ''' WSL 分发中的 Harness 版本库（Tree）根，可用 wsl.exe 通过 ~ 展开为所查看用户的主目录。
    ''' </summary>
    Public Const DSH_VERSION_ROOT As String = "~/.dsh-versions"

    ''' <summary>WSL 分发内的版本库根（Shell 脚本中使用，$HOME 指向所在用户）。</summary>
    Public Const DSH_VERSION_ROOT_SHELL As String = "$HOME/.dsh-versions"

    ''' <summary>pnpm 典型安装位置（corepack 用户级安装 / 手动 --prefix $HOME/.local），供脚本补齐 PATH。</summary>
    Public Const PNPM_PATH_PREFIX As String = "export PATH=$HOME/.local/bin:$HOME/.local/share/pnpm:$PATH; export COREPACK_ENABLE_DOWNLOAD_PROMPT=0; "

    ''' <summary>一个已安装的 WSL 发行版及其 Harness 运行环境状态。</summary>
    Public Class WslDistro
        ''' <summary>
        ''' Distro name exactly as printed by wsl.exe. Equality and hashing compare it
        ''' case-insensitively.
        ''' </summary>
        Public Name As String
        Public IsDefault As Boolean
        ''' <summary>
        ''' Second column of the verbose listing, kept as text. It stays empty when the listing has
        ''' fewer columns.
        ''' </summary>
        Public State As String = ""
        ''' <summary>
        ''' Third column of the verbose listing, parsed to a number. It stays 0 when that column is
        ''' absent.
        ''' </summary>
        Public WslVersion As Integer
        Public NodeVersion As Version = Nothing
        ''' <summary>
        ''' Either the best tree name from the version store or the text printed by `dsh --version`.
        ''' An empty value means no dsh was found.
        ''' </summary>
        Public DshVersion As String = ""
        ''' <summary>
        ''' Tree names found under the version store, replaced on each runtime probe.
        ''' </summary>
        Public InstalledDshVersions As New List(Of String)

        Public ReadOnly Property HasNode As Boolean
            Get
                Return NodeVersion IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Version support is decided by IsNodeSupportedByDsh. A missing NodeVersion is passed
        ''' through to it as Nothing.
        ''' </summary>
        Public ReadOnly Property IsNodeVersionOk As Boolean
            Get
                Return IsNodeSupportedByDsh(NodeVersion)
            End Get
        End Property

        Public ReadOnly Property HasDsh As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(DshVersion)
            End Get
        End Property

        ''' <summary>Harness 运行环境是否就绪（Node 满足版本要求即可，dsh 本体可自行安装）。</summary>
        Public ReadOnly Property IsReady As Boolean
            Get
                ' Readiness ignores dsh entirely, so a distro with a supported Node counts as
                ' Ready even before any tree is installed.
                Return Me.IsNodeVersionOk
            End Get
        End Property

        Public Overrides Function ToString() As String
            Dim Parts As New List(Of String)
            ' Picks one of three texts: a supported version, a version that is present but too
            ' low, or no Node at all. For example, Name "Ubuntu" with Node 22.18.0 and DshVersion
            ' "latest" gives "Ubuntu（Node 22.18.0 / dsh latest）".
            Parts.Add(If(Me.IsNodeVersionOk, $"Node {NodeVersion}", If(HasNode, $"Node {NodeVersion}（版本过低）", "无 Node")))
            If HasDsh Then Parts.Add($"dsh {DshVersion}")
            Return $"{Name}（{Parts.Join(" / ")}）"
        End Function

        ''' <summary>
        ''' Identity is the name alone, compared ignoring case, so "Ubuntu" and "ubuntu" are equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, WslDistro)
            Return other IsNot Nothing AndAlso other.Name.Equals(Name, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Lowercasing before hashing keeps the hash consistent with the case-insensitive Equals
        ''' above.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Name.ToLowerInvariant().GetHashCode()
        End Function

    End Class

    ''' <summary>WSL 状态</summary>
    ''' <remarks>
    ''' 仅记录 WSL 自身的状态，不关心 WSL2 是否启用等具体细节。
    ''' </remarks>
    Public Enum WslStates
        ''' <summary>未知状态</summary>
        ''' <remarks>
        ''' 通常出现在刚开始检测的几秒内；
        ''' 检测失败也会导致进入此状态。
        ''' </remarks>
        Unknown
        ''' <summary>
        ''' WSL 未安装
        ''' </summary>
        NotInstalled
        ''' <summary>
        ''' WSL 已安装，但没有任何发行版
        ''' </summary>
        NoDistro
        ''' <summary>
        ''' WSL 已安装，且至少存在一个发行版，但均不满足运行 Harness 的环境要求
        ''' </summary>
        NoReadyEnv
        ''' <summary>
        ''' WSL 已安装且存在一个符合要求的发行版
        ''' </summary>
        Ready
    End Enum

    ''' <summary>是否存在可用的 WSL 环境</summary>
    Public WslStatus As WslStates = WslStates.Unknown

    ''' <summary>当前系统中的所有发行版</summary>
    Public WslDistros As New List(Of WslDistro)

    ''' <summary>当前选择的 WSL 发行版名字</summary>
    ''' <remarks>
    ''' 只承载设置项持久化，不直接暴露给外部使用；
    ''' 请访问 <see cref="SelectedDistro"/>，除非您需要在删除发行版时重置设置项。
    ''' </remarks>
    Public ReadOnly Property SelectedDistroName As String
        Get
            ' Reads the persisted setting on every access. The value is Nothing when the setting
            ' was never saved.
            Return Settings.Get(Of String)("WslSelectedDistro", Nothing)
        End Get
    End Property

    ''' <summary>当前选择的 WSL 发行版</summary>
    ''' <remarks>
    ''' 若所选发行版不存在，则回退到 <see cref="SelectBestDistro"/> 的结果。
    ''' </remarks>
    Public ReadOnly Property SelectedDistro As WslDistro
        Get
            Dim SelectedName = SelectedDistroName
            ' If() returns the first match when one exists. A missing or Nothing name matches no
            ' distro, so the result falls through to SelectBestDistro, which may itself be
            ' Nothing.
            Return If(WslDistros.FirstOrDefault(Function(d) d.Name.Equals(SelectedName, StringComparison.OrdinalIgnoreCase)), SelectBestDistro())
        End Get
    End Property

    ''' <summary>选择 Harness 运行环境：优先就绪的发行版，其次默认发行版。</summary>
    Public Function SelectBestDistro() As WslDistro
        ' An empty list means no refresh has found a distro yet.
        If WslDistros.Count = 0 Then Return Nothing
        ' Fallback order is the first ready distro, then the default distro, then the first entry.
        ' Because RefreshWslEnvironment sorts default-and-ready first, the list order also breaks
        ' ties.
        Return If(WslDistros.FirstOrDefault(Function(d) d.IsReady),
               If(WslDistros.FirstOrDefault(Function(d) d.IsDefault),
                  WslDistros.First()))
    End Function

#Region "执行 WSL 命令"

    ''' <summary>
    ''' 在本地执行一个进程，并同步等待其结束、捕获输出。
    ''' </summary>
    ''' <param name="FileName">要执行的本地程序。</param>
    ''' <param name="Arguments">命令行参数。</param>
    ''' <param name="TimeoutMs">超时时间。</param>
    ''' <param name="UseUnicodeOutput">WSL 本身的输出编码为 UTF-16，设置为 true 以解码；其他情况下设置为 false。</param>
    Public Function RunProcessCapture(FileName As String, Arguments As String, Optional TimeoutMs As Integer = 15000, Optional UseUnicodeOutput As Boolean = False, Optional UseUtf8Output As Boolean = False) As (ExitCode As Integer, StdOut As String, StdErr As String)
        ' Both streams are redirected and no window is shown, so the caller gets the whole output
        ' as strings. UseShellExecute must be False for redirection.
        Dim Psi As New ProcessStartInfo With {
            .FileName = FileName,
            .Arguments = Arguments,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        }
        ' ▼ wsl.exe 的输出必须显式声明编码（可能是 UTF-16 或 UTF-8）
        If UseUnicodeOutput Then
            ' UseUnicodeOutput is checked first, so it wins if both flags are set. With neither
            ' flag, the process default encoding is used.
            Psi.StandardOutputEncoding = Encoding.Unicode
            Psi.StandardErrorEncoding = Encoding.Unicode
        ElseIf UseUtf8Output Then
            Psi.StandardOutputEncoding = Encoding.UTF8
            Psi.StandardErrorEncoding = Encoding.UTF8
        End If
        ' The second argument tells ApplyProxyEnv whether the target is wsl.exe, judged by a
        ' case-insensitive substring match on the file name.
        ApplyProxyEnv(Psi, FileName.ToLowerInvariant().Contains("wsl.exe"))
        Using Process As New Process With {.StartInfo = Psi}
            Try
                Process.Start()
            Catch ex As Exception
                Logger.Warn(ex, $"启动进程失败：{FileName} {Arguments}", LogBehavior.ToastIfDebug)
                Return (-1, "", ex.Message)
            End Try
            ' Each stream is drained on its own task. A process writing a lot to one pipe then
            ' cannot block while this method waits on the other.
            Dim ReadOut = Task.Run(Function() Process.StandardOutput.ReadToEnd())
            Dim ReadErr = Task.Run(Function() Process.StandardError.ReadToEnd())
            ' On timeout the process is killed (ignoring kill errors) and -2 is returned with no
            ' output. -1 is reserved for a start failure, and callers such as
            ' RefreshWslEnvironment treat -1 as "WSL missing".
            If Not Process.WaitForExit(TimeoutMs) Then
                Try
                    Process.Kill()
                Catch
                End Try
                Return (-2, "", "进程执行超时")
            End If
            ' bash -l 执行的 .bashrc / conda 等可能继承输出管道，导致读取不结束，
            ' 因此在进程结束后只再等待一个短超时，避免卡死。
            Task.WaitAll({ReadOut, ReadErr}, 3000)
            ' After the 3-second grace wait, a stream that is still open yields an empty string
            ' instead of blocking.
            Dim StdOut = TryRead(ReadOut)
            Dim StdErr = TryRead(ReadErr)
            ' Null characters are removed from both streams. This matters when UTF-16 output has
            ' been decoded with a different encoding.
            Return (Process.ExitCode, StdOut.Replace(vbNullChar, ""), StdErr.Replace(vbNullChar, ""))
        End Using
    End Function

    ''' <summary>
    ''' 读取已完成的任务结果；未完成时返回空串，不长时间阻塞。
    ''' </summary>
    Private Function TryRead(T As Task(Of String)) As String
        ' Returns at once when the read already finished. Otherwise it waits at most 50 ms and
        ' swallows a faulted or unfinished read, returning "".
        If T.Status = TaskStatus.RanToCompletion Then Return T.Result
        Try : T.Wait(50) : Catch : End Try
        If T.Status = TaskStatus.RanToCompletion Then Return T.Result
        Return ""
    End Function

    ''' <summary>
    ''' 在指定的 WSL 发行版中执行 bash 命令。
    ''' 恒定使用 UTF-8 编码。
    ''' </summary>
    ''' <remarks>
    ''' 命令字符串由调用方拼装，内部如有空格或特殊字符需自行处理引号。
    ''' </remarks>
    Public Function RunInDistro(DistroName As String, Command As String, Optional TimeoutMs As Integer = 15000) As (ExitCode As Integer, StdOut As String, StdErr As String)
        ' The command text is appended after `--` unchanged. Only the distro name goes through
        ' QuoteArg, which adds quotes only when the name contains a space.
        Return RunProcessCapture("wsl.exe", $"-d {QuoteArg(DistroName)} -- {Command}", TimeoutMs, False, True)
    End Function

    ''' <summary>
    ''' 在指定的 WSL 发行版中执行登录 bash（-lc）。
    ''' 恒定使用 UTF-8 编码。
    ''' </summary>
    Public Function RunInDistroBash(DistroName As String, Script As String, Optional TimeoutMs As Integer = 60000) As (ExitCode As Integer, StdOut As String, StdErr As String)
        ' `--exec bash -lc` runs the script in a login shell, so profile files are sourced before
        ' it. The default timeout is 60 s, four times that of RunInDistro.
        Return RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(DistroName)} --exec bash -lc {QuoteWindowsArgument(Script)}", TimeoutMs, False, True)
    End Function

    ''' <summary>Harness 由 dsh 提供；一个版本即一个 Tree。</summary>
    Public Function DshExecutableFor(VersionDir As String) As String
        ' Returns a path that still starts with ~, so it only resolves inside a shell that expands
        ' the tilde. For example, "latest" gives "~/.dsh-versions/latest/node_modules/.bin/dsh".
        Return $"{DSH_VERSION_ROOT}/{VersionDir}/node_modules/.bin/dsh"
    End Function

    ''' <summary>
    ''' 检测 corepack 首次下载询问导致的挂起：命令在子进程中运行时，"Corepack is about to
    ''' download" 会被阻塞在不可应答的 stdin 上，直到超时；返回对应的修复提示，否则空串。
    ''' </summary>
    Public Function CorepackDownloadHint(CombinedOutput As String) As String
        ' Returns "" for empty output or output without the corepack marker. Otherwise the hint
        ' begins with two line breaks so it can be appended to an existing error message.
        If String.IsNullOrEmpty(CombinedOutput) OrElse Not CombinedOutput.Contains("Corepack is about to download") Then Return ""
        Return vbCrLf & vbCrLf & "检测到 corepack 首次运行 pnpm 时需要下载，但被交互确认拦住（后台进程无法应答，会一直等到超时）。" & vbCrLf &
               "请在 WSL 发行版中手动执行一次后重试：" & vbCrLf &
               "  COREPACK_ENABLE_DOWNLOAD_PROMPT=0 corepack install -g pnpm" & vbCrLf &
               "或：npm install -g --prefix $HOME/.local pnpm"
    End Function

    ''' <summary>
    ''' 确保指定 WSL 发行版里对所查看用户可用 pnpm。
    ''' 先用 npm --prefix $HOME/.local 安装（免 sudo），失败时回退到官方安装脚本。
    ''' 安装失败或安装后仍不可用时抛出异常。
    ''' </summary>
    Public Sub EnsurePnpm(DistroName As String)
        ' PNPM_PATH_PREFIX is prepended so a pnpm installed under $HOME/.local/bin or the pnpm
        ' home is found even when the login PATH lacks it. Exit code 0 means it is already
        ' present.
        Dim Which = RunInDistroBash(DistroName, PNPM_PATH_PREFIX & "command -v pnpm", 15000)
        If Which.ExitCode = 0 Then Return
        Logger.Warn($"在 {DistroName} 中安装 pnpm（用户级，免 sudo）", LogBehavior.ToastIfDebug)
        ' The `||` runs the install script only when the npm user-prefix install fails. Five
        ' minutes are allowed for both together.
        Dim Script = "npm install -g --prefix $HOME/.local pnpm || (curl -fsSL https://get.pnpm.io/install.sh | sh -)"
        Dim Inst = RunInDistroBash(DistroName, Script, 300000)
        ' A non-zero exit from the combined command aborts with the exact script, so the user can
        ' run it by hand.
        If Inst.ExitCode <> 0 Then Throw New Exception($"pnpm 安装失败（退出码 {Inst.ExitCode}）。请在 {DistroName} 中手动执行：{vbCrLf}{Script}")
        ' Re-checks with the same PATH prefix, because a successful install exit does not by
        ' itself prove the binary is now found.
        Dim Verify = RunInDistroBash(DistroName, PNPM_PATH_PREFIX & "command -v pnpm", 15000)
        If Verify.ExitCode <> 0 Then Throw New Exception("pnpm 安装后仍不可用，请在发行版中手动安装 pnpm 后重试。")
        Logger.Info($"pnpm 已就绪（{DistroName}）", LogBehavior.None)
    End Sub

    Private Function QuoteArg(Arg As String) As String
        ' For example, "Ubuntu 22" becomes "\"Ubuntu 22\"", while "Ubuntu" is returned unchanged.
        If Arg.Contains(" ") Then Return $"""{Arg}"""
        Return Arg
    End Function

#End Region

#Region "检测 WSL 环境"

    ''' <summary>刷新 WSL 环境、发行版及其 Harness 运行环境状态</summary>
    Public Sub RefreshWslEnvironment(Optional c As CancellationToken = Nothing,
                                     Optional p As ProgressProvider = Nothing)
        Try
            ' Progress runs from 0.05 to 0.15 for the install check and listing. 0.15 to 0.95 is
            ' spread over the per-distro probes.
            p?.Set(0.05, False, ProgressProvider.ChildrenAction.Finished)
            ' 先确认 WSL 功能本身已安装
            If Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\wsl.exe") AndAlso
               Not File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86) & "\wsl.exe") AndAlso
               RunProcessCapture("wsl.exe", "--status", 8000).ExitCode = -1 Then
                ' Reached only when wsl.exe is in neither system folder and `--status` could not
                ' even start (-1). AndAlso skips the `--status` call whenever either file exists.
                WslStatus = WslStates.NotInstalled
                WslDistros.Clear()
                Logger.Warn("WSL 检测：未找到 wsl.exe，WSL 未安装", LogBehavior.ToastIfDebug)
                p?.Skip(ProgressProvider.ChildrenAction.Skiped)
                Return
            End If
            ' c defaults to an empty token, which never cancels, so calls without a token run to
            ' the end.
            c.ThrowIfCancellationRequested()
            p?.Set(0.15, False, ProgressProvider.ChildrenAction.Finished)
            ' True selects UTF-16 decoding of the wsl.exe output for the verbose listing.
            Dim RawListRun = RunProcessCapture("wsl.exe", "-l -v", 15000, True)
            ' Only a start failure means "not installed". Any other non-zero exit lists no distro
            ' and ends as NoDistro.
            If RawListRun.ExitCode = -1 Then
                WslStatus = WslStates.NotInstalled
                WslDistros.Clear()
                Logger.Warn("WSL 检测：无法运行 wsl.exe，WSL 未安装", LogBehavior.ToastIfDebug)
                p?.Skip(ProgressProvider.ChildrenAction.Skiped)
                Return
            End If
            ' A non-zero exit parses to an empty list, which leads to NoDistro below rather than
            ' NotInstalled.
            Dim Distros = ParseDistroList(RawListRun)
            If Distros.Count = 0 Then
                WslStatus = WslStates.NoDistro
                WslDistros.Clear()
                Logger.Warn("WSL 检测：WSL 已启用，但没有已安装的发行版", LogBehavior.ToastIfDebug)
                p?.Skip(ProgressProvider.ChildrenAction.Skiped)
                Return
            End If
            c.ThrowIfCancellationRequested()
            ' 逐个发行版并发检测 Harness 运行环境
            Dim TotalCount = Distros.Count
            Dim FinishedCount = 0
            ' One thread-pool task per distro probes the runtime. A failure in one distro is
            ' logged and does not stop the others.
            Dim Tasks = Distros.Select(Function(d) Task.Run(Sub()
                                                                Try
                                                                    RefreshDistroRuntime(d)
                                                                Catch ex As Exception
                                                                    Logger.Warn(ex, $"检测发行版 {d.Name} 的运行环境失败", LogBehavior.ToastIfDebug)
                                                                Finally
                                                                    Threading.Interlocked.Increment(FinishedCount)
                                                                    ' The finished count drives progress. For example,
                                                                    ' with 3 distros and 2 done: 0.15 + 0.8 × 2 / 3 ≈
                                                                    ' 0.68.
                                                                    p?.Set(0.15 + 0.8 * FinishedCount / Math.Max(TotalCount, 1), False, ProgressProvider.ChildrenAction.Finished)
                                                                End Try
                                                            End Sub)).ToArray()
            ' 等待所有任务执行完成，最长等待 2 分钟
            Task.WaitAll(Tasks, 120_000)
            c.ThrowIfCancellationRequested()
            ' 默认发行版排在前面，方便选择
            WslDistros = Distros.OrderByDescending(Function(d) d.IsDefault).ThenByDescending(Function(d) d.IsReady).ToList()
            ' Ready needs at least one distro with a supported Node. Otherwise the status is
            ' NoReadyEnv.
            WslStatus = If(WslDistros.Any(Function(d) d.IsReady), WslStates.Ready, WslStates.NoReadyEnv)
            Logger.Info($"WSL 检测完成：{WslStatus}，发行版 {WslDistros.Count} 个（{WslDistros.Select(Function(d) d.ToString()).Join("；")}）", LogBehavior.None)
            p?.Finish(ProgressProvider.ChildrenAction.Finished)
        Catch ex As Exception
            ' The exception first goes to ThrowIfCanceled. Other failures are logged and reset the
            ' status to Unknown.
            ex.ThrowIfCanceled()
            Logger.Error(ex, "WSL 环境检测失败", LogBehavior.AlertThenFeedback)
            WslStatus = WslStates.Unknown
        End Try
    End Sub

    ''' <summary>
    ''' 解析 wsl.exe 的原始输出
    ''' </summary>
    ''' <param name="Run">调用 wsl.exe -l -v 的结果</param>
    ''' <returns></returns>
    Private Function ParseDistroList(Run As (ExitCode As Integer, StdOut As String, StdErr As String)) As List(Of WslDistro)
        ' Handles both the verbose and the quiet listing. In the quiet form each line carries only
        ' a name, so State and WslVersion keep their defaults.
        Dim Result As New List(Of WslDistro)
        ' A failed list prints an explanation, not distros, so it lists none.
        If Run.ExitCode <> 0 Then Return Result
        ' Splits on every line-break style and drops empty pieces, so CRLF, LF and CR output all
        ' parse.
        For Each RawLine In Run.StdOut.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim line = RawLine.Trim()
            ' Skips the English column header and the banner lines that start with the localized
            ' or English product title.
            If line = "" OrElse line.StartsWithF("NAME", False) OrElse line.StartsWithF("适用于", False) OrElse line.StartsWithF("Windows Subsystem", False) Then Continue For
            ' The default distro is marked with a leading "*", which is removed before splitting.
            ' For example, "* Ubuntu Running 2" gives Name "Ubuntu", IsDefault True, State
            ' "Running" and WslVersion 2.
            Dim IsDefault = line.StartsWithF("*", False)
            If IsDefault Then line = line.Substring(1).Trim()
            Dim Parts = line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length = 0 Then Continue For
            Dim d As New WslDistro With {.Name = Parts(0), .IsDefault = IsDefault}
            If Parts.Length >= 2 Then d.State = Parts(1)
            ' ModBase.Val parses the version column leniently before CInt converts it.
            If Parts.Length >= 3 Then d.WslVersion = CInt(ModBase.Val(Parts(2)))
            Result.Add(d)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' 检测发行版内的 Harness 运行环境（Node + dsh），填充字段
    ''' </summary>
    ''' <param name="Distro">已填充基本字段的发行版</param>
    Public Sub RefreshDistroRuntime(Distro As WslDistro)
        ' Node 版本
        Dim NodeRun = RunInDistro(Distro.Name, "node --version", 10000)
        ' A failed `node --version` clears NodeVersion.
        If NodeRun.ExitCode = 0 Then
            Dim v As Version = Nothing
            ' Output such as "v22.18.0" has its "v" stripped and parses to 22.18.0. Text that does
            ' not parse leaves the previous NodeVersion in place.
            If Version.TryParse(NodeRun.StdOut.Trim().TrimStart("v"c), v) Then Distro.NodeVersion = v
        Else
            Distro.NodeVersion = Nothing
        End If
        ' Harness 版本（dsh）：存在即表明 Harness 可用
        Distro.InstalledDshVersions = ListDshVersionDirs(Distro.Name)
        If Distro.InstalledDshVersions.Count > 0 Then
            ' DshVersion here is a tree directory name, not text printed by dsh.
            Distro.DshVersion = BestDshVersionDir(Distro.InstalledDshVersions)
        Else
            ' Trimmed output becomes DshVersion on success. Any failure leaves it empty, so HasDsh
            ' is False.
            Dim DshInstalled = RunInDistro(Distro.Name, "dsh --version", 10000)
            Distro.DshVersion = If(DshInstalled.ExitCode = 0, DshInstalled.StdOut.Trim(), "")
        End If
    End Sub

    ''' <summary>枚举发行版内版本库（~/.dsh-versions）中的 Tree 名</summary>
    Public Function ListDshVersionDirs(DistroName As String) As List(Of String)
        Dim Result As New List(Of String)
        ' $HOME is expanded by the login bash, and 2>/dev/null hides the error for a missing
        ' store. `ls` then exits non-zero and the list stays empty.
        Dim r = RunInDistroBash(DistroName, $"ls -1 {DSH_VERSION_ROOT_SHELL} 2>/dev/null", 15000)
        If r.ExitCode = 0 Then
            For Each Line In r.StdOut.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                ' Trimming and removing null characters keeps stray whitespace from becoming part
                ' of a tree name.
                Dim Name = Line.Trim().Replace(vbNullChar, "")
                If Name <> "" Then Result.Add(Name)
            Next
        End If
        Return Result
    End Function

    ''' <summary>枚举发行版内已存在的 dsh profile（~/.dsh/profiles 下的子目录）</summary>
    Public Function ListDshProfiles(DistroName As String) As List(Of String)
        Dim Result As New List(Of String)
        Try
            ' Profiles come from the normal home's profiles folder plus each pack home's profiles
            ' folder, read through the distro's UNC path.
            Result.AddRange(ListProfileDirNames(Path.Combine(ModDshHome.NormalHomeUnc(DistroName), "profiles")))
            Dim PackHomeRoot = ModDshHome.PackHomeRootUnc(DistroName)
            If Directory.Exists(PackHomeRoot) Then
                For Each PackHomeDir In Directory.GetDirectories(PackHomeRoot)
                    ' Pack homes starting with "." and any reparse point (junction or symlink) are
                    ' skipped, so the scan never follows a link out of the pack root.
                    If Path.GetFileName(PackHomeDir).StartsWith(".") OrElse (File.GetAttributes(PackHomeDir) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                    Dim PackProfilesDir = Path.Combine(PackHomeDir, "profiles")
                    ' A profiles folder that is itself a reparse point is skipped. A missing one
                    ' is passed on and yields nothing, because ListProfileDirNames checks
                    ' existence.
                    If Directory.Exists(PackProfilesDir) AndAlso (File.GetAttributes(PackProfilesDir) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                    Result.AddRange(ListProfileDirNames(PackProfilesDir))
                Next
            End If
        Catch ex As Exception
            Logger.Warn(ex, "枚举 profile 目录失败", LogBehavior.ToastIfDebug)
        End Try
        ' Any IO failure is logged and whatever was gathered so far is returned. Distinct uses the
        ' default comparer, so names differing only in case both remain.
        Return Result.Distinct().ToList()
    End Function

    Public Function DshProfileRoot(Optional Distro As WslDistro = Nothing) As String
        ' Either in Windows runtime mode or without a distro, the native home is used. Only a
        ' given distro outside that mode gives the UNC path.
        If IsWinRuntimeMode() OrElse Distro Is Nothing Then Return Path.Combine(ModDshHome.NormalHomeNative(), "profiles")
        Return Path.Combine(ModDshHome.NormalHomeUnc(Distro.Name), "profiles")
    End Function

    Public Function ListDshProfilesNative() As List(Of String)
        Dim Result As New List(Of String)
        Try
            ' DshProfileRoot is called without a distro, so this always reads the native root.
            Result.AddRange(ListProfileDirNames(DshProfileRoot()))
            If Directory.Exists(ModDshHome.PackHomeRootNative()) Then
                For Each PackHomeDir In Directory.GetDirectories(ModDshHome.PackHomeRootNative())
                    If Path.GetFileName(PackHomeDir).StartsWith(".") OrElse (File.GetAttributes(PackHomeDir) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                    Dim PackProfilesDir = Path.Combine(PackHomeDir, "profiles")
                    If Directory.Exists(PackProfilesDir) AndAlso (File.GetAttributes(PackProfilesDir) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                    Result.AddRange(ListProfileDirNames(PackProfilesDir))
                Next
            End If
        Catch ex As Exception
            Logger.Warn(ex, "枚举原生 profile 目录失败", LogBehavior.ToastIfDebug)
        End Try
        Return Result.Distinct().ToList()
    End Function

    Public Function NativeProfileDirectories(Profile As String) As List(Of String)
        Return NativeProfileDirectoriesInRoots(Profile, DshProfileRoot(), ModDshHome.PackHomeRootNative())
    End Function

    Public Function NativeProfileDirectoriesInRoots(Profile As String, NormalRoot As String, PackRoot As String) As List(Of String)
        ' Rejects blank names, "." and "..", and any invalid file-name character, which includes
        ' path separators. This keeps each Combine below to a single level under its root.
        If String.IsNullOrWhiteSpace(Profile) OrElse Profile = "." OrElse Profile = ".." OrElse Profile.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw New IOException("无效的环境名称。")
        Dim Result As New List(Of String)
        ' Only existing directories are returned, as full paths, normal root first and then pack
        ' homes in enumeration order.
        Dim NormalProfileDir = Path.Combine(NormalRoot, Profile)
        If Directory.Exists(NormalProfileDir) Then Result.Add(Path.GetFullPath(NormalProfileDir))
        If Directory.Exists(PackRoot) Then
            For Each PackHomeDir In Directory.GetDirectories(PackRoot)
                ' Uses the same skip rules as the listing methods: dot-named pack homes and
                ' reparse points are ignored.
                If Path.GetFileName(PackHomeDir).StartsWith(".") OrElse (File.GetAttributes(PackHomeDir) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                Dim PackProfilesDir = Path.Combine(PackHomeDir, "profiles")
                If Directory.Exists(PackProfilesDir) AndAlso (File.GetAttributes(PackProfilesDir) And FileAttributes.ReparsePoint) <> 0 Then Continue For
                Dim PackProfileDir = Path.Combine(PackProfilesDir, Profile)
                If Directory.Exists(PackProfileDir) Then Result.Add(Path.GetFullPath(PackProfileDir))
            Next
        End If
        ' Full paths are deduplicated ignoring case, matching Windows path semantics.
        Return Result.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Function ListProfileDirNames(Root As String) As List(Of String)
        Dim Result As New List(Of String)
        If Not Directory.Exists(Root) Then Return Result
        For Each ProfileDir In Directory.GetDirectories(Root)
            Dim Name = Path.GetFileName(ProfileDir)
            ' Hidden dot-folders and the exact names "web", "headless" and "node_modules" are not
            ' profiles. The check is case-sensitive.
            If Name.StartsWith(".") OrElse {"web", "headless", "node_modules"}.Contains(Name) Then Continue For
            Result.Add(Name)
        Next
        Return Result
    End Function

    Public Function ListLocalDshProfiles() As List(Of String)
        ' Windows runtime mode reads native folders. Otherwise the selected distro is used, with
        ' an empty list when none exists.
        If IsWinRuntimeMode() Then Return ListDshProfilesNative()
        Dim Distro = SelectedDistro
        If Distro Is Nothing Then Return New List(Of String)
        Return ListDshProfiles(Distro.Name)
    End Function

    ''' <summary>简短描述 WSL 运行环境的状态，适用于用户交互</summary>
    ''' <remarks>
    ''' 例子：
    ''' <br/> WSL2 本身（尚未安装）
    ''' <br/> WSL 发行版（已启用 WSL 但没有发行版）
    ''' <br/> 可用的 WSL 发行版
    ''' </remarks>
    Public Function WslEnvGap() As String
        ' NotInstalled, NoDistro and Unknown each map to a fixed text. Ready and NoReadyEnv both
        ' fall to Case Else and describe the selected distro.
        Select Case WslStatus
            Case WslStates.NotInstalled
                Return "WSL2 本身（尚未安装）"
            Case WslStates.NoDistro
                Return "WSL 发行版（已启用 WSL 但没有发行版）"
            Case WslStates.Unknown
                Return "运行环境尚未检测"
            Case Else
                Dim d = SelectedDistro
                If d Is Nothing Then Return "可用的 WSL 发行版"
                Dim Gaps As New List(Of String)
                ' Names the Node requirement, adding either "not detected" or the current version.
                If Not d.IsNodeVersionOk Then Gaps.Add(If(d.NodeVersion Is Nothing, $"{"Node.js ≥22.18（22 线）或 ≥24.2（24 线）"}（未检测到）", $"{"Node.js ≥22.18（22 线）或 ≥24.2（24 线）"}（当前 {d.NodeVersion}）"))
                ' Gaps has at most one entry, so a distro whose Node is supported yields an empty
                ' string.
                Return String.Join("、", Gaps)
        End Select
    End Function

    ''' <summary>从版本库的 Tree 名中选出最高的 dsh 版本；均无法解析时返回第一个。</summary>
    Public Function BestDshVersionDir(Dirs As List(Of String)) As String
        ' A Nothing or empty list gives "". Every other input returns one of its own entries.
        If Dirs Is Nothing OrElse Dirs.Count = 0 Then Return ""
        Dim Latest = ""
        For Each Dir As String In Dirs
            Try
                ' Called only for its exception. Names that cannot be normalized take no part in
                ' the comparison.
                NormalizeDshPackageVersion(Dir)
            Catch
                Continue For
            End Try
            ' Keeps the name that CompareDshPackageVersions ranks highest. The first parsable name
            ' seeds Latest.
            If Latest = "" OrElse CompareDshPackageVersions(Dir, Latest) > 0 Then Latest = Dir
        Next
        ' When every name failed normalization, Latest is still empty and the first entry is
        ' returned unchanged.
        Return If(Latest = "", Dirs.First(), Latest)
    End Function

#End Region

#Region "等待环境检测时自动排队"

    ''' <summary>WSL 环境检测任务，检测尚未完成时再次请求会排队等待。</summary>
    Public WithEvents WslRefreshWorker As New RedoableWorker(Sub(c As CancellationToken?, p As ProgressProvider) RefreshWslEnvironment(c.Value, p), "WslRefreshWorker")

    Private Sub WslRefreshWorkerStopped() Handles WslRefreshWorker.Stopped
        ' The Stopped event is marshalled onto the UI thread. Each form is null-checked so
        ' unopened windows are skipped, and one failing refresh is logged rather than thrown.
        RunInUi(
        Sub()
            Try
                FrmSetupLaunch?.UpdateWslUi()
                FrmLaunchLeft?.RefreshButtonsUI()
                FrmDownloadHarness?.UpdateLocalDsh()
                FrmDshSelectRight?.UpdateWsl()
            Catch ex As Exception
                Logger.Warn(ex, "WSL 检测结束后的 UI 刷新失败", LogBehavior.ToastIfDebug)
            End Try
        End Sub, False)
    End Sub

    ''' <summary>启动 WSL 环境检测。</summary>
    Public Sub WslInit()
        Try
            ' Starts the shared worker. A start failure is logged with an alert instead of
            ' propagating.
            WslRefreshWorker.Start(Nothing, Nothing)
        Catch ex As Exception
            Logger.Error(ex, "初始化 WSL 环境检测失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

#End Region

#Region "自动安装 WSL 环境"

    ''' <summary>创建安装 WSL 环境的加载器（启用 WSL 功能 → 安装发行版 → 安装 Node.js → 安装 dsh → 复检）</summary>
    Public Function CreateWslInstallLoader() As LoaderCombo(Of Integer)
        ' Progress weights are 2, 8, 8, 8 and 1, for a total of 27. The Ubuntu, Node and dsh steps
        ' each cover 8/27, about 30%.
        Dim EnableTask As New LoaderTask(Of Integer, Integer)("启用 WSL 功能", AddressOf WslInstallEnable, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 2}
        Dim DistroTask As New LoaderTask(Of Integer, Integer)("安装 Ubuntu 发行版", AddressOf WslInstallDistro, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 8}
        Dim NodeTask As New LoaderTask(Of Integer, Integer)("安装 Node.js 22", AddressOf WslInstallNode, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 8}
        Dim DshTask As New LoaderTask(Of Integer, Integer)("安装 DeepSeek Harness", AddressOf WslInstallDsh, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 8}
        Dim RecheckTask As New LoaderTask(Of Integer, Integer)("复检运行环境", AddressOf WslInstallRecheck, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 1}
        ' Steps are listed in execution order: enable WSL, then distro, then Node, then dsh, then
        ' the recheck.
        Return New LoaderCombo(Of Integer)("WSL 环境自动安装", New LoaderBase() {EnableTask, DistroTask, NodeTask, DshTask, RecheckTask}) With {.Show = True}
    End Function

    Private Sub WslInstallEnable(Loader As LoaderTask(Of Integer, Integer))
        ' Exit code 0 from `--status` counts as enabled, so the elevated install is skipped on
        ' later runs.
        If RunProcessCapture("wsl.exe", "--status", 8000).ExitCode = 0 Then
            Logger.Info("WSL 功能已启用", LogBehavior.None)
            Loader.Progress = 1
            Return
        End If
        Logger.Warn("WSL 功能未启用，尝试以管理员权限运行 wsl --install", LogBehavior.ToastIfDebug)
        ' RunElevated returns -1 when the UAC prompt is refused and -2 on timeout. Both abort the
        ' step through the exception below.
        Dim EnableRun = RunElevated("wsl.exe", "--install --no-distribution", 300000)
        If EnableRun <> 0 Then Throw New Exception($"WSL 功能启用失败（错误码 {EnableRun}）。请以管理员身份手动运行「wsl --install」，然后重启电脑。")
        ' The message box warns that a reboot may be needed. A new run will then pass this step
        ' through the `--status` check.
        MyMsgBox("WSL 功能已启用。Windows 可能要求重启后才能继续安装发行版；" & vbCrLf & "若重启后再次点击安装，将自动从断点继续。", "WSL 安装", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
        Loader.Progress = 1
    End Sub

    Private Sub WslInstallDistro(Loader As LoaderTask(Of Integer, Integer))
        ' Uses the quiet listing. Any distro already present skips the Ubuntu install.
        Dim RawListRun = RunProcessCapture("wsl.exe", "-l -q", 15000, True)
        Dim Distros = ParseDistroList(RawListRun)
        If Distros.Count > 0 Then
            Logger.Info($"已存在发行版：{Distros.Select(Function(d) d.Name).Join("、")}", LogBehavior.None)
            Loader.Progress = 1
            Return
        End If
        Logger.Warn("没有已安装的发行版，开始安装 Ubuntu", LogBehavior.ToastIfDebug)
        ' --no-launch：安装后不自动启动发行版
        Dim InstallRun = RunElevated("wsl.exe", "--install -d Ubuntu --no-launch", 600000)
        ' After the install, the no-op `true` command triggers the distro's first start. Its
        ' result is not checked.
        If InstallRun <> 0 Then Throw New Exception($"Ubuntu 安装失败（错误码 {InstallRun}）。请检查网络后以管理员身份手动运行「wsl --install -d Ubuntu」。")
        ' 首次启动完成初始化
        RunProcessCapture("wsl.exe", "-d Ubuntu -- true", 120000)
        Loader.Progress = 1
    End Sub

    Private Sub WslInstallNode(Loader As LoaderTask(Of Integer, Integer))
        ' Lists the distros again rather than reading WslDistros, which may predate the install
        ' steps.
        Dim Distro = SelectBestDistroAfter(Loader)
        RefreshDistroRuntime(Distro)
        If Distro.IsNodeVersionOk Then
            Logger.Info($"发行版 {Distro.Name} 已有 Node.js {Distro.NodeVersion}", LogBehavior.None)
            Loader.Progress = 1
            Return
        End If
        Logger.Warn($"在 {Distro.Name} 中安装 Node.js 22（NodeSource）", LogBehavior.ToastIfDebug)
        ' NodeSource 脚本需要 sudo，因此放在可见的终端里执行，以便用户输入 sudo 密码。
        Dim InstallScript = "curl -fsSL https://deb.nodesource.com/setup_22.x | sudo -E bash - && sudo apt-get install -y nodejs"
        ' The NodeSource script contains no single quotes, so wrapping it in '…' passes it to bash
        ' -c intact.
        Dim InstallRun = RunInDistroInteractive(Distro.Name, $"bash -c '{InstallScript}'", 600000)
        If InstallRun <> 0 Then Throw New Exception($"Node.js 自动安装失败（错误码 {InstallRun}）。请在 {Distro.Name} 中手动执行：{vbCrLf}{InstallScript}")
        ' Probes again after installing, because a zero exit alone does not prove the version
        ' meets the requirement.
        RefreshDistroRuntime(Distro)
        If Not Distro.IsNodeVersionOk Then Throw New Exception($"Node.js 安装后仍不满足版本要求（需要 {"Node.js ≥22.18（22 线）或 ≥24.2（24 线）"}）。")
        Loader.Progress = 1
    End Sub

    Private Sub WslInstallDsh(Loader As LoaderTask(Of Integer, Integer))
        ' Any dsh found counts, whether from a tree in the store or from PATH. Either one skips
        ' the install.
        Dim Distro = SelectBestDistroAfter(Loader)
        RefreshDistroRuntime(Distro)
        If Distro.HasDsh Then
            Logger.Info($"发行版 {Distro.Name} 已有 dsh {Distro.DshVersion}", LogBehavior.None)
            Loader.Progress = 1
            Return
        End If
        Logger.Warn($"在 {Distro.Name} 中安装 DeepSeek Harness（版本库 latest）", LogBehavior.ToastIfDebug)
        ' 安装到版本库里的 latest 目录下
        Dim InstallScript = $"mkdir -p {DSH_VERSION_ROOT_SHELL} && npm install --prefix {DSH_VERSION_ROOT_SHELL}/latest @deepseek-ai/dsh"
        ' Installs into the "latest" tree under the version store. Ten minutes are allowed for
        ' npm.
        Dim InstallRun = RunInDistroBash(Distro.Name, InstallScript, 600000)
        If InstallRun.ExitCode <> 0 Then Throw New Exception($"DeepSeek Harness 安装失败（错误码 {InstallRun.ExitCode}）。请在 {Distro.Name} 中手动执行：{InstallScript}")
        ' A zero npm exit can still leave core plugin packages absent. A non-empty result from
        ' GetDshTreeMissingWsl fails the step with its count.
        Dim IncompleteDshTrees = GetDshTreeMissingWsl(Distro.Name, "latest")
        If IncompleteDshTrees.Count > 0 Then Throw New Exception($"DeepSeek Harness 安装不完整（缺少 {IncompleteDshTrees.Count} 个核心插件包，常见原因：npm 内存不足或安装中断）。请重试一键安装。")
        ' dsh 自身不依赖 pnpm，但随环境一起准备好，避免插件操作时安装 pnpm 卡住；失败也不致命
        Try
            EnsurePnpm(Distro.Name)
        Catch ex As Exception
            Logger.Warn(ex, "pnpm 随环境安装失败，将在插件操作时自动重试", LogBehavior.ToastIfDebug)
        End Try
        Loader.Progress = 1
    End Sub

    Private Sub WslInstallRecheck(Loader As LoaderTask(Of Integer, Integer))
        RefreshWslEnvironment(Nothing, Nothing)
        ' A full refresh rewrites the shared status and distro list. The step fails unless some
        ' distro reaches Ready.
        If WslStatus <> WslStates.Ready Then Throw New Exception("安装流程结束后仍未检测到可用的 Harness 环境，请查看日志定位失败的步骤。")
        Loader.Progress = 1
    End Sub

    Private Function SelectBestDistroAfter(Loader As LoaderTask(Of Integer, Integer)) As WslDistro
        Dim RawListRun = RunProcessCapture("wsl.exe", "-l -q", 15000, True)
        Dim Distros = ParseDistroList(RawListRun)
        Dim SelectedName = SelectedDistroName
        ' Prefers the saved selection and otherwise the first listed distro. Unlike
        ' SelectBestDistro, it does not look at readiness or the default marker.
        Dim Distro = If(Distros.FirstOrDefault(Function(d) d.Name.Equals(SelectedName, StringComparison.OrdinalIgnoreCase)),
                        Distros.FirstOrDefault())
        If Distro Is Nothing Then Throw New Exception("没有可用的 WSL 发行版。")
        Return Distro
    End Function

    ''' <summary>以管理员身份运行一个程序并同步等待；-1 表示提权失败（如用户取消 UAC），-2 表示超时。</summary>
    Private Function RunElevated(FileName As String, Arguments As String, TimeoutMs As Integer) As Integer
        ' The runas verb requires UseShellExecute, so no output is captured and only the exit code
        ' is returned.
        Dim Psi As New ProcessStartInfo With {.FileName = FileName, .Arguments = Arguments, .Verb = "runas", .UseShellExecute = True}
        Try
            Using Proc = Process.Start(Psi)
                ' -2 marks a timeout, after a best-effort kill.
                If Not Proc.WaitForExit(TimeoutMs) Then
                    Try : Proc.Kill() : Catch : End Try
                    Return -2
                End If
                Return Proc.ExitCode
            End Using
        Catch ex As ComponentModel.Win32Exception
            ' Any Win32Exception from the start maps to -1.
            Logger.Warn(ex, "用户取消了管理员权限请求", LogBehavior.ToastIfDebug)
            Return -1
        End Try
    End Function

    ''' <summary>在 WSL 发行版里以交互式执行一条命令并同步等待（显示终端窗口）。</summary>
    Public Function RunInDistroInteractive(DistroName As String, Command As String, TimeoutMs As Integer) As Integer
        ' Shell execute opens a visible console so the user can answer prompts such as sudo. Any
        ' start error is logged with an alert and returns -1, and a timeout returns -2.
        Dim Psi As New ProcessStartInfo With {.FileName = "wsl.exe", .Arguments = $"-d {QuoteArg(DistroName)} -- {Command}", .UseShellExecute = True}
        Try
            Using Proc = Process.Start(Psi)
                If Not Proc.WaitForExit(TimeoutMs) Then
                    Try : Proc.Kill() : Catch : End Try
                    Return -2
                End If
                Return Proc.ExitCode
            End Using
        Catch ex As Exception
            Logger.Error(ex, $"交互式命令执行失败：{Command}", LogBehavior.AlertThenFeedback)
            Return -1
        End Try
    End Function

    ''' <summary>一键安装 Harness 运行时，启动加载器并提示。</summary>
    Public Sub WslInstallStart()
        Dim Loader = CreateWslInstallLoader()
        ' The loader is started first and then registered with the taskbar. The download button
        ' and a hint point the user to its progress.
        Loader.Start(0, True)
        LoaderTaskbarAdd(Loader)
        FrmMain.BtnExtraDownload.ShowRefresh()
        Hint("已开始安装 WSL 环境，可点击右上角下载按钮查看进度……", HintType.Blue, True)
    End Sub

#End Region

End Module
