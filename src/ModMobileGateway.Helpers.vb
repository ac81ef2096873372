' Helpers for the gateway module that pick local IPv4 addresses to advertise, load or create a
' self-signed server certificate, save the device list, write raw HTTP JSON responses and check
' identifiers. LoadCertificate sets the shared Certificate field, and SaveDevices serializes the
' shared Devices field. Both keep their files under Root, encrypted with DPAPI for the current
' user, so another Windows account cannot read them back.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module ModMobileGateway

    ''' <summary>
    ''' Ranks Ethernet and Wi-Fi adapters with LanAdapterRank, then lists their private or
    ''' link-local IPv4 addresses, putting 169.254 addresses last within each adapter. Distinct
    ''' keeps the first occurrence, so the ranking order is preserved.
    ''' </summary>
    Private Function LanAddresses() As List(Of String)
        Return NetworkInterface.GetAllNetworkInterfaces().
            Where(Function(n) n.OperationalStatus = OperationalStatus.Up AndAlso (n.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse n.NetworkInterfaceType = NetworkInterfaceType.Wireless80211)).
            OrderByDescending(Function(n) LanAdapterRank(n.Name & " " & n.Description, n.GetIPProperties().GatewayAddresses.Any(Function(g) g.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not g.Address.Equals(IPAddress.Any)))).
            SelectMany(Function(n) n.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address).Where(Function(ip) ip.AddressFamily = AddressFamily.InterNetwork AndAlso IsLocalAddress(ip) AndAlso Not IPAddress.IsLoopback(ip)).OrderBy(Function(ip) If(ip.GetAddressBytes()(0) = 169, 1, 0))).
            Select(Function(ip) ip.ToString()).Distinct().ToList()
    End Function

    ''' <summary>
    ''' A physical adapter scores 200 and an IPv4 gateway adds 100. For example, Wi-Fi with a
    ''' gateway scores 300, a physical card without a gateway scores 200, and a Hyper-V switch with
    ''' a gateway scores 100.
    ''' </summary>
    Private Function LanAdapterRank(Name As String, HasGateway As Boolean) As Integer
        Dim IsVirtual As Boolean = {"hyper-v", "vethernet", "vmware", "virtualbox", "wsl", "loopback", "vpn", "tap-", "tun", "virtual"}.Any(Function(Term) Name.ToLowerInvariant().Contains(Term))
        Return If(HasGateway, 100, 0) + If(IsVirtual, 0, 200)
    End Function

    Private Function IsLocalAddress(Address As IPAddress) As Boolean
        If IPAddress.IsLoopback(Address) Then Return True
        Dim AddressBytes As Byte() = Address.GetAddressBytes()
        ' IPv6 addresses have 16 bytes and are rejected here, including IPv4-mapped forms.
        If AddressBytes.Length <> 4 Then Return False
        If AddressBytes(0) = 10 Then Return True
        If AddressBytes(0) = 192 AndAlso AddressBytes(1) = 168 Then Return True
        If AddressBytes(0) = 172 AndAlso AddressBytes(1) >= 16 AndAlso AddressBytes(1) <= 31 Then Return True
        Return AddressBytes(0) = 169 AndAlso AddressBytes(1) = 254
    End Function

    Private Sub LoadCertificate()
        Dim Path As String = IO.Path.Combine(Root, "identity.dat")
        If IO.File.Exists(Path) Then
            ' Decrypts the PFX bytes written below and reloads the certificate with its private
            ' key.
            Certificate = New X509Certificate2(ProtectedData.Unprotect(IO.File.ReadAllBytes(Path), Nothing, DataProtectionScope.CurrentUser), "", X509KeyStorageFlags.Exportable)
            Return
        End If
        ' Without a stored file, a 2048-bit RSA key is made and self-signed. Validity starts one
        ' day back to tolerate clock skew and runs for three years.
        Using Key As RSA = RSA.Create()
            Key.KeySize = 2048
            Dim Request As New CertificateRequest("CN=DSHL Mobile", Key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Request.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, True))
            Request.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature Or X509KeyUsageFlags.KeyEncipherment, True))
            ' This OID is the TLS server authentication usage.
            Dim Usages As New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}
            Request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(Usages, True))
            Using Created As X509Certificate2 = Request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(3))
                Dim Bytes As Byte() = Created.Export(X509ContentType.Pfx, "")
                IO.File.WriteAllBytes(Path, ProtectedData.Protect(Bytes, Nothing, DataProtectionScope.CurrentUser))
                ' Rebuilt from the exported bytes because Created is disposed when the Using block
                ' ends.
                Certificate = New X509Certificate2(Bytes, "", X509KeyStorageFlags.Exportable)
            End Using
        End Using
    End Sub

    Private Sub SaveDevices()
        Dim Path As String = IO.Path.Combine(Root, "devices.dat")
        Dim PendingPath As String = Path & ".tmp"
        ' Writing to a temporary file first means a failed write leaves the previous devices.dat
        ' intact.
        IO.File.WriteAllBytes(PendingPath, ProtectedData.Protect(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(Devices)), Nothing, DataProtectionScope.CurrentUser))
        If IO.File.Exists(Path) Then
            ' File.Replace needs an existing destination, so the first save uses Move instead.
            IO.File.Replace(PendingPath, Path, Nothing)
        Else
            IO.File.Move(PendingPath, Path)
        End If
    End Sub

    ''' <summary>
    ''' A null payload becomes {"error": Code}, and any code other than 200 gets the reason phrase
    ''' "Error". Content-Length counts UTF-8 bytes, not characters.
    ''' </summary>
    Private Sub Reply(Stream As IO.Stream, Code As Integer, Payload As JObject)
        Dim Content As Byte() = Encoding.UTF8.GetBytes((If(Payload, New JObject() From {{"error", Code}})).ToString(Formatting.None))
        Dim Header As Byte() = Encoding.ASCII.GetBytes($"HTTP/1.1 {Code} {If(Code = 200, "OK", "Error")}{ControlChars.CrLf}Connection: close{ControlChars.CrLf}Content-Type: application/json; charset=utf-8{ControlChars.CrLf}Cache-Control: no-store{ControlChars.CrLf}Content-Length: {Content.Length}{ControlChars.CrLf}{ControlChars.CrLf}")
        Stream.Write(Header, 0, Header.Length)
        Stream.Write(Content, 0, Content.Length)
    End Sub

    Private Function ResourceKey(Instance As String, Id As String) As String
        ' IsIdentifier rejects NUL, so pairs such as ("a","bc") and ("ab","c") cannot collide.
        Return Instance & ControlChars.NullChar & Id
    End Function

    Private Function IsIdentifier(Value As JToken) As Boolean
        ' Accepts only JSON strings that are not blank, are at most 128 characters and contain no
        ' NUL.
        Return Value IsNot Nothing AndAlso Value.Type = JTokenType.String AndAlso Not String.IsNullOrWhiteSpace(CStr(Value)) AndAlso CStr(Value).Length <= 128 AndAlso Not CStr(Value).Contains(ControlChars.NullChar)
    End Function

End Module
