' Runs a loopback WebSocket server that launched harness processes connect back to, and installs
' the plugin that makes them connect. ConfigureLauncherLink, or RestoreLauncherLink for an
' instance launched earlier, starts the listener once, keeps a bearer token per instance id, and
' hands URL, token and id to the child through environment variables. AcceptLoop passes each
' socket to HandleClient, which checks the upgrade request, maps the token to an instance id,
' exchanges hello and welcome, and then runs a LinkPeer. Listener, Stopping, Credentials, Peers
' and Clients are shared state guarded by Gate, and StopLauncherLink clears all of it. Requests go
' through RequestLauncherInstanceAsync to the peer, are matched to responses by id in the peer's
' read loop, and incoming events are raised as LauncherLinkEventReceived.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModLauncherLink

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Function SetHandleInformation(Handle As IntPtr, Mask As UInteger, Flags As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Called on the listener socket before Start and on each accepted client socket.
    ''' </summary>
    Friend Sub PreventSocketInheritance(Socket As Socket)
        ' Mask 1 is the inherit flag and 0 clears it, so launched child processes never hold
        ' copies of link sockets. A failure throws with the Win32 error. Elsewhere .NET already
        ' opens sockets non-inheritable.
        If Not OperatingSystem.IsWindows() Then Return
        If Not SetHandleInformation(Socket.Handle, 1UI, 0UI) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
    End Sub

    ''' <summary>
    ''' Single lock for Listener, Stopping, Credentials, Peers and Clients; LinkPeer also takes it
    ''' when replacing Methods and Info, so LauncherInstanceSnapshot sees them consistently.
    ''' </summary>
    Private ReadOnly Gate As New Object
    ''' <summary>
    ''' Instance id to bearer token. Entries survive disconnects, so a child that reconnects with
    ''' the same environment still authenticates; they are cleared only in StopLauncherLink.
    ''' </summary>
    Private ReadOnly Credentials As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Holds one live peer per instance id; a second handshake for an id already present is refused
    ''' with close code 4009.
    ''' </summary>
    Private ReadOnly Peers As New Dictionary(Of String, LinkPeer)(StringComparer.Ordinal)
    ''' <summary>
    ''' Every accepted socket, handshaken or not, so StopLauncherLink can close them all and
    ''' AcceptLoop can cap open sockets at 32.
    ''' </summary>
    Private ReadOnly Clients As New HashSet(Of TcpClient)
    Private Listener As TcpListener
    ''' <summary>
    ''' Set by StopLauncherLink and reset when a listener starts; checked before a client or peer is
    ''' registered, so handshakes that finish during a stop are dropped.
    ''' </summary>
    Private Stopping As Boolean
    Public Const LinkProtocol As String = "dsh.launcher.v1"
    ''' <summary>
    ''' 256 KiB cap on one message, applied to outgoing messages in Send and to the fragment total
    ''' in ReceiveJson.
    ''' </summary>
    Private Const MaxMessage As Integer = 262144

    ''' <summary>
    ''' Raised on the peer's read thread for each event message; handler exceptions are swallowed so
    ''' they cannot end the connection.
    ''' </summary>
    Public Event LauncherLinkEventReceived(InstanceId As String, EventName As String, Data As JToken)

    ''' <summary>
    ''' 'dsh-' plus the lowercase hex SHA-256 of the identity's UTF-8 bytes, 68 characters in all,
    ''' so one identity always maps to the same id and token entry.
    ''' </summary>
    Private Function LinkInstanceId(Identity As String) As String
        Using Sha As SHA256 = SHA256.Create()
            Return "dsh-" & BitConverter.ToString(Sha.ComputeHash(Encoding.UTF8.GetBytes(Identity))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Returns the first of up to 32 identity variants whose derived id is not held by a loading or
    ''' running watcher. Example: if the base identity's id is taken and the '|slot:1' variant's id
    ''' is free, that variant is returned; with all 32 taken it throws.
    ''' </summary>
    Public Function AvailableLauncherLinkIdentity(BaseIdentity As String) As String
        Dim Ids() As String
        ' Ids are copied out under the watcher list lock so the hashing below runs without holding
        ' it.
        SyncLock HarnessWatcherList
            Ids = HarnessWatcherList.Where(Function(w) w.State = HarnessState.Loading OrElse w.State = HarnessState.Running).Select(Function(w) w.Options.LauncherLinkId).ToArray()
        End SyncLock
        For i = 0 To 31
            Dim Candidate = If(i = 0, BaseIdentity, BaseIdentity & "|slot:" & i)
            If Not Ids.Contains(LinkInstanceId(Candidate)) Then Return Candidate
        Next
        Throw New InvalidOperationException("同一实例的连接副本已达到上限。")
    End Function

    ''' <summary>
    ''' Starts the listener on first use, reuses or creates the token for the derived id, and
    ''' returns that id; the child's hello must later report the same id.
    ''' </summary>
    Public Function ConfigureLauncherLink(StartInfo As ProcessStartInfo, Identity As String, Label As String, Profile As String) As String
        StartInfo.EnvironmentVariables("DSHL_ORB_RUNTIME_HOME") = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Orb", "Runtime")
        Dim Id = LinkInstanceId(Identity), Token As String
        SyncLock Gate
            If Listener Is Nothing Then
                Stopping = False
                ' Port 0 lets the OS pick a free loopback port, which is read back from
                ' LocalEndpoint for the URL.
                Listener = New TcpListener(IPAddress.Loopback, 0)
                PreventSocketInheritance(Listener.Server)
                Listener.Start(32)
                ' Captured in a local so the accept loop stays bound to this listener even after
                ' the field is cleared or replaced.
                Dim Current = Listener
                Task.Run(Function() AcceptLoop(Current))
            End If
            ' An existing token is reused so relaunching one identity keeps its credential;
            ' otherwise 32 random bytes become a 44-character Base64 token.
            If Not Credentials.TryGetValue(Id, Token) Then
                Dim Bytes(31) As Byte
                Using Generator = RandomNumberGenerator.Create()
                    Generator.GetBytes(Bytes)
                End Using
                Token = Convert.ToBase64String(Bytes)
                Credentials.Add(Id, Token)
            End If
            ' The port is read inside the lock because StopLauncherLink can clear Listener
            ' concurrently.
            StartInfo.EnvironmentVariables("DSH_LAUNCHER_URL") = $"ws://127.0.0.1:{DirectCast(Listener.LocalEndpoint, IPEndPoint).Port}/dsh-link/v1"
        End SyncLock
        StartInfo.EnvironmentVariables("DSH_LAUNCHER_TOKEN") = Token
        StartInfo.EnvironmentVariables("DSH_INSTANCE_ID") = Id
        StartInfo.EnvironmentVariables("DSH_INSTANCE_LABEL") = If(Label, "")
        StartInfo.EnvironmentVariables("DSH_INSTANCE_PROFILE") = If(Profile, "")
        Return Id
    End Function

    ''' <summary>
    ''' Reattaches to an instance whose saved options hold port, id and token: reopens the listener
    ''' on that exact port if none runs and re-registers the token. Incomplete options are ignored;
    ''' a listener already on another port throws because the child's URL cannot change.
    ''' </summary>
    Public Sub RestoreLauncherLink(Options As HarnessLaunchOptions)
        If Options Is Nothing OrElse Options.LauncherLinkPort = 0 OrElse String.IsNullOrWhiteSpace(Options.LauncherLinkId) OrElse String.IsNullOrWhiteSpace(Options.LauncherLinkToken) Then Return
        SyncLock Gate
            If Listener Is Nothing Then
                ' Start throws if the saved port is taken; Stopping and Listener are assigned only
                ' after it succeeds, so a failure leaves no half-started state.
                Dim Current As New TcpListener(IPAddress.Loopback, Options.LauncherLinkPort)
                PreventSocketInheritance(Current.Server)
                Current.Start(32)
                Stopping = False
                Listener = Current
                Task.Run(Function() AcceptLoop(Current))
            ElseIf DirectCast(Listener.LocalEndpoint, IPEndPoint).Port <> Options.LauncherLinkPort Then
                Throw New InvalidOperationException("实例使用了不同的连接服务端口。")
            End If
            ' Assignment rather than Add overwrites any token already stored for the id.
            Credentials(Options.LauncherLinkId) = Options.LauncherLinkToken
        End SyncLock
    End Sub

    ''' <summary>
    ''' Deep-copies each peer's hello instance object and overrides methods, state and connectionId,
    ''' so callers can change the result without touching peer state.
    ''' </summary>
    Public Function LauncherInstanceSnapshot() As JArray
        SyncLock Gate
            Dim Result As New JArray()
            For Each Peer In Peers.Values
                Dim Info = DirectCast(Peer.Info.DeepClone(), JObject)
                Info("methods") = New JArray(Peer.Methods)
                Info("state") = "connected"
                Info("connectionId") = Peer.ConnectionId
                Result.Add(Info)
            Next
            Return Result
        End SyncLock
    End Function

    Public Function ConnectedLauncherInstances() As String()
        SyncLock Gate : Return Peers.Keys.ToArray() : End SyncLock
    End Function

    ''' <summary>
    ''' Stops accepting, forgets every peer and credential, then closes the sockets; each handler's
    ''' blocked read then fails and its Finally cleans up.
    ''' </summary>
    Public Sub StopLauncherLink()
        Dim Old As TcpListener, Snapshot() As TcpClient
        SyncLock Gate
            Stopping = True
            Old = Listener
            Listener = Nothing
            ' Stopping the listener makes the pending accept throw, which ends AcceptLoop through
            ' its catch.
            If Old IsNot Nothing Then Old.Stop()
            Snapshot = Clients.ToArray()
            Peers.Clear()
            Credentials.Clear()
        End SyncLock
        ' Sockets are closed from the snapshot after Gate is released; each handler's Finally also
        ' takes Gate and closes its socket again.
        For Each Client In Snapshot : CloseLinkClient(Client, False) : Next
    End Sub

    ''' <summary>
    ''' One call per accepted socket: reads the HTTP upgrade request, authenticates by bearer token,
    ''' completes the WebSocket handshake, requires a matching hello, registers the peer and runs
    ''' its loop. Every exit runs Finally, which disconnects the peer, unregisters it only if it is
    ''' still the registered one, and closes the socket.
    ''' </summary>
    Private Sub HandleClient(Client As TcpClient)
        Dim Peer As LinkPeer = Nothing
        ' Closes the socket if handshake and hello together take more than 10 seconds; it is
        ' disposed once welcome is sent.
        Dim Watchdog As Threading.Timer = New Threading.Timer(Sub() Client.Close(), Nothing, 10000, Threading.Timeout.Infinite)
        Try
            Client.ReceiveTimeout = 10000 : Client.SendTimeout = 5000 : Client.NoDelay = True
            Dim Stream = Client.GetStream(), Head As New List(Of Byte)
            ' Reads one byte at a time up to the blank line that ends the headers, so no byte of
            ' the first frame is consumed; more than 8192 bytes or an early close ends silently.
            Do
                Dim B = Stream.ReadByte() : If B < 0 Then Return
                Head.Add(CByte(B)) : If Head.Count > 8192 Then Return
            Loop Until Head.Count >= 4 AndAlso Encoding.ASCII.GetString(Head.Skip(Head.Count - 4).ToArray()) = vbCrLf & vbCrLf
            Dim Lines = Encoding.ASCII.GetString(Head.ToArray()).Split(New String() {vbCrLf}, StringSplitOptions.None), Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Lines without a colon are skipped; a header name repeated, compared
            ' case-insensitively, drops the request without a response.
            For Each Item In Lines.Skip(1).Where(Function(L) L.Contains(":"))
                Dim Pos = Item.IndexOf(":"c), Key = Item.Substring(0, Pos).Trim()
                If Headers.ContainsKey(Key) Then Return
                Headers.Add(Key, Item.Substring(Pos + 1).Trim())
            Next
            Dim ConnectionValue As String, Version As String
            ' Needs the exact request line, a websocket Upgrade, Upgrade in Connection, version
            ' 13, LinkProtocol among the offered subprotocols and a key decoding to 16 bytes.
            ' ConnectionValue is reused for each header, so afterwards it holds the key. Bad
            ' Base64 throws into the outer Catch.
            If Lines(0) <> "GET /dsh-link/v1 HTTP/1.1" OrElse Not Headers.TryGetValue("Upgrade", Nothing) OrElse Not Headers("Upgrade").Equals("websocket", StringComparison.OrdinalIgnoreCase) OrElse Not Headers.TryGetValue("Connection", ConnectionValue) OrElse Not ConnectionValue.Split(","c).Any(Function(Value) Value.Trim().Equals("Upgrade", StringComparison.OrdinalIgnoreCase)) OrElse Not Headers.TryGetValue("Sec-WebSocket-Version", Version) OrElse Version <> "13" OrElse Not Headers.TryGetValue("Sec-WebSocket-Protocol", ConnectionValue) OrElse Not ConnectionValue.Split(","c).Any(Function(Value) Value.Trim() = LinkProtocol) OrElse Not Headers.TryGetValue("Sec-WebSocket-Key", ConnectionValue) OrElse Convert.FromBase64String(ConnectionValue).Length <> 16 Then
                WriteHttp(Stream, "400 Bad Request") : Return
            End If
            Dim InstanceId As String = Nothing
            Dim Authorization As String = Nothing
            ' Stored credentials are scanned with FixedEquals against the text after 'Bearer '
            ' until the first match, whose key becomes the instance id.
            If Headers.TryGetValue("Authorization", Authorization) AndAlso Authorization.StartsWith("Bearer ", StringComparison.Ordinal) Then
                SyncLock Gate
                    InstanceId = Credentials.Where(Function(kv) FixedEquals(kv.Value, Authorization.Substring(7))).Select(Function(kv) kv.Key).FirstOrDefault()
                End SyncLock
            End If
            If InstanceId Is Nothing Then WriteHttp(Stream, "401 Unauthorized") : Return
            Dim AcceptKey As String
            Using Sha As SHA1 = SHA1.Create()
                ' Base64 SHA-1 of the client key joined with the fixed GUID the WebSocket
                ' handshake defines; clients reject a 101 whose accept value differs.
                AcceptKey = Convert.ToBase64String(Sha.ComputeHash(Encoding.ASCII.GetBytes(ConnectionValue & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            End Using
            Dim Response = Encoding.ASCII.GetBytes($"HTTP/1.1 101 Switching Protocols{vbCrLf}Upgrade: websocket{vbCrLf}Connection: Upgrade{vbCrLf}Sec-WebSocket-Accept: {AcceptKey}{vbCrLf}Sec-WebSocket-Protocol: {LinkProtocol}{vbCrLf}{vbCrLf}")
            Stream.Write(Response, 0, Response.Length)
            Peer = New LinkPeer(Client, InstanceId)
            Dim Hello = Peer.ReceiveJson()
            ' Hello must be version 1, name the token's instance id and carry a non-empty
            ' connectionId of at most 128 characters; otherwise close code 4003 is sent.
            If CInt(Hello("v")) <> 1 OrElse CStr(Hello("type")) <> "hello" OrElse CStr(Hello.SelectToken("instance.instanceId")) <> InstanceId OrElse String.IsNullOrWhiteSpace(CStr(Hello("connectionId"))) OrElse CStr(Hello("connectionId")).Length > 128 Then
                Peer.CloseCode(4003) : Return
            End If
            Peer.Info = DirectCast(Hello("instance").DeepClone(), JObject)
            Peer.ConnectionId = CStr(Hello("connectionId"))
            ' Keeps only the first 256 advertised method names.
            Peer.Methods = Hello.SelectToken("instance.methods").Values(Of String)().Take(256).ToArray()
            SyncLock Gate
                ' Checked in the same lock as registration, so no peer is added after
                ' StopLauncherLink has cleared Peers.
                If Stopping Then Return
                If Peers.ContainsKey(InstanceId) Then Peer.CloseCode(4009) : Return
                Peers.Add(InstanceId, Peer)
            End SyncLock
            Peer.Send(New JObject From {{"v", 1}, {"type", "welcome"}, {"instanceId", InstanceId}, {"connectionId", Peer.ConnectionId}})
            ' Handshake watchdog ends here; the 45-second receive timeout is longer than the
            ' 30-second pong window the heartbeat enforces.
            Watchdog.Dispose()
            Client.ReceiveTimeout = 45000
            Peer.Run()
        Catch
        Finally
            ' The identity check keeps a refused duplicate connection from removing the peer that
            ' owns the id.
            Watchdog.Dispose() : Peer?.Disconnect()
            SyncLock Gate
                If Peer IsNot Nothing AndAlso Peers.ContainsKey(Peer.InstanceId) AndAlso Peers(Peer.InstanceId) Is Peer Then Peers.Remove(Peer.InstanceId)
                Clients.Remove(Client)
            End SyncLock
            CloseLinkClient(Client)
        End Try
    End Sub

    ''' <summary>
    ''' Shuts down both directions before closing; Shutdown on an already closed socket throws and
    ''' is ignored.
    ''' </summary>
    Private Sub CloseLinkClient(Client As TcpClient, Optional FlushCloseFrame As Boolean = True)
        Try
            Client.Client.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        Client.Close()
    End Sub

    ''' <summary>
    ''' Time depends only on the lengths, not on where strings differ: the length XOR and each
    ''' character XOR are OR-ed into D, zero only for equal strings. Example: 'abc' against 'abd'
    ''' ends with D = 99 Xor 100 = 7, so false.
    ''' </summary>
    Private Function FixedEquals(A As String, B As String) As Boolean
        Dim D = A.Length Xor B.Length
        For i = 0 To Math.Min(A.Length, B.Length) - 1
            D = D Or (AscW(A(i)) Xor AscW(B(i)))
        Next
        Return D = 0
    End Function

    ''' <summary>
    ''' Bodyless refusal response; the caller then returns and Finally closes the socket.
    ''' </summary>
    Private Sub WriteHttp(Stream As Stream, Status As String)
        Dim Bytes = Encoding.ASCII.GetBytes($"HTTP/1.1 {Status}{vbCrLf}Connection: close{vbCrLf}Content-Length: 0{vbCrLf}{vbCrLf}")
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>
    ''' Accepts one exact version, ignoring surrounding spaces, leading lowercase 'v' characters and
    ''' letter case; null counts as empty.
    ''' </summary>
    Public Function SupportsLauncherPlugin(Version As String) As Boolean
        Return If(Version, "").Trim().TrimStart("v"c).Equals("0.2.0-rc.2", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True only for a running Windows-runtime instance that is not yet linked and whose session
    ''' entry's base version passes SupportsLauncherPlugin.
    ''' </summary>
    Public Function CanConnectLauncher(Watcher As HarnessWatcher) As Boolean
        If Watcher Is Nothing OrElse Not Watcher.Options.UseWindowsRuntime OrElse Watcher.State <> HarnessState.Running OrElse ConnectedLauncherInstances().Contains(Watcher.Options.LauncherLinkId) Then Return False
        Dim Entry = ListDshEntries().FirstOrDefault(Function(E) E.EntryKey = Watcher.Options.SessionEntryKey)
        Return Entry IsNot Nothing AndAlso SupportsLauncherPlugin(Entry.BaseVersion)
    End Function

    ''' <summary>
    ''' Writes the embedded plugin archive to a checksum-named file, installs it into the target
    ''' profile through a plugin operation, then adds the package to dsh.profile.bundles in the
    ''' profile's package.json.
    ''' </summary>
    Public Sub InstallBundledLauncherPlugin(Target As PluginTarget)
        Dim PluginDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Plugins")
        Directory.CreateDirectory(PluginDirectory)
        Dim ArchivePath As String
        ' Serializes extraction so two installs never write the same archive file at once.
        SyncLock Gate
            Using Resource = GetType(ModLauncherLink).Assembly.GetManifestResourceStream("DSHL.LauncherLink.tgz")
                If Resource Is Nothing Then Throw New IOException("缺少内置连接插件，请重新下载启动器。")
                Using Memory As New MemoryStream()
                    Resource.CopyTo(Memory)
                    Dim Bytes = Memory.ToArray(), Checksum As String
                    Using Sha = SHA256.Create()
                        Checksum = BitConverter.ToString(Sha.ComputeHash(Bytes)).Replace("-", "").ToLowerInvariant()
                    End Using
                    ' The name includes the content hash, so an existing file of that name is
                    ' reused while a different embedded archive gets a new name.
                    ArchivePath = Path.Combine(PluginDirectory, "dsh-launcher-link-0.2.8-" & Checksum & ".tgz")
                    If Not File.Exists(ArchivePath) Then File.WriteAllBytes(ArchivePath, Bytes)
                End Using
            End Using
        End SyncLock
        Dim Operation As LoaderCombo(Of Integer) = Nothing
        RunInUiWait(Sub() Operation = StartPluginOperation(Target, "安装启动器连接插件", "add " & QuoteWindowsArgument("file:" & ArchivePath), "dsh-launcher-link", False, Nothing))
        ' Blocks this thread until the install operation started via RunInUiWait finishes.
        Operation.WaitForExit(Nothing, Nothing, False, Nothing, Nothing)
        Using PnpmHome = ModPnpmOperations.AcquirePnpmDirectory(PluginPnpmKey(Target))
            Dim PackagePath As String = Path.Combine(DshProfileDirForNative(Target.Profile), "package.json")
            Dim Package As JObject = JObject.Parse(File.ReadAllText(PackagePath))
            ' Missing dsh, dsh.profile or bundles nodes are created so the name can be appended.
            If Package("dsh") Is Nothing Then Package("dsh") = New JObject()
            If Package.SelectToken("dsh.profile") Is Nothing Then Package("dsh")("profile") = New JObject()
            Dim Bundles = TryCast(Package.SelectToken("dsh.profile.bundles"), JArray)
            If Bundles Is Nothing Then Bundles = New JArray() : Package("dsh")("profile")("bundles") = Bundles
            ' The file is rewritten only when the name is absent, so repeated installs change
            ' nothing.
            If Not Bundles.Values(Of String)().Contains("dsh-launcher-link") Then
                Bundles.Add("dsh-launcher-link")
                ' Written to a uniquely named sibling, without a byte order mark, then swapped in
                ' by File.Replace, so a failed write leaves the original package.json in place.
                Dim Temp As String = PackagePath & ".dshl-link-" & Guid.NewGuid().ToString("N")
                File.WriteAllText(Temp, Package.ToString(), New UTF8Encoding(False))
                File.Replace(Temp, PackagePath, Nothing)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Finds the just-installed version by its 'ver:' key, ensures its profile and locates its
    ''' Windows executable, throwing if the entry or executable is missing, then installs as a
    ''' native windows target.
    ''' </summary>
    Public Sub InstallNewNativeLauncherPlugin(DirName As String)
        Dim Entry = ListDshEntries().FirstOrDefault(Function(E) E.EntryKey = "ver:" & DirName)
        If Entry Is Nothing Then Throw New Exception("找不到新安装的版本。")
        Dim Profile = EnsureEntryProfile(Entry), Info = FindWinDsh(DirName)
        If Info Is Nothing Then Throw New Exception("新版本可执行文件未找到。")
        InstallBundledLauncherPlugin(New PluginTarget With {.IsNative = True, .Distro = "windows", .Profile = Profile, .Executable = Info.CmdPath})
    End Sub

    ''' <summary>
    ''' One authenticated connection: frames and parses messages, answers pings, matches responses
    ''' to waiting requests and runs a heartbeat.
    ''' </summary>
    Friend Class LinkPeer
        Public ReadOnly InstanceId As String
        Public ConnectionId As String, Methods() As String, Info As JObject
        Private ReadOnly Client As TcpClient, Stream As Stream, SendGate As New Object
        ''' <summary>
        ''' Requests awaiting a response by id, at most 16; added by RequestAsync, completed by Run,
        ''' failed by Disconnect.
        ''' </summary>
        Private ReadOnly Pending As New ConcurrentDictionary(Of String, TaskCompletionSource(Of JObject))
        ''' <summary>
        ''' LastPong starts at construction and uses Interlocked because the timer and read loop run
        ''' on different threads; PingId holds only the latest ping's id.
        ''' </summary>
        Private Heartbeat As Threading.Timer, LastPong As Long = DateTime.UtcNow.Ticks, PingId As String

        Public Sub New(Value As TcpClient, Id As String, Optional Transport As Stream = Nothing)
            Client = Value : Stream = If(Transport, Value.GetStream()) : InstanceId = Id
        End Sub

        ''' <summary>
        ''' Sent as one compact text frame; over MaxMessage bytes it throws before writing anything.
        ''' </summary>
        Public Sub Send(Message As JObject)
            Dim Data = Encoding.UTF8.GetBytes(Message.ToString(Formatting.None))
            If Data.Length > MaxMessage Then Throw New IOException("连接消息超过限制。")
            WriteFrame(1, Data)
        End Sub

        ''' <summary>
        ''' One final unmasked frame with the shortest length form: 7-bit up to 125, marker 126 plus
        ''' 16 bits up to 65535, else marker 127 plus 64 bits. Example: 300 text bytes give header
        ''' 129, 126, 1, 44. SendGate stops concurrent senders interleaving header and payload.
        ''' </summary>
        Private Sub WriteFrame(Opcode As Integer, Bytes() As Byte)
            SyncLock SendGate
                Dim Header As New List(Of Byte) From {CByte(128 Or Opcode)}
                If Bytes.Length < 126 Then
                    Header.Add(CByte(Bytes.Length))
                ElseIf Bytes.Length <= 65535 Then
                    Header.Add(126) : Header.Add(CByte((Bytes.Length >> 8) And 255)) : Header.Add(CByte(Bytes.Length And 255))
                Else
                    Header.Add(127)
                    For Shift = 56 To 0 Step -8 : Header.Add(CByte((CLng(Bytes.Length) >> Shift) And 255)) : Next
                End If
                Stream.Write(Header.ToArray(), 0, Header.Count) : Stream.Write(Bytes, 0, Bytes.Length)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Loops because a read may return fewer bytes than asked; zero means the peer closed.
        ''' </summary>
        Private Function ReadBytes(Count As Integer) As Byte()
            Dim Data(Count - 1) As Byte, ReadCount = 0
            While ReadCount < Count
                Dim Current = Stream.Read(Data, ReadCount, Count - ReadCount)
                If Current = 0 Then Throw New EndOfStreamException()
                ReadCount += Current
            End While
            Return Data
        End Function

        ''' <summary>
        ''' Reads frames until one whole text message is assembled and parses it as a JSON object;
        ''' close ends with EndOfStreamException, pings get a pong frame, pongs are skipped.
        ''' </summary>
        Public Function ReceiveJson() As JObject
            Using Stream As New MemoryStream()
                Dim FragmentStarted = False, Pieces = 0
                Do
                    ' Bounds frames per message, control frames included, at 2048.
                    Pieces += 1 : If Pieces > 2048 Then CloseCode(1009) : Throw New IOException()
                    Dim Head = ReadBytes(2), Fin = (Head(0) And 128) <> 0, Opcode = Head(0) And 15
                    ' Reserved bits must be zero and client frames must be masked, as WebSocket
                    ' requires; otherwise close 1002.
                    If (Head(0) And 112) <> 0 OrElse (Head(1) And 128) = 0 Then CloseCode(1002) : Throw New IOException()
                    Dim Length As Long = Head(1) And 127
                    If Length = 126 Then
                        Dim Ext = ReadBytes(2) : Length = CLng(Ext(0)) * 256 + CLng(Ext(1))
                    ElseIf Length = 127 Then
                        ' The check runs before each multiply, so the value is at most 262144 then
                        ' and cannot overflow a Long; the final size is checked below.
                        Length = 0
                        For Each H As Byte In ReadBytes(8)
                            If Length > MaxMessage Then Throw New IOException()
                            Length = Length * 256 + CLng(H)
                        Next
                    End If
                    ' Each frame and the running total must fit MaxMessage; control frame lengths
                    ' count too.
                    If Length > MaxMessage OrElse Stream.Length + Length > MaxMessage Then CloseCode(1009) : Throw New IOException()
                    ' Control frames, opcode 8 and up, must be unfragmented with at most 125
                    ' bytes.
                    If Opcode >= 8 AndAlso (Not Fin OrElse Length > 125) Then CloseCode(1002) : Throw New IOException()
                    Dim Mask = ReadBytes(4), Payload = ReadBytes(CInt(Length))
                    For i = 0 To Payload.Length - 1 : Payload(i) = Payload(i) Xor Mask(i Mod 4) : Next
                    If Opcode = 8 Then Throw New EndOfStreamException()
                    If Opcode = 9 Then WriteFrame(10, Payload) : Continue Do
                    If Opcode = 10 Then Continue Do
                    ' Only text frames start a message and only continuations extend one; binary,
                    ' stray continuations or text inside a fragmented message get close 1003.
                    If (Opcode <> 0 AndAlso Opcode <> 1) OrElse (Opcode = 0 AndAlso Not FragmentStarted) OrElse (Opcode = 1 AndAlso FragmentStarted) Then CloseCode(1003) : Throw New IOException()
                    FragmentStarted = True : Stream.Write(Payload, 0, Payload.Length) : If Fin Then Exit Do
                Loop
                ' A strict UTF-8 decoder throws on invalid bytes, so bad encoding, bad JSON or a
                ' non-object all get close 1007.
                Try : Return JObject.Parse(New UTF8Encoding(False, True).GetString(Stream.ToArray())) : Catch : CloseCode(1007) : Throw New InvalidDataException("无效的连接消息。") : End Try
            End Using
        End Function

        ''' <summary>
        ''' Message loop after the handshake. Every 10 seconds the timer sends a ping with a fresh
        ''' id; with no pong answered, pings go out near 10, 20 and 30 seconds and the 40-second
        ''' tick closes the socket, failing the blocked read here. Unknown message types end with
        ''' close 1002.
        ''' </summary>
        Public Sub Run()
            Heartbeat = New Threading.Timer(Sub()
                                                Try
                                                    If DateTime.UtcNow.Ticks - Threading.Interlocked.Read(LastPong) > TimeSpan.FromSeconds(30).Ticks Then Client.Close() : Return
                                                    PingId = Guid.NewGuid().ToString("N") : Send(New JObject From {{"v", 1}, {"type", "ping"}, {"id", PingId}})
                                                Catch : Client.Close() : End Try
                                            End Sub, Nothing, 10000, 10000)
            Do
                Dim M = ReceiveJson()
                If CInt(M("v")) <> 1 Then CloseCode(1002) : Return
                Select Case CStr(M("type"))
                    Case "ping" : Send(New JObject From {{"v", 1}, {"type", "pong"}, {"id", M("id")}})
                    ' Only a pong for the latest ping refreshes LastPong.
                    Case "pong" : If CStr(M("id")) = PingId Then Threading.Interlocked.Exchange(LastPong, DateTime.UtcNow.Ticks)
                    Case "response"
                        Dim W As TaskCompletionSource(Of JObject) = Nothing
                        ' Responses arriving after a timeout find no entry and are dropped.
                        If Pending.TryRemove(CStr(M("id")), W) Then W.TrySetResult(M)
                    Case "event"
                        ' Events must name this connection's instance and connection ids; a
                        ' mismatch closes with 1002.
                        If CStr(M("instanceId")) <> InstanceId OrElse CStr(M("connectionId")) <> ConnectionId Then CloseCode(1002) : Return
                        If CStr(M("event")) = "capabilities.changed" Then
                            ' Replaces the method list (first 256, duplicates removed) and the
                            ' snapshot's copy under Gate, so later RequestAsync calls check the
                            ' new list.
                            Dim NextMethods = M.SelectToken("data.methods").Values(Of String)().Take(256).Distinct().ToArray()
                            SyncLock ModLauncherLink.Gate
                                Me.Methods = NextMethods
                                Info("methods") = New JArray(NextMethods)
                            End SyncLock
                        End If
                        Try : LauncherLinkEventReceivedEvent?.Invoke(InstanceId, CStr(M("event")), M("data")?.DeepClone()) : Catch : End Try
                    Case Else
                        Exit Do
                End Select
            Loop
            CloseCode(1002)
        End Sub

        ''' <summary>
        ''' Close frame payload is the status code as two big-endian bytes; HandleClient closes the
        ''' socket afterwards.
        ''' </summary>
        Public Sub CloseCode(Code As Integer)
            WriteFrame(8, {CByte((Code >> 8) And 255), CByte(Code And 255)})
        End Sub

        ''' <summary>
        ''' Fails every pending request with INSTANCE_DISCONNECTED so callers do not wait out their
        ''' 30 seconds.
        ''' </summary>
        Public Sub Disconnect()
            Heartbeat?.Dispose()
            For Each Item In Pending.Values : Item.TrySetException(New LauncherLinkRequestException("INSTANCE_DISCONNECTED")) : Next
            Pending.Clear()
        End Sub

        ''' <summary>
        ''' Rejects methods the instance did not advertise and a 17th concurrent request, then waits
        ''' up to 30 seconds for the response Run delivers. On timeout a cancel is sent and
        ''' INSTANCE_REQUEST_TIMEOUT thrown; Finally removes the entry in every case.
        ''' </summary>
        Public Async Function RequestAsync(Method As String, Parameters As JToken) As Task(Of JObject)
            If Not Methods.Contains(Method) Then Throw New LauncherLinkRequestException("INSTANCE_METHOD_UNAVAILABLE")
            ' Asynchronous continuations keep the caller's code off the read thread that completes
            ' the wait.
            Dim Id = Guid.NewGuid().ToString("N"), Wait As New TaskCompletionSource(Of JObject)(TaskCreationOptions.RunContinuationsAsynchronously)
            ' Count check and insert share one lock so two callers cannot both pass at 15.
            SyncLock Pending
                If Pending.Count >= 16 Then Throw New LauncherLinkRequestException("INSTANCE_BUSY")
                Pending.TryAdd(Id, Wait)
            End SyncLock
            Try
                Send(New JObject From {{"v", 1}, {"type", "request"}, {"id", Id}, {"method", Method}, {"params", If(Parameters, JValue.CreateNull())}})
                If Await Task.WhenAny(Wait.Task, Task.Delay(30000)) IsNot Wait.Task Then
                    Send(New JObject From {{"v", 1}, {"type", "cancel"}, {"id", Id}})
                    Throw New LauncherLinkRequestException("INSTANCE_REQUEST_TIMEOUT")
                End If
                Return Await Wait.Task
            Finally
                Dim W As TaskCompletionSource(Of JObject) = Nothing : Pending.TryRemove(Id, W)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Reason holds a code such as INSTANCE_BUSY or INSTANCE_REQUEST_TIMEOUT; the message text is
    ''' the same for every reason.
    ''' </summary>
    Public Class LauncherLinkRequestException : Inherits Exception
        Public ReadOnly Reason As String
        Public Sub New(Reason As String)
            MyBase.New("实例请求未完成；请查询状态，不要自动重发。")
            Me.Reason = Reason
        End Sub
    End Class

    ''' <summary>
    ''' The peer is looked up under Gate, but the request is awaited outside it.
    ''' </summary>
    Public Async Function RequestLauncherInstanceAsync(InstanceId As String, Method As String, Optional Parameters As JToken = Nothing) As Task(Of JObject)
        Dim Peer As LinkPeer
        SyncLock Gate
            If Not Peers.TryGetValue(InstanceId, Peer) Then Throw New LauncherLinkRequestException("INSTANCE_NOT_CONNECTED")
        End SyncLock
        Return Await Peer.RequestAsync(Method, Parameters)
    End Function

    ''' <summary>
    ''' Accepts until the listener stops, which surfaces as SocketException or
    ''' ObjectDisposedException and ends quietly. Sockets arriving during a stop or beyond 32 open
    ''' ones are closed at once; others go to HandleClient on the thread pool.
    ''' </summary>
    Private Async Function AcceptLoop(Current As TcpListener) As Task
        Try
            Do
                Dim Client = Await Current.AcceptTcpClientAsync()
                PreventSocketInheritance(Client.Client)
                SyncLock Gate
                    If Stopping OrElse Clients.Count >= 32 Then Client.Close() : Continue Do
                    Clients.Add(Client)
                End SyncLock
                Task.Run(Sub() HandleClient(Client))
            Loop
        Catch Ex As SocketException
        Catch Ex As ObjectDisposedException
        End Try
    End Function
End Module
