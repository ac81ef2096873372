' Watches sessions on launcher instances and turns their completed turns into a capped list of
' notices for display. A timer polls each instance that offers session.subscribe, lists its recent
' sessions and opens a subscription for each one (up to 12 per instance), registered in Watches
' under a generated id. Both pushed session.follow events and the opening records of a new
' subscription pass through RecordCompletion, which drops duplicates before adding a notice.
' Shared collections are guarded by NoticeGate, and MonitorEpoch lets a poll that is awaiting a
' reply detect a stop or restart. Payloads sent as content references are read in slices by
' ReadNoticePayload and then released.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Module ModTaskNotifications

#Region "Watches"
    ''' <summary>
    ''' Lock for the notice list, duplicate tracking, watch table and monitor state.
    ''' </summary>
    Private ReadOnly NoticeGate As New Object
    ''' <summary>
    ''' Oldest first, newest last; kept at no more than 100 entries by dropping from the front.
    ''' </summary>
    Private ReadOnly Notices As New List(Of JObject)
    ''' <summary>
    ''' Keys of completions already turned into notices, in the form "instance|session|seq".
    ''' </summary>
    Private ReadOnly Seen As New HashSet(Of String)
    ''' <summary>
    ''' Insertion order of Seen, so that once it holds more than 10000 keys the oldest are forgotten
    ''' first.
    ''' </summary>
    Private ReadOnly SeenOrder As New Queue(Of String)
    ''' <summary>
    ''' Per "instance|session", the Unix-millisecond time already accounted for; the poll skips a
    ''' finished session whose listed updatedAt is not newer.
    ''' </summary>
    Private ReadOnly ObservedUpdates As New Dictionary(Of String, Long)
    ''' <summary>
    ''' Subscription id to a record holding instanceId, connectionId, sessionId, label and title.
    ''' </summary>
    Private ReadOnly Watches As New Dictionary(Of String, JObject)
    Private Monitor As Timer
    ''' <summary>
    ''' Bumped by both start and stop; a poll compares its captured value after each await to see
    ''' whether the monitor changed under it.
    ''' </summary>
    Private MonitorEpoch As Integer
    Private PollIssue As String = ""
    ''' <summary>
    ''' 0 or 1 flag, set through Interlocked, so timer ticks never run two polls at once.
    ''' </summary>
    Private Busy As Integer
    ''' <summary>
    ''' UTC start time; sessions and completions older than this are ignored.
    ''' </summary>
    Private Started As Date

#End Region

#Region "Lifecycle"
    ''' <summary>
    ''' Does nothing while a timer exists; the first poll runs after 1 second, then every 5 seconds.
    ''' </summary>
    Public Sub StartTaskNotifications()
        SyncLock NoticeGate
            If Monitor IsNot Nothing Then Exit Sub
            MonitorEpoch += 1
            Started = Date.UtcNow
            AddHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf OnTaskEvent
            Monitor = New Timer(Sub() PollTasks(), Nothing, 1000, 5000)
        End SyncLock
    End Sub

    Public Sub StopTaskNotifications()
        Dim Active As KeyValuePair(Of String, JObject)()

        SyncLock NoticeGate
            ' Bumping the epoch makes an in-flight poll stop at its next check instead of adding
            ' watches after the stop.
            MonitorEpoch += 1
            Monitor?.Dispose()
            Monitor = Nothing
            RemoveHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf OnTaskEvent
            Active = Watches.ToArray()
            Watches.Clear()
        End SyncLock

        ' Watches were copied and cleared under the lock; each unsubscribe request is only queued
        ' here.
        For Each Item As KeyValuePair(Of String, JObject) In Active
            Unwatch(Item.Key, CStr(Item.Value("instanceId")))
        Next
    End Sub

    Public Sub AddCassieNotification(Instance As String, Session As String, Title As String)
        SyncLock NoticeGate
            Notices.Add(New JObject From {
                {"instanceId", Instance},
                {"sessionId", Session},
                {"title", Title},
                {"label", "启动鱼协调"},
                {"time", Date.Now.ToString("HH:mm")}
            })
            ' Same 100-entry cap as completion notices.
            If Notices.Count > 100 Then Notices.RemoveAt(0)
        End SyncLock
    End Sub

#End Region

#Region "Snapshot"
    Public Function TaskNotificationSnapshot() As JObject()
        SyncLock NoticeGate
            ' Deep copies keep callers from changing stored notices; Reverse returns the newest
            ' first.
            Return Notices.Select(Function(n) DirectCast(n.DeepClone(), JObject)).Reverse().ToArray()
        End SyncLock
    End Function

    Public Sub ClearTaskNotifications()
        SyncLock NoticeGate
            Notices.Clear()
        End SyncLock
    End Sub

#End Region

#Region "Cleanup"
    Private Sub UnwatchContent(Instance As String, Id As String)
        ' Fire-and-forget release request; any failure is swallowed.
        Task.Run(Async Function()
                     Try
                         Await ModLauncherLink.RequestLauncherInstanceAsync(Instance, "content.release", New JObject From {{"contentId", Id}})
                     Catch
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' Only sends the unsubscribe request; callers remove the entry from Watches themselves.
    ''' </summary>
    Private Sub Unwatch(Id As String, Instance As String)
        Task.Run(Async Function()
                     Try
                         Await ModLauncherLink.RequestLauncherInstanceAsync(Instance, "session.unsubscribe", New JObject From {{"subscriptionId", Id}})
                     Catch
                     End Try
                 End Function)
    End Sub

#End Region

#Region "Completion"
    Private Sub OnTaskEvent(Instance As String, Name As String, Data As JToken)
        If Name = "session.subscription.end" Then
            SyncLock NoticeGate
                Dim Watch As JObject = Nothing
                ' The watch is dropped only when it belongs to the instance that reported the end.
                If Watches.TryGetValue(CStr(Data("subscriptionId")), Watch) AndAlso CStr(Watch("instanceId")) = Instance Then Watches.Remove(CStr(Data("subscriptionId")))
            End SyncLock
        ElseIf Name = "session.follow" AndAlso CStr(Data.SelectToken("frame.kind")) = "inline" Then
            RecordCompletion(CStr(Data("subscriptionId")), Instance, Data.SelectToken("frame.value.event"))
        End If
    End Sub

    ''' <summary>
    ''' Only a turn/end event whose reason kind is completed counts, and only for a watch owned by
    ''' the reporting instance while the monitor runs.
    ''' </summary>
    Private Sub RecordCompletion(Id As String, Instance As String, EventData As JToken)
        If CStr(EventData?("type")) = "turn/end" AndAlso CStr(EventData.SelectToken("data.reason.kind")) = "completed" Then
            SyncLock NoticeGate
                Dim Watch As JObject = Nothing
                If Monitor Is Nothing OrElse Not Watches.TryGetValue(Id, Watch) OrElse CStr(Watch("instanceId")) <> Instance Then Exit Sub
                Dim Time As DateTimeOffset = DateTimeOffset.FromUnixTimeMilliseconds(CLng(EventData("time")))
                ' Skips completions from before start, so replayed history raises no notices.
                If Time.UtcDateTime < Started Then Exit Sub

                ' For example instance "a", session "s1" and seq 42 give "a|s1|42"; a second
                ' delivery of the same event fails Seen.Add and is dropped.
                Dim Key As String = Instance & "|" & CStr(Watch("sessionId")) & "|" & CStr(EventData("seq"))
                If Not Seen.Add(Key) Then Exit Sub
                SeenOrder.Enqueue(Key)
                Do While SeenOrder.Count > 10000
                    Seen.Remove(SeenOrder.Dequeue())
                Loop
                Notices.Add(New JObject From {
                    {"instanceId", Instance},
                    {"sessionId", Watch("sessionId")},
                    {"title", Watch("title")},
                    {"label", Watch("label")},
                    {"time", Time.ToLocalTime().ToString("HH:mm")}
                })
                If Notices.Count > 100 Then Notices.RemoveAt(0)
                ' Records the event time so a later poll treats this finished session as already
                ' seen unless its updatedAt moves past it.
                ObservedUpdates(Instance & "|" & CStr(Watch("sessionId"))) = CLng(EventData("time"))
            End SyncLock
        End If
    End Sub

#End Region

#Region "Watch Polling"
    ''' <summary>
    ''' Async Sub because it is the timer callback; every exception is caught below so none escapes.
    ''' </summary>
    Private Async Sub PollTasks()
        ' Exchange returns the previous value; 1 means another poll is still running.
        If Interlocked.Exchange(Busy, 1) <> 0 Then Exit Sub
        Dim Epoch As Integer = MonitorEpoch
        Try
            Dim Instances As JArray = ModLauncherLink.LauncherInstanceSnapshot()
            SyncLock NoticeGate
                For Each Item As KeyValuePair(Of String, JObject) In Watches.ToArray()
                    ' Watches whose instance vanished or reconnected under a new connectionId are
                    ' dropped with no unsubscribe request.
                    If Not Instances.OfType(Of JObject)().Any(Function(i) CStr(i("instanceId")) = CStr(Item.Value("instanceId")) AndAlso CStr(i("connectionId")) = CStr(Item.Value("connectionId"))) Then Watches.Remove(Item.Key)
                Next
            End SyncLock

            For Each Instance As JObject In Instances
                Dim Id As String = CStr(Instance("instanceId"))
                If Not Instance("methods").Values(Of String)().Contains("session.subscribe") Then Continue For
                Dim Result As JObject = Await ModLauncherLink.RequestLauncherInstanceAsync(Id, "session.list", New JObject From {{"limit", 100}})
                If Not CBool(Result("ok")) Then Continue For
                Dim Page As JToken = Await ReadNoticePayload(Id, Result("result"))
                ' Keeps running sessions and those updated since start, running ones first and
                ' then most recently updated, at most 12.
                Dim Items As IEnumerable(Of JObject) = DirectCast(Page("items"), JArray).OfType(Of JObject)().Where(Function(r) CBool(r("running")) OrElse DateTimeOffset.FromUnixTimeMilliseconds(CLng(r("updatedAt"))).UtcDateTime >= Started).OrderByDescending(Function(r) CBool(r("running"))).ThenByDescending(Function(r) CDbl(r("updatedAt"))).Take(12)
                For Each Task As JObject In Items
                    Dim SessionId As String = CStr(Task("sessionId"))
                    Dim Follow As String = Nothing
                    If String.IsNullOrWhiteSpace(SessionId) Then Continue For
                    SyncLock NoticeGate
                        ' Leaving through Exit Sub still releases the lock and runs Finally, which
                        ' clears Busy.
                        If Monitor Is Nothing OrElse Epoch <> MonitorEpoch Then Exit Sub
                        ' A finished session with no update since the last recorded time needs no
                        ' watch, so any remaining ones are removed and unsubscribed.
                        If Not CBool(Task("running")) AndAlso ObservedUpdates.TryGetValue(Id & "|" & SessionId, Nothing) AndAlso ObservedUpdates(Id & "|" & SessionId) >= CLng(Task("updatedAt")) Then
                            For Each Old As KeyValuePair(Of String, JObject) In Watches.Where(Function(p) CStr(p.Value("instanceId")) = Id AndAlso CStr(p.Value("sessionId")) = SessionId).ToArray()
                                Watches.Remove(Old.Key)
                                Unwatch(Old.Key, Id)
                            Next
                            Continue For
                        End If
                        Dim Existing As JObject = Watches.Values.FirstOrDefault(Function(w) CStr(w("instanceId")) = Id AndAlso CStr(w("sessionId")) = SessionId)
                        If Existing IsNot Nothing Then
                            ' Same connection: only the title is refreshed and no new subscription
                            ' is made.
                            If CStr(Existing("connectionId")) = CStr(Instance("connectionId")) Then
                                Existing("title") = If(CStr(Task.SelectToken("projections.values.title")), "任务")
                                Continue For
                            End If
                            ' A watch from an older connection is removed and replaced with one on
                            ' the current connection.
                            Dim Stale As KeyValuePair(Of String, JObject) = Watches.First(Function(p) p.Value Is Existing)
                            Dim StaleKey As String = Stale.Key
                            Watches.Remove(StaleKey)
                        End If
                        ' At most 12 watches per instance; extra sessions wait for a later poll.
                        If Watches.Values.Where(Function(w) CStr(w("instanceId")) = Id).Count() >= 12 Then Continue For
                        Follow = "dshl-notice-" & Guid.NewGuid().ToString("N")
                        ' Registered before subscribing so events that arrive during the request
                        ' find their watch.
                        Watches.Add(Follow, New JObject From {{"instanceId", Id}, {"connectionId", Instance("connectionId")}, {"sessionId", SessionId}, {"label", Instance("label")}, {"title", If(CStr(Task.SelectToken("projections.values.title")), "任务")}})
                    End SyncLock

                    Dim Subscribed As JObject
                    Try
                        Subscribed = Await ModLauncherLink.RequestLauncherInstanceAsync(Id, "session.subscribe", New JObject From {{"subscriptionId", Follow}, {"sessionId", SessionId}, {"maxMessages", 10}})
                    Catch
                        ' A failed request removes the pending watch, then rethrows, which ends
                        ' the whole poll.
                        SyncLock NoticeGate
                            Watches.Remove(Follow)
                        End SyncLock
                        Throw
                    End Try
                    If CBool(Subscribed("ok")) Then
                        SyncLock NoticeGate
                            ' If the monitor stopped or restarted during the request, the new
                            ' subscription is cancelled.
                            If Monitor Is Nothing OrElse Epoch <> MonitorEpoch Then
                                Unwatch(Follow, Id)
                                Exit Sub
                            End If
                        End SyncLock
                        ' When the opening is not seeded its records are replayed as completions;
                        ' the start-time filter and Seen keep this from repeating notices.
                        Dim Hello As JToken = Await ReadNoticePayload(Id, Subscribed.SelectToken("result.opening"))
                        If Not CBool(Hello.SelectToken("header.isSeeded")) Then
                            For Each Frame As JToken In DirectCast(Hello("records"), JArray)
                                RecordCompletion(Follow, Id, Frame("event"))
                            Next
                        End If
                        SyncLock NoticeGate
                            If Monitor Is Nothing Then Unwatch(Follow, Id)
                            ' A finished session only needs its opening records, so its update
                            ' time is recorded and the subscription dropped.
                            If Not CBool(Task("running")) Then
                                ObservedUpdates(Id & "|" & SessionId) = CLng(Task("updatedAt"))
                                Watches.Remove(Follow)
                                Unwatch(Follow, Id)
                            End If
                        End SyncLock
                    Else
                        SyncLock NoticeGate
                            Watches.Remove(Follow)
                        End SyncLock
                    End If
                Next
            Next
        Catch ex As Exception
            ' Keeps the exception type and stack trace of the last failed poll.
            PollIssue = ex.GetType().Name & vbCrLf & ex.StackTrace
        Finally
            Interlocked.Exchange(Busy, 0)
        End Try
    End Sub

#End Region

#Region "Reference Payload"
    ''' <summary>
    ''' Inline payloads return their value directly; content references are read in 48 KiB slices,
    ''' decoded as strict UTF-8 and parsed as JSON; any other kind throws.
    ''' </summary>
    Friend Async Function ReadNoticePayload(Instance As String, Payload As JToken) As Task(Of JToken)
        If CStr(Payload?("kind")) = "inline" Then Return Payload("value")
        If CStr(Payload?("kind")) <> "content-ref" Then Throw New InvalidDataException()
        Dim Id As String = CStr(Payload("contentId"))
        Dim Total As Long = CLng(Payload("totalBytes"))
        Dim Offset As Long = 0
        Try
            ' Declared sizes outside 0 to 64 MiB are rejected before any read.
            If Total < 0 OrElse Total > 64L * 1024L * 1024L Then Throw New InvalidDataException()
            Using Text As New MemoryStream()
                Do While Offset < Total
                    ' For example a total of 100000 bytes, with full slices returned, is read at
                    ' offsets 0, 49152 and 98304.
                    Dim Slice As JObject = Await ModLauncherLink.RequestLauncherInstanceAsync(Instance, "content.read", New JObject From {{"contentId", Id}, {"offset", Offset}, {"length", 48 * 1024}})
                    If Not CBool(Slice("ok")) Then Throw New IOException()
                    Dim Data As Byte() = Convert.FromBase64String(CStr(Slice.SelectToken("result.data")))
                    ' An empty slice would loop forever and an oversized one would pass the
                    ' declared size, so both throw.
                    If Data.Length = 0 OrElse Text.Length + Data.Length > Total Then Throw New InvalidDataException()
                    Text.Write(Data, 0, Data.Length)
                    Offset += Data.Length
                Loop
                Return JToken.Parse(New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True).GetString(Text.ToArray()))
            End Using
        Finally
            ' The content is released whether reading succeeds or fails.
            UnwatchContent(Instance, Id)
        End Try
    End Function

#End Region

End Module
