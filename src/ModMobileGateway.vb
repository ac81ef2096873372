Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module ModMobileGateway

    Public Const MobileProtocol As String = "dsh.mobile.v1"
    Private Listener As TcpListener
    Private Certificate As X509Certificate2
    Private Root As String
    ''' <summary>
    ''' A pairing token counts as active only while it is set, PairExpiry has not passed and
    ''' PairAttempts is below 8, as MobileStatus checks.
    ''' </summary>
    Private PairToken As String
    Private PairExpiry As Date
    Private PairAttempts As Integer
    ''' <summary>
    ''' Each start and each stop increments this, and a start passes its new value to the accept
    ''' loop together with that run's listener.
    ''' </summary>
    Private Generation As Integer
    Private ReadOnly Gate As New Object
    Private Devices As New List(Of MobileDevice)
    Private ReadOnly Clients As New HashSet(Of TcpClient)
    ''' <summary>
    ''' Maps each connection to its session; MobileStatus and RevokeMobileDevice find a device's
    ''' live connections by scanning these values for its DeviceId.
    ''' </summary>
    Private ReadOnly Sessions As New Dictionary(Of TcpClient, MobileSession)
    Private Stopped As Boolean = True
    ''' <summary>
    ''' Lets at most four holders in at once.
    ''' </summary>
    Private ReadOnly CleanupSlots As New SemaphoreSlim(4, 4)
    ''' <summary>
    ''' Allow-list compared with ordinal (case-sensitive) matching; MobileCapabilityMethods
    ''' intersects each instance's advertised methods with it.
    ''' </summary>
    Private ReadOnly MobileMethods As New HashSet(Of String)(StringComparer.Ordinal) From {
        "system.ping", "instance.info", "session.list", "session.get", "session.page", "session.events", "session.event", "session.context", "session.pin",
        "workspace.list", "workspace.insertSessionBefore", "session.projections", "session.attachment", "session.search", "session.search.cancel",
        "session.archive", "session.unarchive", "session.archive.list", "session.question.answer", "session.approval.subscribe", "session.approval.unsubscribe",
        "session.approval.pending", "session.approval.decide", "file.upload.begin", "file.upload.chunk", "file.upload.commit", "file.upload.abort",
        "model.catalog", "session.create", "session.rename", "session.fork", "session.selectModel", "session.prompt.status", "session.prompt",
        "session.cancel", "session.queue.update", "session.queue.editText", "file.download.begin", "file.download.read", "file.download.release",
        "session.subscribe", "session.unsubscribe", "content.read", "content.release"
    }
    Private ReadOnly PromptAdmissions As New Dictionary(Of String, PromptAdmission)(StringComparer.Ordinal)

    ''' <summary>
    ''' Recursively sorts object properties by ordinal name while keeping array order, so prompts
    ''' that differ only in key order give identical JSON, e.g. {"b":1,"a":[{"d":2,"c":3}]} becomes
    ''' {"a":[{"c":3,"d":2}],"b":1}.
    ''' </summary>
    Private Function CanonicalPrompt(Value As JToken) As JToken
        Dim Canonical As JToken
        If TypeOf Value Is JObject Then
            Dim Ordered As New JObject
            For Each Prop In CType(Value, JObject).Properties().OrderBy(Function(P) P.Name, StringComparer.Ordinal)
                Ordered(Prop.Name) = CanonicalPrompt(Prop.Value)
            Next
            Canonical = Ordered
        ElseIf TypeOf Value Is JArray Then
            Dim Items = CType(Value, JArray)
            Canonical = New JArray(Items.Select(Function(Item) CanonicalPrompt(Item)))
        Else
            ' Scalars are cloned so the result shares no token with the input, because a JToken
            ' can belong to only one parent.
            Canonical = Value.DeepClone()
        End If
        Return Canonical
    End Function

    ''' <summary>
    ''' Takes the launcher's instance snapshot and replaces each instance's methods list with its
    ''' mobile-allowed subset; every item is cast to JObject.
    ''' </summary>
    Private Function MobileInstanceSnapshot() As JArray
        Dim Snapshot = ModLauncherLink.LauncherInstanceSnapshot()
        For Each Item As JObject In Snapshot
            Item("methods") = MobileCapabilityMethods(Item("methods"))
        Next
        Return Snapshot
    End Function

    Private Function MobileCapabilityMethods(Methods As JToken) As JArray
        Dim Capability = (From Method In Methods.Values(Of String)() Where MobileMethods.Contains(Method)).ToList()
        ' Example: ["system.ping","session.prompt","x"] becomes
        ' ["session.prompt","session.prompt.status","system.ping"]; status is offered whenever
        ' prompt is, and Distinct removes it if the instance listed it already.
        If Capability.Contains("session.prompt") Then Capability.Add("session.prompt.status")
        Return New JArray(Capability.Distinct().OrderBy(Function(Method) Method))
    End Function

    Private Function PromptKey(Device As String, Instance As String, Parameters As JObject) As String
        ' The null-character separator keeps fields from running together, so device "a" with
        ' instance "bc" and device "ab" with instance "c" give different keys.
        Return String.Join(vbNullChar, Device, Instance, CStr(Parameters("sessionId")), CStr(Parameters("clientRequestId")))
    End Function

    ''' <summary>
    ''' Decrypts the journal with the current user's data-protection key; a null list or one with
    ''' more than 4096 entries makes the whole file rejected, and expired entries are dropped.
    ''' </summary>
    Private Sub LoadPromptAdmissions()
        PromptAdmissions.Clear()
        Dim Path = System.IO.Path.Combine(Root, "prompt-admissions.dat")
        If System.IO.File.Exists(Path) Then
            Dim Items = JsonConvert.DeserializeObject(Of List(Of PromptAdmission))(Encoding.UTF8.GetString(ProtectedData.Unprotect(System.IO.File.ReadAllBytes(Path), Nothing, DataProtectionScope.CurrentUser)))
            If Items Is Nothing OrElse Items.Count > 4096 Then Throw New InvalidDataException("Invalid prompt admission journal")
            For Each Admission In Items.Where(Function(E) E.ExpiresUtc > Date.UtcNow)
                ' A prompt that was still pending when the journal was written has no known
                ' outcome after a restart, so it is reported as unknown.
                If Admission.State = "pending" Then Admission.State = "unknown"
                ' If two entries share a key, the later one wins.
                PromptAdmissions(Admission.Key) = Admission
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes to a .tmp file first and then replaces or moves it over the journal, so the file is
    ''' swapped in whole rather than rewritten in place; it does not take Gate itself.
    ''' </summary>
    Private Sub SavePromptAdmissions()
        Dim Path = System.IO.Path.Combine(Root, "prompt-admissions.dat")
        Dim TempPath = Path & ".tmp"
        System.IO.File.WriteAllBytes(TempPath, ProtectedData.Protect(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(PromptAdmissions.Values)), Nothing, DataProtectionScope.CurrentUser))
        If System.IO.File.Exists(Path) Then System.IO.File.Replace(TempPath, Path, Nothing) Else System.IO.File.Move(TempPath, Path)
    End Sub

    Private Function PromptStatus(Device As String, Instance As String, Parameters As JObject) As JObject
        SyncLock Gate
            Dim Admission As PromptAdmission = Nothing
            PromptAdmissions.TryGetValue(PromptKey(Device, Instance, Parameters), Admission)
            ' Missing and expired entries are both reported as not_found.
            Dim State = If(Admission IsNot Nothing AndAlso Admission.ExpiresUtc > Date.UtcNow, Admission.State, "not_found")
            Dim Result As New JObject From {
                {"clientRequestId", Parameters("clientRequestId")},
                {"state", State},
                {"safeToRetry", False},
                {"retentionSeconds", 86400}
            }
            If Admission IsNot Nothing AndAlso Admission.ExpiresUtc > Date.UtcNow Then
                Result("expiresUtc") = Admission.ExpiresUtc.ToString("O")
                ' Only accepted admissions carry a receipt, a deep copy of the stored response's
                ' result, so the caller cannot alter the journal.
                If Admission.State = "accepted" Then Result("receipt") = Admission.Response("result").DeepClone()
            End If
            Return New JObject From {
                {"v", 1},
                {"type", "response"},
                {"ok", True},
                {"result", Result}
            }
        End SyncLock
    End Function

    Public Function StartMobileServer(Optional DataDirectory As String = Nothing, Optional PreferredPort As Integer = 3091) As Integer
        SyncLock Gate
            ' A second start is a no-op that returns the port already in use.
            If Listener IsNot Nothing Then
                Return CType(Listener.LocalEndpoint, IPEndPoint).Port
            End If
            Root = If(DataDirectory, Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Mobile"))
            Directory.CreateDirectory(Root)
            LoadCertificate()
            LoadPromptAdmissions()
            Dim CertificatePath = Path.Combine(Root, "devices.dat")
            Devices = If(System.IO.File.Exists(CertificatePath), JsonConvert.DeserializeObject(Of List(Of MobileDevice))(Encoding.UTF8.GetString(ProtectedData.Unprotect(System.IO.File.ReadAllBytes(CertificatePath), Nothing, DataProtectionScope.CurrentUser))), New List(Of MobileDevice))
            ' A null list or more than 32 devices is treated as a corrupt file and aborts the
            ' start.
            If Devices Is Nothing OrElse Devices.Count > 32 Then Throw New InvalidDataException("手机授权档案无效。")
            ' Port 3091 tries 3091 through 3110 (twenty ports); port 0 makes a single attempt and
            ' lets the operating system choose.
            Dim PortLimit = If(PreferredPort = 0, 0, PreferredPort + 19)
            For Port = PreferredPort To PortLimit
                Dim CandidateListener As New TcpListener(IPAddress.Any, Port)
                Try
                    ' Done before Start so the listening socket is configured before it begins
                    ' accepting.
                    ModLauncherLink.PreventSocketInheritance(CandidateListener.Server)
                    CandidateListener.Start(24)
                    Listener = CandidateListener
                    Exit For
                Catch ex As SocketException
                    CandidateListener.Stop()
                    ' Only a failure on the last candidate throws here; earlier failures move to
                    ' the next port.
                    If Port = PreferredPort + 19 Then Throw New IOException("没有可用的手机连接端口。")
                End Try
            Next
            ' Reached when a port-0 attempt fails, because that port never equals PreferredPort +
            ' 19.
            If Listener Is Nothing Then Throw New IOException("手机连接端口不可用。")
            Stopped = False
            Generation += 1
            ' Local copies give the task this run's listener and generation even if the fields
            ' change later.
            Dim CurrentListener = Listener
            Dim CurrentGeneration = Generation
            ' Subscribed once per start and removed in StopMobileServer; the early return above
            ' prevents a double subscription.
            AddHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf ForwardEvent
            Task.Run(Function() AcceptMobile(CurrentListener, CurrentGeneration))
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End SyncLock
    End Function

    Public Sub StopMobileServer()
        ' Runs before taking Gate, so the lock is not held during that call.
        ModFrp.StopFrpClient()
        Dim CurrentClients As TcpClient()
        SyncLock Gate
            Stopped = True
            Generation += 1
            PairToken = Nothing
            Dim CurrentListener = Listener
            Listener = Nothing
            CurrentListener?.Stop()
            ' Connections are copied under the lock and closed after it is released.
            CurrentClients = Clients.ToArray()
            RemoveHandler ModLauncherLink.LauncherLinkEventReceived, AddressOf ForwardEvent
        End SyncLock
        For Each Client In CurrentClients
            CloseClient(Client)
        Next
    End Sub

    Private Sub CloseClient(Client As TcpClient)
        Try
            ' Shutdown can throw on a socket that is already disconnected; the error is ignored so
            ' Close still runs.
            Client.Client.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        Client.Close()
    End Sub

    Public Function MobileStatus() As JObject
        SyncLock Gate
            Dim Status As New JObject From {
                {"enabled", Listener IsNot Nothing},
                {"devices", New JArray},
                {"pairingActive", PairToken IsNot Nothing AndAlso Date.UtcNow < PairExpiry AndAlso PairAttempts < 8}
            }
            If Listener IsNot Nothing Then
                Dim StatusPort As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
                Status("port") = StatusPort
                ' One https URL per LAN address, all using the bound port.
                Status("addresses") = New JArray(LanAddresses().Select(Function(Address) $"https://{Address}:{StatusPort}"))
                Status("fingerprint") = Fingerprint()
            End If
            ' Expired devices are hidden; a device counts as connected when any session carries
            ' its DeviceId.
            For Each Device In Devices.Where(Function(E) E.ExpiresUtc > Date.UtcNow)
                Dim CurrentDevice = Device
                CType(Status("devices"), JArray).Add(New JObject From {
                    {"deviceId", CurrentDevice.DeviceId},
                    {"label", CurrentDevice.Label},
                    {"connected", Sessions.Values.Any(Function(Session) Session.Device.DeviceId = CurrentDevice.DeviceId)}
                })
            Next
            Return Status
        End SyncLock
    End Function

    ''' <summary>生成只含私密令牌的启动内容二维码；LAN 优先，公网只能由用户明确输入入口。</summary>
    Public Function BeginMobilePairing() As String
        Return BuildMobilePairing(Nothing)
    End Function

    Public Function BeginMobilePublicPairing(PublicUrl As String) As String
        Return BuildMobilePairing(PublicUrl)
    End Function

    ''' <summary>
    ''' A public URL must be an absolute https address with no user info, a root path and no query
    ''' or fragment; it is cut down to scheme, host and port.
    ''' </summary>
    Private Function BuildMobilePairing(PublicUrl As String) As String
        SyncLock Gate
            If Listener Is Nothing Then Throw New InvalidOperationException("请先开启手机连接。")
            Dim Address = LanAddresses().FirstOrDefault()
            Dim BaseUrl As String
            If PublicUrl IsNot Nothing Then
                Dim Parsed As Uri = Nothing
                If Not Uri.TryCreate(PublicUrl, UriKind.Absolute, Parsed) OrElse Parsed.Scheme <> "https" OrElse Parsed.UserInfo <> "" OrElse Parsed.AbsolutePath <> "/" OrElse Parsed.Query <> "" OrElse Parsed.Fragment <> "" Then Throw New ArgumentException("公网配对地址无效。")
                BaseUrl = Parsed.GetLeftPart(UriPartial.Authority)
            Else
                If Address Is Nothing Then
                    ' With no LAN address the previous token is cleared, while an invalid public
                    ' URL throws and leaves the previous token in place.
                    PairToken = Nothing
                    Throw New InvalidOperationException("没有可用的局域网 IPv4 地址。")
                End If
                BaseUrl = "https://" & Address & ":" & CStr(CType(Listener.LocalEndpoint, IPEndPoint).Port)
            End If
            ' Each successful call replaces any earlier token, restarts the two-minute window and
            ' resets the attempt count.
            PairToken = RandomSecret()
            PairExpiry = Date.UtcNow.AddMinutes(2)
            PairAttempts = 0
            Dim Payload As New JObject From {{"v", 1}, {"url", BaseUrl}, {"fingerprint", Fingerprint()}, {"pairingToken", PairToken}, {"expiresUtc", PairExpiry.ToString("O")}}
            ' The payload is serialized without indentation and percent-escaped into the query
            ' string.
            Return "dshl://pair?data=" & Uri.EscapeDataString(Payload.ToString(Formatting.None))
        End SyncLock
    End Function

    Public Sub RevokeMobileDevice(DeviceId As String)
        Dim CurrentClients As TcpClient()
        SyncLock Gate
            ' The old list is kept so that a failed save restores it and rethrows, leaving the
            ' in-memory list and the file in agreement.
            Dim Previous = Devices.ToList()
            Devices.RemoveAll(Function(Device) Device.DeviceId = DeviceId)
            Try
                SaveDevices()
            Catch
                Devices = Previous
                Throw
            End Try
            CurrentClients = Sessions.Where(Function(Item) Item.Value.Device.DeviceId = DeviceId).Select(Function(Item) Item.Key).ToArray()
        End SyncLock
        ' The revoked device's connections are closed after the lock is released.
        For Each Client In CurrentClients
            CloseClient(Client)
        Next
    End Sub

    ''' <summary>
    ''' 32 random bytes become unpadded base64url text, 43 characters long.
    ''' </summary>
    Private Function RandomSecret() As String
        Dim Value(31) As Byte
        Using Generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            Generator.GetBytes(Value)
        End Using
        Return Convert.ToBase64String(Value).TrimEnd("="c).Replace("+", "-").Replace("/", "_")
    End Function

    ''' <summary>
    ''' Returns the SHA-256 digest as 64 lowercase hex characters.
    ''' </summary>
    Private Function HashToken(Token As String) As String
        Using SHA = SHA256.Create()
            Return BitConverter.ToString(SHA.ComputeHash(Encoding.UTF8.GetBytes(Token))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Compares every position without stopping early and folds in the length difference. Example:
    ''' "abc" against "abd" gives 0 from the lengths, then 'c' XOR 'd' = 7 at the last position, so
    ''' the result is False; a null argument is always False.
    ''' </summary>
    Private Function ConstantEquals(A As String, B As String) As Boolean
        If A Is Nothing OrElse B Is Nothing Then Return False
        Dim Difference = A.Length Xor B.Length
        For Position = 0 To Math.Min(A.Length, B.Length) - 1
            Difference = Difference Or (AscW(A(Position)) Xor AscW(B(Position)))
        Next
        Return Difference = 0
    End Function

    ''' <summary>
    ''' SHA-256 of the certificate's raw bytes in lowercase hex; MobileStatus and the pairing
    ''' payload both publish it.
    ''' </summary>
    Private Function Fingerprint() As String
        Using SHA = SHA256.Create()
            Return BitConverter.ToString(SHA.ComputeHash(Certificate.RawData)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

End Module
