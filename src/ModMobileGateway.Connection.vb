' Serves one mobile client over TLS by reading a single HTTP/1.1 request head and then pairing a
' new device, answering an authenticated REST call, or upgrading to a WebSocket session.
' HandleMobile does the parsing and authentication, touching shared state only under the Gate
' lock. Each check compares Stopped and Generation against the Epoch the connection was accepted
' under, so connections from before a restart are refused. A successful upgrade registers the
' session in Sessions and hands it to RunMobile, which reads JSON messages, answers pings and
' passes requests to DispatchMobile. The Finally block unregisters and closes the client on every
' exit path.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module ModMobileGateway

    Private Async Function HandleMobile(Client As TcpClient, Epoch As Integer) As Task
        Dim session As MobileSession = Nothing
        ' Closes the socket after 10 s unless disposed, which bounds the time spent on the TLS
        ' handshake and the request head; it is disposed once the WebSocket session is registered.
        Dim timeout As New Threading.Timer(Sub()
                                               Try
                                                   Client.Close()
                                               Catch
                                               End Try
                                           End Sub, Nothing, 10000, -1)
        Try
            Client.ReceiveTimeout = 10000
            Client.SendTimeout = 5000
            Client.NoDelay = True
            Using tls As New SslStream(Client.GetStream(), False)
                Dim cert As X509Certificate2
                SyncLock Gate
                    cert = Certificate
                End SyncLock
                ' Only TLS 1.2 is accepted and no client certificate is requested; the certificate
                ' is read under Gate because other code may replace it.
                Await tls.AuthenticateAsServerAsync(cert, False, System.Security.Authentication.SslProtocols.Tls12, False)

                Dim head As New List(Of Byte)()
                ' Reads one byte at a time so nothing past the blank line is consumed, stopping at
                ' CRLF CRLF; heads over 8192 bytes get 400, and end of stream returns with no
                ' reply.
                Do
                    Dim b = tls.ReadByte()
                    If b < 0 Then Return
                    head.Add(CByte(b))
                    If head.Count > 8192 Then
                        Reply(tls, 400, Nothing)
                        Return
                    End If
                Loop While head.Count < 4 OrElse Encoding.ASCII.GetString(head.Skip(head.Count - 4).ToArray()) <> ControlChars.CrLf & ControlChars.CrLf
                Dim lines = Encoding.ASCII.GetString(head.ToArray()).Split({ControlChars.CrLf}, StringSplitOptions.None)
                Dim first = lines(0).Split(" "c)
                ' The request line must split into exactly three parts, e.g. "GET /mobile/v1/ws
                ' HTTP/1.1".
                If first.Length <> 3 OrElse first(2) <> "HTTP/1.1" Then
                    Reply(tls, 400, Nothing)
                    Return
                End If
                Dim h As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' Lines without a colon are ignored; a repeated header name, compared
                ' case-insensitively, is rejected so Content-Length or Authorization can't be
                ' given twice with different values.
                For Each line In lines.Skip(1).Where(Function(l) l.Contains(":"))
                    Dim i = line.IndexOf(":"c)
                    Dim key = line.Substring(0, i).Trim()
                    If h.ContainsKey(key) Then
                        Reply(tls, 400, Nothing)
                        Return
                    End If
                    h.Add(key, line.Substring(i + 1).Trim())
                Next
                ' Only Content-Length bodies are read, and any request carrying an Origin header
                ' is refused.
                If h.ContainsKey("Transfer-Encoding") OrElse h.ContainsKey("Origin") Then
                    Reply(tls, 400, Nothing)
                    Return
                End If

                If first(0) = "POST" AndAlso first(1) = "/mobile/v1/pair" Then
                    Dim rawLength As String = Nothing
                    Dim length As Integer
                    ' The body length must parse to between 1 and 8192.
                    If Not h.TryGetValue("Content-Length", rawLength) OrElse
                       Not Integer.TryParse(rawLength, length) OrElse length < 1 OrElse length > 8192 Then
                        Reply(tls, 400, Nothing)
                        Return
                    End If
                    Dim bytes(length - 1) As Byte
                    Dim offset = 0
                    ' Read may return fewer bytes than asked, so it loops until the whole body
                    ' arrives; 0 means the peer closed.
                    While offset < length
                        Dim n = tls.Read(bytes, offset, length - offset)
                        If n = 0 Then Return
                        offset += n
                    End While
                    ' The strict decoder throws on invalid UTF-8, and bad JSON also throws; either
                    ' lands in the outer Catch and the connection closes with no reply.
                    Dim body = JObject.Parse(New UTF8Encoding(False, True).GetString(bytes))
                    Dim answer As JObject
                    SyncLock Gate
                        ' A pairing token allows at most 8 attempts; the counter rises before the
                        ' comparison, so wrong guesses use them up.
                        If Stopped OrElse Epoch <> Generation OrElse PairToken Is Nothing OrElse
                           DateTime.UtcNow >= PairExpiry OrElse PairAttempts >= 8 Then
                            Reply(tls, 403, Nothing)
                            Return
                        End If
                        PairAttempts += 1
                        ' Hashes are compared in constant time; a missing pairingToken counts as
                        ' an empty string.
                        If Not ConstantEquals(HashToken(If(CStr(body("pairingToken")), "")), HashToken(PairToken)) Then
                            Reply(tls, 403, Nothing)
                            Return
                        End If
                        ' Expired devices are pruned first so they don't count toward the cap of
                        ' 32.
                        Devices.RemoveAll(Function(d) d.ExpiresUtc <= DateTime.UtcNow)
                        If Devices.Count >= 32 Then
                            Reply(tls, 409, Nothing)
                            Return
                        End If
                        Dim secret = RandomSecret()
                        ' Control characters are stripped and the label cut to 80 characters; if
                        ' nothing is left, the default label is used.
                        Dim lb = If(CStr(body("label")), "手机").Trim()
                        lb = New String(lb.Where(Function(c) Not Char.IsControl(c)).Take(80).ToArray())
                        Dim device As New MobileDevice With {.DeviceId = Guid.NewGuid().ToString("N"), .Label = If(lb = "", "手机", lb), .TokenHash = HashToken(secret), .ExpiresUtc = DateTime.UtcNow.AddDays(90)}
                        Devices.Add(device)
                        ' If saving fails, the device is removed so memory matches the stored
                        ' list; the rethrow ends the connection with no reply and leaves PairToken
                        ' set.
                        Try
                            SaveDevices()
                        Catch
                            Devices.Remove(device)
                            Throw
                        End Try
                        ' Clearing the token allows one pairing per token; the secret appears only
                        ' in this reply, and only its hash is kept.
                        PairToken = Nothing
                        answer = New JObject From {{"v", 1}, {"deviceId", device.DeviceId}, {"token", secret}, {"expiresUtc", device.ExpiresUtc.ToString("O")}}
                    End SyncLock
                    Reply(tls, 200, answer)
                    Return
                End If

                Dim token As String = Nothing
                Dim authDevice As MobileDevice = Nothing
                ' The header must start with "Bearer " and be under 512 characters; the token is
                ' hashed and matched against unexpired devices only.
                If h.TryGetValue("Authorization", token) AndAlso token.StartsWith("Bearer ", StringComparison.Ordinal) AndAlso token.Length < 512 Then
                    Dim th = HashToken(token.Substring(7))
                    SyncLock Gate
                        If Not Stopped AndAlso Epoch = Generation Then authDevice = Devices.FirstOrDefault(Function(d) ConstantEquals(d.TokenHash, th) AndAlso d.ExpiresUtc > DateTime.UtcNow)
                    End SyncLock
                End If
                If authDevice Is Nothing Then
                    Reply(tls, 401, Nothing)
                    Return
                End If

                If first(0) = "GET" AndAlso first(1) = "/mobile/v1/instances" Then
                    Reply(tls, 200, New JObject From {{"v", 1}, {"instances", MobileInstanceSnapshot()}})
                    Return
                End If
                ' A device can delete only itself, because the path must end in its own id; other
                ' ids fall through to 404.
                If first(0) = "DELETE" AndAlso first(1) = "/mobile/v1/devices/" & authDevice.DeviceId Then
                    RevokeMobileDevice(authDevice.DeviceId)
                    Reply(tls, 200, New JObject From {{"ok", True}})
                    Return
                End If

                If first(0) <> "GET" OrElse first(1) <> "/mobile/v1/ws" Then
                    Reply(tls, 404, Nothing)
                    Return
                End If
                Dim protocol As String = Nothing
                Dim upgrade As String = Nothing
                Dim connection As String = Nothing
                Dim version As String = Nothing
                Dim wsKey As String = Nothing
                ' An invalid base64 key makes FromBase64String throw, which closes the connection
                ' with no reply instead of a 400.
                If Not h.TryGetValue("Sec-WebSocket-Protocol", protocol) OrElse
                   Not protocol.Split(","c).Any(Function(x) x.Trim() = MobileProtocol) OrElse
                   Not h.TryGetValue("Upgrade", upgrade) OrElse
                   Not upgrade.Equals("websocket", StringComparison.OrdinalIgnoreCase) OrElse
                   Not h.TryGetValue("Connection", connection) OrElse
                   Not connection.Split(","c).Any(Function(x) x.Trim().Equals("upgrade", StringComparison.OrdinalIgnoreCase)) OrElse
                   Not h.TryGetValue("Sec-WebSocket-Version", version) OrElse version <> "13" OrElse
                   Not h.TryGetValue("Sec-WebSocket-Key", wsKey) OrElse
                   Convert.FromBase64String(wsKey).Length <> 16 Then
                    Reply(tls, 400, Nothing)
                    Return
                End If
                Dim accept As String
                ' Builds the RFC 6455 accept value: base64 of SHA-1 over the key plus the fixed
                ' GUID.
                Using sha As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
                    accept = Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(wsKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                End Using
                Dim handshake = Encoding.ASCII.GetBytes(
                    "HTTP/1.1 101 Switching Protocols" & ControlChars.CrLf &
                    "Upgrade: websocket" & ControlChars.CrLf & "Connection: Upgrade" & ControlChars.CrLf &
                    "Sec-WebSocket-Accept: " & accept & ControlChars.CrLf & "Sec-WebSocket-Protocol: " & MobileProtocol & ControlChars.CrLf & ControlChars.CrLf)
                tls.Write(handshake, 0, handshake.Length)

                ' LinkPeer wraps the TLS stream, so WebSocket frames travel encrypted.
                session = New MobileSession With {.Device = authDevice, .Client = Client, .Wire = New LinkPeer(Client, authDevice.DeviceId, tls)}
                SyncLock Gate
                    ' Rechecks that the device wasn't revoked since authentication and allows at
                    ' most two sessions per device; returning here still runs Finally.
                    If Stopped OrElse Epoch <> Generation OrElse Not Devices.Contains(authDevice) OrElse
                       Sessions.Values.Where(Function(s) s.Device.DeviceId = authDevice.DeviceId).Count() >= 2 Then Return
                    Sessions.Add(Client, session)
                End SyncLock
                ' With 15 s heartbeats, a client silent for 45 s, three intervals, fails its next
                ' read.
                timeout.Dispose()
                Client.ReceiveTimeout = 45000

                session.Wire.Send(New JObject From {
                    {"v", 1}, {"type", "ready"}, {"deviceId", authDevice.DeviceId},
                    {"instances", MobileInstanceSnapshot()}, {"heartbeatSeconds", 15},
                    {"allowedMethods", New JArray(MobileMethods.OrderBy(Function(m) m))}})
                Await RunMobile(session, Epoch)
            End Using
        Catch ex As Exception
        Finally
            ' Closed is set under Gate so code holding the session sees it ended, and
            ' CleanupMobile runs outside the lock.
            timeout.Dispose()
            SyncLock Gate
                Sessions.Remove(Client)
                Clients.Remove(Client)
                If session IsNot Nothing Then session.Closed = True
            End SyncLock
            If session IsNot Nothing Then CleanupMobile(session)
            CloseClient(Client)
        End Try
    End Function

    Private Async Function RunMobile(Session As MobileSession, Epoch As Integer) As Task
        ' Holds request ids in flight for this session; it is shared with DispatchMobile.
        Dim active As New ConcurrentDictionary(Of String, Boolean)()
        While True
            ' Gateway state and the device's validity are rechecked after each message, so
            ' revocation or expiry ends the session at the next message.
            Dim m = Session.Wire.ReceiveJson()
            SyncLock Gate
                If Stopped OrElse Epoch <> Generation OrElse Not Devices.Contains(Session.Device) OrElse Session.Device.ExpiresUtc <= DateTime.UtcNow Then Return
            End SyncLock
            ' A version other than the integer 1 closes the socket with 1002, the WebSocket
            ' protocol-error code.
            If m("v") IsNot Nothing AndAlso m("v").Type <> JTokenType.Integer OrElse CInt(m("v")) <> 1 Then Session.Wire.CloseCode(1002) : Return
            ' Pings echo their id back and never count against the in-flight limit.
            If CStr(m("type")) = "ping" Then
                Session.Wire.Send(New JObject From {{"v", 1}, {"type", "pong"}, {"id", m("id")}})
                Continue While
            End If
            If CStr(m("type")) <> "request" Then Session.Wire.CloseCode(1002) : Return
            Dim id = CStr(m("id")), instanceId = CStr(m("instanceId")), method = CStr(m("method"))
            ' The id must be non-blank and at most 128 characters, and instanceId must pass
            ' IsIdentifier, or the socket is closed.
            If String.IsNullOrWhiteSpace(id) OrElse id.Length > 128 OrElse Not IsIdentifier(m("instanceId")) Then Session.Wire.CloseCode(1002) : Return
            ' At most 16 requests may be in flight; a full table or a duplicate id gets a BUSY
            ' failure, and the session stays open.
            If active.Count >= 16 OrElse Not active.TryAdd(id, True) Then
                Session.Wire.Send(Failure(id, "BUSY"))
                Continue While
            End If
            DispatchMobile(Session, m, active, Epoch)
            ' Yields after each dispatch so other continuations can run before the next blocking
            ' read.
            Await Task.Yield()
        End While
    End Function

End Module
