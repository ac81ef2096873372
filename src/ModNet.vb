Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports MeloongCore

''' <summary>网络请求与文件下载。所有请求使用 ModProxy 给出的代理。</summary>
Public Module ModNet

#Region "HttpClient"

    Public NotInheritable Class NetManager
        Private Sub New()
        End Sub
        ''' <summary>本次运行已下载的字节数（含外部包管理器的下载）。用 Interlocked 修改。</summary>
        Public Shared DownloadDone As Long = 0
    End Class

    Private ReadOnly ClientLock As New Object
    Private Client As HttpClient = Nothing
    Private ClientProxy As String = Nothing

    ''' <summary>按当前代理取得共用的 HttpClient；代理改变时换一个新的。超时由每个请求自己控制。</summary>
    Private Function GetClient() As HttpClient
        ' The proxy is resolved before the lock is taken; the lock guards only the
        ' check-and-replace of the cached client and its proxy string.
        Dim Proxy = ModProxy.ResolveNetProxyAddress()
        SyncLock ClientLock
            ' A new client is built on the first call and whenever the resolved proxy string
            ' differs from the one the cached client was built with; an empty string means no
            ' proxy.
            If Client Is Nothing OrElse ClientProxy <> Proxy Then
                Dim Handler As New SocketsHttpHandler With {
                    .AutomaticDecompression = DecompressionMethods.All,
                    .UseProxy = Proxy <> "",
                    .Proxy = If(Proxy = "", Nothing, New WebProxy(Proxy, True))}
                ' The client-wide timeout is disabled because Send imposes each request's own
                ' limit through a cancellation token.
                Client = New HttpClient(Handler) With {.Timeout = Timeout.InfiniteTimeSpan}
                Client.DefaultRequestHeaders.UserAgent.ParseAdd("DSHL/" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())
                ClientProxy = Proxy
            End If
            Return Client
        End SyncLock
    End Function

    ''' <summary>发送请求并返回响应；超时抛出 TimeoutException，Token 取消时抛出 OperationCanceledException。</summary>
    Private Function Send(Request As HttpRequestMessage, TimeoutMs As Integer, Token As CancellationToken, Completion As HttpCompletionOption) As HttpResponseMessage
        Using TimeoutSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
            If TimeoutMs > 0 Then TimeoutSource.CancelAfter(TimeoutMs)
            Try
                Return GetClient().SendAsync(Request, Completion, TimeoutSource.Token).GetAwaiter().GetResult()
            Catch ex As OperationCanceledException When Not Token.IsCancellationRequested
                Throw New TimeoutException($"连接超时（{TimeoutMs / 1000} 秒）：{Request.RequestUri}", ex)
            End Try
        End Using
    End Function

#End Region

#Region "请求"

    ''' <summary>
    ''' 发送一个 HTTP 请求并返回响应文本。
    ''' Method 为 Nothing 时为 GET；Body 不为 Nothing 时以 ContentType 发送；Headers 每行为 {名称, 值}。
    ''' MakeLog 为 True 时记录请求日志；ResponseEncoding 为 Nothing 时按响应声明的编码（默认 UTF-8）读取；
    ''' NoProxy 为 True 时不使用代理；EnsureSuccess 为 True 时，响应不是 2xx 即抛出异常（含响应内容）。
    ''' </summary>
    Public Function NetRequestByClient(Url As String, Optional Method As HttpMethod = Nothing, Optional Body As String = Nothing,
                                       Optional ContentType As String = Nothing, Optional Accept As String = "*/*", Optional TimeoutMs As Integer = 30000,
                                       Optional Headers As String(,) = Nothing, Optional MakeLog As Boolean = False, Optional ResponseEncoding As Encoding = Nothing,
                                       Optional NoProxy As Boolean = False, Optional EnsureSuccess As Boolean = True) As String
        Using Request As New HttpRequestMessage(If(Method, HttpMethod.Get), Url)
            ' Headers are added without validation, so values the typed header parsers would
            ' reject are still sent as given.
            If Not String.IsNullOrEmpty(Accept) Then Request.Headers.TryAddWithoutValidation("Accept", Accept)
            If Headers IsNot Nothing Then
                For i = 0 To Headers.GetLength(0) - 1
                    Request.Headers.TryAddWithoutValidation(Headers(i, 0), Headers(i, 1))
                Next
            End If
            If Body IsNot Nothing Then
                ' The body is encoded as UTF-8 without a byte order mark; a given ContentType
                ' replaces the StringContent default, and Parse throws on a malformed value.
                Request.Content = New StringContent(Body, New UTF8Encoding(False))
                If Not String.IsNullOrEmpty(ContentType) Then Request.Content.Headers.ContentType = System.Net.Http.Headers.MediaTypeHeaderValue.Parse(ContentType)
            End If
            If MakeLog Then Logger.Info($"[Net] {Request.Method} {Url}")
            Using Response = If(NoProxy, SendWithoutProxy(Request, TimeoutMs), Send(Request, TimeoutMs, CancellationToken.None, HttpCompletionOption.ResponseContentRead))
                ' The whole body is read before the status check so that the error message can
                ' quote it.
                Dim Bytes = Response.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                Dim Text = DecodeText(Bytes, Response, ResponseEncoding)
                If MakeLog Then Logger.Info($"[Net] {Url} 返回 {CInt(Response.StatusCode)}，{Bytes.Length} 字节")
                If EnsureSuccess AndAlso Not Response.IsSuccessStatusCode Then
                    Throw New HttpRequestException($"服务器返回 {CInt(Response.StatusCode)} {Response.ReasonPhrase}：{If(Text.Length > 500, Text.Substring(0, 500) & "…", Text)}", Nothing, Response.StatusCode)
                End If
                Return Text
            End Using
        End Using
    End Function

    Private Function SendWithoutProxy(Request As HttpRequestMessage, TimeoutMs As Integer) As HttpResponseMessage
        ' A separate client is built for each call, so the shared proxied client is never
        ' reconfigured; it is disposed when the request finishes.
        Using Direct As New HttpClient(New SocketsHttpHandler With {.UseProxy = False, .AutomaticDecompression = DecompressionMethods.All}) With {.Timeout = Timeout.InfiniteTimeSpan}
            Using TimeoutSource As New CancellationTokenSource(If(TimeoutMs > 0, TimeoutMs, Timeout.Infinite))
                Try
                    Return Direct.SendAsync(Request, HttpCompletionOption.ResponseContentRead, TimeoutSource.Token).GetAwaiter().GetResult()
                Catch ex As OperationCanceledException
                    Throw New TimeoutException($"连接超时（{TimeoutMs / 1000} 秒）：{Request.RequestUri}", ex)
                End Try
            End Using
        End Using
    End Function

    Private Function DecodeText(Bytes As Byte(), Response As HttpResponseMessage, ResponseEncoding As Encoding) As String
        Dim TextEncoding = ResponseEncoding
        If TextEncoding Is Nothing Then
            Try
                ' Surrounding quotes, as in charset="utf-8", are stripped before the name is
                ' looked up.
                Dim Charset = Response.Content.Headers.ContentType?.CharSet?.Trim(""""c)
                If Not String.IsNullOrEmpty(Charset) Then TextEncoding = Encoding.GetEncoding(Charset)
            Catch
                ' An unknown charset falls back to UTF-8.
            End Try
        End If
        Dim Text = If(TextEncoding, Encoding.UTF8).GetString(Bytes)
        ' GetString keeps a leading byte order mark as U+FEFF, so it is trimmed here to keep JSON
        ' parsing and string comparisons from tripping on it.
        Return Text.TrimStart(ChrW(&HFEFF))
    End Function

    ''' <summary>与 NetRequestByClient 相同，失败时共尝试 RetryCount 次（默认 3 次），每次超时 30 秒。</summary>
    Public Function NetRequestByClientRetry(Url As String, Optional Method As HttpMethod = Nothing, Optional Body As String = Nothing,
                                            Optional ContentType As String = Nothing, Optional RetryCount As Integer? = Nothing, Optional Accept As String = "*/*",
                                            Optional Headers As String(,) = Nothing, Optional MakeLog As Boolean = False, Optional ResponseEncoding As Encoding = Nothing,
                                            Optional NoProxy As Boolean = False) As String
        ' A RetryCount of zero or less still yields one attempt.
        Dim Count = Math.Max(1, If(RetryCount, 3))
        ' All but the last attempt run in the loop, where each failure is logged and followed by a
        ' pause that grows by 500 ms per attempt; the last attempt runs outside, so its exception
        ' reaches the caller. With the default of 3, that is two caught attempts and one final
        ' one.
        For Attempt = 1 To Count - 1
            Try
                ' The per-attempt timeout is fixed at 30 seconds and EnsureSuccess is forced on,
                ' so a non-2xx status also triggers a retry.
                Return NetRequestByClient(Url, Method, Body, ContentType, Accept, 30000, Headers, MakeLog, ResponseEncoding, NoProxy, True)
            Catch ex As Exception
                Logger.Warn(ex, $"[Net] 第 {Attempt} 次请求失败，将重试：{Url}", LogBehavior.None)
                Thread.Sleep(500 * Attempt)
            End Try
        Next
        Return NetRequestByClient(Url, Method, Body, ContentType, Accept, 30000, Headers, MakeLog, ResponseEncoding, NoProxy, True)
    End Function

    ''' <summary>
    ''' 依次尝试各个地址，返回第一个成功的响应文本；全部失败时抛出异常，列出每个地址的错误。
    ''' IsJson 为 True 时请求 JSON；RequireJson 为 True 时响应必须能解析为 JSON，否则视为该地址失败。
    ''' </summary>
    Public Function NetRequestByLoader(Urls As IEnumerable(Of String), TimeoutMs As Integer, Optional IsJson As Boolean = False, Optional RequireJson As Boolean = False) As String
        Dim Errors As New List(Of Exception)
        For Each Url In Urls
            Try
                Dim Text = NetRequestByClient(Url, Nothing, Nothing, Nothing, If(IsJson, "application/json", "*/*"), TimeoutMs)
                ' The parse result is discarded; it only makes a non-JSON body throw, so the next
                ' address is tried.
                If RequireJson Then Newtonsoft.Json.Linq.JToken.Parse(Text)
                Return Text
            Catch ex As Exception
                Logger.Warn(ex, $"[Net] 请求失败：{Url}", LogBehavior.None)
                ' Each error is wrapped with its address as a prefix, so the final message says
                ' which address failed and how.
                Errors.Add(New Exception($"{Url}：{ex.Message}", ex))
            End Try
        Next
        ' An empty address list reaches here with no errors.
        If Errors.Count = 0 Then Throw New ArgumentException("没有可用的下载地址")
        ' With a single failure, its wrapped error is thrown on its own instead of an
        ' AggregateException.
        If Errors.Count = 1 Then Throw Errors(0)
        Throw New AggregateException("所有地址均请求失败：" & vbCrLf & String.Join(vbCrLf, Errors.Select(Function(e) e.Message)), Errors)
    End Function
    Public Function NetRequestByLoader(Url As String, TimeoutMs As Integer, Optional IsJson As Boolean = False, Optional RequireJson As Boolean = False) As String
        Return NetRequestByLoader({Url}, TimeoutMs, IsJson, RequireJson)
    End Function

#End Region

#Region "下载"

    ''' <summary>下载文件的校验条件。</summary>
    Public Class FileChecker
        ''' <summary>文件的 SHA-256（十六进制，不区分大小写）；为空时不校验。</summary>
        Public Property Hash As String

        ''' <summary>校验文件，通过时返回 Nothing，否则返回原因。</summary>
        Public Function Check(FilePath As String) As String
            ' A missing file fails even when no hash is set.
            If Not File.Exists(FilePath) Then Return "文件不存在"
            If String.IsNullOrWhiteSpace(Hash) Then Return Nothing
            Dim Actual As String
            Using Stream = File.OpenRead(FilePath)
                ' ToHexString yields uppercase hex, hence the case-insensitive comparison against
                ' the trimmed expected value.
                Actual = Convert.ToHexString(SHA256.HashData(Stream))
            End Using
            If Not Actual.Equals(Hash.Trim(), StringComparison.OrdinalIgnoreCase) Then Return $"SHA-256 不符（应为 {Hash.Trim().ToLowerInvariant()}，实际为 {Actual.ToLowerInvariant()}）"
            Return Nothing
        End Function
    End Class

    ''' <summary>一个要下载的文件：依次尝试各个地址，下载到 LocalPath。</summary>
    Public Class NetFile
        Public ReadOnly Urls As List(Of String)
        Public ReadOnly LocalPath As String
        Public ReadOnly Checker As FileChecker
        ''' <summary>为 True 时，若本地已有通过校验的文件，则直接使用而不再下载。</summary>
        Public ReadOnly CanReuse As Boolean

        Public Sub New(Urls As IEnumerable(Of String), LocalPath As String, Optional Checker As FileChecker = Nothing, Optional CanReuse As Boolean = False)
            Me.Urls = Urls.ToList()
            Me.LocalPath = LocalPath
            Me.Checker = Checker
            Me.CanReuse = CanReuse
        End Sub

        ''' <summary>下载并校验；Progress 收到本文件的进度（0 到 1）。全部地址失败时抛出异常。</summary>
        Friend Sub Download(Token As CancellationToken, Progress As Action(Of Double))
            ' With no checker, the null-conditional yields Nothing, so an existing file alone is
            ' enough for reuse.
            If CanReuse AndAlso File.Exists(LocalPath) AndAlso If(Checker?.Check(LocalPath), Nothing) Is Nothing Then
                Progress(1)
                Return
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(LocalPath)))
            ' Data is written to a sibling .download file and is moved over LocalPath only after
            ' it passes the check, so a partial or rejected download never replaces the target.
            Dim TempPath = LocalPath & ".download"
            Dim Errors As New List(Of String)
            For Each Url In Urls
                Token.ThrowIfCancellationRequested()
                Try
                    DownloadFrom(Url, TempPath, Token, Progress)
                    Dim CheckResult = Checker?.Check(TempPath)
                    If CheckResult IsNot Nothing Then Throw New InvalidDataException($"文件校验失败：{CheckResult}")
                    File.Move(TempPath, LocalPath, True)
                    Progress(1)
                    Return
                Catch ex As OperationCanceledException When Token.IsCancellationRequested
                    Throw
                Catch ex As Exception
                    Logger.Warn(ex, $"[Download] 从 {Url} 下载失败", LogBehavior.None)
                    Errors.Add($"{Url}：{ex.Message}")
                Finally
                    ' This runs after success too, when the move has already removed the temp
                    ' file, and after a failure or cancellation, so no partial file is left
                    ' behind.
                    If File.Exists(TempPath) Then File.Delete(TempPath)
                End Try
            Next
            ' This is reached when every address failed or the list was empty; the message has one
            ' line per address.
            Throw New Exception($"下载 {Path.GetFileName(LocalPath)} 失败：" & vbCrLf & String.Join(vbCrLf, Errors))
        End Sub

        Private Sub DownloadFrom(Url As String, TempPath As String, Token As CancellationToken, Progress As Action(Of Double))
            Using Request As New HttpRequestMessage(HttpMethod.Get, Url)
                ' The timeout covers the response headers; each read of the body has its own.
                Using Response = Send(Request, 30000, Token, HttpCompletionOption.ResponseHeadersRead)
                    ' A non-2xx status throws here and is recorded as this address failing.
                    Response.EnsureSuccessStatusCode()
                    ' A missing Content-Length gives -1, which turns off progress reports until
                    ' Download's final Progress(1).
                    Dim Total = If(Response.Content.Headers.ContentLength, -1L)
                    Using Source = Response.Content.ReadAsStream(Token), Target As New FileStream(TempPath, FileMode.Create, FileAccess.Write, FileShare.None),
                          ReadTimeout = CancellationTokenSource.CreateLinkedTokenSource(Token)
                        Dim Buffer(81919) As Byte
                        Dim Received As Long = 0
                        Do
                            ' A read that stalls for 30 s fails this address.
                            ReadTimeout.CancelAfter(30000)
                            Dim Count = Source.ReadAsync(Buffer, 0, Buffer.Length, ReadTimeout.Token).GetAwaiter().GetResult()
                            If Count = 0 Then Exit Do
                            Target.Write(Buffer, 0, Count)
                            Received += Count
                            ' The global counter grows with each chunk, including chunks from
                            ' attempts that the checker later rejects or that are abandoned for
                            ' another address.
                            Interlocked.Add(NetManager.DownloadDone, Count)
                            ' Progress is capped at 0.99 so that 1 is reported only after the
                            ' check and the move succeed; for example, 50 of 100 bytes reports
                            ' 0.5. A retry from another address starts Received at zero, so the
                            ' value can go back down.
                            If Total > 0 Then Progress(Math.Min(0.99, Received / Total))
                        Loop
                    End Using
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>依次下载一组文件的加载器。任一文件所有地址都失败，或校验不通过，即为失败。</summary>
    Public Class LoaderDownload
        Inherits LoaderBase

        Public ReadOnly Files As List(Of NetFile)

        Public Sub New(Name As String, Files As IEnumerable(Of NetFile))
            Me.Name = Name
            Me.Files = Files.ToList()
        End Sub

        Protected Overrides Sub Run(Input As Object, Token As CancellationToken)
            For i = 0 To Files.Count - 1
                Dim Index = i
                Token.ThrowIfCancellationRequested()
                ProgressDetail = $"正在下载 {Path.GetFileName(Files(i).LocalPath)}（{i + 1}/{Files.Count}）"
                ' Overall progress gives each file an equal share regardless of its size: with 4
                ' files and the second at 0.5, it is (1 + 0.5) / 4 = 0.375.
                Files(i).Download(Token, Sub(FileProgress) Progress = (Index + FileProgress) / Files.Count)
            Next
        End Sub
    End Class

#End Region

End Module
