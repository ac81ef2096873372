' Admits prompt requests by key and content fingerprint and accepts local mobile TCP connections.
' A prompt is saved as pending under Gate before it is forwarded to the launcher instance, and its
' outcome is saved afterwards. This lets a repeated request be answered from the stored record
' instead of being sent again. PromptAdmissions, Clients, Stopped and Generation are only touched
' while Gate is held.
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Module ModMobileGateway

    Private Async Function AdmitPrompt(Session As MobileSession, Device As String, Instance As String, Parameters As JObject) As Task(Of JObject)
        ' The fingerprint hashes the canonical parameters, so reusing a key with different content
        ' gives ID_CONFLICT rather than a replay.
        Dim Key = PromptKey(Device, Instance, Parameters), Fingerprint = HashToken(CanonicalPrompt(Parameters).ToString(Formatting.None)), Item As PromptAdmission = Nothing
        SyncLock Gate
            If PromptAdmissions.TryGetValue(Key, Item) AndAlso Item.ExpiresUtc > DateTime.UtcNow Then
                If Item.Fingerprint <> Fingerprint Then Return Failure(Nothing, "ID_CONFLICT")
                ' A live repeat is never forwarded again: it gets a copy of the stored accepted
                ' response, or a pending or unknown failure.
                If Item.State = "accepted" Then Return DirectCast(Item.Response.DeepClone(), JObject)
                Return Failure(Nothing, If(Item.State = "pending", "PROMPT_PENDING", "PROMPT_OUTCOME_UNKNOWN"))
            End If
            ' Each file part must name a receipt that this session holds for the same sessionId
            ' and that has not expired.
            For Each Token In DirectCast(Parameters("content"), JArray)
                If Token.Type <> JTokenType.Object Then Return Failure(Nothing, "INVALID_PARAMS")
                If CStr(Token("type")) = "file" Then
                    Dim Receipt As OwnedReceipt = Nothing
                    If Not IsIdentifier(Token("receiptId")) OrElse Not Session.Receipts.TryGetValue(ResourceKey(Instance, CStr(Token("receiptId"))), Receipt) OrElse
                       Receipt.SessionId <> CStr(Parameters("sessionId")) OrElse Receipt.ExpiresUtc <= DateTime.UtcNow Then Return Failure(Nothing, "FILE_RECEIPT_NOT_OWNED")
                End If
            Next
            ' Expired entries are removed first so that only live entries count towards the 4096
            ' limit.
            Dim ExpiredKeys = PromptAdmissions.Where(Function(Entry) Entry.Value.ExpiresUtc <= DateTime.UtcNow).Select(Function(Entry) Entry.Key).ToArray()
            For Each Expired In ExpiredKeys
                PromptAdmissions.Remove(Expired)
            Next
            If PromptAdmissions.Count >= 4096 Then Return Failure(Nothing, "BUSY")
            Item = New PromptAdmission With {.Key = Key, .Fingerprint = Fingerprint, .ExpiresUtc = DateTime.UtcNow.AddDays(1), .State = "pending"}
            PromptAdmissions(Key) = Item
            ' If saving fails, the new entry is dropped and the exception is rethrown, so a retry
            ' is not blocked.
            Try
                SavePromptAdmissions()
            Catch
                PromptAdmissions.Remove(Key)
                Throw
            End Try
        End SyncLock
        Dim Response As JObject
        Try
            Response = Await RequestLauncherInstanceAsync(Instance, "session.prompt", Parameters)
        Catch
            SyncLock Gate
                ' A failed forward may still have reached the launcher, so the state becomes
                ' unknown. It is saved only if the entry under Key is still this same object.
                Item.State = "unknown"
                If PromptAdmissions.ContainsKey(Key) AndAlso ReferenceEquals(PromptAdmissions(Key), Item) Then SavePromptAdmissions()
            End SyncLock
            Return Failure(Nothing, "PROMPT_OUTCOME_UNKNOWN")
        End Try
        SyncLock Gate
            ' Accepted requires ok true and result.accepted being a boolean true. Anything else is
            ' recorded as unknown, but the response is still returned.
            Item.State = If(CType(Response("ok"), Boolean) AndAlso Response.SelectToken("result.accepted") IsNot Nothing AndAlso Response.SelectToken("result.accepted").Type = JTokenType.Boolean AndAlso CBool(Response.SelectToken("result.accepted")), "accepted", "unknown")
            If Item.State = "accepted" Then Item.Response = DirectCast(Response.DeepClone(), JObject)
            If PromptAdmissions.ContainsKey(Key) AndAlso ReferenceEquals(PromptAdmissions(Key), Item) Then SavePromptAdmissions()
        End SyncLock
        Return Response
    End Function

    Private Async Function AcceptMobile(Current As TcpListener, Epoch As Integer) As Task
        Try
            Do
                Dim Client As TcpClient = Await Current.AcceptTcpClientAsync()
                PreventSocketInheritance(Client.Client)
                SyncLock Gate
                    ' Connections are closed after a stop, from a stale listener generation, above
                    ' 24 clients, or from a non-local address.
                    If Stopped OrElse Epoch <> Generation OrElse Clients.Count >= 24 OrElse Not IsLocalAddress(CType(Client.Client.RemoteEndPoint, IPEndPoint).Address) Then
                        Client.Close()
                        Continue Do
                    End If
                    Clients.Add(Client)
                End SyncLock
                ' Each client is handled off the accept loop, and that task is not awaited.
                Task.Run(Function() HandleMobile(Client, Epoch))
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Function

End Module
