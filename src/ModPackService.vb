' Reads the service declarations in a profile's manifest and starts each one in declared order,
' either as a native Windows process or through wsl.exe inside the selected distro. Each service
' is awaited through an HTTP health probe, then registered under its entry key in the shared Runs
' dictionary, which one lock guards. Port clashes are resolved before launch, and the ports
' actually used are published to a per-profile JSON file after every start and stop. A watcher
' thread per service relays its output, picks up the Linux-side PID line the WSL script prints
' first, and persists the session record so RestorePackServiceSession can rebuild the run later.
' Stopping removes the entry under the lock first, then kills the Windows process tree and, for
' WSL runs, the Linux process group after a token check.
Imports System.IO
Imports System.Threading
Imports MeloongCore
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' 整合包「服务声明化」的运行时：整合包在 manifest 的 <c>services</c> 字段里声明常驻服务
''' （后端 / 数据库等）。启动器按声明顺序拉起这些服务，停止入口或退出时再统一收掉。
'''
''' 声明格式（写在 profile 目录下 .dshl-manifest.json 的顶层）：
''' <code>
''' "services": [
'''   {
'''     "name": "showcase",                       ' 服务名，必填，整合包内唯一（日志 / 端口文件用）
'''     "command": "node",                        ' 可执行文件，必填。原生模式下写 "node" 会换成启动器找到的 Node.js
'''     "args": ["showcase.mjs"],                 ' 传给命令的参数（字符串数组，可选）。工作目录为 profile 目录
'''     "port": 3456,                             ' 固定端口（可选）。为 0 或不写则不分配端口
'''     "env": { "SHOWCASE_PORT": "${port}" },    ' 额外环境变量（可选）；字符串里的 ${port} 会换成实际用的端口
'''     "healthPath": "/api/health",              ' 就绪探测路径（可选，默认 /api/health）：拿到任何响应都算"已起来"
'''     "readyTimeoutMs": 30000,                  ' 就绪超时（可选，毫秒，至少等 5 秒）；超时就算启动失败
'''     "required": true,                         ' 是否必选（可选）。必选服务启动失败 → 整个入口不启动
'''     "portAutoBump": true                      ' 端口被占用时顺延到下一个端口（可选）
'''   }
''' ]
''' </code>
'''
''' 端口的处理：
''' 1. <c>portAutoBump = true</c>：固定端口被占时依次顺延，最多顺延 10 个端口；
''' 2. 声明了固定 <c>port</c> 且 <c>portAutoBump</c> = false：被占就报错，不会按端口强制结束进程；
''' 3. 分到端口的服务，实际端口写进 profile 目录的 <c>.dshl-service-ports.json</c>（键为服务名）。
''' </summary>
Public Module ModPackService

    ''' <summary>运行期登记的一个服务进程</summary>
    Private Class ServiceRun
        Public Def As DspackServiceDef
        Public Session As HarnessSessionRecord
        Public Proc As Process
        Public Port As Integer
        ''' <summary>发行版名字符串 —— 整合包在 WSL 侧跑时，停止时要在那边 kill 对应的进程组</summary>
        Public Distro As String
        ''' <summary>可执行文件名（不带路径）</summary>
        Public Image As String
        ''' <summary>
        ''' A fresh 32-hex-digit GUID per run. It is placed in the WSL process environment as
        ''' DHSL_SERVICE_ID and checked before the Linux process group is killed; while it is empty,
        ''' no WSL-side kill is attempted.
        ''' </summary>
        Public Token As String = ""
        ''' <summary>
        ''' Stays 0 until the watcher thread parses the PID marker line. Every WSL-side kill
        ''' requires a value above 1, so a run whose marker has not arrived yet cannot have its
        ''' Linux group stopped.
        ''' </summary>
        Public LinuxPid As Integer = 0
        Public Profile As String = "" ' 写端口文件要用
    End Class
    Private ReadOnly Running As New Dictionary(Of String, List(Of Process))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly RunningLock As New Object()
    ''' <summary>
    ''' The key exists from the moment StartServicesForEntry claims an entry, before any service is
    ''' up, and stays until StopServicesForEntry removes it. The identity of the list object also
    ''' matters, because starts compare references to detect a stop that happened mid-launch.
    ''' </summary>
    Private ReadOnly Runs As New Dictionary(Of String, List(Of ServiceRun))(StringComparer.OrdinalIgnoreCase) ' 入口键 → 该入口拉起的所有服务

    ''' <summary>服务声明文件名。</summary>
    Public Const ServiceManifestName As String = ".dshl-manifest.json"

    ''' <summary>读取某个整合包 profile 的服务声明；没有声明则返回空列表。</summary>
    Public Function LoadServiceDefs(Profile As String) As List(Of DspackServiceDef)
        Dim Result As New List(Of DspackServiceDef)
        If String.IsNullOrWhiteSpace(Profile) Then Return Result
        Dim RawText As String = ""
        Try
            ' Native and WSL modes read the manifest from different locations; in both, a missing
            ' file leaves RawText empty and yields an empty list.
            If IsWinRuntimeMode() Then
                ' Windows 原生模式：直接读宿主文件系统上的 manifest。
                Dim Manifest As String = Path.Combine(DshProfileDirForNative(Profile), ServiceManifestName)
                If File.Exists(Manifest) Then RawText = File.ReadAllText(Manifest)
            Else
                Dim Distro = SelectedDistro
                If Distro Is Nothing Then Return Result
                Dim ManifestAccess As String = Path.Combine(DshProfileDirForAccess(Profile, Distro.Name), ServiceManifestName)
                If File.Exists(ManifestAccess) Then
                    RawText = File.ReadAllText(ManifestAccess)
                Else
                    ' 宿主侧读不到时，再到发行版内用 bash 读一遍。
                    Dim Bash = RunInDistroBash(Distro.Name, $"cat {DshProfileDirForBashExpr(Profile)}/{ServiceManifestName} 2>/dev/null", 15000)
                    If Bash.Item1 = 0 Then RawText = Bash.Item2
                End If
            End If
        Catch ex As Exception
            ' Read failures are only logged and end up returning an empty list, whereas parse
            ' failures below are rethrown.
            Logger.Warn(ex, $"读取 {Profile} 的服务声明失败", LogBehavior.ToastIfDebug)
        End Try
        If String.IsNullOrWhiteSpace(RawText) Then Return Result
        Try
            Dim Obj = JObject.Parse(RawText)
            ' A missing or non-array "services" value iterates an empty array, so the result is an
            ' empty list.
            For Each Item In If(TryCast(Obj("services"), JArray), New JArray())
                Dim Def As New DspackServiceDef With {
                    .Name = If(Item("name")?.ToString(), "").Trim(),
                    .Command = If(Item("command")?.ToString(), "").Trim(),
                    .Port = If(Item("port") Is Nothing, 0, Item("port").Value(Of Integer)()),
                    .HealthPath = If(Item("healthPath")?.ToString(), "/api/health")
                }
                ' Keys that are absent leave whatever defaults DspackServiceDef already carries.
                If Item("readyTimeoutMs") IsNot Nothing Then Def.ReadyTimeoutMs = Item("readyTimeoutMs").Value(Of Integer)()
                If Item("required") IsNot Nothing Then Def.Required = Item("required").Value(Of Boolean)()
                If Item("portAutoBump") IsNot Nothing Then Def.PortAutoBump = Item("portAutoBump").Value(Of Boolean)()
                ' Duplicate names are not rejected. In the port maps built later, a later service
                ' with the same name overwrites the earlier one's entry.
                If Def.Name = "" OrElse Def.Command = "" Then Continue For ' 没名字或没可执行文件的声明无效，跳过不报错
                For Each A In If(TryCast(Item("args"), JArray), New JArray())
                    Def.Args.Add(A.ToString())
                Next
                Dim EnvObj = TryCast(Item("env"), JObject)
                If EnvObj IsNot Nothing Then
                    For Each P In EnvObj.Properties()
                        ' Non-string JSON values are stored through ToString, so a number 3456
                        ' becomes "3456".
                        Def.Env(P.Name) = If(P.Value IsNot Nothing, P.Value.ToString(), Nothing)
                    Next
                End If
                Result.Add(Def)
            Next
        Catch ex As Exception
            ' 声明写错时向上抛，由调用方决定如何处理。
            Throw New Exception($"解析 {Profile} 的服务声明失败：{ex.Message}")
        End Try
        Return Result
    End Function

    ''' <summary>按声明顺序拉起入口 <paramref name="Entry"/> 的全部服务。</summary>
    Public Sub StartServicesForEntry(Entry As DshEntry, Log As Action(Of String))
        If Entry Is Nothing OrElse String.IsNullOrWhiteSpace(Entry.Profile) Then Return
        ' Fallback sink, so the later Log calls never need a null check.
        If Log Is Nothing Then Log = Sub(Text As String) Logger.Info(Text, LogBehavior.None)
        ' Throws on a malformed manifest before any entry state has been touched.
        Dim Defs = LoadServiceDefs(Entry.Profile)
        If Not Defs.Any() Then Return
        Dim Backing As List(Of ServiceRun) = Nothing
        ' The check and the claim happen under one lock, so two concurrent starts for the same
        ' entry cannot both launch services.
        SyncLock RunningLock
            If Runs.ContainsKey(Entry.EntryKey) Then
                Log($"[服务] {Entry.Display} 的服务已在运行，跳过启动")
                Return
            End If
            Backing = New List(Of ServiceRun)()
            Runs(Entry.EntryKey) = Backing
        End SyncLock
        ' Strictly sequential: StartOne blocks until the service is ready, so each later service
        ' starts only after the earlier ones answer their health probe.
        For Each Def In Defs
            Log($"[服务] 启动 {Def.Name}（{Def.Command} {String.Join(" ", Def.Args)}）")
            Try
                ' Runs outside the lock because it can block for the whole readiness timeout.
                Dim Run = StartOne(Entry, Def, Log)
                SyncLock RunningLock
                    Dim Current As List(Of ServiceRun) = Nothing
                    ' If a stop ran meanwhile, the key is gone or now points to another start's
                    ' list. The fresh run is then killed instead of being added to a list nobody
                    ' tracks.
                    If Runs.TryGetValue(Entry.EntryKey, Current) AndAlso ReferenceEquals(Current, Backing) Then
                        Backing.Add(Run)
                    Else
                        ' 启动期间入口已被停止：收掉刚起来的服务。
                        ' The kill runs inside the lock, so the late process is gone before
                        ' any other caller can see the entry state.
                        KillUnregisteredRun(Run)
                    End If
                End SyncLock
            Catch ex As Exception
                ' The services after the failing required one are never started.
                ' StopServicesForEntry removes the entry and kills everything already in Backing,
                ' and it also does the session save and port-file rewrite that the two lines after
                ' the loop would otherwise do.
                If Def.Required Then
                    ' 必选服务起不来，回滚本包已拉起的，并向上抛，阻断 harness 启动。
                    StopServicesForEntry(Entry.EntryKey, Log)
                    Throw
                Else
                    ' 可选服务：写日志提示，不阻断。
                    Log($"[服务] {Def.Name} 启动失败（可选服务，继续启动）：{ex.Message}")
                    Logger.Warn(ex, $"整合包可选服务 {Def.Name} 启动失败", LogBehavior.ToastIfDebug)
                    ' Optional failures only log and show a hint; the loop moves on to the next
                    ' declaration.
                    RunInUi(Sub() Hint($"整合包服务 {Def.Name} 未能启动（可选），部分功能可能不可用。", HintType.Blue, True), False)
                End If
            End Try
        Next
        ' Persists the session records of every entry, not just this one, and then republishes
        ' this profile's ports.
        SavePackServiceSessions() ' 保存会话记录，并刷新端口文件。
        WriteServicePortsFile(Entry.Profile)
    End Sub

    ''' <summary>
    ''' 当前入口所有已跑服务的实际端口，转成 JSON（服务名：端口）；没有分配端口的服务时返回空串。
    ''' </summary>
    Public Function ServicePortsJsonForEntry(Entry As DshEntry) As String
        If Entry Is Nothing Then Return ""
        ' Example: runs "showcase" on 3457 and "db" with port 0 give {"showcase":3457}. The map is
        ' built under the lock and serialized after it is released.
        Dim PortMap As New Dictionary(Of String, Integer)()
        SyncLock RunningLock
            Dim RunningEntry As List(Of ServiceRun) = Nothing
            If Runs.TryGetValue(Entry.EntryKey, RunningEntry) Then
                For Each Run In RunningEntry
                    If Run.Port > 0 Then PortMap(Run.Def.Name) = Run.Port
                Next
            End If
        End SyncLock
        If PortMap.Count = 0 Then Return ""
        Return JObject.FromObject(PortMap).ToString(Formatting.None)
    End Function

    ''' <summary>入口 <paramref name="Entry"/> 自己某个服务的实际端口；没起/没分配返回 0。</summary>
    Public Function ServicePortForEntry(Entry As DshEntry, ServiceName As String) As Integer
        If Entry Is Nothing OrElse String.IsNullOrWhiteSpace(ServiceName) Then Return 0
        SyncLock RunningLock
            Dim RunningEntry As List(Of ServiceRun) = Nothing
            If Runs.TryGetValue(Entry.EntryKey, RunningEntry) Then
                For Each Run In RunningEntry
                    ' The name match ignores case, and the first run with a positive port wins.
                    If Run.Port > 0 AndAlso Run.Def.Name.Equals(ServiceName, StringComparison.OrdinalIgnoreCase) Then Return Run.Port
                Next
            End If
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' 把该 profile 下所有在跑服务的实际端口写到 profile 目录的
    ''' <c>.dshl-service-ports.json</c>（键为服务名、值为端口），
    ''' 没有端口时删掉整个文件。先写 .tmp 再 Move，防止读到写到一半的文件。
    ''' </summary>
    Private Sub WriteServicePortsFile(Profile As String, Optional SavedPath As String = "")
        If String.IsNullOrWhiteSpace(Profile) Then Return
        Try
            ' StopServicesForEntry passes the path recorded at start time, so it rewrites the same
            ' file even if the mode or selected distro has changed since. Otherwise the path is
            ' derived from the current mode and distro.
            Dim PortsFile As String = If(SavedPath <> "", SavedPath, Path.Combine(DshProfileDirForAccess(Profile, If(IsWinRuntimeMode(), Nothing, SelectedDistro?.Name)), ".dshl-service-ports.json"))
            Dim PortMap As New Dictionary(Of String, Integer)()
            SyncLock RunningLock
                For Each RunningEntry In Runs.Values
                    For Each Run In RunningEntry
                        ' Runs from every entry that uses the same profile are collected, so two
                        ' entries sharing a profile keep each other's ports in the file.
                        If Run.Port > 0 AndAlso Run.Profile.Equals(Profile, StringComparison.OrdinalIgnoreCase) Then
                            ' Runs whose session recorded a different ports-file path (for example
                            ' one under another distro) are left out of this file.
                            If Run.Session Is Nothing OrElse String.Equals(Run.Session.ServicePortsPath, PortsFile, StringComparison.OrdinalIgnoreCase) Then
                                PortMap(Run.Def.Name) = Run.Port
                            End If
                        End If
                    Next
                Next
            End SyncLock
            ' With no port left to publish, the file is removed rather than written as an empty
            ' object.
            If PortMap.Count = 0 Then
                If File.Exists(PortsFile) Then File.Delete(PortsFile)
                Return
            End If
            Dim TmpFile As String = PortsFile & ".tmp"
            ' Written as UTF-8 without a BOM, as one compact line ending in a line feed.
            File.WriteAllText(TmpFile, JObject.FromObject(PortMap).ToString(Formatting.None) & vbLf, New Text.UTF8Encoding(False))
            If File.Exists(PortsFile) Then File.Delete(PortsFile)
            File.Move(TmpFile, PortsFile)
        Catch ex As Exception
            ' Failures are logged only; starting and stopping carry on regardless.
            Logger.Warn(ex, "写入服务端口文件失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>拉起单个服务；返回登记好的 ServiceRun。任何异常都向上抛。</summary>
    Private Function StartOne(Entry As DshEntry, Def As DspackServiceDef, Log As Action(Of String)) As ServiceRun
        Dim IsWin = IsWinRuntimeMode()
        Dim DistroName As String = ""
        Dim ProfileDir As String
        If IsWin Then
            ProfileDir = DshProfileDirForNative(Entry.Profile)
        Else
            Dim Distro = SelectedDistro
            If Distro Is Nothing Then Throw New Exception($"没有可用的 WSL 发行版，无法启动服务 {Def.Name}。")
            DistroName = Distro.Name
            ProfileDir = "$DSH_HOME/profiles/" & Entry.Profile
        End If
        ' Looked up in both modes, but only the native branches use it.
        Dim Node = FindWinNode()
        Dim Resolved As String = "" ' 原生模式：命令解析到宿主绝对路径。
        ' Throws for "node" with no Node found, before any port is examined.
        If IsWin Then Resolved = ResolveServiceCommand(Def.Command, Node, ProfileDir)
        ' 启动前核对端口有无冲突；不按端口强行结束进程，只报错让用户自行处理。
        Dim CurrentPort As Integer = Def.Port
        If Def.Port > 0 AndAlso IsPortOccupied(Def.Port) Then
            If Def.PortAutoBump Then
                Dim BumpPort As Integer = Def.Port + 1
                ' Example: 3456 is busy with auto-bump on, so 3457 through 3466 are tried in turn
                ' and the first free one is used. If all ten are busy, BumpPort ends at 3467,
                ' which exceeds 3466 and raises the error below.
                While BumpPort <= Def.Port + 10 AndAlso IsPortOccupied(BumpPort) ' 最多顺延 10 个端口。
                    BumpPort += 1
                End While
                If BumpPort > Def.Port + 10 Then
                    Throw New Exception($"整合包服务 {Def.Name} 的端口 {Def.Port} 被占用，顺延 10 个端口仍全被占用。" & vbCrLf &
                                        "请先关闭占用这些端口的程序再启动。")
                End If
                Log($"[服务] 端口 {Def.Port} 被占用，已按 portAutoBump 顺延为 {BumpPort}")
                CurrentPort = BumpPort
            Else
                ' The listening PIDs only go into the error message; nothing is killed.
                Dim Conflicts As String = String.Join(", ", PortListeningPids(Def.Port))
                Throw New Exception($"整合包服务 {Def.Name} 需要端口 {Def.Port}，但该端口已被占用" &
                                    If(Conflicts = "", "", $"（PID：{Conflicts}）") & "。" & vbCrLf &
                                    "为避免误关其他程序，不会按端口强制结束进程。请先确认占用者并停止，或更换端口；也可以在 manifest 中声明 portAutoBump=true 允许自动顺延。")
            End If
            ' Reached only when the declared port was busy and a bumped port was chosen; every
            ' other path through this block has either skipped it or thrown.
            InvalidateWslPortsCache()
        End If

        ' The run carries the final port, so the health probe, the port files and the session
        ' record all see the bumped value.
        Dim Run As New ServiceRun() With {.Def = Def, .Port = CurrentPort, .Distro = DistroName, .Token = Guid.NewGuid().ToString("N"), .Profile = Entry.Profile}
        ' Output is redirected for the watcher thread. In WSL mode the script does its own cd, so
        ' the Windows working directory is just the temp folder.
        Dim Startup As New ProcessStartInfo() With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True,
            .StandardOutputEncoding = System.Text.Encoding.UTF8, .StandardErrorEncoding = System.Text.Encoding.UTF8, .WorkingDirectory = If(IsWin, ProfileDir, Path.GetTempPath())}
        If IsWin Then
            Startup.FileName = Resolved
            ' Example: the arg "--port=${port}" with port 3457 becomes --port=3457, then is quoted
            ' for the Windows command line.
            Startup.Arguments = String.Join(" ", Def.Args.[Select](Function(A) QuoteWindowsArgument(SubstitutePort(A, CurrentPort))).ToArray())
            ApplyWinRuntimeEnv(Startup, Node, Nothing, DshHomeForProcess(Entry.Profile)) ' 原生模式：注入运行时相关的环境变量。
            ApplyPackEnv(Startup, Entry.Profile)
            For Each Pair In Def.Env
                Startup.EnvironmentVariables(Pair.Key) = SubstitutePort(Pair.Value, CurrentPort)
            Next
            ' Set after the declared env, so on Windows the real port overrides any PORT value the
            ' manifest declares.
            If CurrentPort > 0 Then Startup.EnvironmentVariables("PORT") = CurrentPort.ToString()
        Else
            ' WSL 模式：导出 DSH_HOME 与整合包环境变量，cd 到 profile 目录后用 exec 把 bash 替换成目标命令。
            Dim S As New System.Text.StringBuilder()
            ' The steps are chained with &&, so a failed cd stops the whole script. Here PORT is
            ' exported before the declared env, so a declared PORT wins in WSL mode.
            S.Append($"export DSH_HOME={DshHomeForProfileBashExpr(Entry.Profile)}; " & PackEnvBashSnippet() & $"cd ""$DSH_HOME/profiles/{Entry.Profile}""")
            If CurrentPort > 0 Then S.Append($" && export PORT={CurrentPort}")
            For Each Pair In Def.Env
                S.Append($" && export {Pair.Key}={QuoteBashArgument(SubstitutePort(Pair.Value, CurrentPort))}")
            Next
            ' exec keeps the shell's PID, so the PID printed by the script belongs to the service
            ' process itself.
            S.Append($" && exec {Def.Command}")
            For Each A In Def.Args
                S.Append(" " & QuoteBashArgument(SubstitutePort(A, CurrentPort)))
            Next
            ' $$ is printed before exec replaces bash, so the watcher can learn the Linux PID.
            ' That PID is also the process-group id that kill -- -PID targets.
            Dim Script As String = "printf '__DSHL_SVC_PID__=%s\n' ""$$""; " & S.ToString() ' 先输出 Linux 侧 PID，供停止时使用
            Startup.FileName = "wsl.exe"
            ' env puts the token into the environment that bash and the exec'd command inherit.
            ' setsid starts a new session and process group, and --wait keeps wsl.exe alive for as
            ' long as the service runs.
            Startup.Arguments = $"-d {QuoteWindowsArgument(DistroName)} --exec env DHSL_SERVICE_ID={Run.Token} setsid --wait bash -lc {QuoteWindowsArgument(Script)}"
        End If
        Run.Image = Path.GetFileName(Startup.FileName)
        ' The ports-file path is fixed here so that stopping later rewrites the file this run was
        ' written to.
        Run.Session = New HarnessSessionRecord() With {.Token = Run.Token, .Service = Def, .EntryKey = Entry.EntryKey, .Distro = Run.Distro, .Profile = Run.Profile, .Port = Run.Port, .ServicePortsPath = Path.Combine(DshProfileDirForAccess(Entry.Profile, If(IsWin, Nothing, DistroName)), ".dshl-service-ports.json")}
        Run.Proc = StartPersistentHarnessProcess(Startup, Run.Session)
        Log($"[服务] {Def.Name} 已启动（PID {Run.Proc.Id}）" & If(CurrentPort > 0, $"，实际端口 {CurrentPort}", ""))
        ' Started before the readiness wait so that logs and the PID marker are read during
        ' startup; KillUnregisteredRun needs LinuxPid to reach the WSL group.
        WatchServiceSession(Run, Log)
        Try
            ' A run that fails readiness was never added to Runs, so it has to be killed here
            ' before the exception propagates.
            WaitServiceReady(Run, Log)
        Catch ex As Exception
            ' 未就绪的服务尚未登记，在这里收掉已起来的进程。
            KillUnregisteredRun(Run)
            Throw
        End Try
        Return Run
    End Function

    Private Sub WatchServiceSession(Run As ServiceRun, Log As Action(Of String))
        ' One thread per run, polling both log readers every 500 ms.
        RunInNewThread(Sub()
                           Try
                               Using OutputReader = New HarnessSessionLogReader(Run.Session, True, False), ErrorReader = New HarnessSessionLogReader(Run.Session, True, True)
                                   While True
                                       OutputReader.Poll(Sub(Line As String)
                                                             ' The marker line is consumed rather than logged.
                                                             ' Its PID is stored on the run and the session, and
                                                             ' the record is saved to disk straight away.
                                                             If Line.StartsWith("__DSHL_SVC_PID__=") Then
                                                                 Integer.TryParse(Line.Substring("__DSHL_SVC_PID__=".Length), Run.LinuxPid)
                                                                 Run.Session.LinuxPid = Run.LinuxPid
                                                                 SaveHarnessSession(Run.Session)
                                                             Else
                                                                 Log($"[{Run.Def.Name}] {Line}")
                                                             End If
                                                         End Sub, Run.Proc.HasExited)
                                       ErrorReader.Poll(Sub(Line As String) Log($"[{Run.Def.Name}] {Line}"), Run.Proc.HasExited)
                                       ' The loop ends after one last round of polls once the
                                       ' process has exited.
                                       If Run.Proc.HasExited Then Exit While
                                       Thread.Sleep(500)
                                   End While
                               End Using
                               ' Only the persisted session is forgotten after exit; the run stays
                               ' in Runs until its entry is stopped.
                               ForgetHarnessSession(Run.Session)
                           Catch ex As Exception
                               Logger.Warn(ex, "读取服务独立日志失败", LogBehavior.ToastIfDebug)
                           End Try
                       End Sub, "服务日志 " & Run.Def.Name, ThreadPriority.Normal)
    End Sub

    Public Sub RestorePackServiceSession(Record As HarnessSessionRecord, Proc As Process)
        ' Rebuilds a run from a persisted record, including LinuxPid, so the WSL group can still
        ' be killed after a restart.
        Dim Run As New ServiceRun() With {.Session = Record, .Def = Record.Service, .Proc = Proc, .Port = Record.Port, .Distro = Record.Distro, .Image = Path.GetFileName(Record.ImagePath), .Token = Record.Token, .LinuxPid = Record.LinuxPid, .Profile = Record.Profile}
        SyncLock RunningLock
            ' Appends to an entry's existing list, so several restored records for one entry end
            ' up under the same key.
            If Not Runs.ContainsKey(Record.EntryKey) Then Runs(Record.EntryKey) = New List(Of ServiceRun)()
            Runs(Record.EntryKey).Add(Run)
        End SyncLock
        WatchServiceSession(Run, Sub(Line As String) ModHarness.HarnessLog(Line, LogLevel.Info))
    End Sub
    ''' <summary>
    ''' Walks every registered run under the lock: exited processes have their record forgotten, and
    ''' live ones are saved with their current LinuxPid.
    ''' </summary>
    Public Sub SavePackServiceSessions()
        SyncLock RunningLock
            For Each RunningEntry In Runs.Values
                For Each Run In RunningEntry
                    ' The try is per run, so one failing save does not stop the rest.
                    Try
                        If Run.Session Is Nothing Then Continue For
                        If Run.Proc.HasExited Then
                            ForgetHarnessSession(Run.Session)
                        Else
                            Run.Session.LinuxPid = Run.LinuxPid
                            SaveHarnessSession(Run.Session)
                        End If
                    Catch ex As Exception
                        Logger.Warn(ex, "保存整合包服务恢复记录失败", LogBehavior.ToastIfDebug)
                    End Try
                Next
            Next
        End SyncLock
    End Sub

    ''' <summary>轮询服务 <paramref name="Run"/> 的健康检查地址，直到有响应为止。阻塞当前线程；进程提前退出或超时抛异常。</summary>
    Private Sub WaitServiceReady(Run As ServiceRun, Log As Action(Of String))
        Dim Def = Run.Def
        ' With no port there is nothing to probe, and the service counts as ready at once.
        If Run.Port <= 0 Then Return ' 没有可探测的端口 → 不做健康检查。
        Dim Url As String = $"http://127.0.0.1:{Run.Port}{If(String.IsNullOrWhiteSpace(Def.HealthPath), "/", Def.HealthPath)}"
        ' The timeout has a 5-second floor: readyTimeoutMs 2000 waits 5 s, while 30000 waits 30 s.
        Dim Deadline As DateTime = DateTime.Now.AddMilliseconds(Math.Max(5000, Def.ReadyTimeoutMs))
        While DateTime.Now < Deadline
            ' Checked before every probe, so a crashed service fails fast instead of waiting out
            ' the deadline.
            If Run.Proc.HasExited Then
                Throw New Exception($"整合包服务 {Def.Name} 启动后立即退出（退出码 {Run.Proc.ExitCode}）。" & vbCrLf &
                                    "常见原因：缺少依赖（先去整合包安装日志确认依赖装完）、端口/密钥未配置，或该服务不适用于当前运行方式。")
            End If
            Try
                ' Each request waits up to 3 s. Returning without an exception counts as ready,
                ' and any exception triggers another try after 500 ms.
                NetRequestByClient(Url, Nothing, Nothing, Nothing, "*/*", 3000, Nothing, False, Nothing, False, False)
                Log($"[服务] {Def.Name} 已就绪：{Url}")
                Return
            Catch
                Thread.Sleep(500)
            End Try
        End While
        ' The seconds in the message use integer division, so 7500 ms reads as 7.
        Throw New Exception($"整合包服务 {Def.Name} 在 {Math.Max(5000, Def.ReadyTimeoutMs) \ 1000} 秒内没有就绪（健康检查 {Url} 始终失败）。")
    End Sub

    ''' <summary>停止入口 <paramref name="EntryKey"/> 的全部服务；无登记进程时没有任何动作。</summary>
    Public Sub StopServicesForEntry(EntryKey As String, Optional Log As Action(Of String) = Nothing)
        If String.IsNullOrWhiteSpace(EntryKey) Then Return
        Dim EntryRuns As List(Of ServiceRun) = Nothing
        SyncLock RunningLock
            ' The entry is removed under the lock before anything is killed. This is what a start
            ' still in progress detects through its reference check.
            If Runs.ContainsKey(EntryKey) Then
                EntryRuns = Runs(EntryKey)
                Runs.Remove(EntryKey)
            End If
        End SyncLock
        If EntryRuns Is Nothing Then Return
        For Each Run In EntryRuns
            ' 只动仍属于本会话的进程：先结束 Windows 侧进程树，再结束 WSL 侧进程组。
            If Run.Session Is Nothing OrElse IsHarnessSessionProcess(Run.Session, Run.Proc) Then
                Try
                    If Run.Proc IsNot Nothing AndAlso Not Run.Proc.HasExited Then
                        KillProcessTree(Run.Proc.Id)
                        If Log IsNot Nothing Then Log($"[服务] 已停止 {Run.Def.Name}")
                    End If
                Catch ex As Exception
                    Logger.Warn(ex, $"停止服务 {Run.Def.Name} 失败", LogBehavior.ToastIfDebug)
                End Try
                If Not String.IsNullOrWhiteSpace(Run.Distro) Then
                    Try
                        ' The WSL group is killed only once both the token and the parsed PID are
                        ' known.
                        If Run.Token <> "" AndAlso Run.LinuxPid > 1 Then KillServiceGroupInDistro(Run.Distro, Run.Token, Run.LinuxPid)
                    Catch ex As Exception
                        Logger.Warn(ex, "停止 WSL 侧服务进程失败", LogBehavior.ToastIfDebug)
                    End Try
                End If
            End If
        Next
        ' Sessions of processes that have already exited get forgotten here.
        SavePackServiceSessions()
        For Each Run In EntryRuns
            ' These runs are no longer in Runs, so their ports drop out of the file. The file is
            ' deleted if no other run on the profile has a port, and a profile with several runs
            ' is simply rewritten once per run.
            WriteServicePortsFile(Run.Profile, If(Run.Session?.ServicePortsPath, "")) ' 刷新端口文件，去掉已停止服务的端口。
        Next
    End Sub

    ''' <summary>停止所有正在运行的整合包服务。供应用退出时调用。</summary>
    Public Sub StopAllServices()
        Dim Keys As New List(Of String)()
        SyncLock RunningLock
            ' Keys are copied first because StopServicesForEntry removes entries from the
            ' dictionary.
            Keys.AddRange(Runs.Keys)
        End SyncLock
        For Each Key In Keys
            ' A failure for one key does not prevent the remaining entries from being stopped.
            Try
                StopServicesForEntry(Key)
            Catch ex As Exception
                Logger.Warn(ex, "退出时停止整合包服务失败", LogBehavior.ToastIfDebug)
            End Try
        Next
    End Sub

    ''' <summary>入口 <paramref name="EntryKey"/> 的服务是否还在运行。</summary>
    Public Function HasRunningServices(EntryKey As String) As Boolean
        SyncLock RunningLock
            ' True from the moment a start claims the entry, even while services are still
            ' launching, and also after their processes have exited, until the entry is stopped.
            Return Runs.ContainsKey(EntryKey)
        End SyncLock
    End Function

    ''' <summary>
    ''' 停止 WSL 侧整合包服务的整个进程组：先 SIGTERM，等 1 秒再查一次；若仍在运行，再 SIGKILL 强制结束。
    ''' 
    ''' 两步都先校验 token：token 匹配才代表这个进程仍是本服务实例，避免 PID 被复用时误杀其他进程。
    ''' </summary>
    Private Sub KillServiceGroupInDistro(Distro As String, Token As String, LinuxPid As Integer)
        ' grep -z splits /proc environ on NUL bytes, and -x requires the whole variable to match
        ' exactly. The negative PID makes kill signal the whole process group, and the token is
        ' checked again after the 1-second grace period before SIGKILL.
        Dim Script As String = $"if grep -zqx 'DHSL_SERVICE_ID={Token}' /proc/{LinuxPid}/environ 2>/dev/null; then kill -TERM -- -{LinuxPid}; sleep 1; if grep -zqx 'DHSL_SERVICE_ID={Token}' /proc/{LinuxPid}/environ 2>/dev/null; then kill -KILL -- -{LinuxPid}; fi; fi"
        ' Any failure or timeout is handled by the callers, which log or swallow it.
        RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Distro)} --exec bash -lc {QuoteWindowsArgument(Script)}", 15000, False, True)
    End Sub

    ''' <summary>启动器启动时调用：恢复上次退出后保留在磁盘上的会话。</summary>
    Public Sub CleanupOrphanServices()
        EnsureHarnessSessionsRestored()
    End Sub

    ''' <summary>找出正在监听 TCP <paramref name="Port"/> 的进程 PID（去重）。查询失败返回空表。</summary>
    Private Function PortListeningPids(Port As Integer) As List(Of Integer)
        Dim Result As New List(Of Integer)()
        Try
            ' netstat -ano columns are protocol, local address, foreign address, state and PID;
            ' only rows in the LISTENING state are considered.
            Dim NetRunResult = RunProcessCapture("netstat.exe", "-ano -p tcp", 15000, False, False)
            Dim NetOutput As String = NetRunResult.Item2 & vbCrLf & NetRunResult.Item3
            For Each Line In NetOutput.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                Dim Fields = Line.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If Fields.Length < 5 OrElse Not Fields(3).Equals("LISTENING", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim Pid As Integer = 0
                If Fields(1).EndsWith(":" & Port, StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(Fields(4), Pid) AndAlso Pid > 0 AndAlso Not Result.Contains(Pid) Then Result.Add(Pid)
            Next
        Catch ex As Exception
            Logger.Warn(ex, $"netstat 查询端口 {Port} 的占用进程失败", LogBehavior.ToastIfDebug)
        End Try
        Return Result
    End Function

    ''' <summary>收掉一个没有登记的服务：Windows 侧进程树与 WSL 侧进程组，失败时不抛出。</summary>
    Private Sub KillUnregisteredRun(Run As ServiceRun)
        ' All errors are swallowed, because this runs inside the lock in StartServicesForEntry and
        ' just before a rethrow in StartOne.
        Try
            If Run.Proc IsNot Nothing AndAlso Not Run.Proc.HasExited Then KillProcessTree(Run.Proc.Id)
            If Not String.IsNullOrWhiteSpace(Run.Distro) AndAlso Run.Token <> "" AndAlso Run.LinuxPid > 1 Then
                KillServiceGroupInDistro(Run.Distro, Run.Token, Run.LinuxPid)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>结束 <paramref name="Pid"/> 及其子孙进程（taskkill /T /F）。</summary>
    Private Sub KillProcessTree(Pid As Integer)
        Try
            ' taskkill is taken from the system folder with /T for the whole child tree and /F to
            ' force it, with an 8-second timeout.
            RunProcessCapture(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "taskkill.exe"), $"/PID {Pid} /T /F", 8000, False, False)
        Catch ex As Exception
            Logger.Warn(ex, $"结束残留进程 {Pid} 失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>把 <paramref name="Text"/> 里的 ${port} 换成实际端口。</summary>
    Private Function SubstitutePort(Text As String, Port As Integer) As String
        ' A null value becomes an empty string. The match is case-sensitive, so "${PORT}" is left
        ' as it is, and with port 0 "${port}" becomes "0".
        If Text Is Nothing Then Return ""
        Return Text.Replace("${port}", Port.ToString())
    End Function

    ''' <summary>
    ''' 原生模式下服务命令的解析：写 "node" → 找到的 Node（<see cref="FindWinNode"/>）；绝对路径原样使用；
    ''' 相对路径先按 profile 目录找一下，找不到则留给 PATH 查找。需要 node 却没有时抛出异常。
    ''' </summary>
    Private Function ResolveServiceCommand(Command As String, Node As WinNodeInfo, ProfileDir As String) As String
        ' "node" matches in any case and is never looked up in the profile folder.
        If Command.Equals("node", StringComparison.OrdinalIgnoreCase) Then
            If Node Is Nothing Then Throw New Exception("整合包服务需要 Node.js，但本机没有可用的 Node 运行环境。请在「设置 → 启动」补全环境。")
            Return Node.ExePath
        End If
        If Path.IsPathRooted(Command) Then Return Command
        Dim InProfile As String = Path.Combine(ProfileDir, Command)
        ' Example: "bin\srv.exe" resolves to the copy in the profile folder if it exists there;
        ' otherwise the bare name is handed to process start unchanged.
        If File.Exists(InProfile) Then Return InProfile
        Return Command
    End Function
End Module
