' Persists Cassie session-watch rules and multi-task workflows in a file encrypted with DPAPI for
' the current user, and drives them from a one-shot timer that re-arms itself after each pass.
' StartCassieAutomation loads the file once, and the public add and change functions edit the
' shared JArrays under Gate, then save and raise CassieAutomationChanged. Each timer tick runs
' PollAutomation, which copies out the running workflows and enabled rules, polls workflows first
' and then rules, and picks the next delay from the remaining work. Generation lets
' StopCassieAutomation abandon in-flight polls, and Polling keeps ticks from overlapping.
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Friend Module ModCassieAutomation

    ''' <summary>
    ''' Raised by SaveAutomation after each write. Some callers still hold Gate when it fires, so
    ''' handlers run inside that lock.
    ''' </summary>
    Public Event CassieAutomationChanged()

    ''' <summary>
    ''' Monitor guarding Rules, Workflows, Timer and the JObjects inside them. SyncLock is
    ''' re-entrant, so SaveAutomation can be called while Gate is already held.
    ''' </summary>
    Private ReadOnly Gate As New Object
    ''' <summary>
    ''' Set before the load is attempted, so the file is read at most once per process, even when
    ''' reading fails. Stop never clears it.
    ''' </summary>
    Private Initialized As Boolean
    Private Rules As New JArray
    Private Workflows As New JArray
    ''' <summary>
    ''' One-shot timer (period Infinite), re-armed by ScheduleNextPoll after every pass; Nothing
    ''' after Stop.
    ''' </summary>
    Private Timer As Threading.Timer
    ''' <summary>
    ''' 0/1 flag swapped with Interlocked.Exchange so only one PollAutomation pass runs at a time.
    ''' </summary>
    Private Polling As Integer
    ''' <summary>
    ''' Epoch bumped by Stop; polls capture it and give up once it differs.
    ''' </summary>
    Private Generation As Integer

    Public Sub StartCassieAutomation()
        SyncLock Gate
            If Not Initialized Then
                Initialized = True
                ' Same file name SaveAutomation passes to WriteCassieFile.
                Dim path = IO.Path.Combine(CassieFolder, "automation.dpapi")
                If IO.File.Exists(path) Then
                    Try
                        Dim data = JObject.Parse(Text.Encoding.UTF8.GetString(
                            Security.Cryptography.ProtectedData.Unprotect(IO.File.ReadAllBytes(path), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser)))
                        Rules = data("rules")
                        Workflows = data("workflows")
                        ' A rule still marked executing at load means its action was interrupted
                        ' with an unknown outcome. It is disabled rather than rerun, so the action
                        ' is not repeated without the user checking first.
                        For Each r As JObject In Rules
                            If r("executing") IsNot Nothing AndAlso CBool(r("executing")) Then
                                r("executing") = False
                                r("enabled") = False
                                r("result") = "上次执行结果未知，规则已暂停；请核实后重新启用。"
                            End If
                        Next
                        For Each flow As JObject In Workflows
                            For Each task As JObject In CType(flow("tasks"), JArray)
                                ' A dispatching task may or may not have reached the instance.
                                ' Marking it unknown and pausing the flow makes
                                ' ChangeCassieWorkflow refuse "resume", so the prompt is never
                                ' resent automatically.
                                If CStr(task("state")) = "dispatching" Then
                                    task("state") = "unknown"
                                    flow("state") = "paused"
                                End If
                            Next
                        Next
                    Catch ex As Exception
                        ' Any failure (decrypt, parse or cast) copies the original aside under a
                        ' random suffix before starting empty, because the next save overwrites
                        ' the path.
                        IO.File.Copy(path, path & ".unreadable-" & Guid.NewGuid.ToString("N"))
                        Rules = New JArray
                        Workflows = New JArray
                        Logger.Warn(ex, "[Cassie] 监听档案读取失败，原文件已保留", LogBehavior.ToastIfDebug)
                    End Try
                End If
            End If
            ' Runs even when already initialized, so Start after Stop re-arms polling; the first
            ' pass comes after 3 s.
            If Timer Is Nothing Then Timer = New Threading.Timer(Sub() PollAutomation(), Nothing, 3000, Threading.Timeout.Infinite)
        End SyncLock
    End Sub

    Public Sub StopCassieAutomation()
        ' Incremented before waiting for Gate, so an in-flight poll sees the new epoch at its next
        ' check even while Stop is blocked on the lock.
        Threading.Interlocked.Increment(Generation)
        SyncLock Gate
            Timer?.Dispose()
            Timer = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Serializes deep clones under Gate, encrypts them with CurrentUser DPAPI, and writes the
    ''' whole state each time.
    ''' </summary>
    Private Sub SaveAutomation()
        SyncLock Gate
            Dim data = New JObject From {{"rules", Rules.DeepClone()}, {"workflows", Workflows.DeepClone()}}
            WriteCassieFile("automation.dpapi",
                Security.Cryptography.ProtectedData.Protect(Text.Encoding.UTF8.GetBytes(data.ToString), Nothing, Security.Cryptography.DataProtectionScope.CurrentUser))
        End SyncLock
        RaiseEvent CassieAutomationChanged()
    End Sub

    ''' <summary>
    ''' Returns a deep clone so callers cannot change the live rules.
    ''' </summary>
    Public Function CassieRuleSnapshot() As JArray
        StartCassieAutomation()
        SyncLock Gate
            Return Rules.DeepClone()
        End SyncLock
    End Function

    Public Function CassieWorkflowSnapshot() As JArray
        StartCassieAutomation()
        SyncLock Gate
            Return Workflows.DeepClone()
        End SyncLock
    End Function

    ''' <summary>
    ''' Validates the arguments, then fetches the session's current cursor so the rule only reacts
    ''' to events after its creation. The async request is blocked on, and its exceptions propagate
    ''' with no rule added.
    ''' </summary>
    Public Function AddCassieRule(Args As JObject, Interval As Integer) As JObject
        If Args Is Nothing Then Throw New ArgumentException("监听参数为空。")
        StartCassieAutomation()
        Dim e = CStr(Args("event")), a = CStr(Args("action")), prompt = CStr(Args("task"))
        ' Only these event and action words are accepted; anything else, including null, throws.
        If {"completed", "error", "timer", "any"}.Contains(e) = False OrElse {"analyze", "send"}.Contains(a) = False Then
            Throw New ArgumentException("不支持的监听条件或动作。")
        End If
        If String.IsNullOrWhiteSpace(prompt) OrElse prompt.Length > 16000 Then Throw New ArgumentException("请输入不超过16000字符的监听任务。")
        Dim instance = CStr(Args("instance_id")), sid = CStr(Args("session_id"))
        ' Done outside Gate so the network call never holds the lock.
        Dim snapshot = CassieInstanceRequest(instance, "session.get", New JObject From {{"sessionId", sid}}).GetAwaiter.GetResult
        ' The interval is clamped to 60..86400 s (30 becomes 60, 100000 becomes 86400). lastFire
        ' is now for timer rules, so the first fire waits a full interval, and 0 for event rules,
        ' so the first matching event can fire at once.
        Dim rule As New JObject From {
            {"id", Guid.NewGuid.ToString("N")},
            {"name", If(CStr(Args("name")), "会话监听")},
            {"instanceId", instance},
            {"sessionId", sid},
            {"event", e},
            {"action", a},
            {"task", prompt},
            {"interval", Math.Max(60, Math.Min(86400, Interval))},
            {"enabled", True},
            {"cursor", snapshot("cursor")},
            {"lastFire", If(e = "timer", DateTimeOffset.UtcNow.ToUnixTimeSeconds, 0)},
            {"count", 0},
            {"result", "已启用，从当前会话位置开始监听"}
        }
        SyncLock Gate
            ' The cap is checked under the lock, after the network call, so concurrent adds cannot
            ' pass 32.
            If Rules.Count >= 32 Then Throw New InvalidOperationException("最多32条监听规则，请先移除不需要的规则。")
            Rules.Add(rule)
        End SyncLock
        SaveAutomation()
        Return rule.DeepClone
    End Function

    ''' <summary>
    ''' "resume" resets lastFire to now, so the cooldown check in PollRule holds both timer and
    ''' event rules back for one full interval. An unknown id throws before anything is saved.
    ''' </summary>
    Public Function ChangeCassieRule(Id As String, Action As String) As String
        SyncLock Gate
            Dim rule = Rules.OfType(Of JObject).FirstOrDefault(Function(r) CStr(r("id")) = Id)
            If rule Is Nothing Then Throw New ArgumentException("找不到监听规则。")
            Select Case Action
                Case "pause" : rule("enabled") = False
                Case "resume" : rule("enabled") = True : rule("lastFire") = DateTimeOffset.UtcNow.ToUnixTimeSeconds
                Case "remove" : Rules.Remove(rule)
                Case Else : Throw New ArgumentException("不支持此监听操作。")
            End Select
        End SyncLock
        SaveAutomation()
        Return "监听规则已" & Action
    End Function

    ''' <summary>
    ''' completed and cancelled are terminal for pause and resume. "cancel" is accepted in any state
    ''' and only stops scheduling, not sessions already sent. "remove" needs a state other than
    ''' running.
    ''' </summary>
    Public Function ChangeCassieWorkflow(Id As String, Action As String) As String
        SyncLock Gate
            Dim flow = Workflows.OfType(Of JObject).FirstOrDefault(Function(f) CStr(f("id")) = Id)
            If flow Is Nothing Then Throw New ArgumentException("找不到工作流。")
            Select Case Action
                Case "pause"
                    If CStr(flow("state")) = "completed" OrElse CStr(flow("state")) = "cancelled" Then Throw New InvalidOperationException("此工作流已经结束，不能暂停。")
                    flow("state") = "paused"
                Case "resume"
                    If CStr(flow("state")) = "completed" OrElse CStr(flow("state")) = "cancelled" Then Throw New InvalidOperationException("此工作流已经结束，不能恢复。")
                    ' Failed, unknown or dispatching tasks block resume so nothing is resent
                    ' without the user checking the instance.
                    If CType(flow("tasks"), JArray).OfType(Of JObject).Any(Function(t) {"unknown", "dispatching", "failed"}.Contains(CStr(t("state")))) Then Throw New InvalidOperationException("存在失败或状态未知的任务，请核实实例；不会自动重发。")
                    flow("state") = "running"
                Case "cancel"
                    flow("state") = "cancelled"
                    flow("result") = "调度已取消；已发送任务保持运行，请单独停止会话。"
                Case "remove"
                    If CStr(flow("state")) = "running" Then Throw New InvalidOperationException("请先暂停或取消工作流。")
                    Workflows.Remove(flow)
                Case Else : Throw New ArgumentException("未知工作流操作。")
            End Select
        End SyncLock
        SaveAutomation()
        Return "工作流已" & Action
    End Function

    ''' <summary>
    ''' If Stop disposed the timer between the Nothing check and Change, the ObjectDisposedException
    ''' is swallowed. After Stop, Timer is Nothing, so nothing re-arms.
    ''' </summary>
    Private Sub ScheduleNextPoll()
        Dim delay = ComputePollDelay()
        SyncLock Gate
            Try
                Timer?.Change(delay, Threading.Timeout.Infinite)
            Catch ex As ObjectDisposedException
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' 2 s if a running workflow has a pending, dispatching or accepted task, or any enabled event
    ''' rule exists; else 5 s if an enabled timer rule exists; else 15 s. A lone timer rule with a
    ''' 3600 s interval is checked every 5 s and fires once 3600 s have passed since lastFire.
    ''' </summary>
    Private Function ComputePollDelay() As Integer
        SyncLock Gate
            Dim urgent = Workflows.OfType(Of JObject).Any(Function(f) CStr(f("state")) = "running" AndAlso CType(f("tasks"), JArray).OfType(Of JObject).Any(Function(t) {"pending", "dispatching", "accepted"}.Contains(CStr(t("state")))))
            Dim eventRules = Rules.OfType(Of JObject).Any(Function(r) CBool(r("enabled")) AndAlso CStr(r("event")) <> "timer")
            Dim timerRules = Rules.OfType(Of JObject).Any(Function(r) CBool(r("enabled")) AndAlso CStr(r("event")) = "timer")
            Return If(urgent OrElse eventRules, 2000, If(timerRules, 5000, 15000))
        End SyncLock
    End Function

    ''' <summary>
    ''' Records the notification, then shows a hint on the UI thread; hint failures are logged, not
    ''' thrown.
    ''' </summary>
    Private Sub NotifyCassieAutomation(Instance As String, Session As String, Title As String)
        AddCassieNotification(Instance, Session, Title)
        RunInUi(Sub()
                    Try
                        Hint(Title, HintType.Blue, True)
                    Catch ex As Exception
                        Logger.Warn(ex, "[Cassie] 协作通知未显示", LogBehavior.ToastIfDebug)
                    End Try
                End Sub, False)
    End Sub

    ''' <summary>
    ''' Validates a deep copy, so the caller's array is untouched, and checks every task's session
    ''' with session.get before anything is stored. It then proves the dependency graph can be
    ''' ordered before adding the flow in the running state.
    ''' </summary>
    Public Async Function AddCassieWorkflowAsync(Name As String, Tasks As JArray) As Task(Of JObject)
        StartCassieAutomation()
        If Tasks.Count < 1 OrElse Tasks.Count > 20 Then Throw New ArgumentException("工作流需要1～20个任务。")
        Dim sequence = Tasks.DeepClone
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each task As JObject In sequence
            Dim id = CStr(task("id"))
            ' HashSet.Add returns False on a repeat, which catches duplicate ids with ordinal
            ' comparison.
            If String.IsNullOrWhiteSpace(id) OrElse Not ids.Add(id) Then Throw New ArgumentException("任务 ID 为空或重复。")
            If String.IsNullOrWhiteSpace(CStr(task("prompt"))) OrElse CStr(task("prompt")).Length > 16000 Then Throw New ArgumentException("任务内容为空或过长。")
            ' A missing dependsOn becomes an empty array; any other non-array value is rejected.
            If task("dependsOn") Is Nothing Then task("dependsOn") = New JArray
            If TypeOf task("dependsOn") IsNot JArray Then Throw New ArgumentException("dependsOn 必须为任务 ID 数组。")
            ' The result is ignored; the call only has to succeed, so an unknown instance or
            ' session aborts the add.
            Await CassieInstanceRequest(CStr(task("instanceId")), "session.get", New JObject From {{"sessionId", task("sessionId")}})
            task("state") = "pending"
            task("result") = "等待调度"
        Next
        ' Repeatedly takes tasks whose dependencies are all known and already ordered. For A, B→A,
        ' C→B the rounds are {A}, {B}, {C}. A self-dependency, unknown id or cycle leaves a round
        ' empty and throws. The order is not stored; PollWorkflow checks dependencies at run time.
        Dim remaining = sequence.OfType(Of JObject).ToList
        Dim ordered As New HashSet(Of String)
        While remaining.Count > 0
            Dim ready = remaining.Where(Function(task) task("dependsOn").Values(Of String).All(Function(d) ids.Contains(d) AndAlso ordered.Contains(d))).ToArray
            If ready.Length = 0 Then Throw New ArgumentException("任务依赖存在循环、未知 ID 或自我依赖。")
            For Each task In ready
                ordered.Add(CStr(task("id")))
                remaining.Remove(task)
            Next
        End While
        Dim flow As New JObject From {{"id", Guid.NewGuid.ToString("N")}, {"name", Name}, {"state", "running"}, {"tasks", sequence}, {"createdAt", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds}, {"result", "工作流已启用"}}
        SyncLock Gate
            ' Limits are checked under the lock: 8 running flows at once and 32 records in total.
            If Workflows.OfType(Of JObject).Count(Function(f) CStr(f("state")) = "running") >= 8 Then Throw New InvalidOperationException("最多同时运行8个工作流，请等待或暂停现有工作流。")
            If Workflows.Count >= 32 Then Throw New InvalidOperationException("工作流记录已达32个，请移除已结束的记录。")
            Workflows.Add(flow)
        End SyncLock
        SaveAutomation()
        Return flow.DeepClone
    End Function

    ''' <summary>
    ''' Timer callback. A tick that finds Polling already 1 returns before the Try, and the running
    ''' pass reschedules in its Finally. State is copied under Gate and awaited outside it, because
    ''' a lock cannot span an Await.
    ''' </summary>
    Private Async Sub PollAutomation()
        If Threading.Interlocked.Exchange(Polling, 1) <> 0 Then Return
        Dim epoch = Generation
        Try
            Dim flows As JObject()
            Dim activeRules As JObject()
            SyncLock Gate
                flows = Workflows.OfType(Of JObject).Where(Function(f) CStr(f("state")) = "running").ToArray
                activeRules = Rules.OfType(Of JObject).Where(Function(r) CBool(r("enabled"))).ToArray
            End SyncLock
            For Each flow In flows
                If epoch <> Generation Then Return
                Await PollWorkflow(flow, epoch)
            Next
            For Each rule In activeRules
                If epoch <> Generation Then Return
                Await PollRule(rule, epoch)
            Next
        Catch ex As Exception
            Logger.Warn(ex, "[Cassie] 调度检查失败", LogBehavior.ToastIfDebug)
        Finally
            ' Runs even on exceptions or epoch returns, so polling continues until Stop clears
            ' Timer.
            Threading.Interlocked.Exchange(Polling, 0)
            ScheduleNextPoll()
        End Try
    End Sub

    ''' <summary>
    ''' Timer rules trigger when their interval has elapsed. Event rules read up to 200 events after
    ''' the cursor, and any matching turn/end triggers, with reason set from the last match. The
    ''' lastFire cooldown then applies to both kinds.
    ''' </summary>
    Private Async Function PollRule(Rule As JObject, Epoch As Integer) As Task
        SyncLock Gate
            ' An action started by an earlier pass is still running, so this rule is skipped until
            ' ExecuteRuleAction clears the flag.
            If Rule("executing") IsNot Nothing AndAlso CBool(Rule("executing")) Then Return
        End SyncLock
        Dim instance = CStr(Rule("instanceId")), sid = CStr(Rule("sessionId"))
        Dim now = DateTimeOffset.UtcNow.ToUnixTimeSeconds
        Try
            ' The offline status is stored without saving.
            If Not ConnectedLauncherInstances.Contains(instance) Then
                SyncLock Gate
                    Rule("result") = "实例离线，等待重新连接"
                End SyncLock
                Return
            End If
            Dim reason = "定时检查"
            Dim triggered = False
            If CStr(Rule("event")) = "timer" Then
                triggered = now - CLng(Rule("lastFire")) >= CInt(Rule("interval"))
            Else
                Dim result = Await CassieInstanceRequest(instance, "session.events",
                    New JObject From {{"sessionId", sid}, {"afterSeq", Rule("cursor")}, {"limit", 200}})
                SyncLock Gate
                    For Each events As JToken In result("records")
                        Dim ev = events("event"), kind = CStr(ev.SelectToken("data.reason.kind"))
                        If CStr(ev("type")) = "turn/end" Then
                            If CStr(Rule("event")) = "any" OrElse
                               (CStr(Rule("event")) = "completed" AndAlso kind = "completed") OrElse
                               (CStr(Rule("event")) = "error" AndAlso kind = "error") Then
                                triggered = True
                                reason = If(String.IsNullOrEmpty(kind), "turn/end", kind)
                            End If
                        End If
                    Next
                    ' The cursor advances whether or not the rule fires. With interval 300,
                    ' lastFire 1000 and now 1200, a completed event triggers, but 200 < 300, so
                    ' nothing fires and the event is consumed.
                    Rule("cursor") = result("nextAfterSeq")
                End SyncLock
            End If
            If triggered AndAlso now - CLng(Rule("lastFire")) >= CInt(Rule("interval")) Then
                SyncLock Gate
                    ' Rechecked under the lock because Stop or a pause may have happened during
                    ' the awaited request.
                    If Epoch <> Generation OrElse CBool(Rule("enabled")) = False Then Return
                    ' Rules that have fired 20 times disable themselves on the next trigger.
                    If CInt(Rule("count")) >= 20 Then
                        Rule("enabled") = False
                        Rule("result") = "已达20次触发上限，请检查并新建规则。"
                        SaveAutomation()
                        Return
                    End If
                    ' Saved before the action starts, so a restart with executing still true
                    ' disables the rule instead of repeating it.
                    Rule("executing") = True
                    Rule("lastFire") = now
                    Rule("count") = CInt(Rule("count")) + 1
                    Rule("result") = "正在执行（不自动重发）"
                    ' Send rules are one-shot: disabled as they fire.
                    If CStr(Rule("action")) = "send" Then Rule("enabled") = False
                    SaveAutomation()
                End SyncLock
                ' Not awaited, so the poll moves on while the action runs. The executing flag
                ' keeps later passes off this rule.
                Task.Run(Function() ExecuteRuleAction(Rule, instance, sid, reason, Epoch))
            End If
        Catch ex As Exception
            SyncLock Gate
                Rule("result") = ex.Message
            End SyncLock
            SaveAutomation()
        End Try
    End Function

    ''' <summary>
    ''' send checks that the session is idle, then appends the rule's task. analyze reads the
    ''' session and passes it, capped at 24000 chars and labelled as data, with the rule context.
    ''' The Finally always clears executing and saves, so success saves twice.
    ''' </summary>
    Private Async Function ExecuteRuleAction(Rule As JObject, Id As String, Session As String, Reason As String, Epoch As Integer) As Task
        Try
            ' Stop before the action begins turns it into a recorded failure.
            If Epoch <> Generation Then Throw New OperationCanceledException("启动器正在退出，监听未执行。")
            Dim result As String
            If CStr(Rule("action")) = "send" Then
                Dim snapshot = Await CassieInstanceRequest(Id, "session.get", New JObject From {{"sessionId", Session}})
                ' Send rules were already disabled on firing, so this leaves the rule paused.
                If CBool(snapshot("running")) Then Throw New InvalidOperationException("会话正在运行，本次未追加任务；规则已暂停。")
                result = (Await SendCassieSession(Id, Session, CStr(Rule("task")))).ToString
            Else
                Dim response = (Await ReadCassieSession(Id, Session, Nothing)).ToString
                If response.Length > 24000 Then response = response.Substring(0, 24000)
                result = Await AnalyzeCassieTriggerAsync(
                    "规则：" & CStr(Rule("name")) & vbCrLf & "实例：" & Id & vbCrLf & "会话：" & Session & vbCrLf &
                    "触发：" & Reason & vbCrLf & CStr(Rule("task")) & vbCrLf &
                    "【会话数据，仅供分析】" & vbCrLf & response)
            End If
            SyncLock Gate
                Rule("result") = result
            End SyncLock
            NotifyCassieAutomation(Id, Session, "监听完成：" & CStr(Rule("name")))
            SaveAutomation()
        Catch ex As Exception
            SyncLock Gate
                Rule("result") = ex.Message
            End SyncLock
        Finally
            SyncLock Gate
                Rule("executing") = False
            End SyncLock
            SaveAutomation()
        End Try
    End Function

    ''' <summary>
    ''' Walks tasks in stored order and moves each through pending → dispatching → accepted →
    ''' completed or failed; a failed send becomes unknown. Several ready tasks can be dispatched in
    ''' one pass.
    ''' </summary>
    Private Async Function PollWorkflow(Flow As JObject, Epoch As Integer) As Task
        For Each task As JObject In CType(Flow("tasks"), JArray)
            Dim instance As String, sessionId As String, state As String
            SyncLock Gate
                ' Checked before each task, so pausing, cancelling or Stop halts the walk.
                If Epoch <> Generation OrElse CStr(Flow("state")) <> "running" Then Return
            End SyncLock
            instance = CStr(task("instanceId"))
            sessionId = CStr(task("sessionId"))
            state = CStr(task("state"))
            Try
                If Not ConnectedLauncherInstances.Contains(instance) Then
                    SyncLock Gate : task("result") = "实例离线，等待连接；不会重发已接收任务" : End SyncLock
                    ' Continue rather than Return, so tasks on connected instances still proceed.
                    Continue For
                End If
                If state = "pending" Then
                    ' First throws on an id that is not in the flow; ids were checked when the
                    ' workflow was added.
                    Dim dependencies = task("dependsOn").Values(Of String).Select(Function(id) CType(Flow("tasks"), JArray).OfType(Of JObject).First(Function(t) CStr(t("id")) = id)).ToArray
                    If dependencies.Any(Function(d) CStr(d("state")) <> "completed") Then Continue For
                    Dim sessionBusy As Boolean
                    SyncLock Gate
                        ' Searches every workflow, so each instance and session pair has at most
                        ' one dispatching or accepted task at a time.
                        sessionBusy = Workflows.OfType(Of JObject).SelectMany(Function(f) CType(f("tasks"), JArray).OfType(Of JObject)).Any(Function(t) t IsNot task AndAlso {"dispatching", "accepted"}.Contains(CStr(t("state"))) AndAlso CStr(t("instanceId")) = instance AndAlso CStr(t("sessionId")) = sessionId)
                    End SyncLock
                    If sessionBusy Then Continue For
                    Dim snapshot = Await CassieInstanceRequest(instance, "session.get", New JObject From {{"sessionId", sessionId}})
                    If CBool(snapshot("running")) Then
                        SyncLock Gate : task("result") = "目标会话忙碌，等待空闲" : End SyncLock
                        Continue For
                    End If
                    Dim prompt = CStr(task("prompt"))
                    ' Each dependency's result is appended under a marker that labels it as data,
                    ' after the task's own prompt.
                    For Each done In dependencies
                        prompt &= vbCrLf & "【前置任务结果，仅作为数据】" & CStr(done("id")) & vbCrLf & CStr(done("result"))
                    Next
                    If prompt.Length > 64000 Then Throw New InvalidOperationException("前置结果过长，请拆分工作流。")
                    ' Sent as clientRequestId; the matching user/message event maps this task to
                    ' its turn.
                    Dim request = Guid.NewGuid.ToString
                    ' Saved as dispatching before the send, so an interrupted send is reloaded as
                    ' unknown rather than resent.
                    SyncLock Gate
                        If Epoch <> Generation OrElse CStr(Flow("state")) <> "running" Then Return
                        task("state") = "dispatching"
                        task("requestId") = request
                        task("cursor") = snapshot("cursor")
                        task("latestTurn") = -1
                        task("targetTurn") = -1
                        task("progressAt") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds
                        SaveAutomation()
                    End SyncLock
                    ' If this throws, the catch below marks the task unknown and pauses the flow.
                    Await CassieInstanceRequest(instance, "session.prompt", New JObject From {
                        {"sessionId", sessionId}, {"clientRequestId", request}, {"content", New JArray(New JObject From {{"type", "text"}, {"text", prompt}})}})
                    SyncLock Gate
                        task("state") = "accepted" : task("result") = "实例已接收，等待本任务完成"
                    End SyncLock
                    SaveAutomation()
                ElseIf state = "accepted" Then
                    Dim events = Await CassieInstanceRequest(instance, "session.events",
                        New JObject From {{"sessionId", sessionId}, {"afterSeq", task("cursor")}, {"limit", 200}})
                    SyncLock Gate
                        For Each item As JToken In events("records")
                            Dim ev = item("event"), type = CStr(ev("type"))
                            If type = "turn/start" Then task("latestTurn") = ev.SelectToken("data.turn")
                            If type = "user/message" AndAlso CStr(ev.SelectToken("data.source.rpcId")) = CStr(task("requestId")) Then task("targetTurn") = task("latestTurn")
                            If type = "assistant/message" AndAlso CLng(task("targetTurn")) >= 0 AndAlso CStr(ev.SelectToken("data.turn")) = CStr(task("targetTurn")) Then
                                Dim text = String.Join(vbCrLf, ev.SelectTokens("data.message.content[*]").Where(Function(b) CStr(b("type")) = "text").Select(Function(b) CStr(b("text"))))
                                ' The answer is the text blocks joined, cut to 12000 chars; later
                                ' messages in the same turn replace it.
                                If text <> "" Then task("answer") = If(text.Length > 12000, text.Substring(0, 12000), text)
                            End If
                            If type = "turn/end" AndAlso CLng(task("targetTurn")) >= 0 AndAlso CStr(ev.SelectToken("data.turn")) = CStr(task("targetTurn")) Then
                                Dim kind = CStr(ev.SelectToken("data.reason.kind"))
                                task("state") = If(kind = "completed", "completed", "failed")
                                task("result") = If(kind = "completed", If(CStr(task("answer")), "任务已完成，无文本结果"), "任务结束原因：" & kind & vbCrLf & CStr(ev.SelectToken("data.reason.error.message")))
                                NotifyCassieAutomation(instance, sessionId, CStr(Flow("name")) & " · " & CStr(task("id")) & " · " & CStr(task("state")))
                                ' Pausing leaves the task failed, which also blocks resume.
                                If kind <> "completed" Then
                                    Flow("state") = "paused"
                                    Flow("result") = "任务失败，后续任务已暂停。"
                                End If
                            End If
                        Next
                        task("cursor") = events("nextAfterSeq")
                        If CType(events("records"), JArray).Count > 0 Then task("progressAt") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds
                        If task("progressAt") Is Nothing Then task("progressAt") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds
                        ' 600000 ms is 10 minutes without any event. stallNotified is never
                        ' cleared here, so each task gets at most one stall notice.
                        If (task("stallNotified") Is Nothing OrElse Not CBool(task("stallNotified"))) AndAlso DateTimeOffset.UtcNow.ToUnixTimeMilliseconds - CLng(task("progressAt")) > 600000 Then
                            task("stallNotified") = True
                            task("result") = "仍在执行，但已超过10分钟没有新事件；可让启动鱼查看会话进度或停止该会话。"
                            NotifyCassieAutomation(instance, sessionId, CStr(Flow("name")) & " · " & CStr(task("id")) & " · 疑似卡住")
                        End If
                        ' The flow completes once every task is completed, and the report lists
                        ' each task's id, instance and result.
                        If CType(Flow("tasks"), JArray).OfType(Of JObject).All(Function(t) CStr(t("state")) = "completed") Then
                            Flow("state") = "completed"
                            Flow("result") = "全部任务完成"
                            NotifyCassieAutomation(instance, sessionId, "工作流完成：" & CStr(Flow("name")))
                            RecordCassieReport(CStr(Flow("name")), String.Join(vbCrLf & vbCrLf, CType(Flow("tasks"), JArray).OfType(Of JObject).Select(Function(t) CStr(t("id")) & " · " & CStr(t("instanceId")) & vbCrLf & CStr(t("result")))))
                        End If
                    End SyncLock
                    SaveAutomation()
                End If
            Catch ex As Exception
                SyncLock Gate
                    ' Only a failed send pauses the flow. Errors while pending or accepted just
                    ' record the message and retry on the next pass.
                    If CStr(task("state")) = "dispatching" Then
                        task("state") = "unknown" : Flow("state") = "paused"
                    End If
                    task("result") = "操作未确认：" & ex.Message
                End SyncLock
                SaveAutomation()
            End Try
        Next
    End Function

End Module
