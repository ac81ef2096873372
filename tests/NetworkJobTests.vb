Imports System.Collections.Concurrent
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json.Linq

''' <summary>A tiny HTTP/1.1 server on 127.0.0.1 (plain or TLS); one request per connection.</summary>
Friend Class LocalServer
    Implements IDisposable

    ''' <summary>The answer to a request: status code and body, from the request line ("GET /path") and the body.</summary>
    Public Delegate Function Responder(Target As String, Body As String) As (Status As Integer, Body As String)

    ''' <summary>
    ''' Port 0 lets the system choose a free port; the real port is read after Start.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Answer As Responder
    ''' <summary>
    ''' Nothing means plain HTTP; a certificate makes every connection TLS.
    ''' </summary>
    Private ReadOnly Certificate As X509Certificate2
    ''' <summary>Every request as received: request line, headers, blank line, body.</summary>
    Public ReadOnly Requests As New ConcurrentQueue(Of String)
    Public ReadOnly Port As Integer

    ''' <summary>
    ''' Listening starts before the constructor returns, so a client may connect as soon as Port is
    ''' read. Accepting runs on a background task.
    ''' </summary>
    Public Sub New(Answer As Responder, Optional Certificate As X509Certificate2 = Nothing)
        Me.Answer = Answer
        Me.Certificate = Certificate
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Task.Run(AddressOf AcceptLoop)
    End Sub

    ''' <summary>
    ''' Accepts until Dispose stops the listener; the accept call then throws, which ends the loop.
    ''' </summary>
    Private Async Function AcceptLoop() As Task
        Do
            Dim Client As TcpClient
            Try
                Client = Await Listener.AcceptTcpClientAsync()
            Catch
                Return
            End Try
            ' Each connection is served on its own task and not awaited, so a slow client does not
            ' hold up the next accept.
            Dim Unused = Task.Run(Function() Serve(Client))
        Loop
    End Function

    Private Async Function Serve(Client As TcpClient) As Task
        ' The client is disposed when serving ends, which closes the connection as the reply's
        ' Connection: close header announces.
        Using Client
            Try
                Dim Stream As Stream = Client.GetStream()
                If Certificate IsNot Nothing Then
                    ' TLS wraps the network stream, and every later read and write goes through
                    ' it.
                    Dim Ssl As New SslStream(Stream)
                    Await Ssl.AuthenticateAsServerAsync(Certificate)
                    Stream = Ssl
                End If
                Dim Buffer As New List(Of Byte)
                Dim One(0) As Byte
                ' Reads one byte at a time until the last four bytes are CR LF CR LF, so no body
                ' byte is consumed with the headers. A connection closed before that ends serving
                ' with no reply.
                Do Until Buffer.Count >= 4 AndAlso Encoding.ASCII.GetString(Buffer.Skip(Buffer.Count - 4).ToArray()) = vbCrLf & vbCrLf
                    If Await Stream.ReadAsync(One, 0, 1) = 0 Then Return
                    Buffer.Add(One(0))
                Loop
                Dim Head = Encoding.ASCII.GetString(Buffer.ToArray())
                ' The header name is matched ignoring case, and the value starts after its 15
                ' characters. With no such header, the length is 0.
                Dim Length = Head.Split(vbCrLf).Where(Function(l) l.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase)).Select(Function(l) CInt(l.Substring(15).Trim())).FirstOrDefault()
                ' The upper bound is Length - 1, so a length of 0 gives an empty array and the
                ' exact read takes nothing.
                Dim BodyBytes(Length - 1) As Byte
                Await Stream.ReadExactlyAsync(BodyBytes, 0, Length)
                Dim Body = Encoding.UTF8.GetString(BodyBytes)
                ' The raw request is queued before the answer is built, so tests can inspect it
                ' even when replying fails.
                Requests.Enqueue(Head & Body)
                ' The responder gets method and path only; for example, "GET /dshl/latest.json
                ' HTTP/1.1" becomes "GET /dshl/latest.json".
                Dim Reply = Answer(Head.Split(vbCrLf)(0).Split(" "c)(0) & " " & Head.Split(vbCrLf)(0).Split(" "c)(1), Body)
                Dim ReplyBytes = Encoding.UTF8.GetBytes(Reply.Body)
                ' Content-Length counts UTF-8 bytes of the body rather than characters, so bodies
                ' with Chinese text are framed correctly. The reason phrase is a fixed X.
                Dim ReplyHead = $"HTTP/1.1 {Reply.Status} X{vbCrLf}Content-Type: application/json; charset=utf-8{vbCrLf}Content-Length: {ReplyBytes.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}"
                Await Stream.WriteAsync(Encoding.ASCII.GetBytes(ReplyHead).Concat(ReplyBytes).ToArray())
                Await Stream.FlushAsync()
            Catch
                ' A client that gives up is no concern of the server.
            End Try
        End Using
    End Function

    ''' <summary>A certificate for 127.0.0.1, trusted through the (test home's) user root store.</summary>
    Public Shared ReadOnly Property LoopbackCertificate As X509Certificate2
        Get
            ' Locking on the type makes concurrent tests create and register one certificate only.
            SyncLock GetType(LocalServer)
                If CachedCertificate Is Nothing Then
                    Using Key = RSA.Create(2048)
                        ' A new GUID gives each run a distinct subject that still starts with the
                        ' prefix used for cleanup below.
                        Dim Request As New CertificateRequest("CN=DSHL test " & Guid.NewGuid().ToString("N"), Key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                        Dim San As New SubjectAlternativeNameBuilder()
                        ' The address entry lets name checks pass for connections made to the
                        ' loopback address.
                        San.AddIpAddress(IPAddress.Loopback)
                        Request.CertificateExtensions.Add(San.Build())
                        ' Valid from one day back to one day ahead, so small clock differences do
                        ' not matter.
                        Using Made = Request.CreateSelfSigned(Date.UtcNow.AddDays(-1), Date.UtcNow.AddDays(1))
                            ' Going through PKCS#12 gives a separate certificate object that keeps
                            ' its private key after Made and Key are disposed. SslStream needs
                            ' that key to act as a server.
                            CachedCertificate = X509CertificateLoader.LoadPkcs12(Made.Export(X509ContentType.Pkcs12), Nothing)
                        End Using
                    End Using
                    Using Store As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
                        Store.Open(OpenFlags.ReadWrite)
                        ' Certificates of earlier runs go, so the store stays small.
                        For Each Old In Store.Certificates.Cast(Of X509Certificate2)().Where(Function(c) c.Subject.StartsWith("CN=DSHL test ")).ToList()
                            Store.Remove(Old)
                        Next
                        ' Only the public part, exported as Cert, is added to the store.
                        Store.Add(X509CertificateLoader.LoadCertificate(CachedCertificate.Export(X509ContentType.Cert)))
                    End Using
                End If
                Return CachedCertificate
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Shared by every LocalServer in the process and created on first use.
    ''' </summary>
    Private Shared CachedCertificate As X509Certificate2

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener ends the accept loop; connections already being served finish on
        ' their own.
        Listener.Stop()
    End Sub
End Class

''' <summary>Jobs that fetch over the network, each against a local server the setting points at.</summary>
<Collection("Settings")>
Public Class NetworkJobTests

    Private Shared Function Release(Version As String, Base As String, Optional Notes As String = "说明") As String
        Return (New JObject From {{"tag_name", "v" & Version}, {"body", Notes}, {"assets", New JArray(New JObject From {
            {"name", "DSHL-update.zip"}, {"browser_download_url", Base & "/DSHL-update.zip"}, {"digest", "sha256:" & New String("a"c, 64)}, {"size", 10}})}}).ToString()
    End Function

    ''' <summary>
    ''' The feed is served over TLS from a loopback server. The notes of the running version must
    ''' come back, and any other version must give an empty string.
    ''' </summary>
    <Fact>
    Public Sub LauncherNotesComeFromTheUpdateFeed()
        Dim Current = GetType(ModLauncherUpdate).Assembly.GetName().Version
        Dim Feed As String = Nothing
        ' Only the feed path answers, and anything else gets 404. Feed is read when each request
        ' arrives, so changing it between calls changes the next answer.
        Using Server As New LocalServer(Function(Target, Body) If(Target = "GET /dshl/latest.json", (200, Feed), (404, "{}")), LocalServer.LoopbackCertificate)
            Dim Base = $"https://127.0.0.1:{Server.Port}/dshl"
            ' The setting ends in "/", and the checked request path shows that no doubled slash is
            ' produced.
            Settings.Set("LauncherUpdateRepository", Base & "/")

            ' The notes of the running version are offered; those of another version are not.
            Feed = Release(Current.ToString(), Base, "本版说明")
            Assert.Equal("本版说明", ModLauncherUpdate.FetchLauncherNotesForCurrent())
            ' One revision newer and the older 0.9 must both give no notes, so only an exact
            ' version match counts.
            For Each Other In {New Version(Current.Major, Current.Minor, Current.Build, Current.Revision + 1), New Version(0, 9)}
                Feed = Release(Other.ToString(), Base)
                Assert.Equal("", ModLauncherUpdate.FetchLauncherNotesForCurrent())
            Next
            ' One request per fetch: three fetches make three requests, all to the feed path.
            Assert.Equal(3, Server.Requests.Count)
            Assert.All(Server.Requests, Sub(r) Assert.StartsWith("GET /dshl/latest.json ", r))
        End Using
    End Sub

    ''' <summary>
    ''' Checks the update source rules, release parsing, and the checks made while preparing an
    ''' update package.
    ''' </summary>
    <Fact>
    Public Sub LauncherUpdateRefusesBadSourcesReleasesAndPackages()
        ' A blank source falls back to the default base, and a plain http source is refused.
        Assert.Equal(ModLauncherUpdate.DefaultUpdateBase, ModLauncherUpdate.NormalizeUpdateBase(" "))
        Assert.ThrowsAny(Of Exception)(Function() ModLauncherUpdate.NormalizeUpdateBase("http://127.0.0.1:1/dshl"))
        ' Missing version parts count as zero, so 1.2 equals 1.2.0.0.
        Assert.Equal(0, ModLauncherUpdate.CompareLauncherVersions(New Version(1, 2), New Version(1, 2, 0, 0)))

        Dim Base = "https://127.0.0.1:1/dshl"
        Dim Parse = Function(Text As String) ModLauncherUpdate.ParseLauncherRelease(JObject.Parse(Text), Base)
        Dim Good = JObject.Parse(Release("2.0.0.0", Base))
        ' The parsed hash is the digest's hex after the sha256: prefix, so its first character is
        ' 'a'.
        Assert.Equal("a"c, Parse(Good.ToString()).Hash(0))
        ' A prerelease, and a tag that is not v plus a version, give Nothing instead of throwing.
        Assert.Null(Parse((New JObject(Good.Properties()) From {{"prerelease", True}}).ToString()))
        Assert.Null(Parse(Good.ToString().Replace("v2.0.0.0", "latest")))
        ' An asset URL outside Base, with another port and path, throws, and so does a digest that
        ' is not sha256.
        Assert.ThrowsAny(Of Exception)(Function() Parse(Release("2.0.0.0", "https://127.0.0.1:2/other")))
        Assert.ThrowsAny(Of Exception)(Function() Parse(Good.ToString().Replace("sha256:", "md5:")))
        ' An http source makes the notes fetch fail quietly.
        Settings.Set("LauncherUpdateRepository", "http://127.0.0.1:1/dshl")
        Assert.Equal("", ModLauncherUpdate.FetchLauncherNotesForCurrent())

        ' The package, in the build's layout: hash first, then only root-level entries the list allows, then the dll's identity.
        Dim Folder = TestEnv.NewFolder()
        ' The folder the tested assembly was loaded from, where the built launcher files sit.
        Dim Built = Path.GetDirectoryName(GetType(ModLauncherUpdate).Assembly.Location)
        ' Makes a zip with the given entry names, each filled from the matching built file. When
        ' that file is missing, the tested assembly is used as the content.
        Dim MakeZip = Function(Name As String, Entries As String()) As String
                          Dim ZipPath = Path.Combine(Folder, Name)
                          Using Zip = ZipFile.Open(ZipPath, ZipArchiveMode.Create)
                              For Each Entry In Entries
                                  ' The app host is built for this machine, so here it has no ".exe".
                                  Dim Source = Path.Combine(Built, If(Entry.EndsWith(".exe"), Path.GetFileNameWithoutExtension(Entry), Path.GetFileName(Entry)))
                                  Zip.CreateEntryFromFile(If(File.Exists(Source), Source, GetType(ModLauncherUpdate).Assembly.Location), Entry)
                              Next
                          End Using
                          Return ZipPath
                      End Function
        ' Four root-level files: app host, dll, runtimeconfig and deps.
        Dim Layout = {"PCL-Deepseek-Harness-Launcher.exe", "PCL-Deepseek-Harness-Launcher.dll", "PCL-Deepseek-Harness-Launcher.runtimeconfig.json", "PCL-Deepseek-Harness-Launcher.deps.json"}
        Dim Ok = MakeZip("ok.zip", Layout)
        ' The hash is passed upper-cased, so the check must ignore case. The expected version is
        ' the running assembly's, which matches the dll packed inside.
        Dim Files = ModLauncherUpdate.PrepareLauncherPackage(Ok, Path.Combine(Folder, "s1"), ModLauncherUpdate.UpdateFileHash(Ok).ToUpperInvariant(), GetType(ModLauncherUpdate).Assembly.GetName().Version)
        ' The returned list names the files in the order of the layout.
        Assert.Equal(Layout, Files.Select(Function(f) CStr(f("name"))))
        ' A hash that does not match the zip is reported as a hash failure, although version 1.0
        ' would not match either.
        Assert.Contains("更新包校验失败", Assert.ThrowsAny(Of Exception)(Function() ModLauncherUpdate.PrepareLauncherPackage(Ok, Path.Combine(Folder, "s2"), New String("0"c, 64), New Version(1, 0))).Message)
        ' With the correct hash but an expected version of 9.9, which the dll does not have, the
        ' identity or version message is given.
        Assert.Contains("身份或版本", Assert.ThrowsAny(Of Exception)(Function() ModLauncherUpdate.PrepareLauncherPackage(Ok, Path.Combine(Folder, "s3"), ModLauncherUpdate.UpdateFileHash(Ok), New Version(9, 9))).Message)
        ' An entry in a subfolder and a root-level file not on the allowed list are each refused.
        For Each Bad In {"sub/a.dll", "readme.txt"}
            ' Random zip and staging names keep each case apart.
            Dim BadZip = MakeZip(Guid.NewGuid().ToString("N") & ".zip", Layout.Append(Bad).ToArray())
            Assert.Contains("更新包包含", Assert.ThrowsAny(Of Exception)(Function() ModLauncherUpdate.PrepareLauncherPackage(BadZip, Path.Combine(Folder, Guid.NewGuid().ToString("N")), ModLauncherUpdate.UpdateFileHash(BadZip), GetType(ModLauncherUpdate).Assembly.GetName().Version)).Message)
        Next
    End Sub

    ''' <summary>Points the GitHub accelerator at the server, so every GitHub API request goes to 127.0.0.1 first.</summary>
    Private Shared Sub UseAccelerator(Server As LocalServer)
        Settings.Set("HarnessGithubAccel", "3")
        Settings.Set("HarnessGithubAccelCustom", $"http://127.0.0.1:{Server.Port}")
        ' A remembered direct failure would put api.github.com first; this process must not call it.
        GetType(ModLauncherUpdate).Assembly.GetType("DSHL.ModPluginExperience").GetField("GitHubPreferProxy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
    End Sub

    ''' <summary>
    ''' Makes Count repositories named r&lt;Page&gt;-&lt;i&gt; under owner o, with stars 0 to Count
    ''' - 1; for example, Repos(2, 2) gives o/r2-0 and o/r2-1.
    ''' </summary>
    Private Shared Function Repos(Page As Integer, Count As Integer) As JArray
        Return New JArray(Enumerable.Range(0, Count).Select(Function(i) New JObject From {{"full_name", $"o/r{Page}-{i}"}, {"name", $"r{Page}-{i}"}, {"stargazers_count", i}}))
    End Function

    ''' <summary>
    ''' Two pages of 40 and 5, with one repository repeated across them, must give 44 distinct
    ''' results, stop at page 2 and mark the search exhausted.
    ''' </summary>
    <Fact>
    Public Sub PluginSearchPagesThroughTheAccelerator()
        Using Server As New LocalServer(
            Function(Target, Body)
                ' Page 1 gets 40 items out of a total of 45, and any other page gets the 5-item
                ' page.
                If Target.Contains("page=1") Then Return (200, (New JObject From {{"total_count", 45}, {"items", Repos(1, 40)}}).ToString())
                Dim Second = Repos(2, 5)
                Second(0)("full_name") = "O/R1-0" ' the same repository again, other case
                Return (200, (New JObject From {{"total_count", 45}, {"items", Second}}).ToString())
            End Function)
            UseAccelerator(Server)
            ' Asks for 80 results, more than the 45 total, so the loader must stop because the
            ' pages ran out.
            Dim Request As New ModPluginCommunity.PluginSearchRequest(New ModPluginCommunity.PluginSearchResult) With {.SearchText = "mcp", .TargetResultCount = 80}
            ModPluginCommunity.GetSearchLoader(Function() Request).WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30))
            ' 40 + 5 - 1 = 44, because a full name differing only in case counts as the same
            ' repository.
            Assert.Equal(44, Request.Storage.Results.Count)
            Assert.Equal(2, Request.Storage.FetchedPage)
            Assert.True(Request.Storage.Exhausted)
            ' Every request uses per_page=40, with the topic filter and the text joined into q,
            ' through the accelerator prefix.
            Assert.All(Server.Requests, Sub(r) Assert.StartsWith("GET /https://api.github.com/search/repositories?q=topic%3Adsh-plugin%20mcp&sort=stars&order=desc&per_page=40&page=", r))
        End Using
    End Sub

    ''' <summary>
    ''' One server answers page 1 with a fixed list and everything else with Answer, which each case
    ''' sets before it runs.
    ''' </summary>
    <Fact>
    Public Sub PluginSearchKeepsLoadedResultsAndReportsFailures()
        Dim Answer As String = Nothing
        Using Server As New LocalServer(Function(Target, Body) If(Target.Contains("page=1"), (200, (New JObject From {{"total_count", 5000}, {"items", Repos(1, 40)}}).ToString()), (200, Answer)))
            UseAccelerator(Server)
            ' An owner/repo text asks for that repository only.
            Answer = (New JObject From {{"full_name", "a/b"}, {"default_branch", ""}}).ToString()
            ' The full GitHub URL form is also taken as an owner/repo text.
            Dim Direct As New ModPluginCommunity.PluginSearchRequest(New ModPluginCommunity.PluginSearchResult) With {.SearchText = "https://github.com/a/b"}
            ModPluginCommunity.GetSearchLoader(Function() Direct).WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30))
            ' An empty default_branch is reported as main.
            Assert.Equal("main", Direct.Storage.Results.Single().DefaultBranch)
            Assert.Contains(Server.Requests, Function(r) r.StartsWith("GET /https://api.github.com/repos/a/b "))

            ' A broken second page keeps the first page and says so.
            Answer = "{}"
            ' With no text and 80 wanted, page 1 gives 40 out of 5000, so a second page is
            ' fetched, and its "{}" answer fails.
            Dim Paged As New ModPluginCommunity.PluginSearchRequest(New ModPluginCommunity.PluginSearchResult) With {.TargetResultCount = 80}
            ModPluginCommunity.GetSearchLoader(Function() Paged).WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30))
            ' The first 40 stay in the results, and the failure is set in ErrorMessage instead of
            ' being thrown.
            Assert.Equal(40, Paged.Storage.Results.Count)
            Assert.StartsWith("获取更多插件失败", Paged.Storage.ErrorMessage)

            ' More than 1000 results is told; a broken first answer fails the loader.
            Dim Big As New ModPluginCommunity.PluginSearchRequest(New ModPluginCommunity.PluginSearchResult)
            ' The default request with a total of 5000 reports a message naming 1000.
            ModPluginCommunity.GetSearchLoader(Function() Big).WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30))
            Assert.Contains("1000", Big.Storage.ErrorMessage)
            Dim Broken As New ModPluginCommunity.PluginSearchRequest(New ModPluginCommunity.PluginSearchResult) With {.SearchText = "x/y"}
            ' Answer changes after Broken is made but before it runs, so the repository call gets
            ' an array where an object is expected.
            Answer = "[]"
            ' This failure comes out of WaitForExit as an exception carrying the load-failed
            ' message.
            Dim Failed = Assert.ThrowsAny(Of Exception)(Sub() ModPluginCommunity.GetSearchLoader(Function() Broken).WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30)))
            Assert.StartsWith("插件列表加载失败", Failed.Message)
        End Using
    End Sub

    ''' <summary>
    ''' The release list keeps only tagged entries, in the order given, and takes the prerelease
    ''' flag and name. When a new answer has no tags, it keeps the old list.
    ''' </summary>
    <Fact>
    Public Sub HarnessReleaseListThroughTheAccelerator()
        Dim Answer As JArray = Nothing
        ' Answers every request with the current Answer, whatever the path.
        Using Server As New LocalServer(Function(Target, Body) (200, Answer.ToString()))
            UseAccelerator(Server)
            Answer = New JArray(New JObject From {{"tag_name", "v2.0.0"}, {"prerelease", True}, {"published_at", "2025-01-02T00:00:00Z"}},
                                New JObject From {{"name", "no tag"}},
                                New JObject From {{"tag_name", "v1.0.0"}, {"name", "One"}})
            ModPluginCommunity.HarnessReleaseLoader.WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30))
            ' The untagged middle entry is dropped.
            Assert.Equal({"v2.0.0", "v1.0.0"}, ModPluginCommunity.HarnessReleaseList.Select(Function(r) r.TagName))
            Assert.True(ModPluginCommunity.HarnessReleaseList(0).IsPrerelease)
            Assert.Equal("One", ModPluginCommunity.HarnessReleaseList(1).Title)
            ' Exactly one request so far, for up to 50 releases of the harness repository, through
            ' the prefix.
            Assert.StartsWith($"GET /https://api.github.com/repos/{ModPluginCommunity.HARNESS_REPO}/releases?per_page=50 ", Server.Requests.Single())

            ' A list without any tagged release fails and keeps the last good list.
            Answer = New JArray(New JObject From {{"name", "no tag"}})
            Assert.ThrowsAny(Of Exception)(Sub() ModPluginCommunity.HarnessReleaseLoader.WaitForExit(Nothing, Nothing, True, TimeSpan.FromSeconds(30)))
            Assert.Equal(2, ModPluginCommunity.HarnessReleaseList.Count)
        End Using
    End Sub

    ''' <summary>
    ''' URL rules with no server: which sources and mirrors are listed, in what order, for each
    ''' accelerator setting.
    ''' </summary>
    <Fact>
    Public Sub GitHubAcceleratorRules()
        Settings.Set("HarnessGithubAccel", "3")
        ' Spaces around the custom prefix are trimmed before use.
        Settings.Set("HarnessGithubAccelCustom", " http://127.0.0.1:1 ")
        ' API mirrors list the prefixed URL first and the direct URL after it.
        Assert.Equal({"http://127.0.0.1:1/https://api.github.com/x", "https://api.github.com/x"}, ModPluginCommunity.GitHubApiMirrors("/x"))
        ' A URL that is not on GitHub is returned alone, with no prefix.
        Assert.Equal({"http://127.0.0.1:2/a"}, ModPluginCommunity.GitHubAccelSources("http://127.0.0.1:2/a"))
        Settings.Set("HarnessGithubAccelCustom", "")
        Assert.Equal("", ModPluginCommunity.GitHubAccelPrefix())
        Settings.Set("HarnessGithubAccel", "0")
        ' With setting "0", a GitHub URL gives the direct form first and then a proxy form.
        Assert.Equal({"https://github.com/a", "https://gh-proxy.com/https://github.com/a"}, ModPluginCommunity.GitHubAccelSources("https://github.com/a"))
        ' The host must be github.com itself; a longer host that begins with it does not count.
        Assert.False(ModPluginCommunity.IsGitHubUrl("https://github.com.evil/a"))
    End Sub

    ''' <summary>
    ''' The chat request goes to the configured base with the key as a bearer token and the model
    ''' and history in the body. Tool definitions are sent only when asked for.
    ''' </summary>
    <Fact>
    Public Sub AssistantAsksTheConfiguredUpstream()
        Dim Answer As (Integer, String) = Nothing
        ' Only a POST to the chat path under the configured base gets Answer, so the setting's
        ' trailing slash must not be doubled.
        Using Server As New LocalServer(Function(Target, Body) If(Target = "POST /v1/chat/completions", Answer, (404, "{}")))
            Settings.Set("AssistantApiUrl", $"http://127.0.0.1:{Server.Port}/v1/")
            Settings.Set("AssistantApiKey", "sk-test-key")
            Settings.Set("AssistantModel", "m1")
            Dim History As New List(Of JObject) From {New JObject From {{"role", "user"}, {"content", "hi"}}}

            Answer = (200, "{""choices"":[{""message"":{""role"":""assistant"",""content"":""你好""}}]}")
            ' True asks for tools; the returned object is the first choice's message.
            Assert.Equal("你好", CStr(ModAssistant.RequestAssistantMessage(History, True)("content")))
            Dim Sent = Server.Requests.Single()
            Assert.Contains("Authorization: Bearer sk-test-key", Sent)
            ' The body starts after the blank line that ends the headers.
            Dim Payload = JObject.Parse(Sent.Substring(Sent.IndexOf(vbCrLf & vbCrLf) + 4))
            Assert.Equal("m1", CStr(Payload("model")))
            Assert.Equal("hi", CStr(Payload.SelectToken("messages[0].content")))
            Assert.Contains(CType(Payload("tools"), JArray), Function(t) CStr(t.SelectToken("function.name")) = "plugin_search")

            ' Without tools no tools are sent; empty or shapeless answers and HTTP errors throw.
            Answer = (200, "{""choices"":[]}")
            ' An empty choices list throws with the empty-answer message.
            Assert.Contains("为空", Assert.ThrowsAny(Of Exception)(Function() ModAssistant.RequestAssistantMessage(History, False)).Message)
            ' With False, the request carries no tools key at all.
            Assert.Null(JObject.Parse(Server.Requests.Last().Split(vbCrLf & vbCrLf)(1))("tools"))
            Answer = (200, "{""choices"":[{""text"":""x""}]}")
            ' A choice without a message object throws with the format message.
            Assert.Contains("格式异常", Assert.ThrowsAny(Of Exception)(Function() ModAssistant.RequestAssistantMessage(History, False)).Message)
            Answer = (401, "{""error"":""bad key""}")
            ' A non-success status comes out as HttpRequestException carrying that status, here
            ' 401.
            Assert.Equal(HttpStatusCode.Unauthorized, Assert.Throws(Of HttpRequestException)(Function() ModAssistant.RequestAssistantMessage(History, False)).StatusCode)
        End Using
    End Sub
End Class
