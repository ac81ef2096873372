' Tracks, for each mobile connection, the launcher-side resources that connection owns:
' subscriptions, uploads, downloads, search cursors and returned content references. It releases
' them on the launcher when the connection is cleaned up. Launcher events are filtered to a fixed
' set of names and cloned for each open session. Subscription ids are mapped from launcher wire
' ids to the ids that session was given, and each event is queued for delivery. Tables are changed
' under Gate, while delivery uses Interlocked counters and a concurrent queue so at most one drain
' task runs per session.
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq

Partial Public Module ModMobileGateway

    ''' <summary>
    ''' Walks the token and all its descendants and yields each object whose "kind" is the string
    ''' "content-ref" and whose "contentId" passes IsIdentifier. A null or scalar token yields
    ''' nothing.
    ''' </summary>
    Private Function ContentReferences(ByVal Token As JToken) As IEnumerable(Of JObject)
        If Token Is Nothing Then Return Enumerable.Empty(Of JObject)()
        Dim Container = TryCast(Token, JContainer)
        If Container Is Nothing Then Return Enumerable.Empty(Of JObject)()
        Return Container.DescendantsAndSelf().OfType(Of JObject)() _
            .Where(Function(O) O("kind")?.Type = JTokenType.String AndAlso CStr(O("kind")) = "content-ref" AndAlso IsIdentifier(O("contentId")))
    End Function

    ''' <summary>
    ''' Re-registering an id only refreshes its five-minute expiry. If the table already holds 256
    ''' live entries, the client is closed and the remaining references are not recorded.
    ''' </summary>
    Private Sub RegisterContents(ByVal Session As MobileSession, ByVal Instance As String, ByVal Token As JToken)
        ' Expired keys are copied to an array first because removing from a Dictionary while
        ' enumerating it would throw.
        For Each E In Session.Contents.Where(Function(P) P.Value <= DateTime.UtcNow).Select(Function(P) P.Key).ToArray()
            Session.Contents.Remove(E)
        Next
        For Each O In ContentReferences(Token)
            If Session.Contents.Count >= 256 Then CloseClient(Session.Client) : Exit For
            Session.Contents(ResourceKey(Instance, CStr(O("contentId")))) = DateTime.UtcNow.AddMinutes(5)
        Next
    End Sub

    ''' <summary>
    ''' PublicId is the id the mobile sees and WireId is the launcher's id. ForwardEvent maps
    ''' incoming events from WireId to PublicId.
    ''' </summary>
    Private Class OwnedSubscription
        Public Instance As String
        Public PublicId, WireId As String
        Public UnsubscribeMethod As String = "session.unsubscribe"
    End Class
    Private Sub ReleaseSubscription(ByVal Subscription As OwnedSubscription)
        ReleaseResource(Subscription.Instance, Subscription.UnsubscribeMethod, "subscriptionId", Subscription.WireId)
    End Sub

    ''' <summary>
    ''' Runs the request on a thread-pool task so the caller never waits on the launcher. A
    ''' synchronous throw is swallowed and the returned task is discarded.
    ''' </summary>
    Private Sub ReleaseResource(ByVal Instance As String, ByVal Method As String, ByVal Field As String, ByVal Id As String)
        Task.Run(Function()
            Try
                Call RequestLauncherInstanceAsync(Instance, Method, New JObject() From {{Field, Id}})
            Catch
            End Try
            Return Task.CompletedTask
        End Function)
    End Sub

    Private Sub ReleaseReturnedContents(ByVal Instance As String, ByVal Token As JToken)
        For Each O In ContentReferences(Token)
            ReleaseResource(Instance, "content.release", "contentId", CStr(O("contentId")))
        Next
    End Sub

    ''' <summary>
    ''' Marks the session closed and snapshots and clears every owned table under Gate. Release
    ''' requests are issued only after the lock is left. Receipts are cleared with nothing released
    ''' for them.
    ''' </summary>
    Private Sub CleanupMobile(ByVal Session As MobileSession)
        Dim Subscriptions As OwnedSubscription()
        Dim Contents, Uploads, Downloads, Cursors As String()
        SyncLock Gate
            Session.Closed = True
            Subscriptions = Session.Subscriptions.Values.ToArray()
            Session.Subscriptions.Clear()
            Contents = Session.Contents.Keys.ToArray()
            Session.Contents.Clear()
            Uploads = Session.Uploads.Keys.ToArray()
            Session.Uploads.Clear()
            Session.Receipts.Clear()
            Downloads = Session.Downloads.Keys.ToArray()
            Session.Downloads.Clear()
            ' Several cursor keys can share one search. Ordering by expiry descending and grouping
            ' by instance plus SearchId keeps the latest-expiring key per search. For example,
            ' "a"+NUL+"c1" expiring in 1 minute and "a"+NUL+"c2" expiring in 5, both for search
            ' s1, leave only the c2 key, so s1 is cancelled once.
            Cursors = Session.SearchCursors.OrderByDescending(Function(P) P.Value.ExpiresUtc) _
                .GroupBy(Function(P) P.Key.Split(ChrW(0))(0) & ChrW(0) & P.Value.SearchId) _
                .Select(Function(G) G.First().Key).ToArray()
            Session.SearchCursors.Clear()
        End SyncLock
        For Each S In Subscriptions
            ReleaseSubscription(S)
        Next
        For Each E In Uploads
            ' Cleanup relies on keys being instance and id joined by a NUL character.
            Dim Part = E.Split(ChrW(0))
            ReleaseResource(Part(0), "file.upload.abort", "uploadId", Part(1))
        Next
        For Each E In Contents
            Dim Part = E.Split(ChrW(0))
            ReleaseResource(Part(0), "content.release", "contentId", Part(1))
        Next
        For Each E In Downloads
            Dim Part = E.Split(ChrW(0))
            ReleaseResource(Part(0), "file.download.release", "downloadId", Part(1))
        Next
        For Each E In Cursors
            Dim Part = E.Split(ChrW(0))
            ReleaseResource(Part(0), "session.search.cancel", "cursor", Part(1))
        Next
    End Sub

    Private Sub ForwardEvent(ByVal InstanceId As String, ByVal Name As String, ByVal Data As JToken)
        ' Only these six event names reach mobiles; every other event is dropped.
        If Name <> "capabilities.changed" AndAlso Name <> "session.list.changed" AndAlso
           Name <> "session.follow" AndAlso Name <> "session.subscription.end" AndAlso
           Name <> "session.approval.request" AndAlso Name <> "session.approval.end" Then Return
        Dim Mobiles As MobileSession()
        SyncLock Gate
            ' Open sessions are snapshotted under Gate so the delivery loop does not hold the lock
            ' for its whole run.
            Mobiles = Sessions.Values.Where(Function(S) Not S.Closed).ToArray()
        End SyncLock
        For Each Session In Mobiles
            ' 为每个移动端生成独立副本，改写字段时各移动端互不影响
            Dim WireData = Data?.DeepClone()
            If Name = "capabilities.changed" AndAlso WireData?("methods") IsNot Nothing Then
                WireData("methods") = MobileCapabilityMethods(WireData("methods"))
            End If
            SyncLock Gate
                ' The session may have closed since the snapshot. Continue For inside SyncLock
                ' still releases the lock.
                If Session.Closed Then Continue For
                If Name = "session.follow" OrElse Name = "session.subscription.end" OrElse
                   Name = "session.approval.request" OrElse Name = "session.approval.end" Then
                    ' 尚未向本移动端透漏的订阅属于该会话的其他移动端，不能在跨端副作用中被揭示
                    Dim WireSubscriptionId = CStr(WireData?("subscriptionId"))
                    Dim Owned = Session.Subscriptions.Values.FirstOrDefault(
                        Function(S) S.Instance = InstanceId AndAlso S.WireId = WireSubscriptionId)
                    ' Events for subscriptions this session does not own are skipped, so another
                    ' mobile's subscription is never revealed.
                    If Owned Is Nothing Then Continue For
                    WireData("subscriptionId") = Owned.PublicId
                    ' Dropping the ownership entry means later events for that wire id are
                    ' skipped, and cleanup will not unsubscribe it again.
                    If Name = "session.subscription.end" Then _
                        Session.Subscriptions.Remove(ResourceKey(InstanceId, Owned.PublicId))
                    ' Content references carried in the event become owned by this session, so
                    ' cleanup releases them if they are still held.
                    RegisterContents(Session, InstanceId, WireData)
                End If
            End SyncLock
            ' The count covers queued and unsent events. For example, with 64 pending, the next
            ' increment reaches 65, so the increment is undone and the client is closed instead of
            ' buffering more.
            If Interlocked.Increment(Session.EventCount) > 64 Then
                Interlocked.Decrement(Session.EventCount)
                CloseClient(Session.Client)
                Continue For
            End If
            Session.EventQueue.Enqueue(New JObject() From {{"v", 1}, {"type", "event"}, {"instanceId", InstanceId}, {"event", Name}, {"data", WireData}})
            ' Only the caller that flips EventSending from 0 to 1 starts a drain task.
            If Interlocked.CompareExchange(Session.EventSending, 1, 0) = 0 Then Task.Run(Sub() DrainEvents(Session))
        Next
    End Sub

    ''' <summary>
    ''' Sends queued messages in order until the queue is empty, decrementing EventCount for each
    ''' one dequeued. If a send fails, the client is closed and the rest are discarded with the
    ''' count kept in step.
    ''' </summary>
    Private Sub DrainEvents(ByVal Session As MobileSession)
        Dim Message As JObject = Nothing
        Try
            While Session.EventQueue.TryDequeue(Message)
                Interlocked.Decrement(Session.EventCount)
                Session.Wire.Send(Message)
            End While
        Catch
            CloseClient(Session.Client)
            While Session.EventQueue.TryDequeue(Message)
                Interlocked.Decrement(Session.EventCount)
            End While
        Finally
            Interlocked.Exchange(Session.EventSending, 0)
        End Try
        ' An enqueue between the last TryDequeue and the flag reset would have seen the flag set
        ' and started nothing, so the queue is checked again here.
        If Not Session.EventQueue.IsEmpty AndAlso Interlocked.CompareExchange(Session.EventSending, 1, 0) = 0 Then Task.Run(Sub() DrainEvents(Session))
    End Sub

    Private Class PromptAdmission
        Public Key As String
        Public Fingerprint As String
        Public ExpiresUtc As DateTime
        Public State As String
        Public Response As JObject
    End Class

    Private Class OwnedReceipt
        Public SessionId As String
        Public ExpiresUtc As DateTime
    End Class

    Public Class MobileDevice
        Public Property DeviceId As String
        Public Property Label As String
        Public Property TokenHash As String
        Public Property ExpiresUtc As DateTime
    End Class

    ''' <summary>
    ''' State for one mobile connection. EventCount and EventSending are changed only through
    ''' Interlocked, and in this module the dictionaries are mutated under Gate.
    ''' </summary>
    Private Class MobileSession
        Public Device As MobileDevice
        Public Wire As ModLauncherLink.LinkPeer
        Public Client As TcpClient
        Public ReadOnly EventQueue As New ConcurrentQueue(Of JObject)()
        Public EventCount As Integer
        Public EventSending As Integer
        Public Closed As Boolean
        Public ReadOnly Subscriptions As New Dictionary(Of String, OwnedSubscription)(StringComparer.Ordinal)
        Public ReadOnly Uploads As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public ReadOnly Receipts As New Dictionary(Of String, OwnedReceipt)(StringComparer.Ordinal)
        Public PendingUploads As Integer
        Public PendingDownloads As Integer
        Public ReadOnly Downloads As New Dictionary(Of String, DateTime)(StringComparer.Ordinal)
        Public ReadOnly SearchCursors As New Dictionary(Of String, OwnedSearchCursor)(StringComparer.Ordinal)
        ''' <summary>
        ''' Maps an instance-and-id key to the UTC time its registration expires.
        ''' </summary>
        Public ReadOnly Contents As New Dictionary(Of String, DateTime)(StringComparer.Ordinal)
    End Class

    Private Class OwnedSearchCursor
        Public SearchId As String
        Public ExpiresUtc As DateTime
    End Class

End Module
