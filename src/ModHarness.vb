' Launches, monitors, restarts and stops dsh processes in a WSL distribution or natively on
' Windows, assigns their ports, and installs dsh versions into the WSL version library with pnpm,
' falling back to npm. HarnessLaunchStart screens a request. The single HarnessLaunchLoader then
' runs HarnessLaunchRun, which validates the runtime, starts the process with a session record and
' blocks in HarnessWatcher.WaitForReady. Each watcher's thread feeds output lines to ProcessLog,
' which moves its HarnessState, finds the Web URL and keeps failure text. HarnessWatcherList is
' the shared registry for duplicate checks, port resolution, kill and restart, and callers lock
' the list itself.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

''' <summary>
''' Module-level state here is shared by every caller: the watcher list, the launch loader, the port
''' caches, the install gates and the registry probe cache. Members that iterate or change
''' HarnessWatcherList take a SyncLock on the list before doing so.
''' </summary>
Public Module ModHarness

    '运行环境的要求以及提示：
    Public Const DshNodeRequirementText As String = "Node.js ≥22.18（22 线）或 ≥24.2（24 线）"

    'npm 下载源
    Public Const NpmOfficialRegistry As String = "https://registry.npmjs.org"
    Public Const NpmMirrorRegistry As String = "https://registry.npmmirror.com"
    'npm 安装时 Node 的最大堆内存（MB）
    Public Const NpmMaxOldSpaceMb As String = "8192"

    '==============================
    '                实例安装锁
    '==============================
    '同一个实例目录同一时刻只允许一条安装/修复流水线写入，避免并发损坏 pnpm 目录。
    Private ReadOnly InstallGates As New ConcurrentDictionary(Of String, SemaphoreSlim)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Takes the per-target gate without waiting: Wait(0) returns False at once while another
    ''' pipeline holds it, so the caller gets an IOException instead of queuing. Keys ignore case
    ''' and lose trailing slashes or backslashes, so "C:\x\" and "c:\x" share one gate. Callers wrap
    ''' the lease in Using so the gate is released even when the install throws.
    ''' </summary>
    Friend Function BeginDshInstall(Target As String) As IDisposable
        ' GetOrAdd creates a SemaphoreSlim(1,1) on first use. This code does not remove gates
        ' afterwards, so a target reuses the same semaphore on later installs.
        Dim Gate = InstallGates.GetOrAdd(Target.TrimEnd("\"c, "/"c), Function(k) New SemaphoreSlim(1, 1))
        If Not Gate.Wait(0) Then Throw New IOException("此实例正在安装或修复，请等待当前任务结束后再试。")
        Return New InstallLease(Gate)
    End Function
    ''' <summary>
    ''' Releases its semaphore once. Dispose swaps the field to Nothing atomically, so a second or
    ''' racing Dispose finds Nothing and skips Release. Releasing a SemaphoreSlim already at its
    ''' maximum of 1 would throw SemaphoreFullException.
    ''' </summary>
    Private Class InstallLease
        Implements IDisposable
        Private Gate As SemaphoreSlim
        Public Sub New(Value As SemaphoreSlim)
            Gate = Value
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim g = Interlocked.Exchange(Gate, Nothing)
            g?.Release()
        End Sub
    End Class
    Friend ReadOnly Property HasActiveDshInstall As Boolean
        Get
            ' A gate with CurrentCount 0 is currently held, so this reports whether any install or
            ' repair lease is outstanding for any target.
            Return InstallGates.Values.Any(Function(g) g.CurrentCount = 0)
        End Get
    End Property

    '===========================================================
    '                Dsh Harness 核心（多实例 + 一键安装）
    '===========================================================

    Public Enum HarnessState
        ''' <summary>
        ''' Loading lasts until a trusted URL or the two-minute fallback sets Running. Crashed comes
        ''' from error markers while loading or from a non-zero exit. Ended is a clean exit or the
        ''' end of monitoring. Canceled marks a stop that Kill started.
        ''' </summary>
        Loading
        Running
        Crashed
        Ended
        Canceled
    End Enum
    ''' <summary>
    ''' One object travels through a whole launch. HarnessLaunchRun fills in the token, entry key,
    ''' LAN flag and runtime, and the watcher keeps the object. OnCrashed passes the same instance
    ''' back to the loader, so GuardAttempts and GuardIsolatedFile carry over between attempts.
    ''' </summary>
    Public Class HarnessLaunchOptions
        Public Profile As String = "web"    '使用哪个 profile 启动，"web" 表示默认（无命名）profile
        Public DistroName As String = ""    '使用哪个 WSL 发行版运行
        Public Port As Integer = 10721     '监听的端口
        ''' <summary>
        ''' Values 0, 1 and 2 occur: OnCrashed starts another attempt only while the value is below
        ''' 2.
        ''' </summary>
        Public GuardAttempts As Integer = 0  '守护瀑布：首次启动已失败重试的次数
        ''' <summary>
        ''' For the Windows runtime this holds the backup file's full path. For WSL it holds
        ''' "distro|profile", which GuardRestoreConfig splits back into two parts.
        ''' </summary>
        Public GuardIsolatedFile As String = ""    '守护瀑布：被隔离（改名为备份）的配置文件：发行版|profile
        Public ExtraArgs As String = ""    '通过 “附加启动参数” 输入框传入的额外启动参数
        Public InstanceName As String = ""    '实例名字
        Public DshExecutable As String = ""    'dsh 的具体执行命令：dsh 表示全局，否则作为完整路径，如 ~/.dsh-versions/0.1.7/...
        Public DshVersionDir As String = ""    '所用版本库目录名，即 ~/.dsh-versions/ 下的条目名
        Public UseWindowsRuntime As Boolean = False    '是否改为使用 Windows 原生运行（当前仅影响启动）
        Public SessionEntryKey As String = ""    '启动时确定的实例使用条目，不能在停止过程中重新读取
        Public LauncherLinkId As String = ""    '仅当前托管进程使用的连接身份，不能写入设置或恢复记录
        Public LauncherLinkToken As String = ""    '当前托管进程的内存令牌，不能写入设置或恢复记录
        Public LauncherLinkPort As Integer    '启动器本地服务的端口，只属于当前托管进程
        Public LanAccess As Boolean    '是否开放给局域网访问
        Public LanPatchPath As String = ""    '临时局域网配置补丁
        '重启自动选择版本用的条目快照（内存态，不持久化）
        Friend RestartEntry As DshEntry
        ''' <summary>
        ''' Holds 32 hex digits with no dashes ("N" format). HarnessLaunchRun replaces it on every
        ''' launch. It is exported as DHSL_INSTANCE_ID, so Kill can confirm that a Linux PID still
        ''' belongs to this launch before signalling it.
        ''' </summary>
        Friend ProcessToken As String = Guid.NewGuid().ToString("N")
    End Class
    ''' <summary>
    ''' Wraps one started process. A background thread drains output through ProcessLog, which
    ''' drives State, WebUrl and FailureDetail; the output comes from the pipes, or from session log
    ''' files when a record exists. WaitForReady blocks the launch loader on that State, and Kill
    ''' and OnCrashed end the instance or retry it.
    ''' </summary>
    Public Class HarnessWatcher
        Public ReadOnly GameProcess As Process
        Public ReadOnly Options As HarnessLaunchOptions
        Public ReadOnly InstanceName As String
        Public ReadOnly StartTime As DateTime = DateTime.Now
        Public WebUrl As String = ""     '实例的 Web 地址
        Public ReadOnly WebViewIdentity As String     '运行方式、版本与 profile 的组合标识，不同 profile 共享同一个 webview 会导致串环境
        Friend WebUiOpened As Boolean    '已绑定到本次服务地址的 WebUI 已打开
        Public WebUrlFragment As String = ""     '附加在 Web 地址后的 # 片段（如整合包服务端口）
        Private WebUrlWantsToken As Boolean = False  '地址是无 token 的根路径兜底，等横幅到来即换成带 token 的就绪地址
        Private _State As HarnessState = HarnessState.Loading
        Public Property State As HarnessState
            Get
                Return _State
            End Get
            Set(value As HarnessState)
                ' The comparison keeps repeated assignments of the same state from triggering a UI
                ' refresh. The constructor writes _State directly, so a recovered watcher's
                ' initial state raises no event.
                If _State <> value Then
                    _State = value
                    HarnessStateChanged()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Holds the most recent 500 lines, trimmed in ProcessLog. Crash logging and the
        ''' WaitForReady error message read their tails from it.
        ''' </summary>
        Public ReadOnly LatestLog As New ConcurrentQueue(Of String)
        ''' <summary>
        ''' Filled from the process pipes' event threads. It is drained by TimerMain and by Kill,
        ''' and both pass each line to ProcessLog.
        ''' </summary>
        Private ReadOnly WaitingLog As New ConcurrentQueue(Of String)
        Private ReadOnly WatchThread As Thread
        ''' <summary>
        ''' Set from the __DHSL_PID__= marker printed by the WSL wrapper script. Kill needs a value
        ''' above 1 to signal the Linux process group.
        ''' </summary>
        Private LinuxProcessId As Integer
        Private FailureDetail As String = ""
        Private FailureDetailIsGeneric As Boolean       '记录的是否是兜底的通用错误行
        '停止时 Linux 主进程会非零退出，不能按普通异常退出记录。
        Private IsStopping As Boolean
        Private _WasBootCrash As Boolean   '是否在 boot 阶段异常退出（守护瀑布的触发条件）
        Public ReadOnly IsRecovered As Boolean
        Private ReadOnly Session As HarnessSessionRecord
        Private ReadOnly SessionReader As HarnessSessionLogReader
        Private ReadOnly SessionErrorReader As HarnessSessionLogReader
        ''' <summary>
        ''' Starts at MinValue so the first loop iteration saves the record immediately.
        ''' </summary>
        Private NextSessionSave As DateTime = DateTime.MinValue
        ''' <summary>
        ''' With a session record, the URL, token flag, fragment and Linux PID are restored from it,
        ''' and output is read from the record's log files when they exist. The stdout/stderr pipes
        ''' are attached only when there is no record. For a recovered instance the state comes
        ''' straight from Record.Ready, and WebUiOpened is marked True.
        ''' </summary>
        Public Sub New(ByVal Process As Process, ByVal Options As HarnessLaunchOptions, Optional ByVal Record As HarnessSessionRecord = Nothing, Optional ByVal Recovered As Boolean = False)
            Me.GameProcess = Process
            Me.Options = Options
            Me.InstanceName = Options.InstanceName
            Session = Record
            IsRecovered = Recovered
            ' StartTime is replaced by the OS process start time, which for a recovered process
            ' lies before this constructor ran. The two-minute readiness fallback in TimerMain
            ' measures from this value.
            StartTime = Process.StartTime
            If Record IsNot Nothing Then
                WebUrl = Record.WebUrl
                WebUrlWantsToken = Record.WantsToken
                WebUrlFragment = Record.WebFragment
                LinuxProcessId = Record.LinuxPid
                If Recovered Then
                    _State = If(Record.Ready, HarnessState.Running, HarnessState.Loading)
                    WebUiOpened = True
                End If
                If File.Exists(HarnessSessionLogPath(Record)) Then
                    SessionReader = New HarnessSessionLogReader(Record, Recovered AndAlso Record.Ready)
                End If
                If File.Exists(HarnessSessionLogPath(Record, True)) Then
                    SessionErrorReader = New HarnessSessionLogReader(Record, Recovered AndAlso Record.Ready, True)
                End If
            End If
            If Record IsNot Nothing AndAlso Record.WebIdentity <> "" Then
                WebViewIdentity = Record.WebIdentity
            Else
                ' Example: a WSL launch on distro D with version dir 0.1.7 and profile web yields
                ' "wsl|D|0.1.7|web". Native launches use the profile's DSH_HOME instead of a
                ' distro. An identity already stored in the record wins, so a recovered instance
                ' keeps its original web view.
                WebViewIdentity = (If(Options.UseWindowsRuntime, "win|" & DshHomeForProcess(Options.Profile), "wsl|" & Options.DistroName)) & "|" & Options.DshVersionDir & "|" & Options.Profile
                If Record IsNot Nothing Then Record.WebIdentity = WebViewIdentity
            End If
            ' Finished and canceled watchers are pruned each time a new watcher is built. Crashed
            ' watchers stay in the list.
            SyncLock HarnessWatcherList
                '清理已结束或已取消的旧实例
                For Each w In HarnessWatcherList.ToArray()
                    If w.State = HarnessState.Ended OrElse w.State = HarnessState.Canceled Then
                        HarnessWatcherList.Remove(w)
                    End If
                Next
            End SyncLock
            If Record Is Nothing Then
                ' Lines arrive on the Process event threads. A Nothing Data value marks the end of
                ' a stream, and LogReceived drops it.
                AddHandler Process.OutputDataReceived, Sub(s, e) LogReceived(e.Data)
                AddHandler Process.ErrorDataReceived, Sub(s, e) LogReceived(e.Data)
                Process.BeginOutputReadLine()
                Process.BeginErrorReadLine()
            End If
            WatchThread = RunInNewThread(AddressOf TimerMain, $"Harness Watcher PID {Process.Id}", ThreadPriority.BelowNormal)
        End Sub
        Private Sub LogReceived(Data As String)
            If Data IsNot Nothing Then WaitingLog.Enqueue(Data)
        End Sub
        ''' <summary>
        ''' Each pass sleeps 250 ms, polls both session log readers, applies the recovered-instance
        ''' readiness fallback, saves the record at most every two seconds and processes queued pipe
        ''' lines. After exit it drains the queue again, classifies the exit and cleans up. The
        ''' Finally block disposes the readers and forgets the record if the process is gone.
        ''' </summary>
        Private Sub TimerMain()
            Try
                Do
                    Thread.Sleep(250)
                    ' Both readers are polled before the readiness fallback, so IsAtEnd reflects
                    ' this pass's reads. A recovered Loading instance becomes Running only after
                    ' more than two minutes alive with both log files fully consumed.
                    SessionReader?.Poll(AddressOf ProcessLog, GameProcess.HasExited)
                    SessionErrorReader?.Poll(AddressOf ProcessLog, GameProcess.HasExited)
                    '恢复的实例已没有原来的输出管道，只保守地按长期稳定运行判定就绪
                    If IsRecovered AndAlso State = HarnessState.Loading AndAlso
                    Date.Now.Subtract(StartTime).TotalMinutes > 2 AndAlso
                    (SessionReader Is Nothing OrElse SessionReader.IsAtEnd) AndAlso
                    (SessionErrorReader Is Nothing OrElse SessionErrorReader.IsAtEnd) AndAlso
                    Not GameProcess.HasExited Then State = HarnessState.Running
                    ' With the 250 ms loop this saves on about every eighth pass.
                    If Date.UtcNow >= NextSessionSave Then SaveSession() : NextSessionSave = Date.UtcNow.AddSeconds(2)
                    Dim Line As String = Nothing
                    ' The colon-joined While body dequeues until the queue is empty, so all lines
                    ' that arrived during the sleep are processed in order before the exit check.
                    While WaitingLog.TryDequeue(Line) : ProcessLog(Line) : End While
                Loop Until GameProcess.HasExited
                Dim FinalLine As String = Nothing
                ' Lines queued between the last pass and process exit are handled here, so late
                ' crash markers and failure text count toward the classification below.
                While WaitingLog.TryDequeue(FinalLine) : ProcessLog(FinalLine) : End While

                ' Kill sets IsStopping before it terminates the process. A kill-induced non-zero
                ' exit is therefore reported as Canceled, not Crashed, and no guard retry is
                ' triggered.
                If IsStopping Then
                    State = HarnessState.Canceled
                ElseIf State <> HarnessState.Canceled Then
                    ' This must be read before the next line overwrites State. A boot crash means
                    ' the process exited while still Loading, or after a startup error marker
                    ' turned Loading into Crashed.
                    _WasBootCrash = (State = HarnessState.Loading OrElse State = HarnessState.Crashed)
                    ' Example: an instance still Loading that exits with code 1 gets _WasBootCrash
                    ' True and state Crashed. An instance Running that exits with code 0 gets
                    ' state Ended and no boot crash.
                    State = If(GameProcess.ExitCode = 0, HarnessState.Ended, HarnessState.Crashed)
                    '实例结束后停止本次实例所属整合包服务。
                    Try
                        ' Pack services for this launch's entry are stopped whatever the exit
                        ' code. A failure here is only logged, so exit handling continues.
                        ModPackService.StopServicesForEntry(Options.SessionEntryKey, AddressOf HarnessLog)
                    Catch ex As Exception
                        Logger.Warn(ex, "实例结束后停止整合包服务失败", LogBehavior.ToastIfDebug)
                    End Try
                    If State = HarnessState.Ended AndAlso String.IsNullOrWhiteSpace(FailureDetail) AndAlso LatestLog.IsEmpty Then
                        '退出码 0 且零输出 = 没有执行到入口逻辑
                        FailureDetail = "dsh 立刻退出（退出码 0）且没有任何输出，说明它根本没执行到主逻辑。" & vbCrLf &
                            $"最常见的原因：Node.js 版本过旧。dsh 需要 {DshNodeRequirementText}，" & vbCrLf &
                            "24.0 / 24.1 上会静默退出。请到「设置 → 启动」点「补全 / 修复」重装 Node 运行环境。"
                    End If
                    If State = HarnessState.Crashed Then
                        '把最后的输出写入日志，方便排查
                        Dim LogArray = LatestLog.ToArray()
                        If LogArray.Any Then
                            ' Keeps the last 15 lines. Math.Max handles shorter logs: with 4 lines
                            ' this becomes Skip(0).
                            Dim Tail = LogArray.Skip(Math.Max(0, LogArray.Length - 15)).ToArray()
                            HarnessLog($"Harness 实例 {InstanceName} 的最近输出（异常退出，代码 {GameProcess.ExitCode}）：" & vbCrLf &
                                       Join(Tail, vbCrLf), LogLevel.Error)
                            If String.IsNullOrWhiteSpace(FailureDetail) Then
                                ' Used only when ProcessLog stored no failure detail. It takes the
                                ' last tail line containing "error" in any case and masks token
                                ' values as ProcessLog does.
                                Dim ErrorLine = Tail.LastOrDefault(Function(l) l.ToLowerInvariant().Contains("error"))
                                If ErrorLine IsNot Nothing Then FailureDetail = Regex.Replace(ErrorLine, "(?i)(token=)[^\s&]+", "$1***")
                            End If
                        End If

                        ' OnCrashed runs on this watcher thread after the state is final, so a
                        ' guard retry starts only once this process has exited.
                        OnCrashed()
                    End If
                    HarnessLog($"Harness 实例 {InstanceName} 已退出（代码 {GameProcess.ExitCode}）")
                End If
            Catch ex As Exception
                Logger.Error(ex, $"Harness 监视器异常（{InstanceName}）", LogBehavior.AlertThenFeedback)
                ' Any unexpected failure in the loop ends monitoring with state Ended, so waiters
                ' and the UI stop treating the instance as live.
                State = HarnessState.Ended
            Finally
                SessionReader?.Dispose()
                SessionErrorReader?.Dispose()
                Try
                    ' The record is dropped only when the process is really gone. If monitoring
                    ' failed while the process still runs, the record stays for a later recovery.
                    ' Errors are ignored because this is cleanup.
                    If GameProcess.HasExited Then ForgetHarnessSession(Session)
                Catch
                End Try
            End Try
        End Sub
        ''' <summary>
        ''' Copies the current URL, token flag, fragment, identity, readiness and Linux PID into the
        ''' record and persists it. For an exited process the record is forgotten instead, so a
        ''' stale session is not recovered later. Without a record the call does nothing.
        ''' </summary>
        Public Sub SaveSession()
            If Session Is Nothing Then Return
            Try
                If GameProcess.HasExited Then
                    ForgetHarnessSession(Session)
                    Return
                End If
                Session.WebUrl = WebUrl
                Session.WantsToken = WebUrlWantsToken
                Session.WebFragment = WebUrlFragment
                Session.WebIdentity = WebViewIdentity
                Session.Ready = State = HarnessState.Running
                Session.LinuxPid = LinuxProcessId
                SaveHarnessSession(Session)
            Catch ex As Exception
                Logger.Warn(ex, "保存实例恢复记录失败", LogBehavior.ToastIfDebug)
            End Try
        End Sub
        '凭据文件相关的报错行（credentials-local 插件或 credential key 校验）
        Private Function IsCredentialErrorLine(LowerLine As String) As Boolean
            ' Expects an already lower-cased line. Both a credential marker and one error keyword
            ' are required, so an info line that merely mentions credentials-local does not match.
            If Not (LowerLine.Contains("credentials-local") OrElse LowerLine.Contains("credential key")) Then Return False
            Return LowerLine.Contains("error") OrElse LowerLine.Contains("invalid") OrElse
                   LowerLine.Contains("unknown") OrElse LowerLine.Contains("must be") OrElse
                   LowerLine.Contains("declares version") OrElse LowerLine.Contains("flat layout")
        End Function

        ''' <summary>
        ''' Picks one of four messages. The checks are case-sensitive and run in order, so a line
        ''' matching both of the first two checks gets the first message. The caller passes the
        ''' token-masked line. FileHint points at .credentials.yaml in the profile's DSH_HOME, and
        ''' the distro is used only for WSL.
        ''' </summary>
        Private Function DescribeCredentialError(Line As String) As String '新旧版本凭据布局：这通常发生在换环境时。
            Dim FileHint As String = "文件位置：" & Path.Combine(DshHomeForProfileAccess(Options.Profile, If(Options.UseWindowsRuntime, Nothing, Options.DistroName)), ".credentials.yaml")
            If Line.Contains("must be a string") AndAlso (Line.Contains("""version""") OrElse
               Line.Contains("""refs""") OrElse Line.Contains("""records""")) Then
                Return "凭据文件布局与当前 dsh 版本不兼容：当前安装的凭据插件只认扁平布局（密钥逐条平铺在顶层），" & vbCrLf &
                       "而当前文件是版本化布局（version: 1 数字 + refs/records 嵌套），多半是从其他环境复制过来的。" & vbCrLf &
                       FileHint & vbCrLf &
                       "启动器需要按实际凭据解析器能力转换；请保留备份，并为旧解析器使用独立环境，避免删除新版授权记录。"
            End If
            If Line.Contains("declares version") OrElse Line.Contains("flat layout") Then
                Return "凭据文件布局与当前 dsh 版本不兼容：当前安装的凭据插件要求版本化布局（version: 1 数字 + refs/records 嵌套），" & vbCrLf &
                       "而当前文件是旧版扁平布局（version 为字符串、密钥平铺顶层），多半是从旧 dsh 环境复制或版本切换留下的。" & vbCrLf &
                       FileHint & vbCrLf &
                       "启动器需要按实际凭据解析器能力转换（转换前单独备份原文件）；手动修法：version 去掉引号写数字 1，密钥逐条收进 refs: 段（缩进两格）。"
            End If
            ' Example: a line with 'credential key "my-key" must be' captures my-key for the
            ' message. The capture stops at the next double quote.
            Dim LineMatch = Regex.Match(Line, "credential key ""([^""]+)"" must be")
            If LineMatch.Success Then
                Return "dsh 的凭据文件里有一条它不认的记录，启动被拒。" & vbCrLf & FileHint & vbCrLf &
                       $"问题：""{LineMatch.Groups(1).Value}"" 出现在 records: 段下，但 records: 的键必须是「所属插件/名字」两段式（该段由 dsh 插件自动维护，手工配置不应写在这里）。" & vbCrLf &
                       "手工配置的密钥应放在 refs: 段，且引用名只能用字母、数字、下划线（不能带连字符），正确形状例如：" & vbCrLf &
                       "version: 1" & vbCrLf &
                       "refs:" & vbCrLf &
                       "  NEWAPI_REMOTE: ""sk-xxxx""" & vbCrLf &
                       "并同步把 settings.yaml 里对应的 apiKeyEnv 改成同一个名字。也可以先备份该文件、删掉问题行，再在启动器里重新配置上游。"
            End If
            Return "dsh 的凭据文件（.credentials.yaml）无法被 dsh 识别，启动被拒。" & vbCrLf & FileHint & vbCrLf &
                   "请先备份该文件，再修正其中的格式错误；或删除该文件后在启动器里重新配置上游。原始报错：" & Line
        End Function
        ''' <summary>
        ''' Handles one output line in this order: consume the PID marker, store the line, mask
        ''' tokens, pick at most one failure description, and log. It then looks for the ready URL
        ''' while Loading or while only a root-path URL is known, and finally turns Loading into
        ''' Crashed on hard error markers. The URL check runs before the crash markers, so a line
        ''' with a trusted URL sets Running first.
        ''' </summary>
        Private Sub ProcessLog(Line As String)
            '启动脚本输出的 Linux 进程号
            If Line.StartsWith("__DHSL_PID__=", StringComparison.Ordinal) Then
                ' The marker is not stored, logged or scanned. TryParse writes 0 on failure, so a
                ' malformed value resets LinuxProcessId to 0.
                Integer.TryParse(Line.Substring("__DHSL_PID__=".Length), LinuxProcessId)
                Return
            End If
            LatestLog.Enqueue(Line)
            While LatestLog.Count > 500
                Dim Ignore As String = Nothing
                LatestLog.TryDequeue(Ignore)
            End While

            ' Example: "/?token=abc123&x=1" becomes "/?token=***&x=1". Only this masked form is
            ' logged or kept as failure text.
            Dim Safe = Regex.Replace(Line, "(?i)(token=)[^\s&]+", "$1***")
            Dim Lower = Line.ToLowerInvariant()
            ' This case-insensitive check sets the log level and the generic failure text. It is
            ' broader than the case-sensitive crash markers at the end of this method, so a line
            ' can be logged as an error without marking the launch Crashed.
            Dim IsError = Lower.Contains("eaddrinuse") OrElse Lower.Contains("error:") OrElse
                          Lower.StartsWith("error") OrElse Lower.Contains("npm err") OrElse
                          Lower.Contains("cannot find module") OrElse Lower.Contains("is not recognized") OrElse
                          Lower.Contains("unhandled exception")

            ' FailureDetail priority: a port conflict always overwrites. Permission and HMR hints
            ' only fill an empty detail. A credential description may replace a generic line. A
            ' generic error line only fills an empty detail. FailureDetailIsGeneric records which
            ' kind is stored.
            If Lower.Contains("eaddrinuse") Then
                FailureDetail = $"端口 {Options.Port} 已被占用，请停止旧实例或更换端口。"
            ElseIf FailureDetail = "" AndAlso (Lower.Contains("eacces") OrElse Lower.Contains("permission denied")) Then
                FailureDetail = "dsh 没有权限读写它的数据目录（DSH_HOME），随后的「profile 不存在」是连带误报。" & vbCrLf &
                                "常见原因：数据目录属于其他用户（例如曾用 sudo 或其他账户创建），或发行版的默认用户与数据目录归属不一致。" & vbCrLf &
                                "请在发行版里检查归属（ls -la 对应目录），必要时执行 sudo chown -R $(whoami) <目录> 后重试；若数据是旧版本装到 /root 下的，可参考日志里的迁移指引。"
            ElseIf FailureDetail = "" AndAlso Lower.Contains("requires the cordis hmr service") Then
                FailureDetail = "该 dsh 版本（0.1.0 系列）不支持 Windows 原生运行：补丁热重载服务（HMR）无法注册，启动必然失败。" & vbCrLf &
                                "这与整合包内容无关。请改用 WSL 运行方式（设置 → 启动），或给该环境换用 ≥0.1.7 的 dsh 版本。"
            ElseIf IsCredentialErrorLine(Lower) AndAlso (FailureDetail = "" OrElse FailureDetailIsGeneric) Then
                FailureDetail = DescribeCredentialError(Safe)
                FailureDetailIsGeneric = False
            ElseIf FailureDetail = "" AndAlso IsError Then
                FailureDetail = Safe
                FailureDetailIsGeneric = True
            End If
            HarnessLog($"[{InstanceName}] {Safe}", If(IsError, LogLevel.Error, LogLevel.Info))

            ' URLs are parsed while Loading. Afterwards they are parsed only while
            ' WebUrlWantsToken waits to upgrade a root-path fallback to a tokened address.
            If State = HarnessState.Loading OrElse WebUrlWantsToken Then
                Dim UrlMatch = Regex.Match(Line, "https?://\S+", RegexOptions.IgnoreCase)
                If UrlMatch.Success Then
                    Dim Url = UrlMatch.Value.TrimEnd(")"c).TrimEnd("."c)
                    Dim HasToken = Regex.IsMatch(Url, "[?&]token=", RegexOptions.IgnoreCase)
                    Dim PortMatch = Regex.Match(Url, "^https?://(?:127\.0\.0\.1|localhost|\[::1\]):(\d+)", RegexOptions.IgnoreCase)
                    Dim OwnPortUrl = PortMatch.Success AndAlso CInt(Val(PortMatch.Groups(1).Value)) = Options.Port
                    If Not HasToken AndAlso Not OwnPortUrl Then  '无 token 且端口不是本次实例分配的 → 视为无关地址（外部服务访问等），忽略
                        If State = HarnessState.Loading Then HarnessLog($"[{InstanceName}] 忽略非本实例的监听地址：{Regex.Replace(Url, "(?i)(token=)[^\s&]+", "$1***")}（无 token 且端口不是本次的 {Options.Port}）", LogLevel.Warn)
                    ElseIf State = HarnessState.Loading Then '首个可信的监听地址即判定就绪
                        If HasToken Then
                            WebUrl = Url & WebUrlFragment
                        Else
                            WebUrl = PortMatch.Value & "/" & WebUrlFragment
                            WebUrlWantsToken = True
                        End If
                        State = HarnessState.Running
                        HarnessLog($"Harness 实例 {InstanceName} 已就绪：{WebUrl}（判定依据：{If(HasToken, "token 横幅", $"本次端口 {Options.Port}，未带 token 按根路径兜底")}）", LogLevel.Info)
                        ' Only guard retries (GuardAttempts above 0) report a rescue. The hint
                        ' names the isolated cordis.patch.yml when one was moved aside.
                        If Options.GuardAttempts > 0 Then
                            HarnessLog($"守护瀑布：抢救成功（第 {Options.GuardAttempts} 次重试后就绪）")
                            RunInUi(Sub()
                                        Hint(If(Options.GuardIsolatedFile = "",
                                                $"自动抢救成功：{InstanceName} 已就绪。",
                                                $"已隔离疑似损坏的配置后抢救成功：{InstanceName} 已就绪。" & vbCrLf &
                                                $"被隔离的文件：{If(Options.UseWindowsRuntime, Path.Combine(DshProfileDirForNative(Options.Profile), "cordis.patch.yml"), DshProfileDirForBashExpr(Options.Profile) & "/cordis.patch.yml")}" & vbCrLf &
                                                "注意：该文件（cordis.patch.yml）是补丁层，整合包自带的自定义上游、插件挂载与界面改造往往都在里面——" & vbCrLf &
                                                "隔离后它们会一并失效。原文件已改名备份为 .dshl-guard-bak，确认原因后改回原名即可恢复；" & vbCrLf &
                                                "也可以把 .dshl-guard-bak 发给我看，多半是里面的 YAML 有问题。"), HintType.Red, True)
                                    End Sub)
                        End If
                        RunInUi(Sub() Hint($"Harness 已就绪：{WebUrl}", HintType.Green, True))
                        ' Queued after WebUrl is set, so ScheduleDshWebOpen sees the final
                        ' address.
                        RunInUi(Sub() ScheduleDshWebOpen(Me))
                    ElseIf WebUrlWantsToken Then
                        ' The upgrade needs both a token and the own port, so a tokened URL for a
                        ' different port does not replace the fallback.
                        If HasToken AndAlso OwnPortUrl Then
                            WebUrlWantsToken = False
                            WebUrl = Url & WebUrlFragment
                            HarnessLog($"[{InstanceName}] 已补获 token 就绪地址，替换根路径兜底：{Regex.Replace(WebUrl, "(?i)(token=)[^\s&]+", "$1***")}", LogLevel.Info)
                        End If
                    End If
                End If
            End If

            ' These markers are matched case-sensitively and only change Loading to Crashed. Once
            ' the instance is Running, later errors only affect FailureDetail and logging.
            If Line.Contains("Unhandled exception") OrElse Line.Contains("ERR!") OrElse
               Line.Contains("Cannot find module") OrElse Line.Contains("EADDRINUSE") Then
                If State = HarnessState.Loading Then State = HarnessState.Crashed
            End If
        End Sub
        ''' <summary>
        ''' Blocks the loader thread and polls State every 100 ms for up to two minutes, raising
        ''' progress by 0.01 per tick up to 0.95. At the deadline a live process is assumed Running,
        ''' and an exited one fails as a timeout. Crashed, Canceled and an Ended web profile then
        ''' raise exceptions for the loader to report; Running and an Ended named profile return
        ''' normally.
        ''' </summary>
        Public Sub WaitForReady(Loader As LoaderTask(Of HarnessLaunchOptions, HarnessWatcher))
            Dim deadline = DateTime.Now.AddMinutes(2)
            Do While State = HarnessState.Loading
                If DateTime.Now > deadline Then
                    If Not GameProcess.HasExited Then
                        State = HarnessState.Running
                        HarnessLog($"Harness 实例 {InstanceName} 未输出就绪信号，按进程存活判定为运行中", LogLevel.Info)
                        Return
                    End If
                    Throw New Exception($"Harness 实例 {InstanceName} 启动超时")
                End If
                Thread.Sleep(100)
                Loader.Progress = Math.Min(0.95, Loader.Progress + 0.01)
            Loop
            If State = HarnessState.Crashed Then
                Throw New Exception($"Harness 实例 {InstanceName} 启动失败。" & vbCrLf &
                                    If(FailureDetail = "", "请查看启动日志。", FailureDetail))
            ElseIf State = HarnessState.Canceled Then
                Throw New OperationCanceledException("已取消启动")
            ElseIf State = HarnessState.Ended AndAlso Options.Profile.Equals("web", StringComparison.OrdinalIgnoreCase) Then
                ' ExitCode is read only after HasExited, because reading it for a running process
                ' throws InvalidOperationException.
                Dim ExitCode = If(GameProcess Is Nothing OrElse Not GameProcess.HasExited, "未知", GameProcess.ExitCode.ToString())
                Dim Tail As New List(Of String)
                ' Walks the log from newest to oldest, skipping blank lines and inserting each
                ' line at the front. The at most six collected lines therefore stay in their
                ' original order.
                For Each Line In LatestLog.ToArray().Reverse()
                    If String.IsNullOrWhiteSpace(Line) Then Continue For
                    Tail.Insert(0, Line.Trim())
                    If Tail.Count >= 6 Then Exit For
                Next
                ' FailureDetail wins over the raw tail. If both are missing, the message says dsh
                ' produced no output.
                Dim Detail = If(FailureDetail <> "", FailureDetail,
                    If(Tail.Any, Join(Tail.ToArray(), vbCrLf), "dsh 没有输出任何内容就退出了。"))
                Throw New Exception($"Harness 实例 {InstanceName} 在 Web 服务就绪前退出了（进程退出码 {ExitCode}）。" & vbCrLf &
                                    "dsh 的最后输出：" & vbCrLf & Detail & vbCrLf &
                                    "常见原因：dsh 版本与所选环境不匹配、插件环境被破坏，或端口被占用。" &
                                    "可在「版本管理」里换个版本，或到「设置 → 启动」重装运行环境；若错误提示 plugin tree failed to load，删除并重装当前 dsh 版本通常可解决。")
            End If
            Loader.Progress = 1
        End Sub
        ''' <summary>
        ''' Runs the guard waterfall for boot crashes of non-recovered launches. The first crash
        ''' retries unchanged (GuardAttempts 0→1), and the second moves cordis.patch.yml aside and
        ''' retries (1→2). A third boot crash, or a crash after boot, gets no retry. In that case an
        ''' isolated file is restored and a red hint shows how many rescue attempts failed.
        ''' </summary>
        Private Sub OnCrashed()
            '恢复监控的实例异常退出时只提醒，不自动重试。
            If IsRecovered Then
                RunInUi(Sub() Hint($"恢复监控的实例 {InstanceName} 已异常退出，请查看实例日志。", HintType.Red, True))
                Return
            End If
            '守护瀑布：boot 阶段崩溃多是环境问题（配置损坏、依赖缺失），第一次自动重试，第二次隔离可疑配置后再试
            If _WasBootCrash AndAlso Options.GuardAttempts < 2 Then
                ' The counter is raised before the retry. HarnessLaunchLoader.Start reuses the
                ' same Options object, so the attempt number reaches the next watcher.
                Options.GuardAttempts += 1
                Try
                    '第一次原样重试，第二次隔离可疑配置后重试
                    If Options.GuardAttempts = 1 Then
                        HarnessLog($"守护瀑布：{InstanceName} boot 崩溃，原样自动重试（第 1 次）")
                    Else
                        Dim Isolated = GuardIsolateConfig()
                        If Isolated <> "" Then
                            Options.GuardIsolatedFile = Isolated
                            HarnessLog($"守护瀑布：已隔离配置 {Isolated}，自动重试（第 2 次）")
                        Else
                            HarnessLog("守护瀑布：没有可隔离的配置文件，直接第 2 次重试")
                        End If
                    End If
                    ' If Start throws, control falls through to restoring the isolated file and
                    ' showing the failure hint.
                    HarnessLaunchLoader.Start(Options, True)
                    RunInUi(Sub() Hint($"Harness 实例 {InstanceName} 启动失败，正在自动抢救重试……", HintType.Red, True))
                    Return
                Catch ex As Exception
                    Logger.Warn(ex, "守护瀑布：自动重试发起失败", LogBehavior.ToastIfDebug)
                End Try
            End If
            ' The file is restored only after the final failure. After a successful rescue it
            ' stays aside, and the ready hint tells the user how to bring it back.
            If Options.GuardIsolatedFile <> "" Then
                Try
                    GuardRestoreConfig()
                    Options.GuardIsolatedFile = ""
                Catch ex As Exception
                    Logger.Warn(ex, "守护瀑布：配置还原失败", LogBehavior.ToastIfDebug)
                End Try
            End If
            RunInUi(Sub()
                        If Options.GuardAttempts > 0 Then
                            Hint($"Harness 实例 {InstanceName} 异常退出（自动抢救 {Options.GuardAttempts} 次仍失败）！请到实例页检查最近安装的插件。", HintType.Red, True)
                        Else
                            Hint($"Harness 实例 {InstanceName} 异常退出！", HintType.Red, True)
                        End If
                    End Sub)
        End Sub
        ''' <summary>
        ''' On Windows, renames the profile's cordis.patch.yml by adding .dshl-guard-bak and returns
        ''' the backup path; an older backup is deleted first because File.Move will not overwrite.
        ''' On WSL, runs mv -f in the distro and returns "distro|profile" only if the script printed
        ''' "moved". An empty result means nothing was isolated.
        ''' </summary>
        Private Function GuardIsolateConfig() As String
            '把可疑的 cordis.patch.yml 改名为备份，返回可用于还原的标识
            If Options.UseWindowsRuntime Then
                Dim p = Path.Combine(DshProfileDirForNative(Options.Profile), "cordis.patch.yml")
                If Not File.Exists(p) Then Return ""
                Dim bak = p & ".dshl-guard-bak"
                If File.Exists(bak) Then File.Delete(bak)
                File.Move(p, bak)
                Return bak
            Else
                Dim Script = $"f=""{DshProfileDirForBashExpr(Options.Profile)}/cordis.patch.yml""; if [ -f ""$f"" ]; then mv -f ""$f"" ""$f.dshl-guard-bak""; echo moved; fi"
                ' Uses a 15-second timeout. A non-zero exit or missing "moved" output counts as
                ' nothing isolated, and OnCrashed then retries without isolation.
                Dim r = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Options.DistroName)} --exec bash -lc {QuoteWindowsArgument(Script)}", 15000, False, True)
                If r.Item1 = 0 AndAlso r.Item2.Contains("moved") Then Return $"{Options.DistroName}|{Options.Profile}"
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Undoes GuardIsolateConfig from the stored spec. On Windows the backup path loses its
        ''' .dshl-guard-bak suffix. On WSL the spec must split into exactly two parts (distro,
        ''' profile), and the backup is moved back with mv -f if it exists.
        ''' </summary>
        Private Sub GuardRestoreConfig()
            Dim Spec = Options.GuardIsolatedFile
            If Options.UseWindowsRuntime Then
                ' Replace removes every occurrence of the suffix in the path. File.Move throws if
                ' the original name exists again, and OnCrashed catches and logs that.
                If File.Exists(Spec) Then File.Move(Spec, Spec.Replace(".dshl-guard-bak", ""))
            Else
                Dim Parts = Spec.Split("|"c)
                If Parts.Length = 2 Then
                    Dim Script = $"f=""{DshProfileDirForBashExpr(Parts(1))}/cordis.patch.yml""; if [ -f ""$f.dshl-guard-bak"" ]; then mv -f ""$f.dshl-guard-bak"" ""$f""; fi"
                    RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Parts(0))} --exec bash -lc {QuoteWindowsArgument(Script)}", 15000, False, True)
                End If
            End If
        End Sub
        ''' <summary>
        ''' A recorded session whose process no longer matches is only marked Ended. Otherwise pack
        ''' services are stopped, queued output is processed and the process is terminated. On
        ''' Windows that means taskkill of the whole tree and then Process.Kill; on WSL it means
        ''' signalling the Linux process group. Failures are logged with a toast instead of thrown.
        ''' </summary>
        Public Sub Kill()
            Try
                ' IsHarnessSessionProcess keeps a recorded PID that now belongs to an unrelated
                ' process from being killed. In that case nothing is terminated.
                If Session IsNot Nothing AndAlso Not IsHarnessSessionProcess(Session, GameProcess) Then
                    State = HarnessState.Ended
                    Return
                End If
                Try
                    ModPackService.StopServicesForEntry(Options.SessionEntryKey, AddressOf HarnessLog)
                Catch ex As Exception
                    Logger.Warn(ex, "强制关闭时停止整合包服务失败", LogBehavior.ToastIfDebug)
                End Try
                Dim Line As String = Nothing
                ' Draining first processes lines that arrived before the stop, for example a PID
                ' marker that the WSL path needs in LinuxProcessId.
                While WaitingLog.TryDequeue(Line) : ProcessLog(Line) : End While
                If Options.UseWindowsRuntime Then
                    ' Set before the kill, so TimerMain reports the forced exit as Canceled
                    ' instead of a crash.
                    IsStopping = True
                    ' /T ends the child tree started under cmd.exe and /F forces it. The timeout
                    ' is 8 seconds, and the result is ignored because Process.Kill follows as a
                    ' fallback.
                    If Not GameProcess.HasExited Then RunProcessCapture("taskkill.exe", $"/PID {GameProcess.Id} /T /F", 8000, False, False)
                    State = HarnessState.Canceled
                    If Not GameProcess.HasExited Then GameProcess.Kill()
                    Return
                End If
                If LinuxProcessId > 1 Then
                    ' grep -z reads the NUL-separated environ file, -x requires the whole entry
                    ' DHSL_INSTANCE_ID=<token>, and -q prints nothing. The test succeeds only
                    ' while that PID still runs this launch's process.
                    Dim MatchExpression =
                        $"grep -zqx 'DHSL_INSTANCE_ID={Options.ProcessToken}' /proc/{LinuxProcessId}/environ 2>/dev/null"
                    Dim Script =
                        $"if {MatchExpression}; then kill -TERM -- -{LinuxProcessId}; sleep 1; if {MatchExpression}; then kill -KILL -- -{LinuxProcessId}; fi; fi"
                    IsStopping = True
                    ' Uses a 5-second timeout. A non-zero exit from wsl.exe or the script aborts
                    ' the stop with an exception and leaves State unchanged.
                    If RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Options.DistroName)} --exec bash -lc {QuoteWindowsArgument(Script)}", 5000, False, True).Item1 <> 0 Then
                        Throw New Exception("无法结束 WSL 中的 Harness 实例，请稍后重试。")
                    End If
                ElseIf Not GameProcess.HasExited Then
                    ' Without a Linux PID the group cannot be addressed. An exited process needs
                    ' no signal, so only a live process without a PID is refused.
                    Throw New Exception("实例尚未返回进程标识，请稍后再停止。")
                End If
                ' State becomes Canceled before Process.Kill, so RestartHarnessInstance sees the
                ' change as soon as Kill returns.
                State = HarnessState.Canceled
                If Not GameProcess.HasExited Then GameProcess.Kill()
            Catch ex As Exception
                ' Reset so that if the process later exits on its own, TimerMain classifies that
                ' exit normally instead of as a cancellation.
                IsStopping = False
                Logger.Error(ex, $"结束 Harness 进程失败（{InstanceName}）", LogBehavior.Toast)
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Shared registry of watchers. Code that iterates or modifies it locks the list itself.
    ''' </summary>
    Public HarnessWatcherList As New List(Of HarnessWatcher)
    ''' <summary>
    ''' Used for every launch. HarnessLaunchRun is its body and HarnessLaunchState shows failures.
    ''' RestartHarnessInstance refuses to restart while this loader is Loading.
    ''' </summary>
    Public HarnessLaunchLoader As New LoaderTask(Of HarnessLaunchOptions, HarnessWatcher)("Loader Harness Launch", AddressOf HarnessLaunchRun) With {
        .OnStateChanged = AddressOf HarnessLaunchState
    }
    Private WslPortsCache As HashSet(Of Integer) = Nothing    '所有实例共用同一份 WSL 监听端口快照，避免反复 wsl 调用
    Private WslPortsCacheTime As DateTime = DateTime.MinValue    '端口快照的获取时间，超过 3 秒即重新查询

    Public ReadOnly Property HasRunningHarness As Boolean
        Get
            SyncLock HarnessWatcherList
                ' Counts Loading and Running as running. Crashed, Ended and Canceled watchers
                ' still in the list are ignored.
                Return HarnessWatcherList.Any(Function(w) w.State = HarnessState.Loading OrElse w.State = HarnessState.Running)
            End SyncLock
        End Get
    End Property

    '实例状态变化后刷新界面上的相关按钮与托盘状态
    Friend Sub HarnessStateChanged()
        ' Called from the State setter on watcher threads, so the refresh is marshalled to the UI
        ' thread. Forms may not exist yet, hence the null-conditional calls, and refresh errors
        ' are swallowed so a UI problem does not break the state change.
        RunInUi(Sub()
                    Try
                        FrmMain?.BtnExtraShutdown.ShowRefresh()
                        FrmLaunchRight?.RefreshHealth()
                        FrmLaunchLeft?.RefreshButtonsUI()
                        TrayUpdateStatus()
                    Catch
                    End Try
                End Sub)
    End Sub

    Public Sub HarnessKillAll()
        ' The lock is held for the whole loop, so launches and port checks wait until every Kill
        ' call returns. Each failure is logged and the loop continues.
        SyncLock HarnessWatcherList
            For Each Watcher In HarnessWatcherList.ToArray()
                Try
                    Watcher.Kill()
                Catch ex As Exception
                    Logger.Error(ex, $"强制关闭 Harness 实例失败（{Watcher.InstanceName}）", LogBehavior.Toast)
                End Try
            Next
        End SyncLock
    End Sub

    Public Sub HarnessKillProfile(Profile As String)
        If String.IsNullOrWhiteSpace(Profile) Then Return
        SyncLock HarnessWatcherList
            For Each Watcher In HarnessWatcherList.ToArray()
                Try
                    ' Profile names match ignoring case. Options is checked for Nothing first, and
                    ' each Kill failure produces only a debug toast.
                    If Watcher.Options IsNot Nothing AndAlso String.Equals(Watcher.Options.Profile, Profile, StringComparison.OrdinalIgnoreCase) Then
                        Watcher.Kill()
                    End If
                Catch ex As Exception
                    Logger.Warn(ex, $"停止 profile {Profile} 的 Harness 实例失败", LogBehavior.ToastIfDebug)
                End Try
            Next
        End SyncLock
    End Sub

    '启动失败时弹窗说明，并允许交给助手分析
    Private Sub HarnessLaunchState(Loader As LoaderTask(Of HarnessLaunchOptions, HarnessWatcher))
        ' Only the Failed state opens a dialog. Choosing button 2 passes the error message to the
        ' assistant for analysis.
        If Loader.State = LoadState.Failed Then
            RunInUi(Sub()
                        Dim Message = Loader.Error.Message
                        If MyMsgBox(Message, "Harness 启动失败", "确定", "让 AI 自己修复", "", True) = 2 Then
                            AssistantAnalyze(Message, "Harness 启动失败")
                        End If
                    End Sub)
        End If
    End Sub

    '===========================================================
    '                 多实例端口解析
    '===========================================================

    Public Function BaseHarnessPort() As Integer
        ' Val parses a leading number and returns 0 for text like "abc". A missing or invalid
        ' setting, or one outside 1–65535, therefore falls back to 10721.
        Dim Port As Integer = CInt(Val(Settings.Get(Of String)("HarnessPort")))
        If Port < 1 OrElse Port > 65535 Then Port = 10721
        Return Port
    End Function

    '为命名 profile 分配独立端口：从基础端口 +1 起向上查找未保留且未占用的端口，找不到就抛异常
    Public Function ResolveHarnessPort(Profile As String) As Integer
        ' The unnamed web profile uses the base port. A named profile keeps a stored port within
        ' 1–65535. Otherwise the search starts at base+1 and skips ports in the table, the base
        ' port and ports with a Windows listener. Example: base 10721, table holding 10722, 10723
        ' in use → 10724 is stored and returned.
        Dim Base = BaseHarnessPort()
        If String.IsNullOrWhiteSpace(Profile) OrElse Profile.Equals("web", StringComparison.OrdinalIgnoreCase) Then Return Base
        ' The key is prefixed with EntryScopePrefix, so the same profile name in different scopes
        ' gets separate ports.
        Dim Key = EntryScopePrefix() & Profile
        Dim Table = LoadHarnessPortTable()
        Dim Assigned As Integer = 0
        If Table.TryGetValue(Key, Assigned) AndAlso Assigned > 0 AndAlso Assigned <= 65535 Then Return Assigned
        ' The base port is reserved too, so a named profile cannot be given the web profile's
        ' port.
        Dim Reserved As New HashSet(Of Integer)(Table.Values) From {Base}
        Dim Port = Base + 1
        While Port <= 65535 AndAlso (Reserved.Contains(Port) OrElse IsWinPortInUse(Port))
            Port += 1
        End While
        If Port > 65535 Then Throw New Exception("没有可用的端口可分配。")
        Table(Key) = Port
        SaveHarnessPortTable(Table)
        Logger.Info($"[Harness] 已为实例环境 {Profile} 分配独立端口 {Port}")
        Return Port
    End Function

    '占用检测，优先查正在运行实例，其次探测实际监听的端口
    Public Function IsPortOccupied(Port As Integer) As Boolean
        ' Out-of-range values count as occupied, which makes FindFreePort skip them. Ports held by
        ' Loading or Running watchers count even before their process listens. Otherwise native
        ' mode probes Windows listeners and WSL mode uses the cached listener set.
        If Port < 1 OrElse Port > 65535 Then Return True
        SyncLock HarnessWatcherList
            If HarnessWatcherList.Any(Function(w) (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running) AndAlso w.Options.Port = Port) Then Return True
        End SyncLock
        Return If(IsWinRuntimeMode(), IsWinPortInUse(Port), WslListeningPorts().Contains(Port))
    End Function

    '使 WSL 监听端口快照失效
    Friend Sub InvalidateWslPortsCache()
        ' Makes the next WslListeningPorts call query the distro again instead of reusing a
        ' snapshot up to three seconds old.
        WslPortsCache = Nothing
    End Sub

    '一次 wsl 调用拿到全部正在监听的端口，快照 3 秒内有效
    Private Function WslListeningPorts() As HashSet(Of Integer)
        If WslPortsCache IsNot Nothing AndAlso (DateTime.Now - WslPortsCacheTime).TotalSeconds < 3 Then Return WslPortsCache
        Dim Result As New HashSet(Of Integer)
        Try
            Dim Distro = SelectedDistro
            If Distro IsNot Nothing Then
                Dim Raw = RunInDistroBash(Distro.Name, "ss -ltnH 2>/dev/null | awk '{print $4}' | sed 's/.*://'", 15000).Item2
                For Each Line In Raw.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                    Dim Port As Integer = 0
                    If Integer.TryParse(Line.Trim(), Port) Then Result.Add(Port)
                Next
            End If
        Catch ex As Exception
            Logger.Warn(ex, "[Harness] 查询发行版监听端口失败，按无占用处理", LogBehavior.ToastIfDebug)
        End Try
        WslPortsCache = Result
        WslPortsCacheTime = DateTime.Now
        Return Result
    End Function

    '从起始端口向上寻找空闲端口，起始端口无效时从 10721 开始
    Public Function FindFreePort(StartPort As Integer) As Integer
        ' Steps up one port at a time from the start (10721 if the start is invalid), checking
        ' each with IsPortOccupied. Example: start 10721 with 10721 and 10722 taken returns 10723.
        ' Passing 65535 throws.
        Dim Port = If(StartPort < 1 OrElse StartPort > 65535, 10721, StartPort)
        While Port <= 65535 AndAlso IsPortOccupied(Port) : Port += 1 : End While
        If Port > 65535 Then Throw New Exception("没有可用的端口可分配，请手动指定一个空闲端口。")
        Return Port
    End Function

    '===========================================================
    '                    版本 → 端口表
    '===========================================================

    '版本条目 → 端口映射表
    Private Function LoadEntryPortTable() As Dictionary(Of String, Integer)
        ' Reads the HarnessEntryPorts JSON object. Keys go through NormalizeEntryKey and only
        ' positive integer values are kept, so two raw keys that normalize alike leave the later
        ' value. Malformed JSON gives an empty table with a debug warning, and the next
        ' SetEntryPort write replaces the stored setting.
        Dim Result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim Raw As String = If(Settings.Get(Of String)("HarnessEntryPorts"), "")
            If Raw = "" Then Return Result
            For Each Pair In JObject.Parse(Raw).Properties()
                Dim Port As Integer = 0
                If Integer.TryParse(Pair.Value?.ToString(), Port) AndAlso Port > 0 Then
                    Result(NormalizeEntryKey(Pair.Name)) = Port
                End If
            Next
        Catch ex As Exception
            Logger.Warn(ex, "[Harness] 版本端口表读取失败，按空表处理", LogBehavior.ToastIfDebug)
        End Try
        Return Result
    End Function

    Private Sub SaveEntryPortTable(Table As Dictionary(Of String, Integer))
        Try
            ' Serializes the whole table as compact JSON and replaces the stored setting.
            Settings.Set("HarnessEntryPorts", JObject.FromObject(Table).ToString(Newtonsoft.Json.Formatting.None))
        Catch ex As Exception
            Logger.Warn(ex, "[Harness] 版本端口表保存失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    '只记录稳定的版本条目分配结果，不能保存运行中实例的临时占用
    Public Function GetEntryPort(EntryKey As String) As Integer
        ' Returns 0 for a blank key or an unassigned entry; callers read 0 as "no stored port".
        If String.IsNullOrWhiteSpace(EntryKey) Then Return 0
        EntryKey = NormalizeEntryKey(EntryKey)
        Dim Assigned As Integer = 0
        Return If(LoadEntryPortTable().TryGetValue(EntryKey, Assigned), Assigned, 0)
    End Function

    Public Sub SetEntryPort(EntryKey As String, Port As Integer)
        ' Blank keys and ports outside 1–65535 are ignored. The table is written only when the
        ' value changes, and the WSL port snapshot is dropped after a write.
        If String.IsNullOrWhiteSpace(EntryKey) OrElse Port < 1 OrElse Port > 65535 Then Return
        EntryKey = NormalizeEntryKey(EntryKey)
        Dim Table = LoadEntryPortTable()
        Dim Existing As Integer = 0
        If Not Table.TryGetValue(EntryKey, Existing) OrElse Existing <> Port Then
            Table(EntryKey) = Port
            SaveEntryPortTable(Table)
            WslPortsCache = Nothing
        End If
    End Sub

    '保留已分配的端口；若已被占用或尚未分配，则顺延到空闲端口并记录
    Public Function ResolveEntryPort(EntryKey As String) As Integer
        ' A stored port held by this entry's own Loading or Running watcher is returned as is.
        ' Without this early return, FindFreePort would see that port as occupied and move the
        ' entry elsewhere. Otherwise the search starts at the stored or base port, and a changed
        ' result is saved. Example: stored 10725 held by another entry, 10726 free → 10726 is
        ' logged, stored and returned.
        Dim Existing = GetEntryPort(EntryKey)
        If Existing > 0 Then
            SyncLock HarnessWatcherList
                If HarnessWatcherList.Any(Function(w) (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running) AndAlso
                                              w.Options.Port = Existing AndAlso
                                              Not String.IsNullOrWhiteSpace(w.Options.SessionEntryKey) AndAlso
                                              NormalizeEntryKey(w.Options.SessionEntryKey) = NormalizeEntryKey(EntryKey)) Then Return Existing
            End SyncLock
        End If
        Dim Port = FindFreePort(If(Existing > 0, Existing, BaseHarnessPort()))
        If Port <> Existing Then
            Logger.Info($"[Harness] 版本 {EntryKey} 的端口由 {If(Existing > 0, Existing.ToString(), "默认")} 顺延为 {Port}")
            SetEntryPort(EntryKey, Port)
        End If
        Return Port
    End Function

    '把版本条目的端口同步到全局默认端口设置，供下一次启动使用
    Public Sub SyncPortForEntry(EntryKey As String)
        ' Blank keys are ignored. The resolved port becomes the global HarnessPort setting, which
        ' BaseHarnessPort reads.
        If String.IsNullOrWhiteSpace(EntryKey) Then Return
        Dim Port = ResolveEntryPort(EntryKey)
        Settings.Set("HarnessPort", Port.ToString())
        WslPortsCache = Nothing
    End Sub

    '每个实例环境（DSH_HOME）有独立的运行空间，故端口分配基于每个实例环境
    Private Function LoadHarnessPortTable() As Dictionary(Of String, Integer)
        ' Unlike the entry table, keys are kept as written and any integer is accepted.
        ' ResolveHarnessPort rejects stored values outside 1–65535 when it reads them.
        Dim Result As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim Raw As String = If(Settings.Get(Of String)("HarnessInstancePorts"), "")
            If Raw = "" Then Return Result
            For Each Pair In JObject.Parse(Raw).Properties()
                Dim Port As Integer = 0
                If Integer.TryParse(Pair.Value?.ToString(), Port) Then Result(Pair.Name) = Port
            Next
        Catch ex As Exception
            Logger.Warn(ex, "[Harness] 实例端口表读取失败，按空表处理", LogBehavior.ToastIfDebug)
        End Try
        Return Result
    End Function

    Private Sub SaveHarnessPortTable(Table As Dictionary(Of String, Integer))
        Try
            Settings.Set("HarnessInstancePorts", JObject.FromObject(Table).ToString(Newtonsoft.Json.Formatting.None))
        Catch ex As Exception
            Logger.Warn(ex, "[Harness] 实例端口表保存失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    '发起启动：检查重复实例、运行环境与已安装版本，然后交给启动加载器
    Public Function HarnessLaunchStart(Optional Options As HarnessLaunchOptions = Nothing) As Boolean
        ' Without options, they come from the current entry (or the remembered profile and
        ' selected version) plus the entry's resolved port; native mode leaves the executable
        ' blank. Returns False when a same-profile instance is Loading or Running, when the
        ' environment is incomplete, or when no version is installed. Otherwise it creates a
        ' missing profile, starts the loader and returns True.
        If Options Is Nothing Then
            Dim Entry = CurrentEntry()
            Dim Profile = If(Entry Is Nothing, CurrentDshProfile(), Entry.Profile)
            Dim Version = If(Entry Is Nothing, GetSelectedVersionDir(), Entry.DshVersionDir)
            Options = New HarnessLaunchOptions() With {
                .Profile = Profile,
                .DshVersionDir = Version,
                .Port = ResolveEntryPort(GetCurrentEntryKey()),
                .DshExecutable = If(IsWinRuntimeMode() OrElse String.IsNullOrWhiteSpace(Version), "", DshExecutableFor(Version))}
        End If
        If String.IsNullOrWhiteSpace(Options.Profile) Then Options.Profile = "web"
        ' The profile is remembered before any check, so it persists even if this launch is
        ' refused.
        SetCurrentDshProfile(Options.Profile)
        SyncLock HarnessWatcherList
            '同一个 profile 的实例已在运行，但不同 profile 的实例可以同时运行
            If HarnessWatcherList.Any(Function(w) (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running) AndAlso w.Options.Profile = Options.Profile) Then
                Hint($"Harness 实例（{Options.Profile}）已在运行中！", HintType.Red, True)
                Return False
            End If
        End SyncLock
        Dim Gap = DescribeEnvGap()
        If Gap <> "" Then
            Dim Runtime = If(IsWinRuntimeMode(), "Windows 原生", "WSL2")
            ' Button 1 starts environment completion with these same options. This call still
            ' returns False; StartEnvComplete relaunches after completion.
            If MyMsgBox($"当前运行方式（{Runtime}）的运行环境尚未补全，还缺：{Gap}。" & vbCrLf &
                        $"是否现在自动补全 {Runtime} 的运行环境？补全完成后会自动启动 Harness。",
                        "运行环境未就绪", "自动补全", "取消") = 1 Then StartEnvComplete(Options)
            Return False
        End If
        '没有可用的 dsh 版本，就地引导用户到「镜像版本」页安装（版本属于实例，插件按实例安装）
        If Not ListDshEntries().Any(Function(x) x.Kind = "ver" OrElse x.Kind = "sys") Then
            ' Only entries of kind "ver" or "sys" count as launchable versions here.
            If MyMsgBox("还没有安装任何 dsh 版本，无法启动。" & vbCrLf &
                        "版本就是启动单位：装好一个版本后，还能给它单独装插件、起别名。" & vbCrLf &
                        "是否现在去「下载 → 镜像版本」安装？",
                        "尚未安装版本", "去安装", "取消") = 1 Then
                FrmMain.PageChange(FormMain.PageType.Download, FormMain.PageSubType.Default)
            End If
            Return False
        End If
        '首次启动为该版本创建独立 profile（互不干扰的权限设置与凭证可配置）
        If Not ProfileExists(Options.Profile) Then
            ' The synthetic entry uses "ver:" plus the version dir, for example "ver:0.1.7", so
            ' EnsureEntryProfile can create the profile for that version.
            EnsureEntryProfile(New DshEntry() With {.EntryKey = "ver:" & Options.DshVersionDir, .Kind = "ver", .DshVersionDir = Options.DshVersionDir, .Profile = Options.Profile})
        End If
        HarnessLaunchLoader.Start(Options, True)
        Return True
    End Function

    '返回当前所选运行方式的环境缺失描述（"" 表示已就绪）
    Public Function DescribeEnvGap() As String
        ' Dispatches on the current runtime setting, not on any running instance's options.
        Return If(IsWinRuntimeMode(), WinEnvGap(), WslEnvGap())
    End Function

    '启动环境补全的通用流程：补全 → 刷新 WSL 缓存 → 必要时自动继续启动原实例
    Private Sub StartEnvComplete(Options As HarnessLaunchOptions)
        ' Continues only on the Finished state. For WSL, the cached environment is refreshed on a
        ' background thread first. The UI thread then rechecks DescribeEnvGap and either reports
        ' what is still missing or calls HarnessLaunchStart again with the original options.
        Dim Loader As LoaderCombo(Of Integer)
        If IsWinRuntimeMode() Then
            Loader = CreateWinEnvCompleteLoader()
            Hint("开始补全 Windows 原生运行环境……", HintType.Blue, True)
        Else
            Loader = CreateWslInstallLoader()
            Hint("开始补全 WSL2 运行环境……", HintType.Blue, True)
        End If
        AddHandler Loader.OnStateChangedUi,
            Sub(l As LoaderBase, NewState As LoadState, OldState As LoadState)
                If NewState <> LoadState.Finished Then Exit Sub
                '在后台线程刷新环境缓存，再回到 UI 线程复查并继续启动，避免阻塞 UI 线程
                RunInThread(Sub()
                                If Not IsWinRuntimeMode() Then
                                    Try
                                        RefreshWslEnvironment()
                                    Catch ex As Exception
                                        Logger.Warn(ex, "补全后刷新 WSL 环境失败", LogBehavior.ToastIfDebug)
                                    End Try
                                End If
                                RunInUi(Sub()
                                            Dim Remaining = DescribeEnvGap()
                                            If Remaining <> "" Then
                                                Hint($"补全后仍缺少：{Remaining}，请到「设置 → 启动」页查看环境状态。", HintType.Red, True)
                                                Return
                                            End If
                                            HarnessLaunchStart(Options)
                                        End Sub)
                            End Sub)
            End Sub
        Loader.Start(0, True)
        LoaderTaskbarAdd(Loader)
        FrmMain.BtnExtraDownload.ShowRefresh()
    End Sub

    '===========================================================
    '         安装 dsh 版本到 WSL 版本库（~/.dsh-versions）
    '===========================================================

    Public Function IsNodeSupportedByDsh(ByVal V As Version) As Boolean
        ' Accepts 22.x from 22.18, 24.x from 24.2, and 25 or later. It rejects 23.x, anything
        ' below 22, and Nothing. Examples: 22.17.1 → False, 24.1.0 → False, 24.2.0 → True, 26.0 →
        ' True.
        If V Is Nothing Then Return False
        If V.Major = 22 Then Return V >= New Version(22, 18, 0)
        If V.Major = 23 Then Return False
        If V.Major = 24 Then Return V >= New Version(24, 2, 0)
        Return V.Major >= 25
    End Function

    Private Sub NoOpImpl()
    End Sub
    ''' <summary>
    ''' Shared callback that StartProgressHeartbeat returns when no loader is given, so callers can
    ''' invoke the result unconditionally.
    ''' </summary>
    Private ReadOnly NoOpAction As Action = AddressOf NoOpImpl

    '探测只是排序参考，不用于安装决策
    Private ReadOnly RegistryProbeLock As New Object()
    Private RegistryProbeKey As String = ""
    Private RegistryProbeUntil As DateTime
    Private RegistryProbeResult As List(Of String)
    ''' <summary>
    ''' Setting 1 gives the official registry only and 2 gives the mirror only. Any other value,
    ''' including 0 or a failed read, gives both with the official one first. A single candidate
    ''' means no latency probing.
    ''' </summary>
    Public Function NpmRegistryCandidates() As List(Of String)
        Dim Setting As Integer = 0
        Try
            Setting = Settings.Get(Of Integer)("DshNpmRegistry")
        Catch ex As Exception
            Logger.Warn(ex, "[Harness] 读取 dsh 下载源设置失败，按「自动」处理", LogBehavior.ToastIfDebug)
        End Try
        Select Case Setting
            Case 1 : Return New List(Of String) From {NpmOfficialRegistry}
            Case 2 : Return New List(Of String) From {NpmMirrorRegistry}
            Case Else : Return New List(Of String) From {NpmOfficialRegistry, NpmMirrorRegistry}
        End Select
    End Function
    Public Function NpmCommonArgs(Registry As String) As String
        '--prefer-online + --loglevel=error：命令行覆盖项目 .npmrc 中的相应设置，
        '强制刷新元数据、关闭审计、资助提示和高频警告
        Return $"--registry {Registry} --prefer-online --no-audit --no-fund --loglevel=error"
    End Function

    Public Function NpmEnvPrefix() As String
        ' Ends with a space so it can sit directly before the npm command as a shell environment
        ' assignment, for example "NODE_OPTIONS=--max-old-space-size=8192 npm install …".
        Return $"NODE_OPTIONS=--max-old-space-size={NpmMaxOldSpaceMb} "
    End Function

    Public Function NpmTarballUrl(Registry As String, NpmVersion As String) As String
        ' The version is normalized first, so an invalid value throws ArgumentException before any
        ' URL is built. A trailing slash on the registry is removed to avoid "//".
        NpmVersion = NormalizeDshPackageVersion(NpmVersion)
        '按下载源拼出 dsh 精确版本的主包 tarball 地址，直接安装该 tarball
        Return $"{Registry.TrimEnd("/"c)}/@deepseek-ai/dsh/-/dsh-{NpmVersion}.tgz"
    End Function

    ''' <summary>
    ''' Trims whitespace and leading 'v' characters, then requires a full semantic version with
    ''' optional pre-release and build parts. The pattern accepts any pre-release identifier, so a
    ''' separate check rejects all-digit identifiers with a leading zero. Examples: " v1.2.3+b.5" →
    ''' "1.2.3+b.5"; "1.2.3-rc.01", "1.2", empty and Nothing throw.
    ''' </summary>
    Public Function NormalizeDshPackageVersion(Value As String) As String
        Dim NormalizedValue = If(Value, "").Trim().TrimStart("v"c)
        If Not Regex.IsMatch(NormalizedValue, "^(0|[1-9]\d*)\.(0|[1-9]\d*)\.(0|[1-9]\d*)(-[0-9A-Za-z-]+(\.[0-9A-Za-z-]+)*)?(\+[0-9A-Za-z-]+(\.[0-9A-Za-z-]+)*)?$") Then Throw New ArgumentException("无效的 dsh 精确版本号：" & Value)
        Dim VPart = NormalizedValue.Split("+"c)(0)
        Dim PreReleaseIndex = VPart.IndexOf("-"c)
        If PreReleaseIndex >= 0 Then
            For Each Numeric In VPart.Substring(PreReleaseIndex + 1).Split("."c)
                If Regex.IsMatch(Numeric, "^0\d+$") Then Throw New ArgumentException("预发布版本的数字标识不能带前导零。")
            Next
        End If
        Return NormalizedValue
    End Function
    ''' <summary>
    ''' Orders versions by semantic-version precedence, ignoring build metadata, and returns
    ''' negative, zero or positive like CompareTo. Numeric parts are compared by length first and
    ''' then ordinally, which works because leading zeros were already rejected: "10" vs "9" has
    ''' length 2 &gt; 1, so the result is positive.
    ''' </summary>
    Public Function CompareDshPackageVersions(Left As String, Right As String) As Integer
        Dim L As String = NormalizeDshPackageVersion(Left).Split("+"c)(0)
        Dim R As String = NormalizeDshPackageVersion(Right).Split("+"c)(0)
        Dim LParts = L.Split("-"c)(0).Split("."c)
        Dim RParts = R.Split("-"c)(0).Split("."c)
        Dim CompareNumeric As Func(Of String, String, Integer) = Function(x, y) If(x.Length = y.Length, String.CompareOrdinal(x, y), x.Length.CompareTo(y.Length))
        For I As Integer = 0 To 2
            Dim Result = CompareNumeric.Invoke(LParts(I), RParts(I))
            If Result <> 0 Then Return Result
        Next
        Dim LPre = L.IndexOf("-"c), RPre = R.IndexOf("-"c)
        ' A release ranks above any pre-release with the same core: "1.0.0" vs "1.0.0-rc.1"
        ' compares 1 with 0 and returns positive. Two releases give 0.
        If LPre < 0 OrElse RPre < 0 Then Return (If(LPre < 0, 1, 0)).CompareTo(If(RPre < 0, 1, 0))
        Dim LIdents = L.Substring(LPre + 1).Split("."c), RIdents = R.Substring(RPre + 1).Split("."c)
        For I As Integer = 0 To Math.Min(LIdents.Length, RIdents.Length) - 1
            Dim LNumber = Regex.IsMatch(LIdents(I), "^\d+$"), RNumber = Regex.IsMatch(RIdents(I), "^\d+$")
            ' For each identifier: two numeric ones compare numerically, a numeric one ranks below
            ' an alphanumeric one ("1" < "alpha"), and two alphanumeric ones compare in ordinal
            ' string order.
            Dim Result = If(LNumber AndAlso RNumber, CompareNumeric.Invoke(LIdents(I), RIdents(I)), If(LNumber <> RNumber, If(LNumber, -1, 1), String.CompareOrdinal(LIdents(I), RIdents(I))))
            If Result <> 0 Then Return Result
        Next
        ' When all shared identifiers are equal the longer list ranks higher, so "1.0.0-rc" <
        ' "1.0.0-rc.1".
        Return LIdents.Length.CompareTo(RIdents.Length)
    End Function
    Public Function DshInstallFailure(Manager As String, Registry As String, ExitCode As Integer, Output As String, ErrorOutput As String, Optional Validation As String = "") As String
        ' Puts stderr before stdout and trims the result. A placeholder is used when both are
        ' empty, and a validation message, if any, is appended on its own line.
        Dim Details = (ErrorOutput & vbLf & Output).Trim()
        If Details = "" Then Details = "进程未返回错误输出。"
        If Validation <> "" Then Details &= vbLf & Validation
        Return $"{Manager} 安装失败（源 {Registry}，退出码 {ExitCode}）：" & vbLf & Details
    End Function
    ''' <summary>
    ''' Runs an install script in the distro as its own process group and returns RunWinCapture's
    ''' (exit code, output, error) tuple. The wrapper prints its PID as a marker and closes stdin so
    ''' the installer cannot wait for input. Cleanup kills that group by PID after checking environ
    ''' for this call's random DSHL_INSTALL_ID. It is passed to RunWinCapture and also runs in
    ''' Finally.
    ''' </summary>
    Public Function RunDshInstallWsl(Distro As String, Script As String, TimeoutMs As Integer, Cancellation As Threading.CancellationToken, Optional OnOutput As Action(Of String) = Nothing) As (Integer, String, String)
        Dim Pid As Integer, Id = Guid.NewGuid().ToString("N")
        ' $$ is the bash PID, which setsid makes a process-group leader. exec </dev/null redirects
        ' the shell's stdin for the rest of the script.
        Dim Wrapped = "printf '__DSHL_INSTALL_PID__=%s\n' ""$$""; exec </dev/null; " & Script
        Dim Arguments = $"-d {QuoteWindowsArgument(Distro)} --exec env DSHL_INSTALL_ID={Id} setsid --wait bash -lc {QuoteWindowsArgument(Wrapped)}"
        Dim Cleanup As Action = Sub()
                                    ' Until the marker has been read, Pid is 0 and cleanup does
                                    ' nothing. After a normal exit the environ check fails, so
                                    ' nothing is signalled.
                                    If Pid <= 1 Then Return
                                    Dim CleanupScript = $"if grep -zqx 'DSHL_INSTALL_ID={Id}' /proc/{Pid}/environ 2>/dev/null; then kill -TERM -- -{Pid}; sleep 1; if grep -zqx 'DSHL_INSTALL_ID={Id}' /proc/{Pid}/environ 2>/dev/null; then kill -KILL -- -{Pid}; fi; fi"
                                    RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Distro)} --exec bash -lc {QuoteWindowsArgument(CleanupScript)}", 5000, False, True)
                                End Sub
        Try
            Dim Result = RunWinCapture("wsl.exe", Arguments, TimeoutMs, Nothing, Nothing, Nothing, Cancellation,
                                       Sub(Line)
                                           ' The marker is consumed here and not forwarded to
                                           ' OnOutput, which keeps it away from the progress
                                           ' parser.
                                           If Line.StartsWith("__DSHL_INSTALL_PID__=") Then
                                               Integer.TryParse(Line.Substring("__DSHL_INSTALL_PID__=".Length), Pid)
                                           ElseIf OnOutput IsNot Nothing Then
                                               OnOutput(Line)
                                           End If
                                       End Sub, Cleanup)
            ' The marker is also removed from the captured stdout, so failure messages and
            ' ParseIgnoredBuilds do not see it.
            Result.Item2 = Regex.Replace(Result.Item2, "(?m)^__DSHL_INSTALL_PID__=\d+\r?\n?", "")
            Return Result
        Finally
            Cleanup.Invoke()
        End Try
    End Function

    Public Function OrderedNpmRegistriesByLatency() As List(Of String)
        Dim Candidates = NpmRegistryCandidates()
        ' With one candidate nothing is probed. Otherwise a cached order for the same candidate
        ' list is reused for five minutes, returned as a copy so callers cannot alter the cache.
        ' Without a valid cache all registries are probed in parallel with a /-/ping request
        ' (5-second timeout) and sorted by elapsed milliseconds. Example: official 320 ms, mirror
        ' failed → official, mirror.
        If Candidates.Count <= 1 Then Return Candidates
        '仅缓存排序，不改变安装决策
        Dim SetSignature = String.Join(vbLf, Candidates)
        SyncLock RegistryProbeLock
            If RegistryProbeResult IsNot Nothing AndAlso RegistryProbeKey = SetSignature AndAlso DateTime.UtcNow < RegistryProbeUntil Then Return New List(Of String)(RegistryProbeResult)
        End SyncLock
        '并行探测全部候选，按响应耗时排序
        Dim Probes = Candidates.Select(Function(R) Task.Run(Function() As (String, Long)
                                                                Dim Watch = Stopwatch.StartNew()
                                                                Try
                                                                    '仅极小探测，不下载整包
                                                                    NetRequestByClient($"{R.TrimEnd("/"c)}/-/ping", Nothing, Nothing, Nothing, "*/*", 5000)
                                                                    Return (R, Watch.ElapsedMilliseconds)
                                                                Catch
                                                                    ' Long.MaxValue sorts failed registries after any
                                                                    ' that answered. OrderBy is stable, so several
                                                                    ' failures keep their candidate order.
                                                                    Return (R, Long.MaxValue)
                                                                End Try
                                                            End Function)).ToArray()
        ' Waits for every probe. Each probe catches its own exceptions, so a failed request does
        ' not make WaitAll throw.
        Task.WaitAll(Probes)
        Dim Result = Probes.Select(Function(P) P.Result).OrderBy(Function(P) P.Item2).Select(Function(P) P.Item1).ToList()
        SyncLock RegistryProbeLock
            RegistryProbeKey = SetSignature
            RegistryProbeUntil = DateTime.UtcNow.AddMinutes(5)
            RegistryProbeResult = New List(Of String)(Result)
        End SyncLock
        Return Result
    End Function

    '安装期间显示不确定进度，返回的回调在安装命令结束后切换到校验阶段
    Public Function StartProgressHeartbeat(Loader As LoaderBase, FromProgress As Double, ToProgress As Double, ExpectedMs As Integer) As Action
        ' Puts the loader into indeterminate progress with a dependency-resolution note. The
        ' returned callback keeps it indeterminate but switches the note to verification. Callers
        ' invoke it in Finally once the install command returns.
        If Loader Is Nothing Then Return NoOpAction
        Loader.ProgressIndeterminate = True
        Loader.ProgressDetail = "正在解析依赖，等待包管理器报告进度"
        '不做人为推进，进度由 pnpm/npm 的输出报告驱动
        Return Sub()
                   Loader.ProgressIndeterminate = True
                   Loader.ProgressDetail = "正在校验安装结果"
               End Sub
    End Function

    Public Function ParseIgnoredBuilds(Output As String) As List(Of String)
        Dim Result As New List(Of String)
        If String.IsNullOrWhiteSpace(Output) Then Return Result
        Dim Collecting As New Text.StringBuilder()
        For Each Line In Output.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim Start = Line.IndexOf("Ignored build scripts:", StringComparison.OrdinalIgnoreCase)
            If Start >= 0 Then
                ' Text after the marker on the same line starts the fragment. A second marker line
                ' before any help: line appends to the same fragment.
                Collecting.Append(Line.Substring(Start + "Ignored build scripts:".Length))
            ElseIf Collecting.Length <> 0 Then
                Dim Trimmed = Line.Trim()
                If Trimmed.StartsWith("help:", StringComparison.OrdinalIgnoreCase) Then
                    CollectIgnoredBuildNames(Collecting.ToString(), Result)
                    Collecting.Clear()
                Else : Collecting.Append(Trimmed)
                End If
            End If
        Next
        ' Handles a list that runs to the end of the output without a help: line.
        If Collecting.Length > 0 Then CollectIgnoredBuildNames(Collecting.ToString(), Result)
        Return Result
    End Function

    ''' <summary>
    ''' Each comma-separated item is trimmed, loses a trailing period, and loses a version suffix
    ''' after its last '@'; an '@' at index 0 is a scope and is kept. Names that fail the
    ''' package-name pattern or are already present are skipped, so duplicates across fragments are
    ''' added once.
    ''' </summary>
    Private Sub CollectIgnoredBuildNames(Fragment As String, Into As List(Of String))
        For Each Raw In Fragment.Split(","c)
            Dim Name = Raw.Trim().TrimEnd("."c)
            Dim VersionIndex = Name.LastIndexOf("@"c)
            If VersionIndex > 0 Then Name = Name.Substring(0, VersionIndex)
            If Name <> "" AndAlso Regex.IsMatch(Name, "^@?[A-Za-z0-9][A-Za-z0-9._/-]*$") AndAlso Not Into.Contains(Name) Then
                Into.Add(Name)
            End If
        Next
    End Sub

    '通过 WSL 安装 dsh 版本到版本库，pnpm 优先，失败后回退 npm
    Public Sub InstallDshVersionWsl(DistroName As String, DirName As String, NpmVersion As String, Loader As LoaderBase)
        ' Validates the directory name and version, then holds the install gate for
        ' "wsl|distro|dir" for the whole run, so a second install or repair of that directory
        ' fails fast. Registries are tried with pnpm in latency order, and the first that installs
        ' and validates returns. Only when every pnpm attempt fails is npm used, and its result
        ' must pass the same validation or an exception gives the reason.
        Dim ValidationFailure = ValidateInstanceName(DirName)
        If ValidationFailure <> "" Then Throw New ArgumentException(ValidationFailure)
        NpmVersion = NormalizeDshPackageVersion(NpmVersion)
        Using BeginDshInstall($"wsl|{DistroName}|{DirName}")
            Dim Cancellation As Threading.CancellationToken = Loader.CreateCancellationToken()
            Cancellation.ThrowIfCancellationRequested()
            '优先 pnpm
            Dim Ordered = OrderedNpmRegistriesByLatency()
            Dim LastPnpmFailure As String = ""
            For Each Registry In Ordered
                Dim Tarball = NpmTarballUrl(Registry, NpmVersion)
                ' $HOME stays outside the quotes so bash expands it, while the directory name is
                ' single-quoted, for example "$HOME"/.dsh-versions/'my dir'.
                Dim TargetDir = """$HOME""/.dsh-versions/" & QuoteBashArgument(DirName)
                Dim Prefix = "export PATH=$HOME/.local/bin:$HOME/.local/share/pnpm:$PATH && "
                ' --prefer-offline=false and --offline=false make pnpm contact the registry. 2>&1
                ' merges stderr into the captured output that ParseIgnoredBuilds scans.
                Dim PnpmScript = $"set -o pipefail; mkdir -p {TargetDir} && cd {TargetDir} && {Prefix} pnpm add --prefer-offline=false --offline=false --registry {Registry} {Tarball} 2>&1"
                Logger.Warn($"[Harness] pnpm 安装 dsh {NpmVersion}（源 {Registry}）", LogBehavior.ToastIfDebug)
                Dim Heartbeat = StartProgressHeartbeat(Loader, 0.05, 0.85, 240000)
                Dim Result As (Integer, String, String)
                Try
                    Result = RunDshInstallWsl(DistroName, PnpmScript, 900000, Loader.CreateCancellationToken, PnpmProgressReceiver(Loader))
                Finally
                    Heartbeat.Invoke()
                End Try
                '依赖的构建脚本被 pnpm 忽略时，显式允许这些包的构建后重试
                Dim IgnoredBuilds = ParseIgnoredBuilds(Result.Item2 & vbLf & Result.Item3)
                If IgnoredBuilds.Any() Then
                    ' Adds one single-quoted --allow-build=<name> per package. The retry runs in
                    ' the directory the first attempt already created.
                    Dim Allowed = String.Join(" ", IgnoredBuilds.Select(Function(Name) $"--allow-build={QuoteBashArgument(Name)}").ToArray())
                    Logger.Warn($"[Harness] 需要允许构建脚本：{IgnoredBuilds.Join("、")}", LogBehavior.ToastIfDebug)
                    Dim RetryScript = $"set -o pipefail; cd {TargetDir} && {Prefix} pnpm add --prefer-offline=false --offline=false --registry {Registry} {Allowed} {Tarball} 2>&1"
                    Result = RunDshInstallWsl(DistroName, RetryScript, 900000, Loader.CreateCancellationToken, PnpmProgressReceiver(Loader))
                End If
                ' Validation runs only after a zero exit. A failed command leaves Failure empty,
                ' and the command output is reported instead.
                Dim Failure = If(Result.Item1 = 0, ValidateDshInstallWsl(DistroName, DirName, NpmVersion), "")
                If Result.Item1 = 0 AndAlso Failure = "" Then
                    ' Cancellation is checked again after success, so a cancel during validation
                    ' still aborts the loader even though the files are in place.
                    Cancellation = Loader.CreateCancellationToken()
                    Cancellation.ThrowIfCancellationRequested()
                    Logger.Warn($"[Harness] 版本库安装完成（pnpm，源 {Registry}）", LogBehavior.ToastIfDebug)
                    Return
                End If
                LastPnpmFailure = DshInstallFailure("pnpm", Registry, Result.Item1, Result.Item2, Result.Item3, Failure)
                Logger.Warn($"[Harness] {LastPnpmFailure}", LogBehavior.ToastIfDebug)
                ' No hint after the last registry, because the npm fallback follows.
                If Registry <> Ordered.Last() Then Hint("当前下载源未能装好，自动换下一个源重试……", HintType.Red, True)
            Next
            '只有 pnpm 安装/校验全部未成功才回退到 npm
            Logger.Warn("[Harness] pnpm 安装未成功，回退 npm 安装", LogBehavior.ToastIfDebug)
            ' Inside this interpolated string "{{0}}" becomes a literal "{0}", which
            ' RunNpmInstallWsl replaces with the registry's npm arguments. The Target parameter
            ' receives the tarball URL.
            RunNpmInstallWsl(DistroName, Function(Target) $"mkdir -p ""$HOME""/.dsh-versions/{QuoteBashArgument(DirName)} && {NpmEnvPrefix()}npm install --prefix ""$HOME""/.dsh-versions/{QuoteBashArgument(DirName)} {Target} {{0}}", Loader, 900000, NpmVersion)
            Dim F = ValidateDshInstallWsl(DistroName, DirName, NpmVersion)
            If F <> "" Then Throw New Exception(F)
            Cancellation = Loader.CreateCancellationToken()
            Cancellation.ThrowIfCancellationRequested()
        End Using
    End Sub

    '依次尝试可用下载源（按探测延迟排序）用 npm 安装；ScriptBuilder 生成的脚本中 {0} 会被替换为 npm 通用参数
    Public Sub RunNpmInstallWsl(DistroName As String, ScriptBuilder As Func(Of String, String), Loader As LoaderBase, TimeoutPerTryMs As Integer, Optional NpmVersion As String = "")
        ' Builds each registry's script from the tarball URL of NpmVersion. A valid exact version
        ' is therefore required even though the parameter is optional, because NpmTarballUrl
        ' throws on an empty value. Returns on the first zero exit without validating; callers
        ' validate. If every registry fails, it throws with the last failure text.
        Dim Ordered = OrderedNpmRegistriesByLatency()
        Dim LastFailure = ""
        For I As Integer = 0 To Ordered.Count - 1
            Dim Registry = Ordered(I)
            ' Example: registry R and version 0.1.7 give a Target ending in "/-/dsh-0.1.7.tgz",
            ' and "{0}" becomes "--registry R --prefer-online --no-audit --no-fund
            ' --loglevel=error".
            Dim Script = ScriptBuilder(NpmTarballUrl(Registry, NpmVersion)).Replace("{0}", NpmCommonArgs(Registry))
            Logger.Warn($"[Harness] 执行 npm 安装（源 {Registry}，最多 {TimeoutPerTryMs \ 1000} 秒）：{Script}", LogBehavior.ToastIfDebug)
            '安装期间显示不确定进度，并追踪下载缓存的增长
            Dim Heartbeat = StartProgressHeartbeat(Loader, 0.05, 0.85, TimeoutPerTryMs)
            ResetExternalNetActivity()
            Dim Result As (Integer, String, String)
            Dim StopTracker = StartCacheGrowthTracker(False, DistroName)
            Try
                Result = RunDshInstallWsl(DistroName, Script, TimeoutPerTryMs, Loader.CreateCancellationToken,
                                          PnpmProgressReceiver(Loader))
            Finally
                '无论成败都停止缓存追踪和心跳
                StopTracker.Invoke() : Heartbeat.Invoke()
            End Try
            If Result.Item1 = 0 Then Return
            LastFailure = DshInstallFailure("npm", Registry, Result.Item1, Result.Item2, Result.Item3)
            Logger.Warn($"[Harness] {LastFailure}", LogBehavior.ToastIfDebug)
            If I < Ordered.Count - 1 Then Hint("当前下载源较慢，自动切换镜像重试……", HintType.Red, True)
        Next
        Throw New Exception("安装 dsh 失败。" & vbCrLf & LastFailure)
    End Sub

    '把 dsh 发布标签转为 npm 版本号
    Public Function HarnessTagToNpmVersion(Tag As String) As String
        ' Strips "dsh-v", "dsh-" or "v", ignoring case, in that order so "dsh-v0.1.7" loses its
        ' whole prefix. "dsh-v0.1.7", "dsh-0.1.7" and "v0.1.7" all give "0.1.7". Other text is
        ' returned trimmed and unvalidated.
        Dim T = If(Tag, "").Trim()
        If T.StartsWith("dsh-v", StringComparison.OrdinalIgnoreCase) Then Return T.Substring(5)
        If T.StartsWith("dsh-", StringComparison.OrdinalIgnoreCase) Then Return T.Substring(4)
        If T.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then Return T.Substring(1)
        Return T
    End Function

    '安装 dsh 版本，成功后启动
    Public Function CreateHarnessInstallAndStartLoader(Release As ModPluginCommunity.HarnessRelease, Optional InstanceName As String = "") As LoaderCombo(Of Integer)
        ' Chains three tasks. The first installs into the selected distro's version library and
        ' selects the new entry. The second refreshes and verifies the WSL environment, and the
        ' third launches on the UI thread. Weights 8, 1 and 1 let the install dominate the
        ' combined progress. The instance name defaults to the npm version.
        Dim NpmVersion = HarnessTagToNpmVersion(Release.TagName)
        Dim Name = If(String.IsNullOrWhiteSpace(InstanceName), NpmVersion, InstanceName.Trim())
        Dim Install As New LoaderTask(Of Integer, Integer)($"安装 dsh {NpmVersion}",
            Sub(Loader)
                Dim D = SelectedDistro
                If D Is Nothing Then Throw New Exception("没有可用的 WSL 发行版。")
                InstallDshVersionWsl(D.Name, Name, NpmVersion, Loader)
                Logger.Warn($"在 {D.Name} 的版本库中装好 dsh {NpmVersion}（实例「{Name}」）", LogBehavior.ToastIfDebug)
                '选中新建的版本条目
                SelectNewInstanceEntry(Name)
                ' Records the installed npm version as the base version of entry "ver:<name>".
                SaveEntryBaseVer("ver:" & Name, NpmVersion)
                Loader.Progress = 1
            End Sub) With {.ProgressWeight = 8}
        Dim Verify As New LoaderTask(Of Integer, Integer)("校验运行环境",
            Sub(Loader)
                RefreshWslEnvironment()
                If WslStatus <> WslStates.Ready Then Throw New Exception("安装完成但环境校验未通过，请查看日志。")
                Loader.Progress = 1
            End Sub) With {.ProgressWeight = 1}
        Dim Launch As New LoaderTask(Of Integer, Integer)("启动 Harness Web",
            Sub(Loader)
                Dim D = SelectedDistro
                ' RunInUiWait runs HarnessLaunchStart on the UI thread, where it may show dialogs,
                ' and blocks this task until it returns. A False result is not treated as a
                ' failure.
                RunInUiWait(Sub() HarnessLaunchStart(New HarnessLaunchOptions() With {.DistroName = D.Name, .Profile = CurrentDshProfile(), .Port = ResolveHarnessPort(CurrentDshProfile()), .DshExecutable = DshExecutableFor(Name)}))
                Loader.Progress = 1
            End Sub) With {.ProgressWeight = 1}
        Return New LoaderCombo(Of Integer)($"安装并启动 dsh {NpmVersion}", {Install, Verify, Launch}) With {.Show = True}
    End Function

    '向导启动实例（用户在镜像页选版本安装并启动 dsh）
    Public Sub HarnessInstallAndStart(Release As ModPluginCommunity.HarnessRelease)
        ' Needs a selected distro with a supported Node version; otherwise it offers WSL
        ' installation and stops. The instance name must be non-blank, pass ValidateInstanceName,
        ' and not match an installed version directory ignoring case. The combined loader then
        ' starts and is added to the taskbar.
        If Release Is Nothing Then Return
        Dim D = SelectedDistro
        If D Is Nothing OrElse Not D.IsNodeVersionOk Then
            If MyMsgBox($"尚未检测到可用的 WSL 运行环境（需要 {DshNodeRequirementText}）。先自动安装环境，完成后回到这里再选版本启动。", "WSL 环境", "一键安装环境", "取消") = 1 Then WslInstallStart()
            Return
        End If
        Dim V = HarnessTagToNpmVersion(Release.TagName)
        '区分实例
        Dim Name = MyMsgBoxInput("新建版本实例", $"将在 {D.Name} 中把 dsh {V} 安装为一个新实例。" & vbCrLf &
                                 "同一个版本可以装多次，名字不同即可；每个实例有自己独立的一套插件。", V, Nothing, "实例名称", "安装", "取消")
        If String.IsNullOrWhiteSpace(Name) Then Return
        Name = Name.Trim()
        Dim BadName = ValidateInstanceName(Name)
        If BadName <> "" Then Hint(BadName, HintType.Red, True) : Return
        If D.InstalledDshVersions.Any(Function(Installed) Installed.Equals(Name, StringComparison.OrdinalIgnoreCase)) Then
            Hint($"已存在名为「{Name}」的实例，换个名字吧。", HintType.Red, True)
            Return
        End If
        Dim Loader = CreateHarnessInstallAndStartLoader(Release, Name)
        Loader.Start(0, True)
        LoaderTaskbarAdd(Loader)
        FrmMain.BtnExtraDownload.ShowRefresh()
        Hint($"已开始安装并启动 dsh {V}（实例「{Name}」）……", HintType.Blue, True)
    End Sub
    '启动加载器是单例：已有实例正在启动时拒绝重启并提示用户，不在内部排队
    'RestartPending 防止同一实例被重复发起重启
    Private ReadOnly RestartPending As New HashSet(Of HarnessWatcher)
    ''' <summary>
    ''' Restarts on a new thread. Add returns False when a restart for this watcher is already
    ''' pending, and the call then does nothing. Before the old instance is stopped, the watcher
    ''' must be live, the loader idle, and the current runtime (and distro for WSL) must match the
    ''' watcher's. Failures are logged with a toast, and the pending mark is always cleared.
    ''' </summary>
    Public Sub RestartHarnessInstance(Watcher As HarnessWatcher, Optional ConnectLauncher As Boolean = False)
        If Watcher Is Nothing Then Exit Sub
        SyncLock RestartPending
            If Not RestartPending.Add(Watcher) Then Exit Sub
        End SyncLock
        RunInNewThread(Sub()
                           Try
                               ' Watchers that have already ended or crashed are left alone.
                               If Not (Watcher.State = HarnessState.Running OrElse Watcher.State = HarnessState.Loading) Then Exit Sub
                               If HarnessLaunchLoader.State = LoadState.Loading Then Throw New Exception("另一个实例正在启动，请稍后重试。")
                               If Watcher.Options.UseWindowsRuntime <> IsWinRuntimeMode() OrElse
                                   (Not Watcher.Options.UseWindowsRuntime AndAlso
                                    Watcher.Options.DistroName <> If(SelectedDistro?.Name, "")) Then
                                   Throw New Exception("请先在首页切换到此实例的运行环境，再重启实例。")
                               End If

                               '按实例启动时记录的版本条目重启
                               Dim E = ListDshEntries().FirstOrDefault(Function(x) x.EntryKey = Watcher.Options.SessionEntryKey)
                               ' The entry is looked up by the key captured at launch, not by the
                               ' current selection, so changing the selection does not redirect
                               ' the restart.
                               If E Is Nothing Then Throw New Exception("此实例的版本条目已不存在，无法重启。")

                               ' With ConnectLauncher, the bundled launcher plugin is installed
                               ' into the native dsh of this version and profile before the stop.
                               If ConnectLauncher Then
                                   If Not CanConnectLauncher(Watcher) Then Throw New Exception("此实例当前不满足连接插件的支持条件。")
                                   Dim Dsh = FindWinDsh(Watcher.Options.DshVersionDir)
                                   If Dsh Is Nothing Then Throw New Exception("实例可执行文件未找到。")
                                   InstallBundledLauncherPlugin(New PluginTarget() With {.IsNative = True, .Distro = "windows", .Profile = Watcher.Options.Profile, .Executable = Dsh.CmdPath})
                               End If
                               ' Only launch-defining fields are copied. Guard counters, launcher
                               ' link data and the process token start fresh, and LAN settings are
                               ' recomputed by HarnessLaunchRun. RestartEntry pins the new launch
                               ' to entry E.
                               Dim BaseOptions = Watcher.Options, NewOptions As New HarnessLaunchOptions() With {
                                .Profile = BaseOptions.Profile, .DistroName = BaseOptions.DistroName, .Port = BaseOptions.Port,
                                .ExtraArgs = BaseOptions.ExtraArgs, .InstanceName = Watcher.InstanceName,
                                .DshExecutable = BaseOptions.DshExecutable, .DshVersionDir = BaseOptions.DshVersionDir,
                                .UseWindowsRuntime = BaseOptions.UseWindowsRuntime,
                                .SessionEntryKey = BaseOptions.SessionEntryKey,
                                .RestartEntry = E}
                               ' Checked again right before Kill because the runtime setting can
                               ' change while the plugin install above runs. In that case the old
                               ' instance keeps running.
                               If Watcher.Options.UseWindowsRuntime <> IsWinRuntimeMode() Then Throw New Exception("运行环境已改变，已取消重启；原实例保持运行。")
                               Watcher.Kill()
                               ' Kill swallows its own errors. It sets Canceled or Ended on
                               ' success, so a state that is still live means the stop failed.
                               If Watcher.State = HarnessState.Running OrElse Watcher.State = HarnessState.Loading Then Throw New Exception("旧实例未能停止，已取消重启。")
                               ' HarnessLaunchRun will read RestartEntry here instead of the
                               ' current entry.
                               RunInUi(Sub() HarnessLaunchLoader.Start(NewOptions, True))
                           Catch ex As Exception
                               Logger.Error(ex, "重启 Harness 实例失败", LogBehavior.Toast)
                           Finally
                               SyncLock RestartPending : RestartPending.Remove(Watcher) : End SyncLock
                               RunInUi(Sub() FrmLaunchRight?.RefreshHealth())
                           End Try
                       End Sub, "重启 Harness 实例")
    End Sub
    ''' <summary>
    ''' Holds the pnpm directory gate for this profile across validation and start, and assigns a
    ''' fresh token, entry key and LAN flag. An already live same-profile watcher is returned as
    ''' output instead of starting another. Then it hands off to the native path, or checks distro,
    ''' Node, dsh, port and version tree, aligns the credential file, starts wsl.exe and waits for
    ''' readiness.
    ''' </summary>
    Private Sub HarnessLaunchRun(Loader As LoaderTask(Of HarnessLaunchOptions, HarnessWatcher))
        EnsureHarnessSessionsRestored()
        Dim Options = Loader.Input
        Dim E = If(Options.RestartEntry, CurrentEntry())
        'Harness 启动锁：独占该 DSH_HOME 的 pnpm 目录，覆盖整个启动前验证和启动，防止安装、升级、切换或删除插件时正在启动的实例读到变更中的文件
        Using PnpmGate = AcquirePnpmDirectory(PluginPnpmKey(New PluginTarget() With {.IsNative = IsWinRuntimeMode(), .Distro = If(SelectedDistro?.Name, ""), .Profile = Options.Profile}))
            ' A new token per launch gives even a guard retry or restart that reuses Options its
            ' own DHSL_INSTANCE_ID.
            Options.ProcessToken = Guid.NewGuid().ToString("N")
            Options.SessionEntryKey = If(E?.EntryKey, GetCurrentEntryKey())
            Options.LanAccess = GetEntryLanAccess(Options.SessionEntryKey)
            Options.LanPatchPath = ""
            ' LAN access is rejected for WSL before any service or process is started.
            If Options.LanAccess AndAlso Not IsWinRuntimeMode() Then Throw New Exception("局域网访问目前支持 Windows 原生实例。")
            SyncLock HarnessWatcherList
                Dim Existing = HarnessWatcherList.FirstOrDefault(Function(w) (w.State = HarnessState.Loading OrElse w.State = HarnessState.Running) AndAlso w.Options.Profile = Options.Profile)
                ' Returning inside Using releases the pnpm gate. The caller gets the existing
                ' watcher as if it had just launched.
                If Existing IsNot Nothing Then Loader.Output = Existing : Return
            End SyncLock
            EnsureProfileUsable(Options.Profile)
            ' The runtime is fixed here from the current setting, overriding whatever the caller
            ' passed.
            Options.UseWindowsRuntime = IsWinRuntimeMode()
            'WSL2 在此启动整合包服务，Windows 原生在原生流程中启动
            If Not Options.UseWindowsRuntime Then StartPackServicesForCurrentEntry(E)
            ApplyEntryUpstream(E)
            '按运行方式设置选用 WSL 或 Windows 原生运行时
            If Options.UseWindowsRuntime Then HarnessLaunchRunWindows(Loader) : Return

            HarnessLog($"正在验证 {Options.DistroName} 的 Harness 运行环境……", LogLevel.Info)
            Dim Distro = ResolveDistro(Options)
            If Distro Is Nothing Then Throw New Exception("没有可用的 WSL 发行版。请先在设置中完成 WSL 环境安装。")
            If Not Distro.IsNodeVersionOk Then Throw New Exception($"发行版 {Distro.Name} 中的 Node.js 版本不满足要求（需要 {DshNodeRequirementText}，当前 {If(Distro.HasNode, Distro.NodeVersion.ToString(), "未安装")}）。")
            If Not Distro.HasDsh Then Throw New Exception($"发行版 {Distro.Name} 中未安装 DeepSeek Harness，请先在设置中一键安装。")
            Options.DistroName = Distro.Name
            If Options.Port > 0 Then
                ' With the filter "sport = :<port>", ss prints only a listener on that port, and
                ' -H drops the header. Any non-empty output with a zero exit means the port is
                ' taken inside the distro.
                Dim Occupied = RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Distro.Name)} --exec ss -H -ltn {QuoteWindowsArgument($"sport = :{Options.Port}")}", 10000, False, True)
                If Occupied.Item1 = 0 AndAlso Not String.IsNullOrWhiteSpace(Occupied.Item2) Then Throw New Exception($"端口 {Options.Port} 已被占用，可能有此前启动的 dsh 仍在运行。请先停止旧实例，或在启动设置中更换端口后重试。")
            End If
            If String.IsNullOrWhiteSpace(Options.DshExecutable) Then
                ' A blank executable falls back to the distro's current version in the version
                ' library, or to a global dsh when the library is empty.
                Options.DshExecutable = If(Distro.InstalledDshVersions.Count > 0, DshExecutableFor(Distro.DshVersion), "dsh")
            End If
            EnsureDshTreeIntactWsl(Distro, Options.DshExecutable, Loader)

            Dim WinInner = ""  '版本目录在 Windows 侧的访问路径（\\wsl.localhost\...）
            ' Example: "~/.dsh-versions/0.1.7/node_modules/.bin/dsh" captures "0.1.7". That gives
            ' \\wsl.localhost\<distro><home with backslashes>\.dsh-versions\0.1.7 for reading the
            ' credential parser from Windows. A global dsh leaves WinInner empty.
            Dim Match = Regex.Match(Options.DshExecutable, "[.]dsh-versions/([^/]+)/")
            If Match.Success Then
                WinInner = "\\wsl.localhost\" & Distro.Name &
                    WslHomeBase(Distro.Name).Replace("/", "\") &
                    "\.dsh-versions\" & Match.Groups(1).Value
            End If
            ' The target layout version comes from the entry's version dir when known, otherwise
            ' from the distro's current dsh version.
            EnsureCredentialsLayoutForDsh(Path.Combine(DshHomeForProfileAccess(Options.Profile, Distro.Name), ".credentials.yaml"),
                                    If(E?.DshVersionDir, Distro.DshVersion), AddressOf HarnessLog,
                                    ReadCredentialsParserSource(WinInner))

            If String.IsNullOrWhiteSpace(Options.InstanceName) Then
                ' Example: launching profile "work" while the list holds one watcher gives "work
                ' #2". The count includes finished watchers still in the list.
                Options.InstanceName = $"{Options.Profile} #{HarnessWatcherList.Count + 1}"
            End If

            Dim Command = BuildDshCommandLine(Options)
            HarnessLog($"启动命令：wsl -d {Distro.Name} -- {Command}", LogLevel.Info)

            Dim Psi As New ProcessStartInfo With {
                .FileName = "wsl.exe",
                .Arguments = BuildHarnessWslArguments(Options),
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True,
                .StandardOutputEncoding = Encoding.UTF8,
                .StandardErrorEncoding = Encoding.UTF8
            }
            ' The record carries the token, options, entry, distro (empty for native), profile,
            ' port and service fragment. It goes to StartPersistentHarnessProcess with the start
            ' info, and the watcher keeps it current through SaveSession.
            Dim Session As New HarnessSessionRecord With {
                .Token = Options.ProcessToken,
                .Options = Options,
                .EntryKey = Options.SessionEntryKey,
                .Distro = If(Options.UseWindowsRuntime, "", Options.DistroName),
                .Profile = Options.Profile,
                .Port = Options.Port,
                .WebFragment = ServicePortFragmentForEntry(E)}
            Dim ProcessObject = StartPersistentHarnessProcess(Psi, Session)
            HarnessLog($"Harness 进程已启动，PID {ProcessObject.Id}", LogLevel.Info)
            ' The fragment is also set on the watcher, so the ready URL built in ProcessLog
            ' includes it.
            Dim Watcher As New HarnessWatcher(ProcessObject, Options, Session) With {.WebUrlFragment = ServicePortFragmentForEntry(E)}
            SyncLock HarnessWatcherList
                HarnessWatcherList.Add(Watcher)
            End SyncLock
            HarnessStateChanged()
            ' Throws on crash, cancel, timeout or an early Web exit. The exception fails the
            ' loader, which opens the HarnessLaunchState dialog, and Output is not set.
            Watcher.WaitForReady(Loader)
            Loader.Output = Watcher
        End Using
    End Sub

    ''' <summary>
    ''' 当前是否使用 Windows 原生运行。
    ''' </summary>
    Public Function IsWinRuntimeMode() As Boolean
        ' Only the setting "windows", in any case, selects native mode; a missing or different
        ' value means WSL.
        Return String.Equals(Settings.Get(Of String)("HarnessRuntimeMode"), "windows", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub EnsureProfileUsable(Profile As String)
        ' Blank profiles pass. A reserved name stops the launch before anything starts; the only
        ' one currently is "desktop", compared ignoring case and surrounding spaces.
        If String.IsNullOrWhiteSpace(Profile) Then Return
        If DshReservedProfiles.Contains(Profile.Trim(), StringComparer.OrdinalIgnoreCase) Then
            Throw New Exception($"profile「{Profile.Trim()}」是 dsh 的保留名，仅供官方 Electron 桌面客户端使用，命令行启动会被 dsh 直接拒绝。" & vbCrLf &
                                "请在「版本管理」里换用其他版本或环境；若该环境是手工建的，可先退出启动器，再把 profiles 目录下对应文件夹改名。")
        End If
    End Sub

    'dsh 保留给官方桌面客户端的 profile 名，命令行启动会被拒绝
    Private ReadOnly DshReservedProfiles As String() = {"desktop"}

    '整合包的 profile 由所选版本条目自动决定；其他情况使用全局记住的 profile
    Public Function CurrentDshProfile() As String
        ' Checks in order: the current entry's profile, HarnessLastProfile, PluginTargetProfile,
        ' then "web". The result is trimmed.
        Dim EntryProfile = CurrentEntryProfile()
        If Not String.IsNullOrWhiteSpace(EntryProfile) Then Return EntryProfile.Trim()
        Dim P As String = Settings.Get(Of String)("HarnessLastProfile")
        If String.IsNullOrWhiteSpace(P) Then P = Settings.Get(Of String)("PluginTargetProfile")
        If String.IsNullOrWhiteSpace(P) Then P = "web"
        Return P.Trim()
    End Function
    Public Sub SetCurrentDshProfile(Name As String)
        ' Writes the same trimmed name to both settings that CurrentDshProfile falls back to,
        ' mapping blank to "web".
        Dim P = If(Name, "").Trim()
        If P = "" Then P = "web"
        Settings.Set("HarnessLastProfile", P)
        Settings.Set("PluginTargetProfile", P)
    End Sub

    ''' <summary>
    ''' Native counterpart of the WSL path, run inside HarnessLaunchRun's pnpm gate. It starts pack
    ''' services, checks Node and dsh, aligns the credential layout and repairs the version tree. It
    ''' then checks the port, writes the optional LAN patch and prepares the orb without failing on
    ''' errors. Finally it starts cmd.exe with runtime, pack, launcher-link and service-port
    ''' variables, and ends like the WSL path.
    ''' </summary>
    Private Sub HarnessLaunchRunWindows(Loader As LoaderTask(Of HarnessLaunchOptions, HarnessWatcher))
        Dim Options = Loader.Input
        Dim E = If(Options.RestartEntry, CurrentEntry())

        '整合包的服务必须先于 dsh 启动并保持运行，随后的 dsh start 才能发现端口。
        StartPackServicesForCurrentEntry(E)

        HarnessLog("正在验证 Windows 原生运行环境……", LogLevel.Info)
        Dim Node = FindWinNode()
        If Node Is Nothing OrElse Not Node.VersionOk Then
            Throw New Exception($"未找到可用的 Windows 原生 Node.js（需要 {DshNodeRequirementText}）。请到「设置 → 启动」点「补全 / 修复 Windows 原生环境」，或把运行方式切回 WSL2。")
        End If
        Dim Dsh = FindWinDsh(Options.DshVersionDir)
        If Dsh Is Nothing Then
            Throw New Exception("Windows 原生环境未安装 DeepSeek Harness。请到「下载 → 镜像版本」页，在下方「官方发布版本」列表点某个版本的安装按钮。")
        End If
        '按当前 dsh 版本的凭据解析器能力对齐凭据文件布局
        EnsureCredentialsLayoutForDsh(Path.Combine(DshHomeForProcess(Options.Profile), ".credentials.yaml"),
                                ReadWinDshTreeVersion(Dsh.PrefixDir), AddressOf HarnessLog,
                                ReadCredentialsParserSource(Dsh.PrefixDir))
        ' A tree missing core packages is repaired in place only when its version can be read. A
        ' repair that fails or cannot run leaves Missing non-empty, which aborts the launch.
        Dim Missing = GetDshTreeMissingWin(Dsh.PrefixDir)
        If Missing.Count > 0 Then        '版本树不完整，先原地补齐
            HarnessLog($"dsh 版本树缺少 {Missing.Count} 个核心插件包（{String.Join("、", Missing.Take(5))}），正在自动修复……", LogLevel.Info)
            Dim Ver = ReadWinDshTreeVersion(Dsh.PrefixDir)
            If Ver <> "" AndAlso WinDshRepair(Dsh.PrefixDir, Ver, Node, Loader) Then
                Missing = GetDshTreeMissingWin(Dsh.PrefixDir)
            End If
            If Missing.Count > 0 Then
                Throw New Exception($"dsh 版本树不完整（缺少 {String.Join("、", Missing.Take(5))} 等核心插件包），自动修复未成功。请在「版本管理」页卸载该版本后重新安装。")
            Else
                HarnessLog("版本树已自动修复完整", LogLevel.Info)
            End If
        End If
        HarnessLog($"Node：{Node}", LogLevel.Info)
        HarnessLog($"dsh：{Dsh}", LogLevel.Info)
        If Options.Port > 0 AndAlso IsWinPortInUse(Options.Port) Then
            Throw New Exception($"端口 {Options.Port} 已被占用，可能有此前启动的 dsh 仍在运行。请先停止旧实例，或在启动设置中更换端口后重试。")
        End If
        If String.IsNullOrWhiteSpace(Options.InstanceName) Then
            Options.InstanceName = $"{Options.Profile} #{HarnessWatcherList.Count + 1}（原生）"
        End If
        If Options.LanAccess Then
            ' LAN support is detected by searching each installed web-app package's lib/index.js
            ' for "resolveLanTrust". The patch is written only if at least one matches.
            Dim Packages = Directory.GetDirectories(Path.Combine(Dsh.PrefixDir, "node_modules", ".pnpm"), "@deepseek-ai+dsh-web-app@*")
            If Not Packages.Any(Function(Package)
                                    Dim StartupModule = Path.Combine(Package, "node_modules", "@deepseek-ai", "dsh-web-app", "lib", "index.js")
                                    Return File.Exists(StartupModule) AndAlso File.ReadAllText(StartupModule).Contains("resolveLanTrust")
                                End Function) Then
                Throw New Exception("当前 dsh 版本未确认支持局域网认证访问，请关闭局域网开关，或升级到 dsh 0.2.0。")
            End If
            Options.LanPatchPath = Path.Combine(DshProfileDirForNative(Options.Profile), ".dshl-lan.patch.yml")
            ' UTF8Encoding(False) writes no byte-order mark, so the file starts directly with "-
            ' id: webserver".
            File.WriteAllText(Options.LanPatchPath, BuildLanWebPatch(Options.Port), New Text.UTF8Encoding(False))
        End If
        Try
            PrepareOrbForLaunch(Options)
        Catch ex As Exception
            Logger.Warn(ex, "[Orb] 自动准备悬浮球失败，使用启动器内置启动鱼面板", LogBehavior.ToastIfDebug)
            HarnessLog("悬浮球组件暂未就绪，仍可使用启动鱼对话；下次启动会重试。", LogLevel.Info)
        End Try

        Dim CommandLine = BuildDshCommandLineWindows(Options, Dsh)
        HarnessLog($"启动命令（原生）：{CommandLine}", LogLevel.Info)

        Dim ProfileDir = DshProfileDirForNative(Options.Profile)
        ' A missing profile directory leaves WorkingDirectory empty, so the child starts in the
        ' current directory.
        Dim Psi As New ProcessStartInfo With {
            .FileName = "cmd.exe",
            .Arguments = "/c """ & CommandLine & """",
            .WorkingDirectory = If(Directory.Exists(ProfileDir), ProfileDir, ""),
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .StandardOutputEncoding = Encoding.UTF8,
            .StandardErrorEncoding = Encoding.UTF8
        }
        ApplyWinRuntimeEnv(Psi, Node, Dsh, DshHomeForProcess(Options.Profile))
        ApplyPackEnv(Psi, Options.Profile)
        EnsureHarnessSessionsRestored()
        ' ConfigureLauncherLink fills the link variables. The token and the port of
        ' DSH_LAUNCHER_URL are then read back from the start info into Options. Building the Uri
        ' throws if the URL variable was not set.
        Options.LauncherLinkId = ConfigureLauncherLink(Psi, AvailableLauncherLinkIdentity("native|" & If(E?.EntryKey, Options.SessionEntryKey) & "|" & Options.Profile), Options.InstanceName, Options.Profile)
        Options.LauncherLinkToken = Psi.EnvironmentVariables("DSH_LAUNCHER_TOKEN")
        Options.LauncherLinkPort = New Uri(Psi.EnvironmentVariables("DSH_LAUNCHER_URL")).Port
        Dim ServicePorts = ModPackService.ServicePortsJsonForEntry(E)
        If ServicePorts <> "" Then
            Psi.EnvironmentVariables("DSHL_SERVICE_PORTS") = ServicePorts
            HarnessLog($"服务端口表已注入宿主环境：{ServicePorts}", LogLevel.Info)
        End If
        Dim Session As New HarnessSessionRecord With {
            .Token = Options.ProcessToken, .Options = Options,
            .EntryKey = Options.SessionEntryKey,
            .Distro = If(Options.UseWindowsRuntime, "", Options.DistroName),
            .Profile = Options.Profile, .Port = Options.Port,
            .WebFragment = ServicePortFragmentForEntry(E)}
        Dim ProcessObject = StartPersistentHarnessProcess(Psi, Session)
        HarnessLog($"Harness 进程已启动（原生），PID {ProcessObject.Id}", LogLevel.Info)
        Dim Watcher As New HarnessWatcher(ProcessObject, Options, Session) With {.WebUrlFragment = ServicePortFragmentForEntry(E)}
        SyncLock HarnessWatcherList
            HarnessWatcherList.Add(Watcher)
        End SyncLock
        HarnessStateChanged()
        Watcher.WaitForReady(Loader)
        Loader.Output = Watcher
    End Sub

    '普通实例只管理自己所属整合包的本地服务；独立 dsh 不注册任何默认整合包服务
    Private Function ServicePortFragmentForEntry(Entry As DshEntry) As String
        ' Example: a pack entry whose djian-engine service has port 5000 yields
        ' "#djian-engine=5000". A non-pack entry, Nothing, or port 0 yields "".
        If Entry Is Nothing OrElse Not Entry.IsPack Then Return ""
        Dim Port = ModPackService.ServicePortForEntry(Entry, "djian-engine")
        Return If(Port > 0, $"#djian-engine={Port}", "")
    End Function

    Private Sub StartPackServicesForCurrentEntry(Optional Target As DshEntry = Nothing)
        Dim E = If(Target, CurrentEntry())
        ' Non-pack and missing entries do nothing. A failure is logged with a toast and rethrown
        ' with the entry name, which aborts the launch.
        If E Is Nothing OrElse Not E.IsPack Then Return
        Try
            ModPackService.StartServicesForEntry(E, AddressOf HarnessLog)
        Catch ex As Exception
            Logger.Error(ex, $"启动整合包服务失败（{E.Display}）", LogBehavior.Toast)
            Throw New Exception($"整合包「{E.Display}」的本地服务启动失败：" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' 生成只用于局域网访问的临时 Web 配置补丁。
    ''' </summary>
    Public Function BuildLanWebPatch(Port As Integer) As String
        If Port < 1 OrElse Port > 65535 Then Throw New ArgumentOutOfRangeException(NameOf(Port))
        Return "- id: webserver" & vbLf &
               "  config:" & vbLf &
               "    host: 0.0.0.0" & vbLf &
               "    port: " & Port & vbLf &
               "    compression: gzip" & vbLf &
               "    compressionLevel: 1" & vbLf &
               "    compressionThresholdBytes: 1024" & vbLf
    End Function

    ''' <summary>
    ''' 按本机当前可用的局域网 IPv4 地址，生成供手机等设备访问的地址。
    ''' </summary>
    Public Function LanWebAddress(Watcher As HarnessWatcher) As String
        If Not Watcher.Options.LanAccess OrElse Watcher.State <> HarnessState.Running Then Throw New Exception("请先启用局域网访问并重启此实例。")
        Dim Host = NetworkInterface.GetAllNetworkInterfaces() _
            .Where(Function(n) n.OperationalStatus = OperationalStatus.Up AndAlso
                               (n.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse n.NetworkInterfaceType = NetworkInterfaceType.Wireless80211)) _
            .SelectMany(Function(n) n.GetIPProperties().UnicastAddresses) _
            .Select(Function(u) u.Address) _
            .FirstOrDefault(Function(ip)
                                If ip.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then Return False
                                Dim b = ip.GetAddressBytes()
                                Return b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168)
                            End Function)
        If Host Is Nothing Then Throw New Exception("没有找到可用的局域网 IPv4 地址，请连接 Wi-Fi 或有线网络。")
        Dim Source As Uri = Nothing
        If Not Uri.TryCreate(Watcher.WebUrl, UriKind.Absolute, Source) OrElse String.IsNullOrWhiteSpace(Source.Query) Then Throw New Exception("尚未取得实例登录地址，请等待服务就绪。")
        Return New UriBuilder(Source) With {.Host = Host.ToString()}.Uri.AbsoluteUri
    End Function

    ''' <summary>
    ''' 构造 Windows 原生 dsh 的启动命令行。
    ''' 启动参数与 WSL 版一致：web profile 用 dsh web；命名 profile 用 --profile，headless、tui 不附带端口参数；启用局域网时附加临时补丁。
    ''' </summary>
    Public Function BuildDshCommandLineWindows(Options As HarnessLaunchOptions, Dsh As WinDshInfo) As String
        ' Examples: profile web, port 10721 → "<cmd> web --port 10721 --no-open"; profile work →
        ' "<cmd> --profile work --port 10721 --no-open". Headless and tui, in any case, get no
        ' port flags. ExtraArgs are appended unquoted, and the LAN patch path comes last after
        ' --patch, with Windows quoting.
        Dim ArgumentList As New List(Of String)
        If Options.Profile.Equals("web", StringComparison.OrdinalIgnoreCase) Then
            ArgumentList.Add("web")
            ArgumentList.Add($"--port {Options.Port}")
            ArgumentList.Add("--no-open")
        Else
            ArgumentList.Add("--profile")
            ArgumentList.Add(QuoteWindowsArgument(Options.Profile))
            Select Case Options.Profile.ToLowerInvariant()
                Case "headless", "tui"
                Case Else
                    ArgumentList.Add($"--port {Options.Port}")
                    ArgumentList.Add("--no-open")
            End Select
        End If
        If Not String.IsNullOrWhiteSpace(Options.ExtraArgs) Then ArgumentList.Add(Options.ExtraArgs.Trim())
        If Options.LanAccess AndAlso Not String.IsNullOrEmpty(Options.LanPatchPath) Then
            ArgumentList.Add("--patch")
            ArgumentList.Add(QuoteWindowsArgument(Options.LanPatchPath))
        End If
        Return $"{QuoteWindowsArgument(Dsh.CmdPath)} {ArgumentList.Join(" ")}"
    End Function

    '发行版优先级：先使用实例指定的发行版，之后按系统规则选择最合适的发行版
    Private Function ResolveDistro(Options As HarnessLaunchOptions) As WslDistro
        ' A distro named in Options is used if it still exists, matched ignoring case. Otherwise
        ' the best distro is chosen, refreshing the WSL environment once if none is found. The
        ' result can be Nothing, which the caller turns into an error.
        If Not String.IsNullOrWhiteSpace(Options.DistroName) Then
            Dim Existing = WslDistros.FirstOrDefault(Function(d) d.Name.Equals(Options.DistroName, StringComparison.OrdinalIgnoreCase))
            If Existing IsNot Nothing Then Return Existing
        End If
        Dim Best = SelectBestDistro()
        If Best IsNot Nothing Then Return Best
        RefreshWslEnvironment()
        Return SelectBestDistro()
    End Function

    ''' <summary>
    ''' 构造 WSL 中 dsh 的启动命令：web profile 用 dsh web，命名 profile 用 --profile，headless、tui 不附带端口参数。
    ''' </summary>
    ''' <param name="Options">启动参数</param>
    Public Function BuildDshCommandLine(Options As HarnessLaunchOptions) As String
        ' Follows the same argument rules as the native builder but with bash quoting: profile
        ' work gives "'dsh' --profile 'work' --port 10721 --no-open". A "~/" executable becomes
        ' "$HOME"/'rest', so the home directory expands while the rest stays literal. ExtraArgs
        ' are appended unquoted, so bash interprets them.
        Dim ArgumentList As New List(Of String)
        Dim Executable As String

        If Options.Profile.Equals("web", StringComparison.OrdinalIgnoreCase) Then
            '默认 web profile
            ArgumentList.Add("web")
            ArgumentList.Add($"--port {Options.Port}")
            ArgumentList.Add("--no-open")
        Else
            '命名的 profile 启动方式
            ArgumentList.Add("--profile")
            ArgumentList.Add(QuoteBashArgument(Options.Profile))
            Select Case Options.Profile.ToLowerInvariant()
                Case "headless", "tui"
                    '这些 profile 不开 web server
                Case Else
                    ArgumentList.Add($"--port {Options.Port}")
                    ArgumentList.Add("--no-open")
            End Select
        End If
        If Not String.IsNullOrWhiteSpace(Options.ExtraArgs) Then
            ArgumentList.Add(Options.ExtraArgs.Trim())
        End If
        Executable = If(String.IsNullOrWhiteSpace(Options.DshExecutable), "dsh", Options.DshExecutable)
        Executable = If(Executable.StartsWith("~/", StringComparison.Ordinal), """$HOME""/" & QuoteBashArgument(Executable.Substring(2)), QuoteBashArgument(Executable))
        Return $"{Executable} {ArgumentList.Join(" ")}"
    End Function

    '读取版本树的 core 清单（dsh-base/cordis.patch.yml），返回缺失的核心插件包
    Public Function GetDshTreeMissingWsl(DistroName As String, DirName As String) As List(Of String)
        ' First, resolves the base package from the version's main package and prints either a
        ' MISSING marker or the base package's cordis.patch.yml. Then checks every package that
        ' manifest names with the same resolver and ends with a sentinel. Returns the missing
        ' names, where an empty list means complete. A failed read, an empty manifest or a missing
        ' sentinel throws IOException.
        Dim PackageDir = """$HOME""/.dsh-versions/" & QuoteBashArgument(DirName) & "/node_modules/@deepseek-ai/dsh"
        ' resolve_pkg DIR NAME canonicalizes DIR, then climbs one directory at a time until
        ' DIR/node_modules/<scope>/NAME exists and prints that real path. It returns 1 at the
        ' filesystem root, so both hoisted and nested installs are found.
        Dim ResolveScript = "resolve_pkg() { local d p parent; d=$(readlink -f -- ""$1"") || return 1; while :; do p=""$d/node_modules/@deepseek-ai/$2""; if [ -d ""$p"" ]; then readlink -f -- ""$p""; return; fi; parent=$(dirname -- ""$d""); [ ""$parent"" = ""$d"" ] && return 1; d=""$parent""; done; }; " &
            "BASE=$(resolve_pkg " & PackageDir & " dsh-base); "
        Dim ManifestScript = ResolveScript & "if [ -z ""$BASE"" ]; then echo MISSING:dsh-base; elif [ ! -f ""$BASE/cordis.patch.yml"" ]; then echo MISSING:dsh-base/cordis.patch.yml; else cat ""$BASE/cordis.patch.yml"" || exit 1; fi"
        Dim Result = RunInDistroBash(DistroName, ManifestScript, 30000)
        If Result.Item1 <> 0 OrElse String.IsNullOrWhiteSpace(Result.Item2) Then
            Throw New IOException("无法读取 WSL 版本树清单：" & Result.Item3)
        End If
        ' Example: output "MISSING:dsh-base" returns the one-item list dsh-base without checking
        ' any other package.
        If Result.Item2.StartsWith("MISSING:") Then Return New List(Of String) From {Result.Item2.Substring(8).Trim()}
        Dim Packages = ParseDshMountedPackages(Result.Item2)
        If Packages.Count = 0 Then Throw New IOException("版本树清单未包含可识别的核心插件，无法确认安装完整性。")
        Dim Checks = String.Join("; ", Packages.Select(Function(n) "resolve_pkg ""$BASE"" " & QuoteBashArgument(n) & " >/dev/null || printf '%s\n' " & QuoteBashArgument("MISSING:" & n)))
        Result = RunInDistroBash(DistroName, ResolveScript & Checks & "; echo __DSHL_CHECK_OK__", 30000)
        ' The sentinel printed last proves the check script ran to its end, so a truncated run is
        ' not read as "nothing missing".
        If Result.Item1 <> 0 OrElse Not Result.Item2.Contains("__DSHL_CHECK_OK__") Then
            Throw New IOException("WSL 版本树检查失败：" & Result.Item3)
        End If
        Return Result.Item2.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries) _
            .Where(Function(l) l.StartsWith("MISSING:")) _
            .Select(Function(l) l.Substring(8).Trim()) _
            .ToList()
    End Function

    '从 core 清单中解析挂载的 @deepseek-ai 插件包名
    Public Function ParseDshMountedPackages(Content As String) As List(Of String)
        ' Matches "name:" lines, with an optional list dash and optional quotes, that name a
        ' package under the fixed scope. It keeps the first path segment after the scope, so
        ' ".../plugin-a/sub" yields "plugin-a". Duplicates are removed.
        Return Regex.Matches(Content, "(?m)^\s*(?:-\s*)?name:\s*['"" ]?@deepseek-ai/([A-Za-z0-9_.-]+)(?:/[^'""\s]+)?['"" ]?(?=\s|$)") _
            .Cast(Of Match)() _
            .Select(Function(m) m.Groups(1).Value) _
            .Distinct() _
            .ToList()
    End Function

    '校验 WSL 版本库中的安装结果："" 表示通过，否则返回失败原因
    Public Function ValidateDshInstallWsl(DistroName As String, DirName As String, ExpectedVersion As String) As String
        ' Returns "" on success, otherwise a reason. lib/bin.js must exist, package.json must
        ' parse, its version string must equal ExpectedVersion exactly, and the version tree must
        ' be complete. An IOException from the tree check is not caught here.
        Dim PackageDir = """$HOME""/.dsh-versions/" & QuoteBashArgument(DirName) & "/node_modules/@deepseek-ai/dsh"
        Dim Result = RunInDistroBash(DistroName, "test -f " & PackageDir & "/lib/bin.js && cat " & PackageDir & "/package.json", 15000)
        If Result.Item1 <> 0 Then Return "未找到 dsh 启动文件或无法读取版本清单：" & Result.Item3
        Dim Actual As String
        Try
            Actual = JObject.Parse(Result.Item2)("version")?.ToString()
        Catch ex As Exception
            Return "dsh 版本清单无法解析：" & ex.Message
        End Try
        If Actual <> ExpectedVersion Then Return $"版本核对失败：预期 {ExpectedVersion}，实际 {Actual}。"
        Dim Missing = GetDshTreeMissingWsl(DistroName, DirName)
        Return If(Missing.Count = 0, "", "版本树不完整，缺少：" & String.Join("、", Missing))
    End Function

    ''' <summary>
    ''' Executables outside .dsh-versions, such as a global dsh, are not checked. For a library
    ''' install the directory name is the path segment after the marker. If core packages are
    ''' missing, the same version is reinstalled and the tree checked again, and the launch stops if
    ''' anything is still missing.
    ''' </summary>
    Private Sub EnsureDshTreeIntactWsl(Distro As WslDistro, DshExecutable As String, Loader As LoaderBase)
        Dim Marker = ".dsh-versions/"
        Dim Index = DshExecutable.IndexOf(Marker, StringComparison.Ordinal)
        If Index < 0 Then Return
        Dim DirName = DshExecutable.Substring(Index + Marker.Length)
        Dim Slash = DirName.IndexOf("/"c)
        If Slash > 0 Then DirName = DirName.Substring(0, Slash)
        If String.IsNullOrWhiteSpace(DirName) Then Return
        '通过读取完整的 core 清单检测启动器管理的插件包，不能把主程序实际依赖列表当作完整安装集合。
        Dim Missing = GetDshTreeMissingWsl(Distro.Name, DirName)
        If Missing.Count = 0 Then Return
        HarnessLog($"dsh 版本树缺少 {Missing.Count} 个核心插件包（{String.Join("、", Missing.Take(5))}），正在自动修复……", LogLevel.Info)
        ' The installed version is read with grep so that even a damaged tree can be reinstalled
        ' at its own version. If no version is found, no reinstall is tried and the second check
        ' fails the launch.
        Dim Ver = Regex.Match(If(RunInDistroBash(Distro.Name, $"grep -o '""version""[^,]*' $HOME/.dsh-versions/{QuoteBashArgument(DirName)}/node_modules/@deepseek-ai/dsh/package.json 2>/dev/null | head -1", 15000).Item2, ""), """version""\s*:\s*""([^""]+)""")
        If Ver.Success Then
            Try
                ' Install errors are only logged, including the IOException from a busy install
                ' gate for the same directory. The re-check below decides the outcome.
                InstallDshVersionWsl(Distro.Name, DirName, Ver.Groups(1).Value, Loader)
            Catch ex As Exception
                Logger.Warn(ex, "[Harness] 版本树自动修复安装失败", LogBehavior.ToastIfDebug)
            End Try
        End If
        '修复后再检查一遍
        Missing = GetDshTreeMissingWsl(Distro.Name, DirName)
        If Missing.Count > 0 Then
            Throw New Exception($"dsh 版本树不完整（缺少 {String.Join("、", Missing.Take(5))} 等核心插件包），自动修复未成功。请在「版本管理」页卸载该版本后重新安装。")
        Else
            HarnessLog("版本树已自动修复完整", LogLevel.Info)
        End If
    End Sub

    Friend Function QuoteBashArgument(Value As String) As String
        ' Wraps the value in single quotes and turns each ' into '"'"' (close, double-quoted
        ' quote, reopen), so it's becomes 'it'"'"'s' and bash reads it literally. An empty value
        ' gives ''.
        Return "'" & Value.Replace("'", "'""'""'") & "'"
    End Function

    Friend Function QuoteWindowsArgument(Value As String) As String
        ' Follows the usual Windows argv parsing rules. A non-empty value without whitespace,
        ' quotes or backslashes is returned as is. Otherwise backslashes before a quote are
        ' doubled plus one to escape that quote, trailing backslashes are doubled so they cannot
        ' escape the closing quote, and the result is quoted. Examples: a"b → "a\"b"; C:\my dir\ →
        ' "C:\my dir\\"; an empty value gives a pair of quotes.
        If Value.Length > 0 AndAlso Not Regex.IsMatch(Value, "[\s""\\]") Then Return Value
        Dim Escaped = Regex.Replace(Value, "(\\*)""", Function(m) New String("\"c, m.Groups(1).Length * 2 + 1) & """")
        Escaped = Regex.Replace(Escaped, "(\\+)$", Function(m) m.Value & m.Value)
        Return """" & Escaped & """"
    End Function

    ''' <summary>
    ''' The bash script prints its PID marker for ProcessLog, exports DSH_HOME, pack variables and
    ''' the service-port table, and moves into the profile directory if it exists. It then execs
    ''' dsh, so the reported PID becomes dsh's own. env sets DHSL_INSTANCE_ID to the process token,
    ''' and setsid --wait makes that PID a group leader, which Kill checks and signals.
    ''' </summary>
    Public Function BuildHarnessWslArguments(Options As HarnessLaunchOptions) As String
        '整合包服务端口表随启动环境传入
        Dim ServicePorts = ModPackService.ServicePortsJsonForEntry(If(Options.RestartEntry, CurrentEntry()))
        ' The JSON is single-quoted with each ' rewritten as '\'' so it passes through bash
        ' unchanged. An empty table exports nothing.
        Dim EnvironmentSnippet = If(ServicePorts = "", "", "export DSHL_SERVICE_PORTS='" & ServicePorts.Replace("'", "'\''") & "'; ")
        Dim ProfileArgument = QuoteBashArgument(Options.Profile)
        Dim Script = "printf '__DHSL_PID__=%s\n' ""$$""; export DSH_HOME=" & DshHomeForProfileBashExpr(Options.Profile) & "; " &
            PackEnvBashSnippet() & EnvironmentSnippet &
            "[ -d ""$DSH_HOME/profiles/""" & ProfileArgument & " ] && cd ""$DSH_HOME/profiles/""" & ProfileArgument & "; " &
            "exec " & BuildDshCommandLine(Options)
        Return $"-d {QuoteWindowsArgument(Options.DistroName)} --exec env DHSL_INSTANCE_ID={Options.ProcessToken} setsid --wait bash -lc {QuoteWindowsArgument(Script)}"
    End Function


    Public Sub HarnessLog(Text As String, Optional Level As LogLevel = LogLevel.Info)
        ' Tokens and the user name are filtered before anything is shown or written. In debug mode
        ' the line is also appended to the UI log label on the UI thread with an HH:mm:ss.fff
        ' timestamp.
        Text = FilterUserName(FilterAccessToken(Text))
        If ModeDebug Then RunInUi(Sub() FrmLaunchRight.LabLog.Text &= $"{vbCrLf}[{Date.Now:HH':'mm':'ss'.'fff}] {Text}")
        Logger.Log(Text, Level)
    End Sub

    Public Function GetHarnessStatusText() As String
        ' Native mode returns before any WSL check. For NoReadyEnv, a distro with Node that is too
        ' old gets a version message and one without Node gets an install prompt. Unlisted states
        ' read as detection in progress.
        If IsWinRuntimeMode() Then Return "Windows 原生运行模式"
        Select Case WslStatus
            Case WslStates.Ready
                Dim D As WslDistro = SelectedDistro
                Return If(D Is Nothing, "Node.js 环境已就绪", $"{D.Name} · Node.js 环境已就绪")
            Case WslStates.NotInstalled
                Return "未安装 WSL，点击启动以自动安装"
            Case WslStates.NoDistro
                Return "WSL 无发行版，点击启动以自动安装"
            Case WslStates.NoReadyEnv
                Dim D = SelectedDistro
                If D Is Nothing Then Return "WSL 环境未就绪，点击启动以自动安装"
                If D.HasNode AndAlso Not D.IsNodeVersionOk Then
                    Return $"{D.Name} 的 Node 版本过低（需 {DshNodeRequirementText}）"
                End If
                Return $"{D.Name} 缺 Node.js，点击启动以自动安装"
            Case Else
                Return "正在检测 WSL 环境……"
        End Select
    End Function

End Module
