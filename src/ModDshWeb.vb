Imports MeloongCore

''' <summary>打开实例的 Web 界面：系统浏览器，或启动器自己的 DshWebWindow。</summary>
Public Module ModDshWeb

    ''' <summary>Open built-in windows, one per watcher. Used on the UI thread only.</summary>
    Private ReadOnly WebWindows As New Dictionary(Of HarnessWatcher, DshWebWindow)

    ''' <summary>Opens the instance's web address in the system browser (UseBrowser) or in a DshWebWindow. Call on the UI thread.</summary>
    Public Sub OpenDshWeb(Watcher As HarnessWatcher, UseBrowser As Boolean)
        If Watcher Is Nothing Then Return
        Dim Url = Watcher.WebUrl
        If String.IsNullOrWhiteSpace(Url) Then
            Hint("实例尚未就绪，请稍候……", HintType.Red, True)
            Return
        End If
        Watcher.WebUiOpened = True
        If UseBrowser Then
            OpenWebsite(Url)
            Return
        End If
        Try
            Dim Window As DshWebWindow = Nothing
            If WebWindows.TryGetValue(Watcher, Window) Then
                Window.Navigate(Url)
            Else
                Window = New DshWebWindow(Watcher)
                WebWindows(Watcher) = Window
                AddHandler Window.Closed, Sub() WebWindows.Remove(Watcher)
                Window.Show()
            End If
            If Window.WindowState = WindowState.Minimized Then Window.WindowState = WindowState.Normal
            Window.Activate()
        Catch ex As Exception
            ' The built-in window needs the WebView2 runtime; the browser always works.
            Logger.Warn(ex, "无法打开内置 WebView，改用系统浏览器", LogBehavior.Toast)
            OpenWebsite(Url)
        End Try
    End Sub

    ''' <summary>Called once when an instance becomes ready: opens it the way the DshOpenMode setting says (0 built-in, 1 browser), unless it was opened already.</summary>
    Public Sub ScheduleDshWebOpen(Watcher As HarnessWatcher)
        If Watcher Is Nothing OrElse Watcher.WebUiOpened Then Return
        OpenDshWeb(Watcher, Settings.Get(Of Integer)("DshOpenMode", Nothing) = 1)
    End Sub

End Module
