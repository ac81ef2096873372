' Runs an frp tunnel that exposes the local mobile gateway port on a remote Linux server, either
' by deploying frps over SSH or by running a user-supplied frpc configuration. Deployment pins the
' SSH host key, then checks the server and generates an id and token. It then downloads and
' hash-checks the frp package, uploads it with a generated frps config, and runs an embedded
' install script whose output must hold the server's TLS certificate. Connecting prepares a
' verified local frpc, writes its config and starts it. It then polls the public URL, using the
' gateway's certificate pin, until the tunnel answers, and a timer rechecks health afterwards.
' OperationGate admits one public operation at a time, and Gate guards the client process, timer
' and health fields.
Imports System.IO.Compression
Imports System.Net
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Module ModFrp

    ''' <summary>
    ''' Only the release tag in the download URL comes from this constant; the asset names, runtime
    ''' folder and archive entry path spell the same version out literally.
    ''' </summary>
    Private Const Version As String = "0.71.0"
    ''' <summary>
    ''' Lowercase hex SHA-256 of the Windows zip, compared by DownloadAsset against HashFile output
    ''' in the same format.
    ''' </summary>
    Private Const WindowsDigest As String = "9e5062e3e5cf07e67144a3a4acf175ef6a2486f3605dd6cf288bae34ab39819f"
    ''' <summary>
    ''' Every state file lives here: packages, the runtime, configs, certificates, known-hosts and
    ''' the DPAPI-encrypted deployment and manual records.
    ''' </summary>
    Private ReadOnly FrpRoot As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Frp")
    ''' <summary>
    ''' Guards Client, HealthTimer, Healthy and PublicAddress, which callers and the health timer
    ''' callback both touch.
    ''' </summary>
    Private ReadOnly Gate As New Object
    ''' <summary>
    ''' Callers take it with WaitAsync(0), so a second concurrent operation fails at once instead of
    ''' queuing.
    ''' </summary>
    Private ReadOnly OperationGate As New Threading.SemaphoreSlim(1, 1)
    Private Client As Process
    Private HealthTimer As Threading.Timer
    Private Healthy As Boolean
    Private PublicAddress As String

    ''' <summary>
    ''' Serialized as JSON into deployment.dat. Deployment fills Id, Token, HostKey (known_hosts
    ''' lines) and Certificate (PEM). ServerReady is set only once the certificate has been
    ''' received.
    ''' </summary>
    Public Class FrpOptions
        Public Server As String
        Public PublicHost As String
        Public User As String = "root"
        Public SshPort As Integer = 22
        Public ControlPort As Integer = 7000
        Public PublicPort As Integer = 3091
        Public KeyFile As String
        Public Id As String
        Public Token As String
        Public HostKey As String
        Public Certificate As String
        Public ServerReady As Boolean
    End Class

    Public Class ManualFrpOptions
        Public Configuration As String
        Public Format As String = "toml"
        Public PublicUrl As String
    End Class

    Public Function ValidateManualFrp(Value As ManualFrpOptions, LocalPort As Integer) As String
        If Value Is Nothing OrElse String.IsNullOrWhiteSpace(Value.Configuration) Then Throw New ArgumentException("请填写 frpc 配置。")
        If Value.Configuration.Length > 262144 Then Throw New ArgumentException("frpc 配置不能超过 256 KB。")
        If Not {"toml", "yaml", "json"}.Contains(Value.Format) Then Throw New ArgumentException("请选择 TOML、YAML 或 JSON 格式。")
        Dim Uri As Uri = Nothing
        If Not Uri.TryCreate(Value.PublicUrl, UriKind.Absolute, Uri) OrElse Uri.Scheme <> "https" OrElse
                Uri.UserInfo <> "" OrElse Uri.AbsolutePath <> "/" OrElse Uri.Query <> "" OrElse Uri.Fragment <> "" Then
            Throw New ArgumentException("请填写手机访问的 HTTPS 地址，例如 https://example.com:3091。")
        End If
        If LocalPort < 1 OrElse LocalPort > 65535 Then Throw New ArgumentException("手机连接端口无效。")
        Return Value.Configuration.Replace("${DSHL_MOBILE_PORT}", CStr(LocalPort))
    End Function

    ''' <summary>
    ''' Returns Nothing when no manual setup has been saved; the file can only be decrypted under
    ''' the same Windows user that wrote it.
    ''' </summary>
    Public Function LoadManualFrp() As ManualFrpOptions
        Dim Path As String = IO.Path.Combine(FrpRoot, "manual.dat")
        If Not IO.File.Exists(Path) Then Return Nothing
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of ManualFrpOptions)(Text.Encoding.UTF8.GetString(
            System.Security.Cryptography.ProtectedData.Unprotect(IO.File.ReadAllBytes(Path), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)))
    End Function

    ''' <summary>
    ''' Deploys only when no record exists. A failure partway through leaves a record that
    ''' ConnectFrpCore can finish and that blocks a second deploy.
    ''' </summary>
    Public Async Function DeployFrpAsync(Value As FrpOptions, Progress As Action(Of String)) As Task
        If Not Await OperationGate.WaitAsync(0) Then Throw New InvalidOperationException("已有公网部署任务进行中。")
        Try
            Await Task.Run(
                Sub()
                    ValidateFrpOptions(Value, True)
                    SecureDirectory()
                    ' A saved record means the server may already carry a service for an earlier
                    ' Id, so redeploying is refused.
                    If LoadFrpOptions() IsNot Nothing Then Throw New InvalidOperationException("已有服务器部署记录，请使用重新连接；不要重复部署。")
                    If String.IsNullOrWhiteSpace(Value.HostKey) Then Throw New InvalidOperationException("请先确认 SSH 主机指纹。")
                    ' Writes the host key confirmed through InspectFrpHost; SshArgs enables strict
                    ' checking against only this file, so later SSH calls fail if the server
                    ' presents a different key.
                    IO.File.WriteAllText(IO.Path.Combine(FrpRoot, "known-hosts"), Value.HostKey, New Text.UTF8Encoding(False))
                    Progress.Invoke("检查服务器与权限……")
                    ' Maps the kernel's machine name onto frp's asset naming; any other
                    ' architecture stops here before anything is uploaded.
                    Dim Machine As String = Ssh(Value, "uname -m", Nothing, 60).Trim
                    If Machine = "x86_64" Then
                        Machine = "amd64"
                    ElseIf Machine = "aarch64" Then
                        Machine = "arm64"
                    Else
                        Throw New IO.IOException("仅支持 Linux x64 / ARM64 服务器。")
                    End If
                    ' Requires Linux, systemctl and openssl. For a non-root user, sudo -n fails
                    ' unless sudo works without a password, and RunTool turns that non-zero exit
                    ' into an exception.
                    Ssh(Value, "test $(uname -s) = Linux && command -v systemctl >/dev/null && command -v openssl >/dev/null && " &
                        If(Value.User = "root", "true", "sudo -n true"), Nothing, 60)
                    ' "dshl-" plus 16 hex characters, the exact shape LoadFrpOptions demands when
                    ' the record is read back.
                    Value.Id = "dshl-" & Guid.NewGuid().ToString("N").Substring(0, 16)
                    ' 32 random bytes become 64 lowercase hex characters, again the shape
                    ' LoadFrpOptions checks.
                    Dim token(31) As Byte
                    Using Random = System.Security.Cryptography.RandomNumberGenerator.Create
                        Random.GetBytes(token)
                    End Using
                    Value.Token = BitConverter.ToString(token).Replace("-", "").ToLowerInvariant
                    Progress.Invoke("下载并校验 frp……")
                    ' Expected SHA-256 of the Linux package for the detected architecture. It is
                    ' also passed to the server script.
                    Dim Digest As String = If(Machine = "amd64",
                        "84f27e39f11169f7adcef8e8b70c9329de17747b1f14dad9fb95eef5682ea716",
                        "f3323aadd1b0241a141ddeceaa73cdccedb609a601a1901203ade33cb0c3bf39")
                    Dim Package As String = IO.Path.Combine(FrpRoot, "frp.tar.gz")
                    ' Reuses a cached package when its hash already matches, so reconnects and
                    ' retries do not download again.
                    DownloadAsset($"frp_0.71.0_linux_{Machine}.tar.gz", Digest, Package)
                    Dim Config As String = IO.Path.Combine(FrpRoot, "frps.json")
                    IO.File.WriteAllText(Config, FrpsConfiguration(Value).ToString, New Text.UTF8Encoding(False))
                    ' The stage directory name includes the new Id, and mkdir without -p fails if
                    ' it already exists, so each deploy gets a fresh directory.
                    Dim Stage As String = $".cache/dshl-frp-{Value.Id}"
                    Ssh(Value, $"umask 077; mkdir -p .cache; mkdir {Stage}", Nothing, 60)
                    Upload(Value, Package, Stage)
                    Upload(Value, Config, Stage)
                    Dim Script As String
                    ' The script is piped to sh on the server. Converting CRLF to LF keeps stray
                    ' carriage returns out of the shell commands.
                    Using Stream = GetType(ModFrp).Assembly.GetManifestResourceStream("DSHL.FrpDeploy.sh"), Reader As New IO.StreamReader(Stream)
                        Script = Reader.ReadToEnd.Replace(vbCrLf, vbLf)
                    End Using
                    Progress.Invoke("安装服务器连接服务……")
                    ' Saved before the remote install so that if the script fails, the record
                    ' (ServerReady False) still exists for reconnect or removal.
                    Save(Value)
                    ' The script arrives on stdin and receives stage, id, host, ports,
                    ' architecture and digest as positional arguments; its stdout is expected to
                    ' contain the PEM certificate.
                    Dim Result As String = Ssh(Value, $"{If(Value.User = "root", "", "sudo -n ")}sh -s -- {Stage} {Value.Id} {Value.PublicHost} {Value.ControlPort} {Value.PublicPort} {Machine} {Digest}", Script, 120)
                    ' A missing PEM header aborts the deploy, but the record saved just before is
                    ' kept.
                    If Not Result.Contains("-----BEGIN CERTIFICATE-----") Then Throw New IO.IOException("服务器未返回有效的 TLS 证书。部署记录已保留。")
                    Value.Certificate = Result
                    Value.ServerReady = True
                    Save(Value)
                    Progress.Invoke("服务器已部署，正在连接本机……")
                    ConnectFrpCore(Value)
                    Progress.Invoke("公网连接已建立。")
                End Sub)
        Finally
            OperationGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' CheckKeyFile is False when loading a saved record, since the key file only matters once SSH
    ''' is actually used. An empty KeyFile is allowed, and ssh then uses its default identities.
    ''' </summary>
    Public Sub ValidateFrpOptions(Value As FrpOptions, Optional CheckKeyFile As Boolean = True)
        For Each Host In {Value.Server, Value.PublicHost}
            ' Hosts are limited to letters, digits, dots and hyphens, starting and ending
            ' alphanumerically, so IPv6 literals and anything with shell metacharacters are
            ' rejected.
            If String.IsNullOrWhiteSpace(Host) OrElse Host.Length > 253 OrElse
                    Not Regex.IsMatch(Host, "\A[a-zA-Z0-9](?:[a-zA-Z0-9.-]*[a-zA-Z0-9])?\z") Then
                Throw New ArgumentException("请输入有效的服务器 IPv4 地址或域名。")
            End If
        Next
        If Not Regex.IsMatch(If(Value.User, ""), "\A[a-z_][a-z0-9_-]{0,31}\z") Then Throw New ArgumentException("SSH 用户名格式无效。")
        For Each Port In {Value.SshPort, Value.ControlPort, Value.PublicPort}
            If Port < 1 OrElse Port > 65535 Then Throw New ArgumentException("端口必须在 1 到 65535 之间。")
        Next
        ' frps needs two distinct ports, and neither may collide with SSH on the same server.
        If Value.ControlPort = Value.PublicPort Then Throw New ArgumentException("连接端口与公网端口不能相同。")
        If Value.SshPort = Value.ControlPort OrElse Value.SshPort = Value.PublicPort Then Throw New ArgumentException("frp 端口不能与 SSH 端口相同。")
        If CheckKeyFile AndAlso Not String.IsNullOrWhiteSpace(Value.KeyFile) AndAlso Not IO.File.Exists(Value.KeyFile) Then
            Throw New ArgumentException("找不到 SSH 私钥文件。")
        End If
    End Sub

    ''' <summary>
    ''' Removes inherited permissions and grants full control to the current user and SYSTEM only,
    ''' inherited by files created later; it is called before writing keys, tokens or configs.
    ''' </summary>
    Private Sub SecureDirectory()
        IO.Directory.CreateDirectory(FrpRoot)
        Dim Security As New DirectorySecurity
        Security.SetAccessRuleProtection(True, False)
        Dim Inheritance = InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit
        Security.AddAccessRule(New FileSystemAccessRule(WindowsIdentity.GetCurrent.User, FileSystemRights.FullControl, Inheritance, PropagationFlags.None, AccessControlType.Allow))
        Security.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing), FileSystemRights.FullControl, Inheritance, PropagationFlags.None, AccessControlType.Allow))
        Dim Info As New IO.DirectoryInfo(FrpRoot)
        Info.SetAccessControl(Security)
    End Sub

    ''' <summary>
    ''' Resolves only the Windows built-in OpenSSH client, never one found on PATH.
    ''' </summary>
    Private Function Tool(Name As String) As String
        Dim Path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "System32", "OpenSSH", Name & ".exe")
        If Not IO.File.Exists(Path) Then Throw New IO.FileNotFoundException("请先在 Windows 可选功能中安装 OpenSSH 客户端。")
        Return Path
    End Function

    ''' <summary>
    ''' Returns stdout and throws on timeout or a non-zero exit code. Each argument is quoted
    ''' individually, so values with spaces reach the tool intact.
    ''' </summary>
    Private Function RunTool(File As String, Args As IEnumerable(Of String), Optional Input As String = Nothing, Optional Seconds As Integer = 60) As String
        Dim Info As New ProcessStartInfo(File, String.Join(" ", Args.Select(Function(Arg) ModHarness.QuoteWindowsArgument(Arg)))) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using Process As Process = Process.Start(Info)
            ' Both output streams start draining before input is written, so a child that fills
            ' its pipe buffer cannot deadlock against the write.
            Dim Output = Process.StandardOutput.ReadToEndAsync
            Process.StandardError.ReadToEndAsync()
            If Input IsNot Nothing Then Process.StandardInput.Write(Input)
            Process.StandardInput.Close()
            If Not Process.WaitForExit(Seconds * 1000) Then
                Process.Kill()
                Throw New TimeoutException("服务器操作超时；请检查 SSH 连接和服务器状态。")
            End If
            If Process.ExitCode <> 0 Then _
                Throw New IO.IOException($"服务器操作失败（退出码 {Process.ExitCode}）。请检查 SSH 私钥、服务器权限、端口占用以及 systemd / openssl 是否可用。")
            Return Output.Result
        End Using
    End Function

    ''' <summary>
    ''' Collects the server's ed25519 and RSA host keys, stores them on Value.HostKey for
    ''' DeployFrpAsync, and returns their SHA-256 fingerprints for the user to confirm.
    ''' </summary>
    Public Function InspectFrpHost(Value As FrpOptions) As String
        ValidateFrpOptions(Value, True)
        SecureDirectory()
        Dim Keys = RunTool(Tool("ssh-keyscan"), {"-T", "10", "-p", CStr(Value.SshPort), "-t", "ed25519,rsa", Value.Server}, Nothing, 30).
            Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(Line) Not Line.StartsWith("#")).ToArray
        If Keys.Length = 0 Then Throw New IO.IOException("未能读取 SSH 主机密钥。")
        Value.HostKey = String.Join(vbLf, Keys) & vbLf
        Dim Path As String = IO.Path.Combine(FrpRoot, "candidate-host-key")
        IO.File.WriteAllText(Path, Value.HostKey, New Text.UTF8Encoding(False))
        Return RunTool(Tool("ssh-keygen"), {"-lf", Path, "-E", "sha256"}).Trim
    End Function

    ''' <summary>
    ''' scp takes the port as -P and ssh as -p. BatchMode rules out password prompts, and pointing
    ''' the global known-hosts at NUL makes the pinned file the only trust source.
    ''' </summary>
    Private Function SshArgs(Value As FrpOptions, Scp As Boolean) As List(Of String)
        Dim Args As New List(Of String) From {If(Scp, "-P", "-p"), CStr(Value.SshPort), "-o", "BatchMode=yes", "-o", "ConnectTimeout=10",
            "-o", "StrictHostKeyChecking=yes", "-o", "UserKnownHostsFile=""" & IO.Path.Combine(FrpRoot, "known-hosts") & """",
            "-o", "GlobalKnownHostsFile=NUL"}
        If Not String.IsNullOrWhiteSpace(Value.KeyFile) Then Args.AddRange({"-i", Value.KeyFile, "-o", "IdentitiesOnly=yes"})
        Return Args
    End Function

    Private Function Ssh(Value As FrpOptions, Command As String, Optional Input As String = Nothing, Optional Seconds As Integer = 60) As String
        Dim Args = SshArgs(Value, False)
        ' The remote command is one quoted argument after user@host, so ssh passes it to the
        ' remote shell as a whole.
        Args.Add($"{Value.User}@{Value.Server}") : Args.Add(Command)
        Return RunTool(Tool("ssh"), Args, Input, Seconds)
    End Function

    Private Sub Upload(Value As FrpOptions, File As String, Stage As String)
        Dim Args = SshArgs(Value, True)
        ' The file keeps its local name inside the remote stage directory, which the install
        ' script receives as an argument.
        Args.Add(File) : Args.Add($"{Value.User}@{Value.Server}:{Stage}/{IO.Path.GetFileName(File)}")
        RunTool(Tool("scp"), Args, Nothing, 120)
    End Sub

    ''' <summary>
    ''' Downloads to a ".download" file and moves it over Target only after its hash matches. On a
    ''' mismatch, Target is left unchanged.
    ''' </summary>
    Private Sub DownloadAsset(Name As String, Digest As String, Target As String)
        If IO.File.Exists(Target) AndAlso HashFile(Target) = Digest Then Return
        Dim Temp As String = Target & ".download"
        ' Adds TLS 1.2 to the protocols already enabled rather than replacing them.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Using Web As New WebClient
            Web.DownloadFile($"https://github.com/fatedier/frp/releases/download/v{Version}/{Name}", Temp)
        End Using
        If HashFile(Temp) <> Digest Then Throw New IO.IOException("frp 下载校验失败，已停止安装。")
        If IO.File.Exists(Target) Then IO.File.Delete(Target)
        IO.File.Move(Temp, Target)
    End Sub

    Private Function HashFile(Path As String) As String
        Using Hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create,
                Stream = IO.File.OpenRead(Path)
            ' Produces lowercase hex without separators, the same form as the digest constants.
            Return BitConverter.ToString(Hasher.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant
        End Using
    End Function

    ''' <summary>
    ''' Writes the encrypted record to a temp file first, then replaces or moves it, so a crash
    ''' mid-write does not truncate the existing deployment.dat.
    ''' </summary>
    Private Sub Save(Value As FrpOptions)
        Dim Data = System.Security.Cryptography.ProtectedData.Protect(
            Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(Value)), Nothing,
            System.Security.Cryptography.DataProtectionScope.CurrentUser)
        Dim Configuration As String = IO.Path.Combine(FrpRoot, "deployment.dat")
        Dim Temp As String = Configuration & ".tmp"
        IO.File.WriteAllBytes(Temp, Data)
        If IO.File.Exists(Configuration) Then
            IO.File.Replace(Temp, Configuration, Nothing)
        Else
            IO.File.Move(Temp, Configuration)
        End If
    End Sub

    Public Function LoadFrpOptions() As FrpOptions
        Dim Path As String = IO.Path.Combine(FrpRoot, "deployment.dat")
        If Not IO.File.Exists(Path) Then Return Nothing
        Dim Value = Newtonsoft.Json.JsonConvert.DeserializeObject(Of FrpOptions)(Text.Encoding.UTF8.GetString(
            System.Security.Cryptography.ProtectedData.Unprotect(IO.File.ReadAllBytes(Path), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)))
        ' Key file existence is not checked here, because the record must still load when the key
        ' file has moved.
        ValidateFrpOptions(Value, False)
        ' The Id and Token are later interpolated into remote shell commands and /opt paths, so
        ' only the generated prefix-plus-hex shapes are accepted.
        If Not Regex.IsMatch(If(Value.Id, ""), "\Adshl-[a-f0-9]{16}\z") OrElse
                Not Regex.IsMatch(If(Value.Token, ""), "\A[a-f0-9]{64}\z") Then Throw New IO.IOException("公网连接存档无效。")
        Return Value
    End Function

    ''' <summary>
    ''' frps binds publicly, and with maxPortsPerClient 1 and a single allowed port, an
    ''' authenticated client can open only PublicPort. The auth scopes must match FrpcConfiguration
    ''' or login fails.
    ''' </summary>
    Public Function FrpsConfiguration(Value As FrpOptions) As JObject
        Dim Base As String = "/opt/" & Value.Id
        Return New JObject From {
            {"bindAddr", "0.0.0.0"},
            {"bindPort", Value.ControlPort},
            {"proxyBindAddr", "0.0.0.0"},
            {"maxPortsPerClient", 1},
            {"allowPorts", New JArray(New JObject From {{"single", Value.PublicPort}})},
            {"auth", New JObject From {
                {"method", "token"}, {"token", Value.Token},
                {"additionalScopes", New JArray("HeartBeats", "NewWorkConns")}}},
            {"transport", New JObject From {
                {"tls", New JObject From {{"force", True}, {"certFile", Base & "/server.crt"}, {"keyFile", Base & "/server.key"}}}}}}
    End Function

    Public Function FrpcConfiguration(Value As FrpOptions, LocalPort As Integer) As JObject
        Return New JObject From {
            {"serverAddr", Value.PublicHost},
            {"serverPort", Value.ControlPort},
            {"loginFailExit", False},
            {"auth", New JObject From {
                {"method", "token"}, {"token", Value.Token},
                {"additionalScopes", New JArray("HeartBeats", "NewWorkConns")}}},
            {"transport", New JObject From {
                {"tls", New JObject From {
                    {"enable", True}, {"trustedCaFile", IO.Path.Combine(FrpRoot, "server.crt")}, {"serverName", Value.PublicHost}}}}},
            {"proxies", New JArray(New JObject From {
                {"name", Value.Id}, {"type", "tcp"}, {"localIP", "127.0.0.1"},
                {"localPort", LocalPort}, {"remotePort", Value.PublicPort}})}}
    End Function

    ''' <summary>
    ''' Finishes an interrupted deployment if needed, then writes a fresh frpc config for the
    ''' current gateway port and starts the client.
    ''' </summary>
    Private Sub ConnectFrpCore(Value As FrpOptions)
        If Not Environment.Is64BitOperatingSystem Then Throw New InvalidOperationException("公网转发目前需要 64 位 Windows。")
        If Value Is Nothing Then Throw New InvalidOperationException("请先部署服务器。")
        If Not Value.ServerReady Then
            ValidateFrpOptions(Value, True)
            ' The certificate is read only if the systemd service is active, because of the &&; an
            ' inactive service yields a non-zero exit and RunTool throws.
            Dim Result = Ssh(Value, $"{If(Value.User = "root", "", "sudo -n ")}systemctl is-active --quiet {Value.Id}.service && {If(Value.User = "root", "", "sudo -n ")}cat /opt/{Value.Id}/server.crt", Nothing, 60)
            If Not Result.Contains("-----BEGIN CERTIFICATE-----") Then
                Throw New IO.IOException("服务器部署尚未完成，部署记录保留。请检查对应的 /opt/" & Value.Id & " 目录和同名服务。")
            End If
            Value.Certificate = Result
            Value.ServerReady = True
            Save(Value)
        End If
        SecureDirectory()
        ' The mobile gateway supplies the enabled flag, the local port the tunnel targets, and the
        ' certificate fingerprint used as the probe pin.
        Dim Mobile = ModMobileGateway.MobileStatus()
        If Not CBool(Mobile("enabled")) Then Throw New InvalidOperationException("请先开启手机连接服务。")
        Dim Frpc = PrepareFrpc()
        IO.File.WriteAllText(IO.Path.Combine(FrpRoot, "server.crt"), Value.Certificate, New Text.UTF8Encoding(False))
        Dim Config = IO.Path.Combine(FrpRoot, "frpc.json")
        IO.File.WriteAllText(Config, FrpcConfiguration(Value, CInt(Mobile("port"))).ToString, New Text.UTF8Encoding(False))
        ' frpc verify rejects a bad config before the running client is stopped.
        RunTool(Frpc, {"verify", "-c", Config}, Nothing, 60)
        ' Clears manual mode so ConnectFrpAsync chooses the deployed server next time.
        Settings.Set("FrpUseManual", False, Nothing)
        StartFrpc(Frpc, Config, $"https://{Value.PublicHost}:{Value.PublicPort}", CStr(Mobile("fingerprint")),
            $"服务器已部署，但公网入口未连通。请放行服务器安全组与防火墙的 TCP {Value.ControlPort}、{Value.PublicPort} 端口，再点击重新连接。")
    End Sub

    ''' <summary>
    ''' Replaces any running client, then waits up to 35 seconds for the public URL to answer. On
    ''' success it leaves a health timer running; on timeout it stops the client and throws Failure.
    ''' </summary>
    Private Sub StartFrpc(Exe As String, Config As String, Url As String, Pin As String, Failure As String)
        StopFrpClient()
        Dim Info As New ProcessStartInfo(Exe, "-c " & ModHarness.QuoteWindowsArgument(Config)) With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True,
            .RedirectStandardError = True, .WorkingDirectory = FrpRoot}
        SyncLock Gate
            Client = Process.Start(Info)
        End SyncLock
        ' The handlers discard the lines, but asynchronous reading keeps frpc from blocking on
        ' full output pipes.
        AddHandler Client.OutputDataReceived, Sub(sender, e) Return
        AddHandler Client.ErrorDataReceived, Sub(sender, e) Return
        Client.BeginOutputReadLine()
        Client.BeginErrorReadLine()
        Dim Deadline As Date = Date.UtcNow.AddSeconds(35)
        Do
            If Client.HasExited Then Throw New IO.IOException("本机 frp 客户端退出，请检查服务器连接配置。")
            If ProbePublic(Url, Pin) Then
                ' The timer captures this process. If a later StartFrpc replaces Client, an
                ' outstanding tick from the old timer cannot overwrite Healthy.
                Dim Current As Process = Client
                SyncLock Gate
                    PublicAddress = Url : Healthy = True
                    HealthTimer = New Threading.Timer(
                        Sub()
                            Dim Succeeded As Boolean = ProbePublic(Url, Pin)
                            SyncLock Gate
                                If ReferenceEquals(Client, Current) Then Healthy = Succeeded
                            End SyncLock
                        End Sub, Nothing, 5000, 5000)
                End SyncLock
                Return
            End If
            ' Each probe can take up to 2 seconds, so the 35-second window allows roughly a dozen
            ' to seventy attempts.
            Threading.Thread.Sleep(500)
        Loop Until Date.UtcNow >= Deadline
        StopFrpClient()
        Throw New IO.IOException(Failure)
    End Sub

    ''' <summary>
    ''' Counts the tunnel as up only when the gateway answers 401. An unauthenticated request that
    ''' reaches the real gateway is refused, so any other status, a 2xx, or an error means no.
    ''' </summary>
    Private Function ProbePublic(Url As String, Pin As String) As Boolean
        Try
            Dim Request As HttpWebRequest = WebRequest.Create(Url & "/mobile/v1/instances")
            Request.Timeout = 2000 : Request.ReadWriteTimeout = 2000
            Request.AllowAutoRedirect = False : Request.Proxy = Nothing
            ' Accepts the TLS certificate only when the SHA-256 of its raw bytes equals the
            ' gateway pin, compared case-insensitively, regardless of chain errors.
            Request.ServerCertificateValidationCallback = Function(sender, cert, chain, errors)
                Using Hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create
                    Return BitConverter.ToString(Hasher.ComputeHash(cert.GetRawCertData())).Replace("-", "").ToLowerInvariant = Pin.ToLowerInvariant
                End Using
            End Function
            Using Request.GetResponse
                Return False
            End Using
        Catch ex As WebException
            Dim Response = TryCast(ex.Response, HttpWebResponse)
            If Response IsNot Nothing Then
                Using Response
                    Return Response.StatusCode = HttpStatusCode.Unauthorized
                End Using
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    Public Function FrpStatus() As JObject
        SyncLock Gate
            ' Reports connected only while the process is alive, an address is set and the latest
            ' probe succeeded.
            Dim Connected As Boolean = Client IsNot Nothing AndAlso Not Client.HasExited AndAlso PublicAddress IsNot Nothing AndAlso Healthy
            Return New JObject From {{"connected", Connected}, {"url", If(Connected, PublicAddress, "")}}
        End SyncLock
    End Function

    ''' <summary>
    ''' Safe to call when nothing is running. It clears the health state before killing the process,
    ''' so FrpStatus stops reporting a connection at once.
    ''' </summary>
    Public Sub StopFrpClient()
        SyncLock Gate
            PublicAddress = Nothing : Healthy = False
            If HealthTimer IsNot Nothing Then HealthTimer.Dispose() : HealthTimer = Nothing
            If Client IsNot Nothing Then
                If Not Client.HasExited Then Client.Kill() : Client.WaitForExit(3000)
                Client.Dispose() : Client = Nothing
            End If
        End SyncLock
    End Sub

    Public Async Function ConnectFrpAsync() As Task
        ' Checked before taking OperationGate because ConnectManualFrpAsync takes the gate itself,
        ' and WaitAsync(0) would otherwise fail against this caller.
        If Settings.Get(Of Boolean)("FrpUseManual", Nothing) Then
            Await ConnectManualFrpAsync(LoadManualFrp)
            Return
        End If
        If Not Await OperationGate.WaitAsync(0) Then Throw New InvalidOperationException("已有公网连接任务进行中。")
        Try
            Await Task.Run(
                Sub()
                    ' With no saved record, LoadFrpOptions returns Nothing and ConnectFrpCore
                    ' throws its "deploy first" message.
                    ConnectFrpCore(LoadFrpOptions)
                End Sub)
        Finally
            OperationGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' KeyFile overrides the saved one for this removal only. It is not saved, because the record
    ''' is deleted on success.
    ''' </summary>
    Public Async Function RemoveFrpAsync(Optional KeyFile As String = Nothing) As Task
        If Not Await OperationGate.WaitAsync(0) Then Throw New InvalidOperationException("已有公网连接任务进行中。")
        Try
            Await Task.Run(
                Sub()
                    Dim Config = LoadFrpOptions : If Config Is Nothing Then Return
                    If Not String.IsNullOrWhiteSpace(KeyFile) Then Config.KeyFile = KeyFile
                    ValidateFrpOptions(Config, True)
                    Dim Script As String
                    Using Stream = GetType(ModFrp).Assembly.GetManifestResourceStream("DSHL.FrpRemove.sh"),
                            Reader As New IO.StreamReader(Stream)
                        Script = Reader.ReadToEnd.Replace(vbCrLf, vbLf)
                    End Using
                    ' Local files are deleted only after the script prints exactly REMOVED; any
                    ' other output keeps the record so removal can be retried.
                    If Ssh(Config, $"{If(Config.User = "root", "", "sudo -n ")}sh -s -- {Config.Id}", Script, 60).Trim <> "REMOVED" Then _
                        Throw New IO.IOException("服务器未确认移除，保留本机部署记录。")
                    StopFrpClient()
                    ' Downloaded packages, the extracted runtime, the candidate host key and the
                    ' manual-mode files are left in place.
                    For Each File In {"deployment.dat", "frpc.json", "frps.json", "server.crt", "known-hosts"}
                        Dim Path = IO.Path.Combine(FrpRoot, File)
                        If IO.File.Exists(Path) Then IO.File.Delete(Path)
                    Next
                End Sub)
        Finally
            OperationGate.Release()
        End Try
    End Function

    Public Async Function ConnectManualFrpAsync(Value As ManualFrpOptions) As Task
        If Not Await OperationGate.WaitAsync(0) Then Throw New InvalidOperationException("已有公网连接任务进行中。")
        Try
            Await Task.Run(
                Sub()
                    SecureDirectory()
                    Dim Status = ModMobileGateway.MobileStatus()
                    If Not CBool(Status("enabled")) Then Throw New InvalidOperationException("请先开启手机连接服务。")
                    Dim Configuration = ValidateManualFrp(Value, CInt(Status("port")))
                    Dim Exe = PrepareFrpc()
                    Dim Path = IO.Path.Combine(FrpRoot, "manual-frpc." & Value.Format)
                    IO.File.WriteAllText(Path, Configuration, New Text.UTF8Encoding(False))
                    Try
                        ' A verify failure becomes an ArgumentException. The running client has
                        ' not been stopped yet, so the existing connection stays up.
                        RunTool(Exe, {"verify", "-c", Path}, Nothing, 60)
                    Catch
                        Throw New ArgumentException("frpc 配置校验失败，请检查格式、字段和证书文件路径。当前连接未被替换。")
                    End Try
                    ' The manual setup is saved, and manual mode selected, only after the config
                    ' has passed verify.
                    Dim Store = IO.Path.Combine(FrpRoot, "manual.dat"), Temp = Store & ".tmp"
                    IO.File.WriteAllBytes(Temp, System.Security.Cryptography.ProtectedData.Protect(Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(Value)), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
                    If IO.File.Exists(Store) Then IO.File.Replace(Temp, Store, Nothing) Else IO.File.Move(Temp, Store)
                    Settings.Set("FrpUseManual", True, Nothing)
                    ' A trailing slash is trimmed so ProbePublic does not build a double-slash
                    ' path.
                    StartFrpc(Exe, Path, Value.PublicUrl.TrimEnd("/"c), CStr(Status("fingerprint")), "公网入口未连通。请检查现有 frps 的认证、端口放行和 TCP 映射；localPort 应指向本机手机连接端口。")
                End Sub)
        Finally
            OperationGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Returns the path to frpc.exe after checking that it matches the same entry inside the
    ''' verified zip, so a changed extracted file is caught on every call.
    ''' </summary>
    Private Function PrepareFrpc() As String
        If Not Environment.Is64BitOperatingSystem Then Throw New InvalidOperationException("公网转发目前需要 64 位 Windows。")
        Dim Package As String = IO.Path.Combine(FrpRoot, "frp.zip")
        DownloadAsset("frp_0.71.0_windows_amd64.zip", WindowsDigest, Package)
        Dim Runtime As String = IO.Path.Combine(FrpRoot, "runtime-0.71.0")
        Dim Frpc As String = IO.Path.Combine(Runtime, "frp_0.71.0_windows_amd64", "frpc.exe")
        If Not IO.File.Exists(Frpc) Then
            ' ExtractToDirectory fails on existing files, so a runtime folder without frpc.exe is
            ' bypassed with a fresh suffixed folder.
            If IO.Directory.Exists(Runtime) Then Runtime &= "-" & Guid.NewGuid().ToString("N")
            ZipFile.ExtractToDirectory(Package, Runtime)
            Frpc = IO.Path.Combine(Runtime, "frp_0.71.0_windows_amd64", "frpc.exe")
        End If
        Using Archive = ZipFile.OpenRead(Package), Hasher = System.Security.Cryptography.SHA256.Create,
                Stream = Archive.GetEntry("frp_0.71.0_windows_amd64/frpc.exe").Open
            If HashFile(Frpc) <> BitConverter.ToString(Hasher.ComputeHash(Stream)).
                    Replace("-", "").ToLowerInvariant Then
                Throw New IO.IOException("本机 frp 程序校验失败，已停止执行。")
            End If
        End Using
        Return Frpc
    End Function

End Module
