' Runs a settings page for a phone-connection service and an optional public tunnel through frp.
' On load it fills the boxes from stored deployment and manual records and starts a three-second
' timer whose ticks call RefreshStatus, which re-reads the service and tunnel status, drops stale
' pairing state and rebuilds the device list. Pairing keeps a payload in PairingInfo with a
' two-minute UTC expiry in PairExpires and renders it as a QR image. Each tunnel handler locks the
' controls with FrpUiBusy, and in Finally unlocks them and refreshes; deploy, reconnect and manual
' connect first start the mobile server when it is off.
Imports DSHL.ModFrp
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Newtonsoft.Json.Linq
Imports QRCoder

Public Class PageAssistantMobile
    Inherits MyPageRight
    ''' <summary>
    ''' Ticks arrive on the dispatcher thread, so RefreshStatus can touch controls directly; Loaded
    ''' starts it and Unloaded stops it, so a hidden page stops polling.
    ''' </summary>
    Private ReadOnly RefreshTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(3)}
    ''' <summary>
    ''' Nothing means no usable pairing; cleared when the service reports no active pairing, when
    ''' generation fails, or when the service is switched off.
    ''' </summary>
    Private PairingInfo As String
    ''' <summary>
    ''' UTC instant two minutes after a successful generation; always compared against Date.UtcNow.
    ''' </summary>
    Private PairExpires As Date
    ''' <summary>
    ''' While true, RefreshStatus leaves TextFrpStatus alone so progress messages are not
    ''' overwritten by the timer, and keeps BtnFrpPair disabled.
    ''' </summary>
    Private FrpBusy As Boolean

    Public Sub New()
        InitializeComponent()
        ' Bound once here rather than on Loaded, so reloading the page never attaches a second
        ' tick handler.
        AddHandler RefreshTimer.Tick, Sub() RefreshStatus()
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SettingService.RefreshSettings(Me)
        ' Refreshing before starting the timer shows current state at once instead of after the
        ' first three-second tick.
        RefreshStatus()
        RefreshTimer.Start()
        ' Any failure reading the stored records lands on one status message; boxes already filled
        ' keep their values.
        Try
            Dim d = LoadFrpOptions()
            If d IsNot Nothing Then
                BoxFrpServer.Text = d.Server : BoxFrpPublic.Text = d.PublicHost
                BoxFrpUser.Text = d.User : BoxFrpSshPort.Text = d.SshPort
                BoxFrpKey.Text = d.KeyFile : BoxFrpControl.Text = d.ControlPort
                BoxFrpPort.Text = d.PublicPort
            End If
            Dim m = LoadManualFrp()
            If m IsNot Nothing Then
                BoxFrpManualUrl.Text = m.PublicUrl : BoxFrpManualConfig.Text = m.Configuration
                ' Array.IndexOf gives -1 for an unknown format, which leaves the format combo with
                ' no selection.
                ComboFrpFormat.SelectedIndex = Array.IndexOf({"toml", "yaml", "json"}, m.Format)
            End If
            ComboFrpMode.SelectedIndex = If(Settings.Get(Of Boolean)("FrpUseManual", Nothing), 1, 0)
            ' Called explicitly because assigning an unchanged SelectedIndex raises no
            ' SelectionChanged, which would leave the panel visibility unsynced.
            FrpModeChanged(Nothing, Nothing)
        Catch
            TextFrpStatus.Text = "无法读取公网部署记录，请检查本地数据目录。"
        End Try
    End Sub

    Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
    End Sub

    Private Sub Pair(sender As Object, e As EventArgs) Handles BtnPair.Click
        ShowPairing(False)
    End Sub

    Private Sub ShowPairing(PublicPair As Boolean)
        Try
            If PublicPair Then
                Dim fs = FrpStatus()
                ' Throwing here routes a disconnected tunnel into the same catch and red hint as a
                ' failed pairing call.
                If Not CBool(fs("connected")) Then Throw New InvalidOperationException()
                PairingInfo = BeginMobilePublicPairing(CStr(fs("url")))
            Else
                PairingInfo = BeginMobilePairing()
            End If
            ' Set only after the pairing call succeeded; Copy and RefreshStatus both compare
            ' against it.
            PairExpires = Date.UtcNow.AddMinutes(2)
            TextPair.Text = (If(PublicPair, "公网配对：", "局域网配对：")) & "使用手机 App 扫码，二维码两分钟有效，只可使用一次。"
            ' ECC level M, PNG drawn at 5 pixels per module; every object in the Using is disposed
            ' at End Using.
            Using g As New QRCodeGenerator, dt = g.CreateQrCode(PairingInfo, QRCodeGenerator.ECCLevel.M, False, False, QRCodeGenerator.EciMode.Default, -1), ph As New PngByteQRCode(dt), ms As New MemoryStream(ph.GetGraphic(5, True))
                Dim bmp As New Imaging.BitmapImage
                bmp.BeginInit()
                ' OnLoad makes EndInit read the whole stream, so disposing the MemoryStream
                ' afterwards does not blank the image; Freeze makes the bitmap immutable.
                bmp.CacheOption = Imaging.BitmapCacheOption.OnLoad
                bmp.StreamSource = ms
                bmp.EndInit()
                bmp.Freeze()
                ImageQr.Source = bmp
            End Using
            PanPair.Visibility = Visibility.Visible
            BtnCopy.IsEnabled = True
        Catch ex As Exception
            ' Clearing here stops Copy from handing out a payload whose QR image failed to render.
            PairingInfo = Nothing
            Hint("无法生成配对信息，请确认连接服务已开启且存在局域网地址。", HintType.Red, True)
        End Try
    End Sub

    Private Sub ChooseFrpKey(sender As Object, e As EventArgs) Handles BtnFrpKey.Click
        Dim files = MeloongCore.Wpf.Dialogs.SelectFile("选择 OpenSSH 私钥", False, Nothing, Nothing)
        ' A cancelled dialog gives Nothing or an empty list; only the first selected file is used.
        If files IsNot Nothing AndAlso files.Count > 0 Then BoxFrpKey.Text = files(0)
    End Sub

    Private Sub FrpModeChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboFrpMode.SelectionChanged
        ' While these elements are still Nothing, a SelectionChanged raised before they exist does
        ' nothing.
        If PanFrpManual Is Nothing OrElse BtnFrpManualConnect Is Nothing Then Return
        ' Index 1 is the manual mode, matching the FrpUseManual mapping in OnLoaded and
        ' ReconnectFrp.
        Dim manual = ComboFrpMode.SelectedIndex = 1
        PanFrpManual.Visibility = If(manual, Visibility.Visible, Visibility.Collapsed)
        PanFrpDeploy.Visibility = If(manual, Visibility.Collapsed, Visibility.Visible)
        BtnFrpManualConnect.Visibility = PanFrpManual.Visibility
        BtnFrpDeploy.Visibility = PanFrpDeploy.Visibility
        BtnFrpRemove.Visibility = PanFrpDeploy.Visibility
    End Sub

    Private Sub ImportFrpConfig(sender As Object, e As EventArgs) Handles BtnFrpImport.Click
        Dim files = MeloongCore.Wpf.Dialogs.SelectFile("选择 frpc TOML / YAML / JSON 配置", False, Nothing, Nothing)
        If files Is Nothing OrElse files.Count = 0 Then Return
        Try
            ' Extension is lower-cased and stripped of its dot, so "Config.YML" becomes "yml",
            ' then "yaml", which is index 1.
            Dim configPath = files(0), ext = Path.GetExtension(configPath).ToLowerInvariant.TrimStart("."c)
            If ext = "yml" Then ext = "yaml"
            ' Index order matches ComboFrpFormat and the format arrays in OnLoaded and
            ' ConnectManualFrp.
            Dim format = Array.IndexOf({"toml", "yaml", "json"}, ext)
            If format < 0 Then Throw New ArgumentException("请选择 TOML、YAML 或 JSON 文件。")
            ' Size is checked before reading: 256 * 1024 = 262144 bytes is the limit.
            If New FileInfo(configPath).Length > 256 * 1024 Then Throw New ArgumentException("配置文件不能超过 256 KB。")
            BoxFrpManualConfig.Text = File.ReadAllText(configPath)
            ComboFrpFormat.SelectedIndex = format
        Catch ex As Exception
            ' The ArgumentException messages above and any IO error text are shown unchanged.
            MyMsgBox(ex.Message, "导入 frpc 配置失败", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
        End Try
    End Sub

    Private Sub FrpTemplate(sender As Object, e As EventArgs) Handles BtnFrpTemplate.Click
        ' OrElse skips the dialog when the box is blank; otherwise text is replaced only when the
        ' first button (result 1) is chosen.
        If BoxFrpManualConfig.Text.Trim = "" OrElse MyMsgBox("用示例替换当前编辑内容？", "填写示例", "替换", "取消", "", False, True, False, Nothing, Nothing, Nothing) = 1 Then
            ' Index 0 is toml, matching the template's syntax.
            ComboFrpFormat.SelectedIndex = 0
            BoxFrpManualConfig.Text = "serverAddr = ""example.com""" & vbCrLf &
                "serverPort = 7000" & vbCrLf &
                "auth.method = ""token""" & vbCrLf &
                "auth.token = ""填写现有 frps 的 token""" & vbCrLf &
                "transport.tls.enable = true" & vbCrLf &
                "loginFailExit = false" & vbCrLf & vbCrLf &
                "[[proxies]]" & vbCrLf &
                "name = ""dshl-mobile""" & vbCrLf &
                "type = ""tcp""" & vbCrLf &
                "localIP = ""127.0.0.1""" & vbCrLf &
                "localPort = ${DSHL_MOBILE_PORT}" & vbCrLf &
                "remotePort = 3091"
        End If
    End Sub

    ''' <summary>
    ''' Builds deploy options from the boxes; non-numeric port text throws ArgumentException before
    ''' ValidateFrpOptions runs.
    ''' </summary>
    Private Function FrpInputs() As FrpOptions
        Dim d As New FrpOptions With {
            .Server = BoxFrpServer.Text.Trim, .PublicHost = BoxFrpPublic.Text.Trim,
            .KeyFile = BoxFrpKey.Text.Trim
        }
        ' A blank user box keeps the default user.
        If BoxFrpUser.Text.Trim <> "" Then d.User = BoxFrpUser.Text.Trim
        ' An empty public host falls back to the server address.
        If d.PublicHost = "" Then d.PublicHost = d.Server
        ' OrElse stops at the first box that fails to parse; any failure throws.
        If Not Integer.TryParse(BoxFrpSshPort.Text, d.SshPort) OrElse
           Not Integer.TryParse(BoxFrpControl.Text, d.ControlPort) OrElse
           Not Integer.TryParse(BoxFrpPort.Text, d.PublicPort) Then Throw New ArgumentException("请输入有效的端口数字。")
        ValidateFrpOptions(d, True)
        Return d
    End Function

    Private Sub FrpUiBusy(Value As Boolean)
        FrpBusy = Value
        ' CheckMobile and every tunnel control are disabled together so no second operation can
        ' start; BtnFrpPair is instead gated by FrpBusy in RefreshStatus.
        For Each c In {CheckMobile, CheckFrpAuto, ComboFrpMode, ComboFrpFormat, BoxFrpManualUrl, BoxFrpManualConfig, BtnFrpImport, BtnFrpTemplate, BtnFrpManualConnect,
                (BoxFrpServer), (BoxFrpPublic), (BoxFrpUser), (BoxFrpSshPort), (BoxFrpKey),
                (BoxFrpControl), (BoxFrpPort), (BtnFrpKey), (BtnFrpDeploy), (BtnFrpConnect),
                (BtnFrpStop), (BtnFrpRemove)}
            c.IsEnabled = Not Value
        Next
    End Sub

    Private Sub DisconnectFrp(sender As Object, e As EventArgs) Handles BtnFrpStop.Click
        ' Only the client stops; the server deployment stays, and FrpAutoConnect plus its checkbox
        ' are cleared.
        StopFrpClient()
        Settings.Set("FrpAutoConnect", False, Nothing)
        CheckFrpAuto.Checked = False
        TextFrpStatus.Text = "公网连接已断开，服务器部署保留。"
        RefreshStatus()
    End Sub

    Private Sub PairFrp(sender As Object, e As EventArgs) Handles BtnFrpPair.Click
        ShowPairing(True)
    End Sub

    Private Sub AutoFrp(sender As Object, user As Boolean) Handles CheckFrpAuto.Change
        ' Persists the choice only when the user flag is true.
        If user Then Settings.Set("FrpAutoConnect", CheckFrpAuto.Checked, Nothing)
    End Sub

    Private Sub Copy(sender As Object, e As EventArgs) Handles BtnCopy.Click
        ' Does nothing once the payload is gone or past its expiry.
        If PairingInfo IsNot Nothing AndAlso PairExpires > Date.UtcNow Then
            Clipboard.SetText(PairingInfo)
            Hint("已复制配对信息，两分钟内有效。", HintType.Green, True)
        End If
    End Sub

    Private Sub RefreshStatus()
        ' MobileStatus supplies enabled, pairingActive, addresses and devices; each is read by key
        ' below.
        Dim d = MobileStatus(), Enabled = CBool(d("enabled"))
        ' When the service reports no active pairing, the local payload and image go even before
        ' the two minutes are up.
        If Not CBool(d("pairingActive")) Then
            PairingInfo = Nothing
            ImageQr.Source = Nothing
        End If
        BtnPair.IsEnabled = Enabled
        BtnCopy.IsEnabled = Enabled AndAlso PairingInfo IsNot Nothing AndAlso PairExpires > Date.UtcNow
        ' After expiry the next tick, at most three seconds later, hides the QR panel.
        If Not Enabled OrElse PairingInfo Is Nothing OrElse PairExpires <= Date.UtcNow Then PanPair.Visibility = Visibility.Collapsed
        TextStatus.Text = If(Enabled, "手机连接已开启" & vbCrLf &
                String.Join(vbCrLf, d("addresses").Values(Of String)()) & vbCrLf & "已连接 DSH 实例：" & ConnectedLauncherInstances().Length, "连接服务未开启")
        Dim fs = FrpStatus()
        BtnFrpPair.IsEnabled = Not FrpBusy AndAlso Enabled AndAlso CBool(fs("connected"))
        If Not FrpBusy Then
            ' A live tunnel shows its URL; a previous "connected" text turns into the interruption
            ' message, while error texts stay.
            If CBool(fs("connected")) Then
                TextFrpStatus.Text = "公网连接已建立" & vbCrLf & CStr(fs("url"))
            ElseIf TextFrpStatus.Text.StartsWith("公网连接已建立") Then
                TextFrpStatus.Text = "公网连接中断，客户端正在尝试恢复。"
            End If
        End If
        ' The list is rebuilt from scratch each tick, and old buttons go away with their handlers.
        PanDevices.Children.Clear()
        Dim devices = DirectCast(d("devices"), JArray)
        If devices.Count = 0 Then PanDevices.Children.Add(New TextBlock With {.Text = "暂无已配对设备", .Foreground = FindResource("ColorBrushGray3")})
        For Each device As JObject In devices
            Dim p As New DockPanel With {.Margin = New Thickness(0, 0, 0, 10)}
            ' Copied to a local per iteration so each revoke handler captures its own device id.
            Dim id = CStr(device("deviceId"))
            Dim b As New MyButton With {.Text = "撤销授权", .Width = 95, .Height = 30}
            AddHandler b.Click, Sub()
                                    Try
                                        RevokeMobileDevice(id)
                                        RefreshStatus()
                                    Catch
                                        Hint("撤销授权失败，请重试。", HintType.Red, True)
                                    End Try
                                End Sub
            DockPanel.SetDock(b, Dock.Right) : p.Children.Add(b)
            ' Trimming keeps long labels from pushing the docked button away.
            p.Children.Add(New TextBlock With {.Text = CStr(device("label")) & If(CBool(device("connected")), " · 已连接", " · 离线"), .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis})
            PanDevices.Children.Add(p)
        Next
    End Sub

    Private Async Sub ConnectManualFrp(sender As Object, e As EventArgs) Handles BtnFrpManualConnect.Click
        FrpUiBusy(True) : TextFrpStatus.Text = "正在校验 frpc 配置并连接……"
        Try
            Dim options As New ManualFrpOptions With {
                .Configuration = BoxFrpManualConfig.Text,
                .Format = ({"toml", "yaml", "json"})(ComboFrpFormat.SelectedIndex),
                .PublicUrl = BoxFrpManualUrl.Text.Trim
            }
            ' Validated before the mobile server starts, so bad config starts nothing.
            ValidateManualFrp(options, 1)
            If Not CBool(MobileStatus()("enabled")) Then
                ' Started on the thread pool to keep the UI responsive, then the checkbox and
                ' setting are synced.
                Await Task.Run(Function() StartMobileServer(Nothing, 3091))
                CheckMobile.Checked = True : Settings.Set("MobileServerEnabled", True, Nothing)
            End If
            Await ConnectManualFrpAsync(options)
            Hint("已连接现有 frps，可生成公网配对二维码。", HintType.Green, True)
        Catch ex As Exception
            TextFrpStatus.Text = ex.Message
        Finally
            FrpUiBusy(False)
            RefreshStatus()
        End Try
    End Sub

    Private Async Sub DeployFrp(sender As Object, e As EventArgs) Handles BtnFrpDeploy.Click
        FrpUiBusy(True)
        Try
            Dim d = FrpInputs()
            ' Refuses when a deployment record exists; the user must reconnect or remove first.
            If LoadFrpOptions() IsNot Nothing Then Throw New InvalidOperationException("已有服务器部署记录，请点击重新连接。")
            TextFrpStatus.Text = "读取 SSH 主机指纹……"
            ' Fingerprint read off the UI thread and shown for confirmation before anything is
            ' installed.
            Dim fp = Await Task.Run(Function() InspectFrpHost(d))
            If MyMsgBox("请与服务器控制台提供的 SSH 指纹核对：" & vbCrLf & fp & vbCrLf & vbCrLf &
                    "将在 " & d.Server & " 安装独立的 frp 服务，并开放手机访问端口 " & d.PublicPort & "。原有 frp 部署不会被覆盖。",
                    "部署公网连接", "信任并部署", "取消", "", False, True, False, Nothing, Nothing, Nothing) <> 1 Then Exit Sub
            If Not CBool(MobileStatus()("enabled")) Then
                Await Task.Run(Function() StartMobileServer(Nothing, 3091))
                CheckMobile.Checked = True : Settings.Set("MobileServerEnabled", True, Nothing)
            End If
            ' Progress texts go through RunInUi before touching TextFrpStatus.
            Await DeployFrpAsync(d, Sub(Text As String)
                                        RunInUi(Sub()
                                                    TextFrpStatus.Text = Text
                                                End Sub, False)
                                    End Sub)
            Hint("公网连接已建立，可生成公网配对二维码。", HintType.Green, True)
        Catch ex As Exception
            TextFrpStatus.Text = ex.Message
            ' Unlike the other handlers, failures also raise a dialog.
            MyMsgBox(ex.Message, "公网连接未完成", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
        Finally
            FrpUiBusy(False)
            RefreshStatus()
        End Try
    End Sub

    Private Async Sub ReconnectFrp(sender As Object, e As EventArgs) Handles BtnFrpConnect.Click
        FrpUiBusy(True) : TextFrpStatus.Text = "正在恢复公网连接……"
        Try
            If Not CBool(MobileStatus()("enabled")) Then
                Await Task.Run(Function() StartMobileServer(Nothing, 3091))
                CheckMobile.Checked = True : Settings.Set("MobileServerEnabled", True, Nothing)
            End If
            ' The mode choice is saved before ConnectFrpAsync runs.
            Settings.Set("FrpUseManual", ComboFrpMode.SelectedIndex = 1, Nothing)
            Await ConnectFrpAsync()
        Catch ex As Exception
            TextFrpStatus.Text = ex.Message
        Finally
            FrpUiBusy(False)
            RefreshStatus()
        End Try
    End Sub

    Private Async Sub RemoveFrp(sender As Object, e As EventArgs) Handles BtnFrpRemove.Click
        If MyMsgBox("移除会断开公网连接，并删除本次创建的 frp 服务与配置。服务器上的其他服务保留。",
                    "移除公网部署", "移除", "取消", "", False, True, False, Nothing, Nothing, Nothing) <> 1 Then Exit Sub
        ' Key path read before the controls lock.
        Dim key = BoxFrpKey.Text.Trim()
        FrpUiBusy(True) : TextFrpStatus.Text = "正在移除服务器部署……"
        Try
            Await RemoveFrpAsync(key)
            ' Auto-connect is cleared only when removal succeeded.
            Settings.Set("FrpAutoConnect", False, Nothing) : CheckFrpAuto.Checked = False
            TextFrpStatus.Text = "服务器部署已移除，可以配置新的服务器。"
        Catch ex As Exception
            TextFrpStatus.Text = ex.Message
        Finally
            FrpUiBusy(False) : RefreshStatus()
        End Try
    End Sub

    Private Async Sub Toggle(sender As Object, user As Boolean) Handles CheckMobile.Change
        If Not user Then Exit Sub
        ' Saved before the start attempt; the catch rolls both setting and checkbox back to off.
        Settings.Set("MobileServerEnabled", CheckMobile.Checked, Nothing)
        ' Disabled during the attempt so the switch cannot be toggled again midway.
        CheckMobile.IsEnabled = False
        Try
            If CheckMobile.Checked Then
                Await Task.Run(Function() StartMobileServer(Nothing, 3091))
            Else
                ' Stopping also drops the pairing payload and hides the QR panel.
                StopMobileServer() : PairingInfo = Nothing : PanPair.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            CheckMobile.Checked = False
            Settings.Set("MobileServerEnabled", False, Nothing)
            MyMsgBox("手机连接服务未能开启。请检查本地数据目录与端口是否可用。", "手机连接", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
            MeloongCore.Logger.Warn("开启手机连接服务失败；未记录证书或设备凭据。", MeloongCore.LogBehavior.ToastIfDebug)
        Finally
            CheckMobile.IsEnabled = True
            RefreshStatus()
        End Try
    End Sub
End Class
