Imports System.Net.WebSockets
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each test starts a real launcher link with ConfigureLauncherLink and talks to it as a started
''' instance would, over a client WebSocket.
''' </summary>
Public Class LauncherLinkTests
    ''' <summary>
    ''' Offers the link subprotocol and sends the token as a bearer header. A wrong token makes
    ''' ConnectAsync throw, and the accepted socket reports the same subprotocol.
    ''' </summary>
    Private Shared Async Function ConnectAsync(Url As String, Token As String) As Task(Of ClientWebSocket)
        Dim Socket As New ClientWebSocket()
        Socket.Options.AddSubProtocol(ModLauncherLink.LinkProtocol)
        Socket.Options.SetRequestHeader("Authorization", "Bearer " & Token)
        Await Socket.ConnectAsync(New Uri(Url), CancellationToken.None)
        Return Socket
    End Function

    ''' <summary>
    ''' Each message is sent as one complete UTF-8 text frame of the JSON text.
    ''' </summary>
    Private Shared Async Function SendAsync(Socket As ClientWebSocket, Message As JObject) As Task
        Await Socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(Message.ToString())), WebSocketMessageType.Text, True, CancellationToken.None)
    End Function

    ''' <summary>
    ''' Expects each launcher message whole in one receive of at most 65536 bytes. The 10 second
    ''' token makes a silent launcher fail the test instead of hanging it.
    ''' </summary>
    Private Shared Async Function ReceiveAsync(Socket As ClientWebSocket) As Task(Of JObject)
        Dim Buffer(65535) As Byte
        Using Timeout As New CancellationTokenSource(10000)
            Dim Result = Await Socket.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), Timeout.Token)
            Return JObject.Parse(Encoding.UTF8.GetString(Buffer, 0, Result.Count))
        End Using
    End Function

    ''' <summary>
    ''' One instance end to end: the environment handed to the started process, the token check, the
    ''' hello and welcome exchange, a request routed there and back, and refusal of a method that
    ''' was not announced.
    ''' </summary>
    <Fact>
    Public Async Function LinkedInstanceHelloRequestAndWrongToken() As Task
        ' The launcher hands the link's address and credential to the instance it starts.
        Dim Info As New ProcessStartInfo()
        ' A new GUID in the key keeps this link apart from every other test's link in the same
        ' process.
        Dim Id = ModLauncherLink.ConfigureLauncherLink(Info, "test|hello|" & Guid.NewGuid().ToString(), "label", "profile")
        Dim Url = Info.EnvironmentVariables("DSH_LAUNCHER_URL")
        ' The link listens on the loopback address with a port chosen at run time, which is why
        ' the URL is read from the environment.
        Assert.StartsWith("ws://127.0.0.1:", Url)
        Assert.Equal(Id, Info.EnvironmentVariables("DSH_INSTANCE_ID"))

        ' A wrong token is refused at the handshake.
        Await Assert.ThrowsAnyAsync(Of WebSocketException)(Function() ConnectAsync(Url, "wrong"))

        Using Socket = Await ConnectAsync(Url, Info.EnvironmentVariables("DSH_LAUNCHER_TOKEN"))
            Assert.Equal(ModLauncherLink.LinkProtocol, Socket.SubProtocol)
            ' The hello announces the instance id, a connection id and the methods it serves. Only
            ' echo is listed, which is what gets session.list refused below.
            Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "hello"}, {"connectionId", "c1"},
                {"instance", New JObject From {{"instanceId", Id}, {"label", "label"}, {"methods", New JArray("echo")}}}})
            Dim Welcome = Await ReceiveAsync(Socket)
            Assert.Equal("welcome", CStr(Welcome("type")))
            Assert.Equal(Id, CStr(Welcome("instanceId")))
            ' After the welcome, the launcher lists the instance among the connected ones.
            Assert.Contains(Id, ModLauncherLink.ConnectedLauncherInstances())

            ' A request from the launcher reaches the instance, and its response comes back.
            Dim Pending = ModLauncherLink.RequestLauncherInstanceAsync(Id, "echo", New JObject From {{"text", "hi"}})
            ' The request was started but not awaited, so the test can read it off the socket and
            ' answer before awaiting its result.
            Dim Request = Await ReceiveAsync(Socket)
            Assert.Equal("request", CStr(Request("type")))
            Assert.Equal("echo", CStr(Request("method")))
            ' The response carries the request's id and returns the params as the result, which
            ' completes the pending task.
            Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "response"}, {"id", Request("id")}, {"ok", True}, {"result", Request("params")}})
            Dim Response = Await Pending
            ' The instance's result appears under result in the object the launcher returns.
            Assert.Equal("hi", CStr(Response.SelectToken("result.text")))

            ' A method the instance did not announce never leaves the launcher.
            Dim Refused = Await Assert.ThrowsAsync(Of ModLauncherLink.LauncherLinkRequestException)(Function() ModLauncherLink.RequestLauncherInstanceAsync(Id, "session.list"))
            ' Reason carries a fixed code that callers can match instead of the message text.
            Assert.Equal("INSTANCE_METHOD_UNAVAILABLE", Refused.Reason)
        End Using
    End Function

    ''' <summary>Reads the launcher's messages, answering its requests with Answer and its pings, until Done takes one.</summary>
    Private Shared Async Function ServeUntilAsync(Socket As ClientWebSocket, Answer As Func(Of JObject, JToken), Done As Func(Of JObject, Boolean)) As Task(Of JObject)
        ' Done is checked after a request or ping has been answered. A caller can therefore stop
        ' on a request, as the subscribe wait does, with its answer already sent.
        Do
            Dim Message = Await ReceiveAsync(Socket)
            If CStr(Message("type")) = "request" Then
                Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "response"}, {"id", Message("id")}, {"ok", True}, {"result", Answer(Message)}})
            ElseIf CStr(Message("type")) = "ping" Then
                ' The pong reuses the ping's id, which is how the Deliver helper below recognises
                ' its own pong.
                Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "pong"}, {"id", Message("id")}})
            End If
            ' Loops until Done matches. If the launcher goes quiet, the receive timeout ends the
            ' wait with an exception.
            If Done(Message) Then Return Message
        Loop
    End Function

    ''' <summary>
    ''' A running session whose turn ends as completed must give exactly one task notice with the
    ''' session title and instance label. Delivering the same event again must not add another.
    ''' </summary>
    <Fact>
    Public Async Function CompletedTurnOfARunningSessionGivesOneNotice() As Task
        Dim Info As New ProcessStartInfo()
        Dim Id = ModLauncherLink.ConfigureLauncherLink(Info, "test|notice|" & Guid.NewGuid().ToString(), "label", "profile")
        ' Wraps a value as an object with kind inline and the value. This form is used here for
        ' list results, the subscription opening and the follow frame.
        Dim Inline = Function(Value As JToken) New JObject From {{"kind", "inline"}, {"value", Value}}
        ' The instance lists one running session and takes the launcher's subscription to it.
        Dim Answer = Function(Request As JObject) As JToken
                         Select Case CStr(Request("method"))
                             Case "session.list"
                                 ' One session, s1, running and updated now, with a title under
                                 ' projections.values; the notice is expected to take its title
                                 ' from there.
                                 Return Inline(New JObject From {{"items", New JArray(New JObject From {{"sessionId", "s1"}, {"running", True},
                                     {"updatedAt", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()}, {"projections", JObject.Parse("{""values"":{""title"":""任务甲""}}")}})}})
                             Case "session.subscribe"
                                 ' The opening is a seeded header with no records.
                                 Return New JObject From {{"opening", Inline(JObject.Parse("{""header"":{""isSeeded"":true},""records"":[]}"))}}
                             Case Else
                                 ' Any other method, such as session.unsubscribe, gets an empty
                                 ' object.
                                 Return New JObject
                         End Select
                     End Function
        Using Socket = Await ConnectAsync(Info.EnvironmentVariables("DSH_LAUNCHER_URL"), Info.EnvironmentVariables("DSH_LAUNCHER_TOKEN"))
            Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "hello"}, {"connectionId", "c1"},
                {"instance", New JObject From {{"instanceId", Id}, {"label", "实例甲"}, {"methods", New JArray("session.list", "session.subscribe", "session.unsubscribe")}}}})
            Assert.Equal("welcome", CStr((Await ReceiveAsync(Socket))("type")))
            ' Cleared and started only after the welcome, so the instance is connected when
            ' notifications start. The test then waits for the launcher's session.subscribe
            ' request.
            ModTaskNotifications.ClearTaskNotifications()
            ModTaskNotifications.StartTaskNotifications()
            Try
                ' Returns the subscribe request itself; its params carry the subscriptionId that
                ' the follow event must quote.
                Dim Subscribe = Await ServeUntilAsync(Socket, Answer, Function(m) CStr(m("method")) = "session.subscribe")
                ' A turn/end event with seq 7 and a completed reason, sent as a session.follow
                ' event on that subscription.
                Dim TurnEnd As New JObject From {{"v", 1}, {"type", "event"}, {"instanceId", Id}, {"connectionId", "c1"}, {"event", "session.follow"},
                    {"data", New JObject From {{"subscriptionId", Subscribe.SelectToken("params.subscriptionId")}, {"frame", Inline(New JObject From {{"event", New JObject From {
                        {"type", "turn/end"}, {"seq", 7}, {"time", DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()}, {"data", JObject.Parse("{""reason"":{""kind"":""completed""}}")}}}})}}}}
                ' The launcher handles an instance's messages in order, so the pong to a later ping means the event was handled.
                Dim Deliver = Async Function() As Task
                                  Await SendAsync(Socket, TurnEnd)
                                  ' A fresh mark for each delivery, so a pong left from the first
                                  ' delivery cannot end the second wait.
                                  Dim Mark = Guid.NewGuid().ToString("N")
                                  Await SendAsync(Socket, New JObject From {{"v", 1}, {"type", "ping"}, {"id", Mark}})
                                  Await ServeUntilAsync(Socket, Answer, Function(m) CStr(m("type")) = "pong" AndAlso CStr(m("id")) = Mark)
                              End Function

                Await Deliver()
                ' Exactly one notice, combining the instance id, session id, session title and the
                ' label sent in the hello.
                Dim Notice = Assert.Single(ModTaskNotifications.TaskNotificationSnapshot())
                Assert.Equal({Id, "s1", "任务甲", "实例甲"}, {CStr(Notice("instanceId")), CStr(Notice("sessionId")), CStr(Notice("title")), CStr(Notice("label"))})
                ' The same turn again (same seq) gives no second notice.
                Await Deliver()
                ' The identical event, with the same seq, must leave the count at one.
                Assert.Single(ModTaskNotifications.TaskNotificationSnapshot())
            Finally
                ' Stopped and cleared even when an assertion fails, so notices do not carry into
                ' other tests.
                ModTaskNotifications.StopTaskNotifications()
                ModTaskNotifications.ClearTaskNotifications()
            End Try
        End Using
    End Function
End Class
