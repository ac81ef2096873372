' Validates one mobile gateway request, forwards it to a launcher instance, and tracks which
' resources from the reply this session owns. Under the shared Gate lock, DispatchMobile checks
' the method and its params. It enforces per-session quotas and ownership for search cursors,
' downloads, uploads, receipts, subscriptions and content, and swaps public subscription ids for
' private wire ids. It awaits the instance outside the lock, then retakes Gate to recheck that the
' session is still live, record or drop resources according to the reply, and send the reply. If
' the session lapsed meanwhile, whatever the reply created is released on the instance and nothing
' is sent.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Partial Public Module ModMobileGateway
#Region "Dispatch and resource validation"
    ''' <summary>
    ''' Epoch is compared with Generation before and after the await, and any mismatch drops the
    ''' request without a reply. Running holds in-flight request ids, and this call removes its own
    ''' id in the Finally block on every path.
    ''' </summary>
    Private Async Function DispatchMobile(Session As MobileSession, Message As JObject, Running As ConcurrentDictionary(Of String, Boolean), Epoch As Integer) As Task
        Dim id As String = CStr(Message("id"))
        Dim instance As String = CStr(Message("instanceId"))
        Dim method As String = CStr(Message("method"))
        Dim approvalSubscription As OwnedSubscription = Nothing
        ' These flags record what this call reserved, so that failure handling and the Finally
        ' block undo only its own reservations.
        Dim releaseSubscriptionOnFailure As Boolean = False, countedUpload As Boolean = False, countedDownload As Boolean = False
        Try
            If Not MobileMethods.Contains(method) Then
                Session.Wire.Send(Failure(id, "METHOD_NOT_ALLOWED")) : Return
            End If
            ' Params are deep-cloned so the defaults and the subscriptionId swap below never alter
            ' the original message. A params value that is not an object becomes Nothing here.
            Dim params As JObject = TryCast(Message("params")?.DeepClone(), JObject)
            If Not ValidMobileParameters(method, params) Then
                Session.Wire.Send(Failure(id, "INVALID_PARAMS")) : Return
            End If
            SyncLock Gate
                ' A closed session, a stopped gateway, a changed Generation or an unregistered
                ' device ends the request silently: no reply is sent, but Finally still runs.
                If Session.Closed OrElse Stopped OrElse Epoch <> Generation OrElse Not Devices.Contains(Session.Device) Then Return
                If method = "session.search" OrElse method = "session.search.cancel" Then
                    ' Expired cursors are pruned first, so a stale entry neither grants access nor
                    ' counts toward the 64-cursor limit.
                    For Each key As String In Session.SearchCursors.Where(Function(p) p.Value.ExpiresUtc <= DateTime.UtcNow).Select(Function(p) p.Key).ToArray() : Session.SearchCursors.Remove(key) : Next
                    If params("cursor") IsNot Nothing AndAlso Not Session.SearchCursors.ContainsKey(ResourceKey(instance, CStr(params("cursor")))) Then
                        Session.Wire.Send(Failure(id, "SEARCH_CURSOR_NOT_OWNED")) : Return
                    End If
                    ' Only a new search (no cursor) can add a cursor, so only it is refused at 64.
                    ' Continuing an owned cursor is still allowed at the limit.
                    If params("cursor") Is Nothing AndAlso Session.SearchCursors.Count >= 64 Then
                        Session.Wire.Send(Failure(id, "BUSY")) : Return
                    End If
                End If
                If method = "file.download.begin" Then
                    For Each key As String In Session.Downloads.Where(Function(p) p.Value <= DateTime.UtcNow).Select(Function(p) p.Key).ToArray()
                        Session.Downloads.Remove(key)
                        ' Keys split on ChrW(0) into instance and id, so each expired download is
                        ' released on the instance that issued it, not necessarily the one named
                        ' in this request.
                        Dim values = key.Split(ChrW(0))
                        ReleaseResource(values(0), "file.download.release", "downloadId", values(1))
                    Next
                    ' Pending begins count toward the limit of 4, so concurrent begins still
                    ' awaiting the instance cannot together exceed it. For example, 3 owned plus 1
                    ' pending refuses another.
                    If Session.Downloads.Count + Session.PendingDownloads >= 4 Then Session.Wire.Send(Failure(id, "BUSY")) : Return
                    ' countedDownload is set only after the quota passes, so a BUSY return leaves
                    ' it False and Finally never decrements a counter this call did not raise.
                    Session.PendingDownloads += 1 : countedDownload = True
                ElseIf method.StartsWith("file.download.", StringComparison.Ordinal) Then
                    Dim deadline As DateTime
                    If Not Session.Downloads.TryGetValue(ResourceKey(instance, CStr(params("downloadId"))), deadline) OrElse deadline <= DateTime.UtcNow Then Session.Wire.Send(Failure(id, "DOWNLOAD_NOT_OWNED")) : Return
                    ' Each accepted read or release extends the download's lease to five minutes
                    ' from now, so a download that is actively being read does not expire.
                    Session.Downloads(ResourceKey(instance, CStr(params("downloadId")))) = DateTime.UtcNow.AddMinutes(5)
                End If
                If method = "file.upload.begin" Then
                    If Session.Uploads.Count + Session.PendingUploads >= 4 Then Session.Wire.Send(Failure(id, "BUSY")) : Return
                    Session.PendingUploads += 1 : countedUpload = True
                ElseIf method.StartsWith("file.upload.", StringComparison.Ordinal) Then
                    ' Every upload method except begin requires an upload that this session began
                    ' on this same instance.
                    If Not Session.Uploads.ContainsKey(ResourceKey(instance, CStr(params("uploadId")))) Then Session.Wire.Send(Failure(id, "UPLOAD_NOT_OWNED")) : Return
                    If method = "file.upload.commit" Then
                        For Each key As String In Session.Receipts.Where(Function(p) p.Value.ExpiresUtc <= DateTime.UtcNow).Select(Function(p) p.Key).ToArray() : Session.Receipts.Remove(key) : Next
                        ' Expired receipts are pruned and the cap of 64 is checked before commit,
                        ' because a successful commit adds one receipt.
                        If Session.Receipts.Count >= 64 Then Session.Wire.Send(Failure(id, "BUSY")) : Return
                    End If
                End If
                If method = "session.subscribe" OrElse method = "session.unsubscribe" OrElse method.StartsWith("session.approval.", StringComparison.Ordinal) Then
                    If Not IsIdentifier(params("subscriptionId")) Then Session.Wire.Send(Failure(id, "INVALID_PARAMS")) : Return
                    Dim key As String = ResourceKey(instance, CStr(params("subscriptionId")))
                    If method = "session.subscribe" OrElse method = "session.approval.subscribe" Then
                        ' A reused public subscription id gets BUSY, just like reaching the
                        ' 32-subscription cap.
                        If Session.Subscriptions.ContainsKey(key) OrElse Session.Subscriptions.Count >= 32 Then Session.Wire.Send(Failure(id, "BUSY")) : Return
                        ' The entry is added before the instance is asked, reserving the slot
                        ' against concurrent subscribes. releaseSubscriptionOnFailure makes a
                        ' refused or thrown request remove and release it. The instance only ever
                        ' sees the random wire id.
                        approvalSubscription = New OwnedSubscription With {.Instance = instance, .PublicId = CStr(params("subscriptionId")), .WireId = Guid.NewGuid().ToString("N"), .UnsubscribeMethod = If(method = "session.approval.subscribe", "session.approval.unsubscribe", "session.unsubscribe")} : Session.Subscriptions.Add(key, approvalSubscription) : releaseSubscriptionOnFailure = True
                    ElseIf Not Session.Subscriptions.TryGetValue(key, approvalSubscription) Then
                        Session.Wire.Send(Failure(id, "SUBSCRIPTION_NOT_OWNED")) : Return
                    End If
                    ' Approval methods may touch only subscriptions made by approval.subscribe,
                    ' and plain methods only plain ones. The stored unsubscribe method records
                    ' which kind each subscription is.
                    If method.StartsWith("session.approval.", StringComparison.Ordinal) <> (approvalSubscription.UnsubscribeMethod = "session.approval.unsubscribe") Then
                        Session.Wire.Send(Failure(id, "SUBSCRIPTION_NOT_OWNED")) : Return
                    End If
                    params("subscriptionId") = approvalSubscription.WireId
                ElseIf method = "content.read" OrElse method = "content.release" Then
                    Dim deadline As DateTime
                    If Not IsIdentifier(params("contentId")) OrElse Not Session.Contents.TryGetValue(ResourceKey(instance, CStr(params("contentId"))), deadline) OrElse deadline <= DateTime.UtcNow Then Session.Wire.Send(Failure(id, "CONTENT_NOT_OWNED")) : Return
                    If method = "content.read" Then
                        ' Missing bounds default to offset 0 and the maximum length of 49152, so
                        ' the checks below always see both values.
                        If params("length") Is Nothing Then params("length") = 49152
                        If params("offset") Is Nothing Then params("offset") = 0
                        ' AndAlso binds tighter than OrElse, so this rejects either a non-integer
                        ' or negative offset, or a non-integer length.
                        If params("offset") IsNot Nothing AndAlso (params("offset").Type <> JTokenType.Integer OrElse CLng(params("offset")) < 0) OrElse
                           params("length") IsNot Nothing AndAlso params("length").Type <> JTokenType.Integer Then Session.Wire.Send(Failure(id, "INVALID_PARAMS")) : Return
                        Dim length As Long = CLng(params("length"))
                        If length < 1 OrElse length > 49152 Then Session.Wire.Send(Failure(id, "INVALID_PARAMS")) : Return
                    End If
                End If
            End SyncLock
            Dim result As JObject
            ' Prompt methods are handled by the gateway itself, and everything else goes to the
            ' instance. The await runs outside Gate, so session state may change before the reply
            ' is handled.
            If method = "session.prompt.status" Then result = PromptStatus(Session.Device.DeviceId, instance, params) Else If method = "session.prompt" Then result = Await AdmitPrompt(Session, Session.Device.DeviceId, instance, params) Else result = Await RequestLauncherInstanceAsync(instance, method, If(params, Message("params")))
            result("id") = id
            SyncLock Gate
                ' The liveness check is repeated after the await. If it fails, the subscription
                ' and anything the reply created (contents, upload, download, next cursor) are
                ' released on the instance, and the client gets no reply.
                If Session.Closed OrElse Stopped OrElse Epoch <> Generation OrElse Not Devices.Contains(Session.Device) Then
                    If approvalSubscription IsNot Nothing Then ReleaseSubscription(approvalSubscription)
                    ReleaseReturnedContents(instance, result("result")) : If method = "file.upload.begin" AndAlso IsIdentifier(result.SelectToken("result.uploadId")) Then ReleaseResource(instance, "file.upload.abort", "uploadId", CStr(result.SelectToken("result.uploadId")))
                    If method = "file.download.begin" AndAlso IsIdentifier(result.SelectToken("result.downloadId")) Then ReleaseResource(instance, "file.download.release", "downloadId", CStr(result.SelectToken("result.downloadId")))
                    If method = "session.search" AndAlso IsIdentifier(result.SelectToken("result.nextCursor")) Then ReleaseResource(instance, "session.search.cancel", "cursor", CStr(result.SelectToken("result.nextCursor")))
                    Return
                End If
                If approvalSubscription IsNot Nothing Then
                    If CBool(result("ok")) Then
                        Dim output = TryCast(result("result"), JObject)
                        ' The wire id in the reply is swapped back to the public id the client
                        ' knows.
                        If output IsNot Nothing AndAlso output("subscriptionId") IsNot Nothing Then output("subscriptionId") = approvalSubscription.PublicId
                        If method = "session.unsubscribe" OrElse method = "session.approval.unsubscribe" Then Session.Subscriptions.Remove(ResourceKey(instance, approvalSubscription.PublicId))
                    ElseIf releaseSubscriptionOnFailure Then
                        Session.Subscriptions.Remove(ResourceKey(instance, approvalSubscription.PublicId)) : ReleaseSubscription(approvalSubscription)
                    End If
                End If
                If CBool(result("ok")) Then
                    ' The cursor this search continued may have been cancelled or pruned during
                    ' the await. In that case the new cursor is cancelled and the client is told
                    ' it no longer owns the old one.
                    If method = "session.search" AndAlso params("cursor") IsNot Nothing AndAlso Not Session.SearchCursors.ContainsKey(ResourceKey(instance, CStr(params("cursor")))) Then
                        If IsIdentifier(result.SelectToken("result.nextCursor")) Then ReleaseResource(instance, "session.search.cancel", "cursor", CStr(result.SelectToken("result.nextCursor")))
                        Session.Wire.Send(Failure(id, "SEARCH_CURSOR_NOT_OWNED")) : Return
                    End If
                    If method = "session.search" AndAlso IsIdentifier(result.SelectToken("result.nextCursor")) Then
                        Dim cursor As String = CStr(result.SelectToken("result.nextCursor")), searchId As String = CStr(result.SelectToken("result.searchId"))
                        ' A cursor without a valid searchId and an integer expiry cannot be
                        ' tracked, so it is cancelled and the reply is replaced with an error.
                        If Not IsIdentifier(result.SelectToken("result.searchId")) OrElse result.SelectToken("result.cursorExpiresAt")?.Type <> JTokenType.Integer Then ReleaseResource(instance, "session.search.cancel", "cursor", cursor) : Session.Wire.Send(Failure(id, "SEARCH_PROVIDER_INVALID")) : Return
                        If Not Session.SearchCursors.ContainsKey(ResourceKey(instance, cursor)) AndAlso Session.SearchCursors.Count >= 64 Then ReleaseResource(instance, "session.search.cancel", "cursor", cursor) : Session.Wire.Send(Failure(id, "BUSY")) : Return
                        ' cursorExpiresAt is read as Unix milliseconds, so 60000 becomes one
                        ' minute past the Unix epoch, in UTC.
                        Session.SearchCursors(ResourceKey(instance, cursor)) = New OwnedSearchCursor With {.SearchId = searchId, .ExpiresUtc = DateTimeOffset.FromUnixTimeMilliseconds(CLng(result.SelectToken("result.cursorExpiresAt"))).UtcDateTime}
                    End If
                    If method = "session.search.cancel" Then
                        Dim current As OwnedSearchCursor = Nothing
                        If Session.SearchCursors.TryGetValue(ResourceKey(instance, CStr(params("cursor"))), current) Then
                            ' Cancelling removes the named cursor plus every cursor of the same
                            ' search on the same instance, matched on the instance part of the
                            ' key.
                            For Each key As String In Session.SearchCursors.Where(Function(p) ReferenceEquals(p.Value, current) OrElse (p.Value.SearchId = current.SearchId AndAlso p.Key.Split(ChrW(0))(0) = instance)).Select(Function(p) p.Key).ToArray() : Session.SearchCursors.Remove(key) : Next
                        End If
                    End If
                    ' A download released or pruned while the read was in flight is refused, even
                    ' though the instance answered.
                    If method = "file.download.read" AndAlso Not Session.Downloads.ContainsKey(ResourceKey(instance, CStr(params("downloadId")))) Then Session.Wire.Send(Failure(id, "DOWNLOAD_NOT_OWNED")) : Return
                    If method = "file.download.begin" AndAlso IsIdentifier(result.SelectToken("result.downloadId")) Then Session.Downloads(ResourceKey(instance, CStr(result.SelectToken("result.downloadId")))) = DateTime.UtcNow.AddMinutes(5)
                    If method = "file.download.release" Then Session.Downloads.Remove(ResourceKey(instance, CStr(params("downloadId"))))
                    ' The upload is mapped to the request's sessionId so that a later commit can
                    ' copy it into the receipt.
                    If method = "file.upload.begin" AndAlso IsIdentifier(result.SelectToken("result.uploadId")) Then Session.Uploads(ResourceKey(instance, CStr(result.SelectToken("result.uploadId")))) = CStr(params("sessionId"))
                    If method = "file.upload.abort" Then Session.Uploads.Remove(ResourceKey(instance, CStr(params("uploadId"))))
                    If method = "file.upload.commit" AndAlso IsIdentifier(result.SelectToken("result.receiptId")) Then
                        Dim uploadSessionId As String = Nothing
                        If Not Session.Uploads.TryGetValue(ResourceKey(instance, CStr(params("uploadId"))), uploadSessionId) Then Session.Wire.Send(Failure(id, "UPLOAD_NOT_OWNED")) : Return
                        ' The receipt inherits the upload's sessionId and a five-minute lifetime,
                        ' and the consumed upload entry is dropped.
                        Session.Receipts(ResourceKey(instance, CStr(result.SelectToken("result.receiptId")))) = New OwnedReceipt With {.SessionId = uploadSessionId, .ExpiresUtc = DateTime.UtcNow.AddMinutes(5)}
                        Session.Uploads.Remove(ResourceKey(instance, CStr(params("uploadId"))))
                    End If
                    ' Content ids in any successful reply become owned by this session, which the
                    ' content.read and content.release checks above rely on.
                    RegisterContents(Session, instance, result("result")) : If method = "content.release" Then Session.Contents.Remove(ResourceKey(instance, CStr(params("contentId"))))
                End If
            End SyncLock
            Session.Wire.Send(result)
        Catch ex As Exception
            If releaseSubscriptionOnFailure AndAlso approvalSubscription IsNot Nothing Then
                SyncLock Gate
                    Session.Subscriptions.Remove(ResourceKey(instance, approvalSubscription.PublicId))
                End SyncLock
                ReleaseSubscription(approvalSubscription)
            End If
            Try
                ' Only LauncherLinkRequestException supplies a specific reason; anything else
                ' reports GATEWAY_REQUEST_FAILED. Both are sent under the same
                ' INSTANCE_UNAVAILABLE_OR_TIMEOUT code.
                Dim reason As String = If(TypeOf ex Is LauncherLinkRequestException, CType(ex, LauncherLinkRequestException).Reason, "GATEWAY_REQUEST_FAILED")
                Dim response As JObject = Failure(id, "INSTANCE_UNAVAILABLE_OR_TIMEOUT")
                response("error")("reason") = reason
                Try
                    ' An instance value that is not an identifier is logged as "invalid", so raw
                    ' client text never reaches the log.
                    Dim safeInstance As String = If(IsIdentifier(New JValue(instance)), instance, "invalid")
                    SyncLock Gate
                        ' Gate serializes writers to the shared log file.
                        Dim path As String = IO.Path.Combine(Root, "request-diagnostics.log")
                        ' The second argument is the append flag. The log grows while it is under
                        ' 512 KiB and is overwritten once it reaches that size, so a 600 KiB file
                        ' is truncated to this single line.
                        Using w As New IO.StreamWriter(path, Not IO.File.Exists(path) OrElse New FileInfo(path).Length < 512 * 1024, Encoding.UTF8)
                            w.WriteLine(DateTime.UtcNow.ToString("o") & " method=" & method & "; instance=" & safeInstance &
                                        "; reason=" & reason & "; exception=" & ex.GetType().Name & "; hresult=" & ex.HResult.ToString("X8"))
                        End Using
                    End SyncLock
                Catch : End Try
                ' Logging failures are swallowed so the client still gets its error reply. A
                ' failed send is swallowed by the outer Catch.
                Session.Wire.Send(response)
            Catch
            End Try
        Finally
            ' The pending counters are lowered only when this call raised them, whether it
            ' succeeded, failed or returned early.
            If countedUpload Then
                SyncLock Gate
                    Session.PendingUploads -= 1
                End SyncLock
            End If
            If countedDownload Then
                SyncLock Gate
                    Session.PendingDownloads -= 1
                End SyncLock
            End If
            ' Removing the id from Running happens on every path, including silent drops and BUSY
            ' refusals.
            Dim ignored As Boolean : Running.TryRemove(id, ignored)
        End Try
    End Function

#End Region

End Module
