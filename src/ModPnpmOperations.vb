' Serialises, edits and repairs pnpm-managed pack directories. AcquirePnpmDirectory hands out a
' per-directory named-mutex lease, so only one install, repair or delete runs on a directory at a
' time. UpdatePnpmBuildSetting rewrites build-permission YAML as plain text, and
' RunPnpmImportSteps runs loader steps in sequence while feeding their progress into a parent
' task. Deletion first renames a directory into a sibling .dshl-trash folder; background threads
' then remove it without following links, and ResumeNativeDirectoryCleanup re-queues any
' leftovers. NativePackRecovery and WslPackRecovery move an old pack aside before an overwrite
' import, copy its data back without dependency folders, and roll back on Dispose unless Commit
' was called. MovePackDirectory retries a blocked move after stopping verified session process
' trees and closing Shell windows that are open inside the pack.
Imports System.IO
Imports System.Management
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MeloongCore
Imports Newtonsoft.Json

Public Module ModPnpmOperations
    ''' <summary>
    ''' Hashing the key with SHA-256 yields 64 hex characters, so a key of any length becomes a
    ''' valid mutex name; "Local\" limits the lock to the current session. WaitOne(0) does not wait:
    ''' a busy directory fails at once with an IOException. The returned lease must be disposed on
    ''' the thread that acquired it, because a mutex can only be released by its owning thread.
    ''' </summary>
    Public Function AcquirePnpmDirectory(Key As String) As IDisposable
        ' Trailing separators are trimmed so "C:\a\" and "C:\a" share one mutex; case is not
        ' normalised here, which is why native callers pass NativePnpmKey output.
        Dim Bytes = Encoding.UTF8.GetBytes(Key.TrimEnd("\"c, "/"c))
        Dim Hash As String
        Using Sha = Security.Cryptography.SHA256.Create()
            Hash = BitConverter.ToString(Sha.ComputeHash(Bytes)).Replace("-", "")
        End Using
        ' The mutex is created unowned (False), so ownership comes only from the WaitOne below.
        Dim Gate As New Mutex(False, "Local\DSHL.Dependency." & Hash)
        Try
            Dim Acquired As Boolean
            Try
                Acquired = Gate.WaitOne(0)
            Catch ex As AbandonedMutexException
                Acquired = True
            End Try
            If Not Acquired Then Throw New IOException("此目录正在安装、修复或删除依赖，请等待任务结束后重试。")
            Return New DirectoryLease(Gate)
        Catch
            Gate.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Example: "c:\Packs\a\" becomes "C:\PACKS\A", so path spellings that differ only in case or a
    ''' trailing slash lock the same mutex.
    ''' </summary>
    Public Function NativePnpmKey(Directory As String) As String
        Return Path.GetFullPath(Directory).TrimEnd("\"c).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Native targets key on the profiles\&lt;profile&gt; folder under the pack home. WSL targets
    ''' get a "wsl:&lt;distro&gt;:&lt;expr&gt;" string that is not upper-cased, so it is
    ''' case-sensitive and its lower-case prefix keeps it apart from the upper-cased native keys.
    ''' </summary>
    Public Function PluginPnpmKey(Target As ModPluginExperience.PluginTarget) As String
        If Target.IsNative Then
            Return NativePnpmKey(Path.Combine(ModDshHome.PackHomeNative(Target.Profile), "profiles", Target.Profile))
        Else
            Return "wsl:" & Target.Distro & ":" & ModDshHome.DshProfileDirForBashExpr(Target.Profile)
        End If
    End Function

    ''' <summary>
    ''' Edits the text line by line rather than parsing YAML. CR characters are dropped, so the
    ''' output uses LF only, has trailing whitespace trimmed and ends with exactly one LF. Because
    ''' the method only returns new text, any exception leaves the caller's content unchanged.
    ''' </summary>
    Public Function UpdatePnpmBuildSetting(Content As String, Package As String, AllowAll As Boolean) As String
        Dim Lines = Content.Replace(vbCr, "").Split(vbLf.ToCharArray, StringSplitOptions.None).ToList
        If AllowAll Then
            ' The pattern is anchored at column 0, so an indented key of the same name inside
            ' another map is not touched.
            Dim index = Lines.FindIndex(Function(i) RegularExpressions.Regex.IsMatch(i, "^dangerouslyAllowAllBuilds\s*:"))
            If index >= 0 Then
                Lines(index) = "dangerouslyAllowAllBuilds: true"
            Else
                Lines.Add("dangerouslyAllowAllBuilds: true")
            End If
        Else
            ' A newline inside the package name would inject extra YAML lines, so such names are
            ' rejected along with blank ones.
            If String.IsNullOrWhiteSpace(Package) OrElse Package.Contains(vbLf) OrElse Package.Contains(vbCr) Then
                Throw New ArgumentException("无效的构建包名。")
            End If
            ' For a package reference that contains a GitHub codeload URL, every top-level
            ' "dangerouslyAllowAllBuilds: true" line (optionally followed by a comment) is
            ' removed, so the explicit allowBuilds entry added below is what grants the build.
            If Package.Contains("@https://codeload.github.com/") Then Lines.RemoveAll(Function(i) Regex.IsMatch(i, "^dangerouslyAllowAllBuilds\s*:\s*true\s*(?:#.*)?$"))
            Dim Header = Lines.FindIndex(Function(i) RegularExpressions.Regex.IsMatch(i, "^allowBuilds\s*:"))
            If Header < 0 Then
                Lines.Add("allowBuilds:")
                Header = Lines.Count - 1
            ElseIf Not Regex.IsMatch(Lines(Header), "^allowBuilds\s*:\s*(?:#.*)?$") Then
                Throw New IOException("allowBuilds 使用内联格式，请改为分行格式后重试；原配置未修改。")
            End If
            Dim [Stop] = Header + 1
            Do While [Stop] < Lines.Count AndAlso (String.IsNullOrWhiteSpace(Lines([Stop])) OrElse Char.IsWhiteSpace(Lines([Stop]).FirstOrDefault) OrElse Lines([Stop]).StartsWith("#"))
                [Stop] += 1
            Loop
            ' JSON serialisation gives a double-quoted, escaped string, which is also a valid YAML
            ' double-quoted scalar; @scope/pkg becomes "@scope/pkg" with its quotes.
            Dim PlainKey = JsonConvert.SerializeObject(Package)
            ' Matches an existing entry at exactly two spaces of indent, whether written bare, in
            ' the JSON double-quoted form, or single-quoted with YAML '' escaping. Other indents
            ' or quoting do not match, and a new entry is inserted instead.
            Dim Pattern = "^  (?:" & Regex.Escape(Package) & "|" & Regex.Escape(PlainKey) & "|'" & Regex.Escape(Package.Replace("'", "''")) & "')\s*:"
            Dim ExistingIndex = -1
            For I = Header + 1 To [Stop] - 1
                If Not Regex.IsMatch(Lines(I), Pattern) Then Continue For
                ' Two matching keys make the target ambiguous, so the method throws before any
                ' line is changed.
                If ExistingIndex >= 0 Then Throw New IOException("allowBuilds 中存在重复包名，原配置未修改。")
                ExistingIndex = I
            Next
            Dim Item = "  " & PlainKey & ": true"
            If ExistingIndex >= 0 Then
                Lines(ExistingIndex) = Item
            Else
                ' New entries go directly under the header. When the header was just appended,
                ' Header + 1 equals Count and the insert simply appends.
                Lines.Insert(Header + 1, Item)
            End If
        End If
        Return String.Join(vbLf, Lines).TrimEnd() & vbLf
    End Function

    ''' <summary>
    ''' Runs the steps strictly one after another on the calling thread and polls each step until it
    ''' leaves Loading or Waiting. Only steps whose first generic argument is String receive Input;
    ''' all other steps get Nothing.
    ''' </summary>
    Public Sub RunPnpmImportSteps(Steps As IEnumerable(Of ModLoader.LoaderBase), Parent As ModLoader.LoaderTask(Of String, Integer), Input As String)
        Dim Items = Steps.ToList
        For Index = 0 To Items.Count - 1
            ' Cancellation is checked before every step and again on every 100 ms poll.
            Parent.CreateCancellationToken().ThrowIfCancellationRequested()
            Dim Task = Items(Index)
            Dim RunningThread As Thread = Nothing
            Try
                Dim Parameters = Task.GetType().GetGenericArguments()
                Parent.Name = Task.Name
                Task.Start(If(Parameters.Length > 0 AndAlso Parameters(0) Is GetType(String), Input, Nothing), True)
                ' The worker thread is read by reflection from a LastRunningThread field; when
                ' that field is absent or does not hold a Thread, there is no join in the Finally
                ' block.
                Dim ThreadField = Task.GetType().GetField("LastRunningThread")
                If ThreadField IsNot Nothing Then RunningThread = TryCast(ThreadField.GetValue(Task), Thread)
                Do While Task.State = ModBase.LoadState.Loading OrElse Task.State = ModBase.LoadState.Waiting
                    Parent.CreateCancellationToken().ThrowIfCancellationRequested()
                    ' Overall progress is (index + step progress) / count. Example: with 3 steps
                    ' and the second at 0.5, this gives (1 + 0.5) / 3 = 0.5. Math.Max stops a
                    ' negative step progress from pulling the value backwards.
                    Parent.Progress = (Index + Math.Max(0, Task.Progress)) / Items.Count
                    Parent.ProgressIndeterminate = Task.ProgressIndeterminate
                    Parent.ProgressDetail = Task.ProgressDetail
                    Thread.Sleep(100)
                Loop
                ' Any end state other than Finished is an error: Canceled becomes
                ' OperationCanceledException, and anything else wraps the step's Error.
                If Task.State <> ModBase.LoadState.Finished Then
                    If Task.State = ModBase.LoadState.Canceled Then Throw New OperationCanceledException()
                    Throw New Exception(Task.Name & "失败", Task.Error)
                End If
            Finally
                ' This also runs when cancellation throws mid-poll. A step that is still active is
                ' cancelled, and then the method waits for its thread to exit, so the step cannot
                ' overlap the next one or the caller.
                If Task.State = ModBase.LoadState.Loading OrElse Task.State = ModBase.LoadState.Waiting Then Task.Cancel()
                If RunningThread IsNot Nothing Then
                    Do While RunningThread.IsAlive
                        ' Joins in 200 ms slices and swallows ThreadInterruptedException, so an
                        ' interrupt on this thread does not end the wait early.
                        Try : RunningThread.Join(200) : Catch ex As ThreadInterruptedException : End Try
                    Loop
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' True only for the three node_modules folders at Root, Root\profiles and
    ''' Root\profiles\&lt;Profile&gt;, compared case-insensitively after full-path normalisation;
    ''' node_modules folders nested anywhere else return False.
    ''' </summary>
    Public Function IsPackDependencyDirectory(Root As String, Item As String, Profile As String) As Boolean
        Dim Target = Path.GetFullPath(Item).TrimEnd("\"c)
        Return {Path.Combine(Root, "node_modules"), Path.Combine(Root, "profiles", "node_modules"), Path.Combine(Root, "profiles", Profile, "node_modules")}.Any(Function(i) String.Equals(Path.GetFullPath(i), Target, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Full paths that a background thread is currently deleting, compared case-insensitively; it
    ''' is always accessed under SyncLock and keeps two threads from deleting the same staged
    ''' folder.
    ''' </summary>
    Private ReadOnly CleanupPending As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Frees the original path at once with a rename into &lt;parent&gt;\.dshl-trash\&lt;32-hex
    ''' guid&gt;; the actual deletion happens later through QueueStagedDirectoryCleanup. Returns
    ''' Nothing when the target does not exist. A drive root is refused: "C:\" normalises to "C:",
    ''' which equals its trimmed path root.
    ''' </summary>
    Public Function StageDirectoryForDeletion(Target As String) As String
        Dim Root = Path.GetFullPath(Target).TrimEnd("\"c)
        If Root = Path.GetPathRoot(Root).TrimEnd("\"c) Then Throw New IOException("不能删除磁盘根目录。")
        If Not Directory.Exists(Root) Then Return Nothing
        Dim TrashRoot = Path.Combine(Path.GetDirectoryName(Root), ".dshl-trash")
        ' An existing trash folder that is a reparse point is refused, so the staged directory is
        ' not moved through a link to another location.
        If Directory.Exists(TrashRoot) AndAlso CBool(File.GetAttributes(TrashRoot) And FileAttributes.ReparsePoint) Then Throw New IOException("待清理目录不能是链接。")
        Directory.CreateDirectory(TrashRoot)
        ' The "N" format gives 32 lowercase hex digits, which is exactly the name pattern the
        ' cleanup methods accept.
        Dim Stage = Path.Combine(TrashRoot, Guid.NewGuid().ToString("N"))
        Directory.Move(Root, Stage)
        Return Stage
    End Function

    ''' <summary>
    ''' Accepts only a folder whose parent is named exactly ".dshl-trash" (ordinal comparison) and
    ''' whose own name is 32 lowercase hex digits; anything else throws. The method returns
    ''' immediately, and the deletion runs on a new thread.
    ''' </summary>
    Public Sub QueueStagedDirectoryCleanup(Staged As String)
        If String.IsNullOrEmpty(Staged) Then Exit Sub
        Dim Root = Path.GetFullPath(Staged)
        If Not String.Equals(Path.GetFileName(Path.GetDirectoryName(Root)), ".dshl-trash", StringComparison.Ordinal) OrElse
            Not Regex.IsMatch(Path.GetFileName(Root), "^[a-f0-9]{32}$") Then Throw New IOException("无效的待清理目录。")
        SyncLock CleanupPending
            ' If Add returns False the folder is already queued, so a duplicate call does nothing.
            If Not CleanupPending.Add(Root) Then Exit Sub
        End SyncLock
        ModBase.RunInNewThread(Sub()
                                   Try
                                       ' The parent is checked again on the worker thread, because
                                       ' it could have been replaced by a link after queueing.
                                       If CBool(File.GetAttributes(Path.GetDirectoryName(Root)) And FileAttributes.ReparsePoint) Then Throw New IOException("待清理目录变成了链接。")
                                       ' Up to three tries with a 1 s pause after each failure.
                                       ' IOException and UnauthorizedAccessException are retried,
                                       ' and the third one is rethrown to the logger below; other
                                       ' exception types skip the retries.
                                       For Attempt = 1 To 3
                                           Try
                                               If Directory.Exists(Root) Then DeleteDirectoryWithoutFollowingLinks(Root)
                                               Exit For
                                           Catch ex As IOException
                                               If Attempt = 3 Then Throw
                                           Catch ex As UnauthorizedAccessException
                                               If Attempt = 3 Then Throw
                                           End Try
                                           Thread.Sleep(1000)
                                       Next
                                   Catch ex As Exception
                                       ' A failure is only logged. The staged folder stays on
                                       ' disk, where ResumeNativeDirectoryCleanup can find it
                                       ' again.
                                       Logger.Warn(ex, "后台清理暂未完成；下次进入版本选择时重试：" & Root, LogBehavior.ToastIfDebug)
                                   Finally
                                       ' The entry is removed whatever the outcome, so a later
                                       ' call can queue the same folder again.
                                       SyncLock CleanupPending
                                           CleanupPending.Remove(Root)
                                       End SyncLock
                                   End Try
                               End Sub, "后台清理已删除环境", ThreadPriority.Normal)
    End Sub

    ''' <summary>
    ''' On a background thread, scans DshProfileRoot(Nothing), the native pack home root, and the
    ''' profiles folder of each non-dot, non-link pack folder, then queues every 32-hex child of
    ''' their .dshl-trash folders. Any exception stops the remaining scan and is only logged.
    ''' </summary>
    Public Sub ResumeNativeDirectoryCleanup()
        ModBase.RunInNewThread(Sub()
                                   Try
                                       Dim PackageRoots As New List(Of String) From {ModWsl.DshProfileRoot(Nothing), ModDshHome.PackHomeRootNative()}
                                       If Directory.Exists(ModDshHome.PackHomeRootNative()) Then
                                           For Each Item In Directory.GetDirectories(ModDshHome.PackHomeRootNative())
                                               ' Dot-named folders such as .dshl-trash and
                                               ' .dshl-recovery are not treated as packs.
                                               If Not Path.GetFileName(Item).StartsWith(".") AndAlso (File.GetAttributes(Item) And FileAttributes.ReparsePoint) = 0 Then PackageRoots.Add(Path.Combine(Item, "profiles"))
                                           Next
                                       End If
                                       For Each PackageRoot In PackageRoots
                                           ' Missing roots, and roots or trash folders that are
                                           ' reparse points, are skipped silently.
                                           If Not Directory.Exists(PackageRoot) OrElse CBool(File.GetAttributes(PackageRoot) And FileAttributes.ReparsePoint) Then Continue For
                                           Dim Root = Path.Combine(PackageRoot, ".dshl-trash")
                                           If Not Directory.Exists(Root) OrElse CBool(File.GetAttributes(Root) And FileAttributes.ReparsePoint) Then Continue For
                                           For Each Item In Directory.GetDirectories(Root)
                                               If Regex.IsMatch(Path.GetFileName(Item), "^[a-f0-9]{32}$") Then QueueStagedDirectoryCleanup(Item)
                                           Next
                                       Next
                                   Catch ex As Exception
                                       Logger.Warn(ex, "恢复后台目录清理失败", LogBehavior.ToastIfDebug)
                                   End Try
                               End Sub, "恢复环境清理", ThreadPriority.Normal)
    End Sub

    ''' <summary>
    ''' Deletes depth-first. A reparse point is removed as the link itself and is not descended
    ''' into, so the content of its target stays. Other entries have their attributes reset to
    ''' Normal first to clear read-only flags. The target must exist, since GetAttributes throws
    ''' otherwise, and a drive root is refused.
    ''' </summary>
    Public Sub DeleteDirectoryWithoutFollowingLinks(Target As String)
        Dim Root = Path.GetFullPath(Target).TrimEnd("\"c)
        If Root = Path.GetPathRoot(Root).TrimEnd("\"c) Then Throw New IOException("不能删除磁盘根目录。")
        Dim Attributes = File.GetAttributes(Root)
        If CBool(Attributes And FileAttributes.ReparsePoint) Then
            ' Non-recursive Directory.Delete on a directory link removes only the link entry.
            If CBool(Attributes And FileAttributes.Directory) Then Directory.Delete(Root, False) Else File.Delete(Root)
            Exit Sub
        End If
        If CBool(Attributes And FileAttributes.Directory) Then
            ' Children are removed first so that the non-recursive delete below finds the
            ' directory empty.
            For Each Item In Directory.GetFileSystemEntries(Root)
                DeleteDirectoryWithoutFollowingLinks(Item)
            Next
            File.SetAttributes(Root, FileAttributes.Normal)
            Directory.Delete(Root, False)
        Else
            File.SetAttributes(Root, FileAttributes.Normal)
            File.Delete(Root)
        End If
    End Sub

    ''' <summary>
    ''' Returns the entries joined with "；", or an empty string when nothing is found. Sources are
    ''' verified harness sessions for this native profile, processes whose command line contains
    ''' Root (case-insensitive), and descendants of the verified sessions. An empty result does not
    ''' rule out open file handles, and a WMI failure only logs a warning.
    ''' </summary>
    Public Function DescribePackProcesses(Root As String, Profile As String) As String
        Dim Items As New List(Of String)
        Dim SessionPids As New HashSet(Of Integer)
        Dim Parents As New Dictionary(Of Integer, Integer)
        Dim Names As New Dictionary(Of Integer, String)
        Try
            For Each SessionPath In Directory.GetFiles(ModHarnessSession.HarnessSessionDirectory(), "*.session")
                Try
                    Dim Record = ModHarnessSession.ReadHarnessSession(SessionPath)
                    ' Sessions with a non-empty Distro are skipped. The profile comes from
                    ' Options.Profile when present, otherwise from Record.Profile. A bad session
                    ' file or a missing process is ignored one at a time; a missing session
                    ' directory is ignored as a whole.
                    If Record.Distro <> "" OrElse Not String.Equals(If(Record.Options?.Profile, Record.Profile), Profile, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Using SessionProcess As Process = Process.GetProcessById(Record.Pid)
                        ' A PID counts only when IsHarnessSessionProcess accepts the live process,
                        ' so a reused PID from a stale session file does not match.
                        If ModHarnessSession.IsHarnessSessionProcess(Record, SessionProcess) Then SessionPids.Add(Record.Pid)
                    End Using
                Catch
                End Try
            Next
        Catch
        End Try
        Try
            ' A single WMI query over all processes fills Parents and Names for the tree walk
            ' below. A Nothing CommandLine cannot match Root.
            Using Searcher As New ManagementObjectSearcher("SELECT ProcessId,ParentProcessId,Name,CommandLine FROM Win32_Process")
                Using Results = Searcher.Get()
                    For Each Item As ManagementObject In Results
                        Using Item
                            Dim Pid = Convert.ToInt32(Item("ProcessId"))
                            Parents(Pid) = Convert.ToInt32(Item("ParentProcessId"))
                            Names(Pid) = CStr(Item("Name"))
                            Dim CommandLine = TryCast(Item("CommandLine"), String)
                            If SessionPids.Contains(Pid) OrElse (CommandLine IsNot Nothing AndAlso CommandLine.IndexOf(Root, StringComparison.OrdinalIgnoreCase) >= 0) Then
                                Items.Add(CStr(Item("Name")) & " PID=" & CStr(Pid) & If(SessionPids.Contains(Pid), "（会话身份已验证）", "（命令行引用目录，归属未确认）"))
                            End If
                        End Using
                    Next
                End Using
            End Using
        Catch ex As Exception
            Logger.Warn(ex, "查询整合包相关进程失败，不能据此认定目录未被占用", LogBehavior.ToastIfDebug)
        End Try
        ' Walks each non-session process up through its parents. Visited stops loops caused by
        ' reused PIDs, and the walk ends at the first parent that is not known. Example: session
        ' 100, 200 with parent 100, 300 with parent 200: the walk from 300 visits 200, then 100,
        ' so 300 is listed.
        For Each Item In Parents
            If SessionPids.Contains(Item.Key) Then Continue For
            Dim Current = Item.Value
            Dim Visited As New HashSet(Of Integer)
            Do While Parents.ContainsKey(Current) AndAlso Visited.Add(Current)
                If SessionPids.Contains(Current) Then
                    Items.Add(Names(Item.Key) & " PID=" & Item.Key & "（关联到已验证会话的子进程，需正常退出）")
                    Exit Do
                End If
                Current = Parents(Current)
            Loop
        Next
        ' Distinct removes identical lines; a process reached by two routes keeps both of its
        ' differently worded entries.
        Return String.Join("；", Items.Distinct())
    End Function

    ''' <summary>
    ''' Up to four Directory.Move attempts, with sleeps of 300, 600 and 900 ms after attempts one to
    ''' three. Exception types other than IOException and UnauthorizedAccessException propagate at
    ''' once.
    ''' </summary>
    Private Sub MovePackDirectory(Source As String, Destination As String, Profile As String)
        Dim ExplorersChecked = False
        Dim ClosedExplorers As New List(Of String)
        Dim ProcessesChecked = False
        Dim StoppedProcesses As New List(Of String)
        For Attempt = 1 To 4
            Try
                Logger.Info($"[Dspack Recovery] move source={Source}; destination={Destination}; attempt={Attempt}; launcherCwd={Environment.CurrentDirectory}",
                                          LogBehavior.None)
                Directory.Move(Source, Destination)
                ' After a successful move, a hint on the UI thread reports what was stopped or
                ' closed; a failure to show it is only logged.
                If ClosedExplorers.Count > 0 Or StoppedProcesses.Count > 0 Then
                    ModBase.RunInUi(
                        Sub()
                            Try
                                Dim Actions = ""
                                If StoppedProcesses.Count > 0 Then Actions &= $"自动结束了 {StoppedProcesses.Count} 个占用该整合包目录的实例进程（{String.Join("、", StoppedProcesses)}）。"
                                If ClosedExplorers.Count > 0 Then Actions &= $"自动关闭了 {ClosedExplorers.Count} 个停在整合包目录里的资源管理器窗口（如需浏览导出文件请重新打开）。"
                                ModMain.Hint(Actions, ModMain.HintType.Blue, True)
                            Catch ex As Exception
                                Logger.Warn(ex, "[Dspack Recovery] 清障提示未显示", LogBehavior.ToastIfDebug)
                            End Try
                        End Sub, False)
                End If
                Exit Sub
            Catch ex As IOException
                Logger.Warn(ex, $"[Dspack Recovery] move failed source={Source}; destination={Destination}; type={ex.GetType().FullName}; HResult=0x{ex.HResult:X8}; Win32={ex.HResult And &HFFFF}", LogBehavior.ToastIfDebug)
                ' The first IOException triggers each cleanup step once; later IOExceptions just
                ' wait and retry.
                If Not ProcessesChecked Then
                    ProcessesChecked = True
                    StoppedProcesses = StopOwnedPackProcesses(Source, Profile)
                End If
                If Not ExplorersChecked Then
                    ExplorersChecked = True
                    ClosedExplorers = CloseExplorerWindowsUnder(Source)
                    If ClosedExplorers.Count > 0 Then Logger.Info($"[Dspack Recovery] 已自动关闭 {ClosedExplorers.Count} 个占用源目录的资源管理器窗口，重试移动", LogBehavior.None)
                End If
                ' On the last IOException the message includes a fresh process description and
                ' what was already stopped or closed; the original exception is kept as the inner
                ' exception.
                If Attempt = 4 Then
                    Dim Processes = DescribePackProcesses(Source, Profile)
                    Dim Message = "旧整合包目录无法移动，可能被进程、工作目录句柄占用或受到系统限制。原数据未删除。" & vbCrLf &
                        $"源目录：{Source}" & vbCrLf &
                        $"目标目录：{Destination}" & vbCrLf &
                        $"HResult：0x{ex.HResult:X8}" & vbCrLf &
                        If(Processes = "", "未识别到相关进程；这不排除外部文件或目录句柄占用。", "相关进程：" & Processes) & vbCrLf
                    If StoppedProcesses.Count > 0 Then Message &= $"已自动结束 {StoppedProcesses.Count} 个占用旧目录的实例进程（{String.Join("、", StoppedProcesses)}），但移动仍被拒绝。" & vbCrLf
                    If ClosedExplorers.Count > 0 Then Message &= $"已自动关闭 {ClosedExplorers.Count} 个停在旧目录中的资源管理器窗口，但移动仍被拒绝。" & vbCrLf
                    If StoppedProcesses.Count = 0 And ClosedExplorers.Count = 0 Then Message &= "常见占用：仍在运行的 dsh 实例或整合包服务、以该目录为工作目录的终端。" & vbCrLf
                    Message &= "请先保存项目/游戏并正常退出本实例的 DSH、MCP、工具链和游戏，关闭以该目录为工作目录的终端；重新打开资源管理器时避免停留在整合包目录内。仍无法定位时可在 Windows 资源监视器 → CPU → 关联的句柄中搜索目录名。"
                    Throw New IOException(Message, ex)
                End If
            Catch ex As UnauthorizedAccessException
                Logger.Warn(ex, $"[Dspack Recovery] move failed source={Source}; destination={Destination}; type={ex.GetType().FullName}; HResult=0x{ex.HResult:X8}", LogBehavior.ToastIfDebug)
                If Not ProcessesChecked Then
                    ProcessesChecked = True
                    StoppedProcesses = StopOwnedPackProcesses(Source, Profile)
                    If StoppedProcesses.Count > 0 Then
                        Logger.Info($"[Dspack Recovery] 已自动结束 {StoppedProcesses.Count} 个占用源目录的实例进程，重试移动", LogBehavior.None)
                        Continue For
                    End If
                End If
                If Not ExplorersChecked Then
                    ExplorersChecked = True
                    ClosedExplorers = CloseExplorerWindowsUnder(Source)
                    If ClosedExplorers.Count > 0 Then
                        Logger.Info($"[Dspack Recovery] 已自动关闭 {ClosedExplorers.Count} 个占用源目录的资源管理器窗口，重试移动", LogBehavior.None)
                        Continue For
                    End If
                End If
                Dim Message = "旧整合包目录无法移动，原数据未删除。请检查目录是否被占用或受到系统访问限制。" & vbCrLf &
                              $"源目录：{Source}" & vbCrLf &
                              $"目标目录：{Destination}" & vbCrLf &
                              $"HResult：0x{ex.HResult:X8}"
                If StoppedProcesses.Count > 0 Then Message &= vbCrLf & $"已自动结束 {StoppedProcesses.Count} 个占用旧目录的实例进程（{String.Join("、", StoppedProcesses)}），但移动仍被拒绝。"
                Throw New IOException(Message, ex)
            End Try
            Thread.Sleep(Attempt * 300)
        Next
    End Sub

    ''' <summary>
    ''' Counts parent hops through Tree, stopping at an unknown PID or a repeated one, and returns
    ''' at most 65. Example: with Tree {300→200, 200→100}, starting at 300 gives 200 (1) and then
    ''' 100 (2); 100 has no entry, so the result is 2.
    ''' </summary>
    Private Function DepthOf(Pid As Integer, Tree As Dictionary(Of Integer, Integer)) As Integer
        Dim Depth = 0, Cur = Pid
        Dim Visited As New HashSet(Of Integer)
        Do While Tree.ContainsKey(Cur) AndAlso Visited.Add(Cur)
            Cur = Tree(Cur)
            Depth += 1
            If Depth > 64 Then Exit Do
        Loop
        Return Depth
    End Function

    ''' <summary>
    ''' Runs the system taskkill with /T /F and an 8000 ms limit; failures are logged and not
    ''' thrown.
    ''' </summary>
    Private Sub KillProcessTree(Pid As Integer)
        Try
            ModWsl.RunProcessCapture(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "taskkill.exe"), $"/PID {Pid} /T /F", 8000, False, False)
        Catch ex As Exception
            Logger.Warn(ex, $"结束残留进程 {Pid} 失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Function CloseExplorerWindowsUnder(Root As String) As List(Of String)
        Dim Closed As New List(Of String)
        Dim Prefix = Root.TrimEnd("\"c) & "\"
        Dim Worker As New Thread(Sub()
                                     Try
                                         Dim ShellApp As Object = CreateObject("Shell.Application")
                                         Dim Matched As New List(Of Object)
                                         Dim Paths As New List(Of String)
                                         For Each Window As Object In ShellApp.Windows
                                             Try
                                                 Dim Url = TryCast(Window.LocationURL, String)
                                                 If String.IsNullOrEmpty(Url) OrElse Not Url.StartsWith("file:///", StringComparison.OrdinalIgnoreCase) Then Continue For
                                                 Dim LocalPath As String = New Uri(Url).LocalPath
                                                 If LocalPath.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(LocalPath.TrimEnd("\"c), Root, StringComparison.OrdinalIgnoreCase) Then
                                                     Matched.Add(Window)
                                                     Paths.Add(LocalPath)
                                                 End If
                                             Catch
                                             End Try
                                         Next
                                         ' Quit is called in a second pass, after enumeration of
                                         ' the Windows collection has finished.
                                         For Index = 0 To Matched.Count - 1
                                             Try
                                                 Matched(Index).Quit()
                                                 SyncLock Closed
                                                     Closed.Add(Paths(Index))
                                                 End SyncLock
                                             Catch ex As Exception
                                                 Logger.Warn(ex, "[Dspack Recovery] 关闭占用整合包目录的资源管理器窗口失败：" & Paths(Index), LogBehavior.ToastIfDebug)
                                             End Try
                                         Next
                                     Catch ex As Exception
                                         Logger.Warn(ex, "[Dspack Recovery] 枚举资源管理器窗口失败，继续按原方式重试", LogBehavior.ToastIfDebug)
                                     End Try
                                 End Sub) With {.IsBackground = True}
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
        If Not Worker.Join(4000) Then Logger.Warn("[Dspack Recovery] 关闭资源管理器窗口超时，继续重试移动", LogBehavior.ToastIfDebug)
        SyncLock Closed
            Return New List(Of String)(Closed)
        End SyncLock
    End Function

    ''' <summary>
    ''' Kills only verified sessions for this profile and their descendant processes; processes that
    ''' merely mention the directory in their command line are not touched. Returns an empty list
    ''' when no session is verified or the WMI query fails.
    ''' </summary>
    Private Function StopOwnedPackProcesses(Root As String, Profile As String) As List(Of String)
        Dim Messages As New List(Of String)
        Dim SessionPids As New HashSet(Of Integer)
        Dim Parents As New Dictionary(Of Integer, Integer)
        Dim Names As New Dictionary(Of Integer, String)
        Dim Commands As New Dictionary(Of Integer, String)
        Try
            For Each SessionPath In Directory.GetFiles(ModHarnessSession.HarnessSessionDirectory(), "*.session")
                Try
                    Dim Record = ModHarnessSession.ReadHarnessSession(SessionPath)
                    If Record.Distro <> "" OrElse Not String.Equals(If(Record.Options?.Profile, Record.Profile), Profile, StringComparison.OrdinalIgnoreCase) Then Continue For
                    Using SessionProcess As Process = Process.GetProcessById(Record.Pid)
                        If ModHarnessSession.IsHarnessSessionProcess(Record, SessionProcess) Then SessionPids.Add(Record.Pid)
                    End Using
                Catch
                End Try
            Next
        Catch
        End Try
        If SessionPids.Count = 0 Then Return Messages
        Try
            Using Searcher As New ManagementObjectSearcher("SELECT ProcessId,ParentProcessId,Name FROM Win32_Process")
                Using Results = Searcher.Get()
                    For Each Item As ManagementObject In Results
                        Using Item
                            Dim Pid = Convert.ToInt32(Item("ProcessId"))
                            Parents(Pid) = Convert.ToInt32(Item("ParentProcessId"))
                            Names(Pid) = CStr(Item("Name"))
                        End Using
                    Next
                End Using
            End Using
        Catch ex As Exception
            Logger.Warn(ex, "查询进程树失败，不能据此终止进程", LogBehavior.ToastIfDebug)
            Return Messages
        End Try
        ' Starts with the session PIDs and adds every process whose chain of ancestors reaches one
        ' of them.
        Dim Processes As New HashSet(Of Integer)(SessionPids)
        For Each Item In Parents
            Dim Current = Item.Value
            Dim Visited As New HashSet(Of Integer)
            Do While Parents.ContainsKey(Current) AndAlso Visited.Add(Current)
                If SessionPids.Contains(Current) Then Processes.Add(Item.Key) : Exit Do
                Current = Parents(Current)
            Loop
        Next
        '由深至浅杀，优先结束子孙
        For Each Pid In Processes.OrderByDescending(Function(P) DepthOf(P, Parents))
            ' A process already gone either reports HasExited or makes GetProcessById throw; the
            ' second case only logs a warning. Killing the deepest processes first means parent
            ' tree kills find fewer children left.
            Try
                Using Checking = Process.GetProcessById(Pid)
                    If Checking.HasExited Then Continue For
                    Dim Name = If(Names.ContainsKey(Pid), Names(Pid), Checking.ProcessName)
                    Dim Verified = SessionPids.Contains(Pid)
                    KillProcessTree(Pid)
                    Messages.Add($"{Name} PID={Pid}" & If(Verified, "（会话身份已验证）", "（该会话的子进程）"))
                End Using
            Catch ex As Exception
                Logger.Warn(ex, $"终止占用整合包目录的进程 {Pid} 失败", LogBehavior.ToastIfDebug)
            End Try
        Next
        If Messages.Count > 0 Then
            ' The 800 ms pause gives the ended processes time to release their handles before the
            ' caller retries the move.
            Thread.Sleep(800)
            Logger.Info("[Dspack Recovery] 已自动终止占用整合包目录的启动器实例进程：" & String.Join("；", Messages), LogBehavior.None)
        End If
        Return Messages
    End Function

    ''' <summary>
    ''' Releases and closes the mutex once; Gate is set to Nothing, so a second Dispose does
    ''' nothing.
    ''' </summary>
    Private Class DirectoryLease
        Implements IDisposable
        Private Gate As Mutex
        Public Sub New(Value As Mutex)
            Gate = Value
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If Gate Is Nothing Then Exit Sub
            Gate.ReleaseMutex()
            Gate.Dispose()
            Gate = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Expected order: New, Prepare, the import, Commit, then Dispose. Prepare moves the old pack
    ''' to .dshl-recovery\&lt;name&gt;-&lt;guid&gt; next to it and copies the data back without the
    ''' dependency folders. Dispose without Commit, after Prepare has started, moves the attempted
    ''' install to &lt;backup&gt;.failed-&lt;guid&gt; and moves the backup back. Commit only logs
    ''' where the backup is kept.
    ''' </summary>
    Public Class NativePackRecovery
        Implements IDisposable
        Private ReadOnly Root, Backup, ProfileName As String
        Private Committed, Started, Disposed As Boolean
        Public Sub New(Target As String, Profile As String)
            ProfileName = Profile
            Root = Path.GetFullPath(Target).TrimEnd("\"c)
            If String.Equals(Root, Path.GetPathRoot(Root).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then Throw New IOException("无效的整合包目录。")
            Backup = Path.Combine(Path.GetDirectoryName(Root), ".dshl-recovery", Path.GetFileName(Root) & "-" & Guid.NewGuid().ToString("N"))
        End Sub
        Public Sub Prepare()
            ' When Root does not exist there is nothing to back up; Started is still set and an
            ' empty Root is created.
            If Directory.Exists(Root) Then
                If CBool(File.GetAttributes(Root) And FileAttributes.ReparsePoint) Then Throw New IOException("整合包根目录为链接，无法安全备份。")
                Directory.CreateDirectory(Path.GetDirectoryName(Backup))
                ' Any related process found before the move stops Prepare with nothing moved.
                Dim Processes = DescribePackProcesses(Root, ProfileName)
                If Processes <> "" Then Throw New IOException("覆盖导入前发现相关进程，请保存并正常退出后重试。未移动或删除旧目录。" & vbCrLf & Processes)
                MovePackDirectory(Root, Backup, ProfileName)
            End If
            ' Started is set only after the move succeeded; if the move throws, Dispose does not
            ' attempt a rollback.
            Started = True
            Directory.CreateDirectory(Root)
            If Directory.Exists(Backup) Then CopyData(Backup, Root)
        End Sub
        ''' <summary>
        ''' Recursive copy. The three dependency folders are recognised against the top-level Backup
        ''' at any depth. A reparse point anywhere aborts with an IOException, and File.Copy does
        ''' not overwrite, so an existing target file also throws.
        ''' </summary>
        Private Sub CopyData(Source As String, Destination As String)
            For Each Item In Directory.GetFileSystemEntries(Source)
                Dim Name = Path.GetFileName(Item)
                If IsPackDependencyDirectory(Backup, Item, ProfileName) Then Continue For
                Dim Attributes = File.GetAttributes(Item)
                If CBool(Attributes And FileAttributes.ReparsePoint) Then Throw New IOException("备份中包含链接：" & Item & "。已停止覆盖导入。")
                Dim Target = Path.Combine(Destination, Name)
                If CBool(Attributes And FileAttributes.Directory) Then
                    Directory.CreateDirectory(Target) : CopyData(Item, Target)
                Else
                    File.Copy(Item, Target)
                End If
            Next
        End Sub
        Public Sub Commit()
            Committed = True
            If Directory.Exists(Backup) Then Logger.Info("[Dspack] 原整合包已保留在 " & Backup, LogBehavior.None)
        End Sub
        ''' <summary>
        ''' Disposed is set only after a successful rollback, so a failed rollback can be retried by
        ''' calling Dispose again; that failure throws an IOException naming both paths.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Disposed Then Exit Sub
            If Not Started OrElse Committed Then
                Disposed = True
                Exit Sub
            End If
            Try
                If Directory.Exists(Root) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(Backup))
                    MovePackDirectory(Root, Backup & ".failed-" & Guid.NewGuid().ToString("N"), ProfileName)
                End If
                If Directory.Exists(Backup) Then MovePackDirectory(Backup, Root, ProfileName)
                Disposed = True
            Catch ex As Exception
                Logger.Warn(ex, $"[Dspack Recovery] rollback failed; originalBackup={Backup}; attemptedInstall={Root}; HResult=0x{ex.HResult:X8}", LogBehavior.ToastIfDebug)
                Throw New IOException("安装失败，且自动恢复未完成。请勿删除以下目录；旧项目、会话、配置及存档的备份保留在：" & vbCrLf & Backup & vbCrLf & "安装尝试目录：" & Root & vbCrLf & "关闭相关程序后可手动将备份移回原位置。" & vbCrLf & ex.Message,
                                       ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Same backup protocol, run by bash scripts inside a WSL distro. Root must be absolute and not
    ''' "/". Prepare touches a "$backup.started" marker after the move, and Dispose checks that
    ''' marker or the backup folder to decide whether to restore.
    ''' </summary>
    Public Class WslPackRecovery
        Implements IDisposable
        Private ReadOnly Distro, Root, Backup, Profile As String
        Private Committed, Disposed As Boolean
        Public Sub New(DistroName As String, Target As String, ProfileName As String)
            If Not Target.StartsWith("/") OrElse Target.TrimEnd("/"c) = "" Then Throw New IOException("无效的整合包目录。")
            Distro = DistroName
            Root = Target.TrimEnd("/"c)
            Profile = ProfileName
            ' Example: "/home/u/packs/a" gives the parent "/home/u/packs". For "/a", LastIndexOf
            ' returns 0, so the parent is "" and the backup goes under "/.dshl-recovery".
            Dim Parent = Root.Substring(0, Root.LastIndexOf("/"c))
            Backup = Parent & "/.dshl-recovery/" & Profile & "-" & Guid.NewGuid().ToString("N")
        End Sub
        Private Function Variables() As String
            ' With set -e, the first failing command ends the script with a non-zero exit code;
            ' root and backup go through QuoteBashArgument.
            Return "set -e; root=" & ModHarness.QuoteBashArgument(Root) & "; backup=" & ModHarness.QuoteBashArgument(Backup) & "; "
        End Function
        Public Sub Prepare(Cancellation As CancellationToken)
            ' test ! -L aborts the script when root is a symlink. The tar pipe copies the backup
            ' into the new root without the three node_modules paths, and pipefail makes a failing
            ' first tar fail the whole pipeline. The limit is 10 minutes and the run can be
            ' cancelled.
            Dim Script = Variables() &
                "test ! -L ""$root""; mkdir -p -- ""$(dirname ""$backup"")""; if [ -d ""$root"" ]; then mv -- ""$root"" ""$backup""; fi; touch -- ""$backup.started""; mkdir -p -- ""$root""; if [ -d ""$backup"" ]; then set -o pipefail; tar -C ""$backup"" --exclude=" & ModHarness.QuoteBashArgument("./profiles/" & Profile & "/node_modules") &
                " --exclude=./node_modules --exclude=./profiles/node_modules -cf - . | tar -C ""$root"" -xf -; fi"
            Dim Result = ModHarness.RunDshInstallWsl(Distro, Script, 10 * 60000, Cancellation, Nothing)
            ' A non-zero first tuple item is treated as failure, and the third item is added to
            ' the message.
            If Result.Item1 <> 0 Then Throw New IOException("备份整合包失败：" & Result.Item3)
        End Sub
        Public Sub Commit()
            Committed = True
            Logger.Info("[Dspack] WSL 备份位置：" & Backup, LogBehavior.None)
        End Sub
        ''' <summary>
        ''' Runs without a cancellation token and with a 30 s limit. The failed install goes to the
        ''' fixed name "$backup.failed". When neither the marker nor the backup exists, the script
        ''' does nothing and exits successfully. Disposed is set only on success.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Committed OrElse Disposed Then Exit Sub
            Dim Restore = Variables() & "if [ -f ""$backup.started"" ] || [ -d ""$backup"" ]; then if [ -d ""$root"" ]; then mv -- ""$root"" ""$backup.failed""; fi; if [ -d ""$backup"" ]; then mv -- ""$backup"" ""$root""; fi; fi"
            Dim Result = ModHarness.RunDshInstallWsl(Distro, Restore, 30000, Nothing, Nothing)
            If Result.Item1 <> 0 Then Throw New IOException("恢复整合包失败，请从以下备份恢复：" & Backup & vbLf & Result.Item3)
            Disposed = True
        End Sub
    End Class

    ''' <summary>
    ''' Lazily yields the full paths of files, never directories, so empty folders do not appear.
    ''' Relative is the "/"-joined path from the first Root that is checked with IsExcludedForPack,
    ''' e.g. "profiles/x/a.txt". Reparse points, including Root itself, are neither yielded nor
    ''' followed.
    ''' </summary>
    Public Iterator Function EnumeratePackFiles(Root As String, Optional Relative As String = "") As IEnumerable(Of String)
        If Not Directory.Exists(Root) OrElse (File.GetAttributes(Root) And FileAttributes.ReparsePoint) <> 0 Then Exit Function
        For Each Item In Directory.GetFileSystemEntries(Root)
            Dim Current = If(Relative = "", Path.GetFileName(Item), Relative & "/" & Path.GetFileName(Item))
            If ModDspack.IsExcludedForPack(Current) Then Continue For
            Dim Attributes = File.GetAttributes(Item)
            If (Attributes And FileAttributes.ReparsePoint) <> 0 Then Continue For
            If (Attributes And FileAttributes.Directory) <> 0 Then
                For Each Child In EnumeratePackFiles(Item, Current) : Yield Child : Next
            Else
                Yield Item
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns a callback for pnpm output lines. Lock serialises updates to Planned and to the
    ''' task's fields if lines arrive from more than one thread.
    ''' </summary>
    Public Function PnpmProgressReceiver(Task As ModLoader.LoaderBase) As Action(Of String)
        Dim Lock = New Object, Planned As Double = 0
        Task.ProgressIndeterminate = True
        Task.ProgressDetail = "正在解析依赖，等待包管理器报告进度"
        Return Sub(Raw)
                   If String.IsNullOrWhiteSpace(Raw) Then Exit Sub
                   ' ANSI CSI escape sequences, such as colour codes, are stripped before any
                   ' pattern is matched.
                   Dim Line = RegularExpressions.Regex.Replace(Raw, "\x1B\[[0-?]*[ -/]*[@-~]", "")
                   SyncLock Lock
                       Dim PlanMatch = RegularExpressions.Regex.Match(Line, "Packages:\s*\+(\d+)")
                       ' "Packages: +N" sets the planned total. Example: with +200 and a later
                       ' "added 50", progress is 50 / 200 = 0.25; once added reaches the plan, or
                       ' there is no plan, progress goes back to indeterminate.
                       If PlanMatch.Success Then Planned = ModBase.Val(PlanMatch.Groups(1).Value)
                       Dim Summary = RegularExpressions.Regex.Match(Line, "resolved (\d+), reused (\d+), downloaded (\d+), added (\d+)")
                       If Summary.Success Then
                           Dim Added = ModBase.Val(Summary.Groups(4).Value), Detail = "已解析 " & Summary.Groups(1).Value & " · 复用 " & Summary.Groups(2).Value & " · 下载 " & Summary.Groups(3).Value
                           If Planned > 0 AndAlso Added < Planned Then
                               Task.ProgressIndeterminate = False
                               Task.Progress = Added / Planned
                               Task.ProgressDetail = "依赖就位 " & Added & "/" & Planned & " · " & Detail
                           Else
                               Task.ProgressIndeterminate = True
                               Task.ProgressDetail = If(Planned > 0, "依赖已就位，等待构建与校验", "正在解析依赖") & " · " & Detail
                           End If
                       ElseIf RegularExpressions.Regex.IsMatch(Line, "(?i)postinstall|node-gyp|gyp info|Running.*(?:script|prepare)|(?:install|prepare)\$") Then
                           Task.ProgressIndeterminate = True
                           Task.ProgressDetail = "正在构建依赖，耗时取决于编译过程"
                       ElseIf RegularExpressions.Regex.IsMatch(Line, "(?i)^Done in |^dependencies:|^devDependencies:") Then
                           Task.ProgressIndeterminate = True
                           Task.ProgressDetail = "正在完成安装并校验结果"
                       End If
                       ' Every non-blank line is logged with any "token=" value masked, so
                       ' "?token=abc&x" becomes "?token=***&x".
                       Logger.Info("[Pnpm] " & RegularExpressions.Regex.Replace(Line, "(?i)(token=)[^\s&]+", "$1***"), LogBehavior.None)
                   End SyncLock
               End Sub
    End Function

End Module
