Imports System.Security.Cryptography
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.Wpf
Imports MeloongCore

''' <summary>
''' 在启动器自己的窗口中显示一个实例的 Web 界面（WebView2）。
''' 每个 WebViewIdentity（运行方式、版本与 profile）使用独立的浏览器数据目录，避免不同环境串登录状态。
''' </summary>
Public Class DshWebWindow

    Public ReadOnly Watcher As HarnessWatcher
    Private WebView As WebView2

    Public Sub New(Watcher As HarnessWatcher)
        InitializeComponent()
        Me.Watcher = Watcher
        Title = $"{Watcher.InstanceName} - DSH"
        WebView = New WebView2 With {
            .CreationProperties = New CoreWebView2CreationProperties With {.UserDataFolder = UserDataFolder(Watcher.WebViewIdentity)},
            .Visibility = Visibility.Hidden}
        AddHandler WebView.CoreWebView2InitializationCompleted, AddressOf WebViewInitialized
        PanMain.Children.Add(WebView)
        Navigate(Watcher.WebUrl)
        AddHandler Closed, Sub() ReleaseEmbeddedContent()
    End Sub

    ''' <summary>The browser data folder for one identity, e.g. %LOCALAPPDATA%\DSHL\WebView\&lt;16 hex&gt;.</summary>
    Private Shared Function UserDataFolder(Identity As String) As String
        Dim Hash = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(If(Identity, "")))).Substring(0, 16).ToLowerInvariant()
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "WebView", Hash)
    End Function

    ''' <summary>Shows the given address (the instance's address may change after a restart).</summary>
    Public Sub Navigate(Url As String)
        If WebView Is Nothing OrElse String.IsNullOrWhiteSpace(Url) Then Return
        WebView.Source = New Uri(Url)
    End Sub

    Private Sub WebViewInitialized(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
        If e.IsSuccess Then
            LabLoading.Visibility = Visibility.Collapsed
            WebView.Visibility = Visibility.Visible
            Return
        End If
        ' Without the WebView2 runtime the page goes to the system browser instead.
        Logger.Warn(e.InitializationException, "内置 WebView 初始化失败，改用系统浏览器打开", LogBehavior.Toast)
        OpenWebsite(Watcher.WebUrl)
        Close()
    End Sub

    ''' <summary>Disposes the embedded browser, which ends its browser processes. Safe to call more than once.</summary>
    Public Sub ReleaseEmbeddedContent()
        If WebView Is Nothing Then Return
        Try
            PanMain.Children.Remove(WebView)
            WebView.Dispose()
        Catch ex As Exception
            Logger.Warn(ex, "释放内置 WebView 失败", LogBehavior.None)
        End Try
        WebView = Nothing
    End Sub

End Class
