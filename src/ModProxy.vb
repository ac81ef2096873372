''' <summary>
''' 网络代理：启动器使用系统代理（Windows 的系统代理设置，或 HTTP(S)_PROXY 环境变量），并把它传给子进程。
''' </summary>
Public Module ModProxy

    ''' <summary>用于判断代理的地址：代理通常按协议生效，这里以 https 访问为准。</summary>
    Private ReadOnly ProbeUri As New Uri("https://registry.npmjs.org/")

    ''' <summary>启动器访问网络时使用的代理地址（如 http://127.0.0.1:7890）；不使用代理时为 ""。</summary>
    Public Function ResolveNetProxyAddress() As String
        ' Any failure while reading or querying the system proxy is logged as a warning and
        ' treated as no proxy, so callers only ever get an address or "".
        Try
            Dim Proxy = Net.Http.HttpClient.DefaultProxy
            If Proxy Is Nothing OrElse Proxy.IsBypassed(ProbeUri) Then Return ""
            Dim Address = Proxy.GetProxy(ProbeUri)
            ' GetProxy hands back the destination itself when traffic goes direct, so an answer
            ' equal to the probe address also means no proxy.
            If Address Is Nothing OrElse Address = ProbeUri Then Return ""
            Return Address.GetLeftPart(UriPartial.Authority)
        Catch ex As Exception
            MeloongCore.Logger.Warn(ex, "[Proxy] 读取系统代理失败，不使用代理", MeloongCore.LogBehavior.None)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 把启动器的代理写入子进程的环境变量（已有的不覆盖），本机地址不走代理。
    ''' IsWsl 为 True 时（子进程是 wsl.exe）再通过 WSLENV 把这些变量带进 WSL。
    ''' </summary>
    Public Sub ApplyProxyEnv(StartInfo As ProcessStartInfo, IsWsl As Boolean)
        Dim Address = ResolveNetProxyAddress()
        If Address = "" Then Return
        Dim Values As New Dictionary(Of String, String) From {
            {"HTTP_PROXY", Address}, {"HTTPS_PROXY", Address}, {"http_proxy", Address}, {"https_proxy", Address},
            {"NO_PROXY", "localhost,127.0.0.1,::1"}, {"no_proxy", "localhost,127.0.0.1,::1"}}
        Dim Env = StartInfo.Environment
        Dim Added As New List(Of String)
        For Each Pair In Values
            ' A variable already set to a non-empty value is kept. One that is present but empty
            ' is overwritten. Only the keys actually written go into Added.
            If Env.ContainsKey(Pair.Key) AndAlso Not String.IsNullOrEmpty(Env(Pair.Key)) Then Continue For
            Env(Pair.Key) = Pair.Value
            Added.Add(Pair.Key)
        Next
        If Not IsWsl OrElse Added.Count = 0 Then Return
        ' Windows keeps one case-insensitive variable per name, so only the upper-case names are forwarded.
        Dim Forward = Added.Where(Function(k) k = k.ToUpperInvariant()).Select(Function(k) k & "/u")
        Dim Existing = If(Env.ContainsKey("WSLENV"), Env("WSLENV"), "")
        ' Existing WSLENV entries stay in front. For example, FOO plus two forwarded names gives
        ' FOO:HTTP_PROXY/u:NO_PROXY/u.
        Env("WSLENV") = String.Join(":", If(String.IsNullOrEmpty(Existing), Forward, {Existing}.Concat(Forward)))
    End Sub

End Module
