Imports System.Formats.Tar
Imports System.IO.Compression
Imports System.Net.WebSockets
Imports Newtonsoft.Json.Linq

Public Class LauncherLinkTests
    Private Shared Async Function ConnectAsync(Url As String, Token As String) As Task(Of ClientWebSocket)
        Dim Socket As New ClientWebSocket()
        Socket.Options.AddSubProtocol(ModLauncherLink.LinkProtocol)
        Socket.Options.SetRequestHeader("Authorization", "Bearer " & Token)
        Await Socket.ConnectAsync(New Uri(Url), CancellationToken.None)
        Return Socket
    End Function

    Private Shared Async Function SendAsync(Socket As ClientWebSocket, Message As JObject) As Task
        Await Socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(Message.ToString())), WebSocketMessageType.Text, True, CancellationToken.None)
    End Function

    Private Shared Async Function ReceiveAsync(Socket As ClientWebSocket) As Task(Of JObject)
        Dim Buffer(65535) As Byte
        Using Timeout As New CancellationTokenSource(10000)
            Dim Result = Await Socket.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), Timeout.Token)
            Return JObject.Parse(Encoding.UTF8.GetString(Buffer, 0, Result.Count))
        End Using
    End Function

    <Fact>
    Public Async Function LinkedInstanceHelloRequestAndWrongToken() As Task
        ' The launcher hands the link's address and credential to the instance it starts.
        Dim Info As New ProcessStartInfo()
        Dim Id = ModLauncherLink.ConfigureLauncherLink(Info, "test|hello|" & Guid.NewGuid().ToString(), "label", "profile")
        Dim Url = Info.EnvironmentVariables("DSH_LAUNCHER_URL")
        Assert.StartsWith("ws://127.0.0.1:", Url)
        Assert.Equal(Id, Info.EnvironmentVariables("DSH_INSTANCE_ID"))

        ' A wrong token is refused at the handshake.
        Await Assert.ThrowsAnyAsync(Of WebSocketException)(Function() ConnectAsync(Url, "wrong"))

        Using Socket = Await ConnectAsync(Url, Info.EnvironmentVariables("DSH_LAUNCHER_TOKEN"))
            Assert.Equal(ModLauncherLink.LinkProtocol, Socket.SubProtocol)
            Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "hello"}, {"connectionId", "c1"},
                {"instance", New JObject From {{"instanceId", Id}, {"label", "label"}, {"methods", New JArray("echo")}}}})
            Dim Welcome = Await ReceiveAsync(Socket)
            Assert.Equal("welcome", CStr(Welcome("type")))
            Assert.Equal(Id, CStr(Welcome("instanceId")))
            Assert.Contains(Id, ModLauncherLink.ConnectedLauncherInstances())

            ' A request from the launcher reaches the instance, and its response comes back.
            Dim Pending = ModLauncherLink.RequestLauncherInstanceAsync(Id, "echo", New JObject From {{"text", "hi"}})
            Dim Request = Await ReceiveAsync(Socket)
            Assert.Equal("request", CStr(Request("type")))
            Assert.Equal("echo", CStr(Request("method")))
            Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "response"}, {"id", Request("id")}, {"ok", True}, {"result", Request("params")}})
            Dim Response = Await Pending
            Assert.Equal("hi", CStr(Response.SelectToken("result.text")))

            ' A method the instance did not announce never leaves the launcher.
            Dim Refused = Await Assert.ThrowsAsync(Of ModLauncherLink.LauncherLinkRequestException)(Function() ModLauncherLink.RequestLauncherInstanceAsync(Id, "session.list"))
            Assert.Equal("INSTANCE_METHOD_UNAVAILABLE", Refused.Reason)
        End Using
    End Function

    <Fact>
    Public Async Function EmbeddedLinkPluginCompletesHello() As Task
        ' The plugin package the launcher installs into dsh instances, unpacked from the program.
        Dim Folder = TestEnv.NewFolder()
        Using Resource = GetType(ModLauncherLink).Assembly.GetManifestResourceStream("DSHL.LauncherLink.tgz"), Gzip As New GZipStream(Resource, CompressionMode.Decompress)
            TarFile.ExtractToDirectory(Gzip, Folder, True)
        End Using
        Dim Info As New ProcessStartInfo("node", Path.Combine(Folder, "package", "index.js")) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Dim Id = ModLauncherLink.ConfigureLauncherLink(Info, "test|plugin|" & Guid.NewGuid().ToString(), "plugin", "profile")
        Using Node = Process.Start(Info)
            Try
                Dim Deadline = Date.UtcNow.AddSeconds(15)
                While Not ModLauncherLink.ConnectedLauncherInstances().Contains(Id) AndAlso Date.UtcNow < Deadline
                    Await Task.Delay(100)
                End While
                Assert.Contains(Id, ModLauncherLink.ConnectedLauncherInstances())
                Dim Pong = Await ModLauncherLink.RequestLauncherInstanceAsync(Id, "ping")
                Assert.True(CBool(Pong("ok")))
            Finally
                Node.Kill()
            End Try
        End Using
    End Function
End Class
