' Runs a floating-orb helper window bound to one launcher-linked instance and keeps it in step
' with the assistant chat. Installation puts the orb agent package into a Windows-native profile.
' At start-up the module picks a connected instance that offers the orb methods, polls orb.prepare
' for a runtime, launches the executable it returns, and polls until the instance reports the
' window connected. RefreshOrbAgent subscribes the timer, chat-change and link-event handlers
' while UiOrbEnabled is set, and the five-second AutoConnect tick then starts, drops or feeds the
' orb. Start and stop share Helper, OrbAgentInstance, Epoch and PendingStop: each stop bumps Epoch
' so an in-flight start abandons itself, and chains its backend shutdown so the next start can
' await it.
Imports System.IO
Imports System.Threading
Imports System.Windows.Threading
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Module ModOrbAgent

    ''' <summary>
    ''' Single-slot gate that StartOrbAgentAsync enters with a zero timeout, so a second start
    ''' attempt, such as a timer tick during a manual start, is dropped rather than queued.
    ''' </summary>
    Private ReadOnly SwitchGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' The orb window process launched by this module, or Nothing when none is owned.
    ''' </summary>
    Private Helper As Process
    ''' <summary>
    ''' Generation counter bumped by every StopOrbAgent. A start captures it and returns at each
    ''' checkpoint where it differs: a start that captured 3 sees 4 after a stop and quits.
    ''' </summary>
    Private Epoch As Integer
    ''' <summary>
    ''' Tail of the chain of backend stop calls. It begins completed, so the first start does not
    ''' wait.
    ''' </summary>
    Private PendingStop As Task = Task.CompletedTask
    ''' <summary>
    ''' Drives AutoConnect every five seconds; a DispatcherTimer ticks on the dispatcher thread it
    ''' was created on.
    ''' </summary>
    Private ReadOnly Monitor As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(5)}

    ''' <summary>
    ''' Id of the instance the orb is bound to, with empty meaning none. It is set before the helper
    ''' starts, so it can be non-empty while OrbAgentRunning is still False.
    ''' </summary>
    Public Property OrbAgentInstance As String = ""
    Public Property OrbAgentStatus As String = "启动鱼已就绪，自动连接已接入启动器的实例。"

    ''' <summary>
    ''' Reports only whether an owned helper process is alive, not whether it has connected to the
    ''' instance.
    ''' </summary>
    Public ReadOnly Property OrbAgentRunning As Boolean
        Get
            Return Helper IsNot Nothing AndAlso Not Helper.HasExited
        End Get
    End Property

    ''' <summary>
    ''' 启动或停止由启动鱼直接拥有的本地悬浮球后端。
    ''' </summary>
    Public Sub RefreshOrbAgent()
        ' Handlers are removed first so repeated calls never subscribe twice; removing a delegate
        ' that was never added does nothing in VB.
        RemoveHandler ModCassie.CassieChanged, AddressOf CassieUpdated
        RemoveHandler Monitor.Tick, AddressOf AutoConnect
        RemoveHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf AgentEvent
        If Settings.Get(Of Boolean)("UiOrbEnabled", Nothing) Then
            AddHandler ModCassie.CassieChanged, AddressOf CassieUpdated
            AddHandler Monitor.Tick, AddressOf AutoConnect
            AddHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf AgentEvent
            Monitor.Start()
            ' Runs one check at once instead of waiting five seconds for the first tick.
            AutoConnect(Nothing, Nothing)
        Else
            Monitor.Stop()
            StopOrbAgent()
        End If
    End Sub

    ''' <summary>
    ''' Kills the owned helper, waits up to three seconds for it to exit, then disposes it either
    ''' way and clears the field. It does nothing when no helper is owned.
    ''' </summary>
    Private Sub KillOwnedHelper()
        If Helper IsNot Nothing Then
            If Not Helper.HasExited Then
                Helper.Kill()
                Helper.WaitForExit(3000)
            End If
            Helper.Dispose()
            Helper = Nothing
        End If
    End Sub

    ''' <summary>
    ''' 停止由启动鱼拥有的本地后端。
    ''' </summary>
    Public Sub StopOrbAgent()
        Monitor.Stop()
        ' Invalidates any StartOrbAgentAsync in progress; that start checks Epoch after its awaits
        ' and kills any window it already launched.
        Interlocked.Increment(Epoch)
        KillOwnedHelper()
        ' The id is captured and cleared before the asynchronous stop, so AutoConnect and later
        ' starts no longer treat the instance as bound.
        Dim ToStop = OrbAgentInstance
        OrbAgentInstance = ""
        ' Chains onto the previous stop so orb.stop calls run in order and a later start awaits
        ' them all. StopBackendAsync swallows failures, so the chain never faults.
        PendingStop = StopBackendAsync(PendingStop, ToStop)
    End Sub

    ''' <summary>
    ''' 为下一次实例启动准备悬浮球运行组件，不打断当前人物。
    ''' </summary>
    Public Sub PrepareOrbForLaunch(Options As HarnessLaunchOptions)
        If Not Settings.Get(Of Boolean)("UiOrbEnabled", Nothing) OrElse Not Options.UseWindowsRuntime Then Return
        ' A Windows-runtime watcher on the same profile that is running or loading means the
        ' profile is in use, so no package is installed under it.
        SyncLock HarnessWatcherList
            If HarnessWatcherList.Any(
                              Function(Watcher As HarnessWatcher) _
                                  Watcher.Options.UseWindowsRuntime AndAlso
                                  Watcher.Options.Profile = Options.Profile AndAlso
                                  (Watcher.State = HarnessState.Running OrElse
                                  Watcher.State = HarnessState.Loading)) Then
                Return
            End If
        End SyncLock
        Dim ProfileDir = DshProfileDirForNative(Options.Profile)
        Dim PackageJsonPath = IO.Path.Combine(ProfileDir, "package.json")
        ' Preparation needs a package.json whose dsh.profile.bundles array already lists
        ' dsh-launcher-link; otherwise it returns quietly. Malformed JSON throws to the caller.
        If Not File.Exists(PackageJsonPath) Then Return
        Dim Bundles = TryCast(JObject.Parse(File.ReadAllText(PackageJsonPath)).
                              SelectToken("dsh.profile.bundles"), JArray)
        If Bundles Is Nothing OrElse Not Bundles.Values(Of String)().
                            Contains("dsh-launcher-link") Then Return
        Dim Entry = ListDshEntries().FirstOrDefault(
                        Function(E As DshEntry) E.EntryKey = Options.SessionEntryKey)
        ' The session entry's base version must support launcher plugins, the same test
        ' InstallOrbAgentOptions applies before it throws.
        If Entry Is Nothing OrElse Not SupportsLauncherPlugin(Entry.BaseVersion) Then Return
        Dim AgentPackagePath = IO.Path.Combine(ProfileDir,
                                               "node_modules", "dshl-orb-agent", "package.json")
        ' Counts as installed only when the agent package records version 0.2.3 and the bundle is
        ' listed. A missing file, another version or a missing bundle entry all lead to a
        ' reinstall.
        If File.Exists(AgentPackagePath) AndAlso
           CStr(JObject.Parse(File.ReadAllText(AgentPackagePath))("version")) = "0.2.3" AndAlso
           Bundles.Values(Of String)().Contains("dshl-orb-agent") Then Return
        HarnessLog("正在自动准备启动鱼悬浮球组件……", LogLevel.Info)
        InstallOrbAgentOptions(Options)
    End Sub

    ''' <summary>
    ''' 将启动鱼的悬浮球运行组件安装到用户选择的 Windows 原生实例中。
    ''' </summary>
    Public Sub InstallOrbAgent(Watcher As HarnessWatcher)
        If Watcher Is Nothing Then Throw New ArgumentNullException("Watcher")
        InstallOrbAgentOptions(Watcher.Options)
    End Sub

    ''' <summary>
    ''' Works in a fixed order: install the bundled launcher plugin, extract the embedded package,
    ''' run the plugin add operation, then rewrite the profile bundles under the pnpm lock. Any step
    ''' that fails throws and stops the rest.
    ''' </summary>
    Private Sub InstallOrbAgentOptions(Options As HarnessLaunchOptions)
        If Not Options.UseWindowsRuntime Then Throw New InvalidOperationException("电脑操作需要 Windows 原生实例。")
        Dim Entry = ListDshEntries().FirstOrDefault(Function(E As DshEntry) E.EntryKey = Options.SessionEntryKey)
        If Entry Is Nothing OrElse Not SupportsLauncherPlugin(Entry.BaseVersion) Then Throw New InvalidOperationException("当前智能悬浮球支持 dsh 0.2.0-rc.2。")
        Dim Dsh = FindWinDsh(Options.DshVersionDir)
        If Dsh Is Nothing Then Throw New IO.FileNotFoundException("找不到实例使用的 dsh。")

        Dim Target = New PluginTarget With {
            .IsNative = True,
            .Distro = "windows",
            .Profile = Options.Profile,
            .Executable = Dsh.CmdPath
        }
        InstallBundledLauncherPlugin(Target)

        Dim PluginDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Plugins")
        Directory.CreateDirectory(PluginDir)
        ' The fixed, versioned file name gives the add command a stable path; the file is
        ' overwritten on every install.
        Dim PackagePath = IO.Path.Combine(PluginDir, "dshl-orb-agent-0.2.3.tgz")
        ' A Nothing stream means the resource is not embedded and becomes an IOException;
        ' otherwise the bytes are buffered and written in one call.
        Using PackageStream = GetType(ModOrbAgent).Assembly.
                GetManifestResourceStream("DSHL.OrbAgent.tgz"), Bytes = New IO.MemoryStream()
            If PackageStream Is Nothing Then Throw New IOException("缺少智能悬浮球组件。")
            PackageStream.CopyTo(Bytes)
            File.WriteAllBytes(PackagePath, Bytes.ToArray())
        End Using

        Dim PluginLoader As ModLoader.LoaderCombo(Of Integer) = Nothing
        ' The operation is created through RunInUiWait, and the next line relies on PluginLoader
        ' being assigned once that returns. The file path is quoted so a path with spaces stays
        ' one argument.
        RunInUiWait(Sub() PluginLoader = ModPluginExperience.StartPluginOperation(
            Target, "启用智能悬浮球", $"add {QuoteWindowsArgument("file:" & PackagePath)}", "dshl-orb-agent", False, Nothing))
        ' Blocks this thread until the add operation finishes, so the profile edit below sees its
        ' result.
        PluginLoader.WaitForExit(Nothing, Nothing, False, Nothing, Nothing)
        ' Holds the pnpm directory lock for this target so the bundles edit cannot interleave with
        ' another pnpm operation on the same profile.
        Using ModPnpmOperations.AcquirePnpmDirectory(ModPnpmOperations.PluginPnpmKey(Target))
            Dim PackageJsonPath = IO.Path.Combine(DshProfileDirForNative(Target.Profile), "package.json")
            Dim PackageMetadata = JObject.Parse(File.ReadAllText(PackageJsonPath))
            Dim Bundles = DirectCast(PackageMetadata.SelectToken("dsh.profile.bundles"), JArray)
            If Bundles Is Nothing Then Throw New IOException("实例配置缺少 bundles，智能组件未启用，请检查 profile 配置。")
            Dim Changed = False
            ' Walks backwards so RemoveAt never shifts an unvisited index. For
            ' ["a","dsh-orb","dsh-orb"] it removes index 2, then index 1.
            For Index = Bundles.Count - 1 To 0 Step -1
                If CStr(Bundles(Index)) = "dsh-orb" Then
                    Bundles.RemoveAt(Index)
                    Changed = True
                End If
            Next
            ' dshl-orb-agent is added at most once, and Changed means the file is rewritten only
            ' when the bundles actually differ.
            If Not Bundles.Values(Of String)().Contains("dshl-orb-agent") Then
                Bundles.Add("dshl-orb-agent")
                Changed = True
            End If
            If Changed Then
                ' Writes a uniquely named temp file beside package.json, then File.Replace swaps
                ' it in, so readers never see a half-written profile. The encoding is UTF-8
                ' without a BOM.
                Dim TempProfile = PackageJsonPath & ".dshl-orb-" & Guid.NewGuid().ToString("N")
                IO.File.WriteAllText(TempProfile, PackageMetadata.ToString(), New Text.UTF8Encoding(False))
                IO.File.Replace(TempProfile, PackageJsonPath, Nothing)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each tick handles one case. If disabled, it stops the timer. If the helper runs but its
    ''' instance has left the link, it stops and refreshes. If still connected, it pushes
    ''' notifications. Otherwise it tries to start on a candidate.
    ''' </summary>
    Private Async Sub AutoConnect(Sender As Object, Args As EventArgs)
        If Not Settings.Get(Of Boolean)("UiOrbEnabled", Nothing) Then
            Monitor.Stop()
            Return
        End If
        If OrbAgentRunning AndAlso Not ModLauncherLink.ConnectedLauncherInstances().Contains(OrbAgentInstance) Then
            StopOrbAgent()
            OrbRefresh()
            Return
        End If
        If OrbAgentRunning Then
            Try
                ' Sends at most 100 task notifications per tick. Failures are ignored and retried
                ' on the next tick.
                Await CallOrb(OrbAgentInstance, "orb.notifications",
                          New JObject From {
                              {"items", New JArray(TaskNotificationSnapshot().Take(100))}
                          })
            Catch
            End Try
            Return
        End If
        ' Candidates must advertise both orb.prepare and orb.cassie.configure.
        Dim Instances = LauncherInstanceSnapshot().OfType(Of JObject).Where(
                    Function(I) I("methods").Values(Of String)().Contains("orb.prepare") AndAlso
                    I("methods").Values(Of String)().Contains("orb.cassie.configure")).ToArray()
        Dim RecordedId = Settings.Get(Of String)("UiOrbInstance", Nothing)
        ' Prefers the instance remembered in UiOrbInstance and falls back to the first candidate.
        Dim Instance = Instances.FirstOrDefault(
                    Function(I As JObject) CStr(I("instanceId")) = RecordedId)
        If Instance Is Nothing Then Instance = Instances.FirstOrDefault()
        If Instance Is Nothing Then
            OrbAgentStatus = "启动鱼已就绪，自动接入启动器中的会话；人物组件将在受支持实例下次启动时准备。"
            Return
        End If
        Try
            ' Failures become the status text; as an Async Sub this method has no caller to
            ' receive them.
            Await StartOrbAgentAsync(CStr(Instance("instanceId")))
        Catch Ex As Exception
            OrbAgentStatus = Ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Events from any instance other than the bound one are ignored. orb.cassie actions run here,
    ''' while every other event is marshalled through RunInUi.
    ''' </summary>
    Private Async Sub AgentEvent(Id As String, Name As String, Data As JToken)
        If Id = OrbAgentInstance Then
            If Name = "orb.cassie" Then
                Try
                    Select Case CStr(Data("action"))
                        Case "prompt"
                            Await SendCassieAsync(CStr(Data("text")))
                        Case "new"
                            ClearCassie()
                        Case "stop"
                            StopCassie()
                        Case "permission"
                            Dim Preset As String = CStr(Data("preset"))
                            ' Maps each preset to the stored AssistantPermissionMode code:
                            ' danger-full-access to "1", read-only to "2", workspace-write to "0".
                            ' Unknown presets change nothing.
                            If {"read-only", "workspace-write", "danger-full-access"}.Contains(Preset) Then
                                RunInUiWait(Sub() Settings.Set("AssistantPermissionMode",
                                            If(Preset = "danger-full-access", "1",
                                            If(Preset = "read-only", "2", "0")), Nothing))
                            End If
                    End Select
                Catch Ex As Exception
                    CassieStatus = Ex.Message
                End Try
                ' Runs after success or failure, so the orb receives either the new chat state or
                ' the error status.
                CassieUpdated()
            Else
                RunInUi(Sub()
                            Select Case Name
                                Case "orb.open-main"
                                    FrmMain.ShowWindowToTop()
                                    FrmMain.PageChange(FormMain.PageType.Assistant, FormMain.PageSubType.Default)
                                Case "orb.clear-notices"
                                    ClearTaskNotifications()
                                Case "orb.open-instance"
                                    Dim Watcher As HarnessWatcher
                                    SyncLock HarnessWatcherList
                                        ' The watcher is matched by its LauncherLinkId and must be
                                        ' running; otherwise nothing opens.
                                        Watcher = HarnessWatcherList.FirstOrDefault(
                                                        Function(W As HarnessWatcher) _
                                                            W.Options.LauncherLinkId = CStr(Data("instanceId")) AndAlso
                                                            W.State = HarnessState.Running)
                                    End SyncLock
                                    If Watcher IsNot Nothing Then OpenDshWeb(Watcher, Settings.Get(Of Integer)("DshOpenMode", Nothing) = 1)
                                ' A disable coming from the orb persists UiOrbEnabled as False
                                ' before disposing the orb.
                                Case "orb.disabled"
                                    Settings.Set("UiOrbEnabled", False, Nothing)
                                    OrbDispose()
                            End Select
                        End Sub, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards chat changes only while a helper is alive; send failures are dropped.
    ''' </summary>
    Private Async Sub CassieUpdated()
        If Not OrbAgentRunning Then Return
        Try
            Await SendCassieState(OrbAgentInstance)
        Catch
        End Try
    End Sub

    Private Async Function SendCassieState(Id As String) As Task
        Dim Items As New JArray
        ' Keeps user and assistant messages with non-empty content. Reverse, Take(60) and Reverse
        ' keep the last 60 in their original order.
        For Each Message In CassieSnapshot().Where(Function(M As JObject)
                                                       Return {"user", "assistant"}.Contains(CStr(M("role"))) AndAlso
                                                              Not String.IsNullOrEmpty(CStr(M("content")))
                                                   End Function).Reverse().Take(60).Reverse()
            Dim Text As String = CStr(Message("content"))
            ' Content over 3000 characters is cut to its first 2970 plus a line break and a note;
            ' a 5000-character reply becomes 2970 characters and the note.
            Items.Add(New JObject From {{"role", Message("role")},
                                        {"content", If(Text.Length > 3000, Text.Substring(0, 2970) & vbCrLf & "（完整内容见助手页）", Text)}})
        Next
        ' The reverse of the mapping in AgentEvent: "1" to danger-full-access, "2" to read-only,
        ' and anything else, including "0" or unset, to workspace-write. Status is capped at 1000
        ' characters.
        Dim Permission = Settings.Get(Of String)("AssistantPermissionMode", Nothing)
        Await CallOrb(Id, "orb.cassie.publish",
                      New JObject From {{"messages", Items},
                                        {"busy", CassieBusy},
                                        {"status", If(CassieStatus.Length > 1000, CassieStatus.Substring(0, 1000), CassieStatus)},
                                        {"permission", If(Permission = "1", "danger-full-access",
                                                          If(Permission = "2", "read-only", "workspace-write"))}})
    End Function

    ''' <summary>
    ''' Every orb request passes through here, and a response whose ok field is false becomes an
    ''' InvalidOperationException.
    ''' </summary>
    Private Async Function CallOrb(Id As String, Method As String, Optional Data As JObject = Nothing) As Task(Of JObject)
        Dim Response = Await ModLauncherLink.RequestLauncherInstanceAsync(Id, Method, Data)
        If Not CBool(Response("ok")) Then Throw New InvalidOperationException("实例的智能悬浮球操作失败，请查看此实例日志。")
        Return DirectCast(Response("result"), JObject)
    End Function

    Public Async Function StartOrbAgentAsync(Id As String) As Task
        Dim Entered = Await SwitchGate.WaitAsync(0)
        If Not Entered Then Return
        ' Handlers are re-subscribed with remove-then-add, so a start works without
        ' RefreshOrbAgent and never doubles them.
        RemoveHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf AgentEvent
        AddHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf AgentEvent
        RemoveHandler ModCassie.CassieChanged, AddressOf CassieUpdated
        AddHandler ModCassie.CassieChanged, AddressOf CassieUpdated

        Dim Generation = Epoch
        Try
            ' Waits for earlier stop calls, so an old orb.stop cannot land after this start's
            ' prepare on the same instance.
            Await PendingStop
            If Epoch <> Generation Then Return

            Dim Info = LauncherInstanceSnapshot().OfType(Of JObject).
                       FirstOrDefault(Function(I As JObject) CStr(I("instanceId")) = Id)
            If Info Is Nothing OrElse Not Info("methods").
                                          Values(Of String)().Contains("orb.cassie.configure") Then
                Throw New InvalidOperationException("实例组件将在下次启动时自动准备，启动鱼对话仍可使用。")
            End If

            If OrbAgentRunning AndAlso OrbAgentInstance = Id Then Return
            ' Switching instances is refused while the current orb reports busy. Otherwise its
            ' backend is stopped and its window killed.
            If OrbAgentRunning Then
                Dim State = Await CallOrb(OrbAgentInstance, "orb.status")
                If CBool(State("busy")) Then
                    Throw New InvalidOperationException("当前悬浮球正在执行任务，请先停止前台任务再切换实例。")
                End If
                Await CallOrb(OrbAgentInstance, "orb.stop")
                KillOwnedHelper()
            End If

            OrbAgentInstance = Id
            OrbAgentStatus = "正在准备智能悬浮球；首次使用会下载并校验独立运行组件……"
            ' Polls orb.prepare every 1.5 seconds for up to eight minutes. The first call comes
            ' before any deadline check, so there is always one attempt. A failed phase throws,
            ' and a stop during the wait returns.
            Dim Deadline As Date = Date.UtcNow.AddMinutes(8)
            Dim Prepared As JObject = Nothing
            Do
                Prepared = Await CallOrb(Id, "orb.prepare")
                If CStr(Prepared("phase")) = "failed" Then Throw New InvalidOperationException("悬浮球运行组件准备失败，请检查网络后重试。")
                If CStr(Prepared("phase")) = "ready" Then Exit Do
                If Epoch <> Generation Then Return
                Await Task.Delay(1500)
            Loop While Date.UtcNow < Deadline

            If CStr(Prepared("phase")) <> "ready" Then
                Throw New TimeoutException("准备悬浮球超时，请稍后重试。")
            End If
            ' A stop or disable that arrived during preparation tells the instance to stop instead
            ' of continuing.
            If Epoch <> Generation OrElse Not Settings.Get(Of Boolean)("UiOrbEnabled", Nothing) Then
                Await CallOrb(Id, "orb.stop")
                Return
            End If

            Await ApplyOrbAvatarAsync(Id)
            Await CallOrb(Id, "orb.cassie.configure", New JObject From {{"enabled", True}})
            Await SendCassieState(Id)
            Dim Binary = CStr(Prepared("binary"))
            Dim Script = CStr(Prepared("script"))
            ' The prepared binary and script must both exist, and the binary must be an .exe,
            ' before anything is launched.
            If Not IO.File.Exists(Binary) OrElse Not IO.File.Exists(Script) OrElse
               IO.Path.GetExtension(Binary).ToLowerInvariant() <> ".exe" Then
                Throw New IOException("悬浮球运行组件不完整。")
            End If
            ' One browser data directory under local app data is shared by every instance's orb
            ' window.
            Dim BrowserProfile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                 "DSHL", "Orb", "Browser")
            IO.Directory.CreateDirectory(BrowserProfile)
            Dim StartInfo As New ProcessStartInfo(Binary,
                                                  QuoteWindowsArgument("--user-data-dir=" & BrowserProfile) & " " &
                                                  QuoteWindowsArgument(Script)) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WorkingDirectory = IO.Path.GetDirectoryName(Script),
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
            ' ELECTRON_RUN_AS_NODE would make an Electron executable run as plain Node, so it is
            ' removed from the inherited environment.
            StartInfo.EnvironmentVariables.Remove("ELECTRON_RUN_AS_NODE")
            StartInfo.EnvironmentVariables("DSH_ORB_SOCKET") = "127.0.0.1:" & CStr(Prepared("port"))
            StartInfo.EnvironmentVariables("DSH_ORB_TOKEN") = CStr(Prepared("token"))
            StartInfo.EnvironmentVariables("DSH_ORB_WEB_PORT") = CStr(Prepared("webPort"))
            StartInfo.EnvironmentVariables("DSHL_PARENT_PID") = CStr(Process.GetCurrentProcess().Id)
            ' Size is clamped to 40..80: an unset 0 becomes 40, and 120 becomes 80.
            StartInfo.EnvironmentVariables("DSHL_ORB_SIZE") =
                CStr(Math.Max(40, Math.Min(80, Settings.Get(Of Integer)("UiOrbSize", Nothing))))
            KillOwnedHelper()
            Helper = Process.Start(StartInfo)
            ' Output is redirected and read asynchronously with empty handlers, which drains both
            ' pipes without using the text.
            AddHandler Helper.OutputDataReceived, Sub(S As Object, E As DataReceivedEventArgs)
                                                  End Sub
            AddHandler Helper.ErrorDataReceived, Sub(S As Object, E As DataReceivedEventArgs)
                                                 End Sub
            Helper.BeginOutputReadLine()
            Helper.BeginErrorReadLine()

            Dim Connected = False
            ' At most 40 polls 250 ms apart, about ten seconds plus request time.
            For I = 1 To 40
                ' A stop that ran before the window was started found no helper to kill, so the
                ' window is killed here.
                If Epoch <> Generation Then
                    KillOwnedHelper()
                    Return
                End If
                If Not OrbAgentRunning Then
                    Throw New InvalidOperationException("悬浮球窗口启动后退出，请检查运行组件后重试。")
                End If
                Dim State = Await CallOrb(Id, "orb.status")
                If CBool(State("connected")) Then
                    Connected = True
                    Exit For
                End If
                Await Task.Delay(250)
            Next
            ' An unconnected window is killed before the timeout is reported.
            If Not Connected Then
                KillOwnedHelper()
                Throw New TimeoutException("悬浮球未能连接此实例，请重试。")
            End If
            Await CallOrb(Id, "orb.notifications", New JObject From {
                {"items", New JArray(TaskNotificationSnapshot().Take(100))}
            })
            ' Remembered only after a successful connection, so AutoConnect prefers this instance
            ' next time.
            Settings.Set("UiOrbInstance", Id, Nothing)
            OrbAgentStatus = "已自动连接实例，启动鱼可协调所有已连接的会话。"
            Await SendCassieState(Id)
            HideNotificationOrb()
        Finally
            ' Released on every path, including the early returns inside the Try.
            SwitchGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' 将启动鱼的自定义人物或实例选择的预置人物应用到当前悬浮球。
    ''' </summary>
    Public Async Function ApplyOrbAvatarAsync(Optional Id As String = Nothing) As Task
        ' Defaults to the bound instance, and does nothing when no instance is bound.
        If String.IsNullOrEmpty(Id) Then Id = OrbAgentInstance
        If String.IsNullOrEmpty(Id) Then Return
        Dim CustomAvatar = Settings.Get(Of String)("UiOrbCustomAvatar", Nothing)
        ' A non-empty custom path wins; otherwise the preset id is sent. In VB a Nothing string
        ' equals "", so an unset custom avatar also uses the preset.
        Await CallOrb(Id, "orb.avatar",
                          If(CustomAvatar <> "",
                             New JObject From {{"path", CustomAvatar}},
                             New JObject From {
                                 {"id", Settings.Get(Of String)("UiOrbAvatar", Nothing)}
                             }))
    End Function

    ''' <summary>
    ''' Awaits the previous stop, then stops this id unless it is empty. Errors are swallowed so
    ''' later links in the chain still run.
    ''' </summary>
    Private Async Function StopBackendAsync(Previous As Task, Id As String) As Task
        Try
            Await Previous
            If Id <> "" Then Await CallOrb(Id, "orb.stop")
        Catch
        End Try
    End Function
End Module
