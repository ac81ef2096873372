''' <summary>The frp server deployment: the options it takes and the frps configuration it uploads.</summary>
Public Class FrpTests
    ''' <summary>
    ''' A fresh copy per call, so each failing case changes one field of valid options and no change
    ''' leaks into another case.
    ''' </summary>
    Private Shared Function GoodOptions() As ModFrp.FrpOptions
        Return New ModFrp.FrpOptions With {.Server = "frp.example.org", .PublicHost = "m.example.org", .ControlPort = 7100, .PublicPort = 3100,
                                           .Id = "dshl-0123456789abcdef", .Token = New String("a"c, 64)}
    End Function

    <Fact>
    Public Sub FrpOptionsRefuseABadHostAndOnePortForBoth()
        ' Valid options must not throw; the two failing cases below differ from this by one field
        ' each.
        ModFrp.ValidateFrpOptions(GoodOptions())
        Dim BadHost = GoodOptions()
        ' A host with a command separator appended must be refused with the host-address message.
        BadHost.PublicHost = "m.example.org;reboot"
        Assert.Equal("请输入有效的服务器 IPv4 地址或域名。", Assert.Throws(Of ArgumentException)(Sub() ModFrp.ValidateFrpOptions(BadHost)).Message)
        Dim OnePort = GoodOptions()
        ' Control and public port set equal gives the ports-must-differ message.
        OnePort.PublicPort = OnePort.ControlPort
        Assert.Equal("连接端口与公网端口不能相同。", Assert.Throws(Of ArgumentException)(Sub() ModFrp.ValidateFrpOptions(OnePort)).Message)
    End Sub

    <Fact>
    Public Sub FrpsConfigurationUsesThePortsAndTheCertificateTheDeployScriptMakes()
        Dim Config = ModFrp.FrpsConfiguration(GoodOptions())
        ' The control port becomes the frps bind port, and the public port becomes the single
        ' allowed port.
        Assert.Equal(7100, CInt(Config("bindPort")))
        Assert.Equal(3100, CInt(Config.SelectToken("allowPorts[0].single")))

        ' The deploy script, as the program sends it, makes the certificate and key under /opt/<id>.
        Dim Script As String
        ' The resource name must match the embedded name exactly. CRLF becomes LF so that the
        ' checks hold whichever line endings the resource was stored with.
        Using Stream = GetType(ModFrp).Assembly.GetManifestResourceStream("DSHL.FrpDeploy.sh"), Reader As New StreamReader(Stream)
            Script = Reader.ReadToEnd().Replace(vbCrLf, vbLf)
        End Using
        Assert.Contains("Base=/opt/$Id" & vbLf, Script)
        Assert.Contains("-keyout ""$Base/server.key"" -out ""$Base/server.crt""", Script)
        ' The certificate paths must match the script's Base of /opt/ plus the Id; for example, Id
        ' dshl-0123456789abcdef gives /opt/dshl-0123456789abcdef/server.crt.
        Assert.Equal("/opt/dshl-0123456789abcdef/server.crt", CStr(Config.SelectToken("transport.tls.certFile")))
        Assert.Equal("/opt/dshl-0123456789abcdef/server.key", CStr(Config.SelectToken("transport.tls.keyFile")))
    End Sub
End Class
