Imports System.Windows.Threading
Imports MeloongCore

Class Application

#Region "启动"

    ''' <summary>
    ''' The exception and notice handlers are registered before the main window is built, so
    ''' failures while creating or showing it are already logged and shown. After that the UI
    ''' dispatcher is recorded, the window is shown, and only then do the startup hooks run.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        '异常与提示
        AddHandler DispatcherUnhandledException, AddressOf OnDispatcherUnhandledException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTaskException
        AddHandler Logger.UserNotice, AddressOf OnUserNotice
        Logger.Info($"[System] 程序启动，版本 {Reflection.Assembly.GetExecutingAssembly().GetName().Version}")
        ' From here on RunInUi marshals to this dispatcher.
        UiDispatcher = Dispatcher
        '主窗口
        FrmMain = New FormMain
        MainWindow = FrmMain
        FrmMain.Show()
        ' Each hook is isolated by RunHook, so one failing module does not stop the ones after it.
        StartupHooks()
    End Sub

    ''' <summary>启动时需要运行的各模块入口。每一项单独捕获异常，互不影响。</summary>
    Private Sub StartupHooks()
        ' Hooks run in this order on the UI thread. The exception is the restore step, which goes
        ' to a new thread and may still be running when the later hooks start.
        RunHook("WSL 环境检测", AddressOf WslInit)
        RunHook("删除残留的环境目录", AddressOf ResumeNativeDirectoryCleanup)
        ' Restoring checks processes and may call wsl.exe, so it runs off the UI thread;
        ' CleanupOrphanServices restores the saved instance and service records.
        RunInNewThread(Sub() RunHook("恢复实例与整合包服务", AddressOf CleanupOrphanServices), "恢复实例")
        ' The orb and tray hooks run only when their setting or check says they are enabled.
        If Settings.Get(Of Boolean)("UiOrbEnabled", Nothing) Then RunHook("悬浮球", AddressOf OrbRefresh)
        If IsTrayEnabled() Then RunHook("托盘图标", AddressOf TrayShow)
        RunHook("检查启动器更新", Sub() CheckLauncherUpdate(False))
        RunHook("助手监听与工作流", AddressOf StartCassieAutomation)
        ' Not wrapped in RunHook: this Async Sub catches its own failures, and it returns to this
        ' method at its first Await without being waited for.
        StartMobileOnStartup()
    End Sub

    ''' <summary>
    ''' Runs one hook synchronously on the calling thread. An exception is logged with the hook's
    ''' name and swallowed, so the caller continues with the next hook.
    ''' </summary>
    Private Sub RunHook(Name As String, Hook As Action)
        Try
            Hook()
        Catch ex As Exception
            Logger.Warn(ex, $"[System] 启动项失败：{Name}", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>上次开启的手机连接服务与公网连接在启动时恢复，做法与助手的手机页面相同。</summary>
    Private Async Sub StartMobileOnStartup()
        ' Either setting is enough to start the server. With only FrpAutoConnect on, the server
        ' starts, MobileServerEnabled is saved as True, and then the public connection is made.
        Dim MobileEnabled = Settings.Get(Of Boolean)("MobileServerEnabled", Nothing)
        Dim FrpAuto = Settings.Get(Of Boolean)("FrpAutoConnect", Nothing)
        If Not MobileEnabled AndAlso Not FrpAuto Then Return
        Try
            ' Task.Run keeps the server start off the UI thread; after the Await, execution
            ' resumes on the UI thread's context.
            Await Task.Run(Function() StartMobileServer(Nothing, 3091))
            If Not MobileEnabled Then Settings.Set("MobileServerEnabled", True, Nothing)
        Catch ex As Exception
            Logger.Warn("[System] 启动时开启手机连接服务失败", LogBehavior.ToastIfDebug)
            ' If the server fails to start, the public connection is not attempted.
            Return
        End Try
        If Not FrpAuto Then Return
        Try
            Await ConnectFrpAsync()
        Catch ex As Exception
            Logger.Warn(ex, "[System] 启动时恢复公网连接失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>Windows 注销或关机时，同样运行退出时的保存与清理。</summary>
    Private Sub Application_SessionEnding(sender As Object, e As SessionEndingCancelEventArgs) Handles Me.SessionEnding
        ' The ?. operator skips the call when the main window was never created.
        FrmMain?.EndProgram(False)
    End Sub

#End Region

#Region "异常与提示"

    ''' <summary>
    ''' The current page's handler runs first and may set e.Handled. An exception thrown by that
    ''' handler is logged without a notice, so it does not replace the original error.
    ''' </summary>
    Private Sub OnDispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
        ' The current page may handle its own errors first (PageLaunchRight handles bad home-page XAML).
        Try
            Dim Page = TryCast(FrmMain?.PageRight, IDispatcherUnhandledException)
            If Page IsNot Nothing Then Page.DispatcherUnhandledException(sender, e)
        Catch ex As Exception
            Logger.Warn(ex, "[System] 页面处理异常时再次出错", LogBehavior.None)
        End Try
        If e.Handled Then Return
        ' Marking the exception handled keeps WPF from ending the process. The error is then
        ' reported through OnUserNotice as a feedback dialog.
        e.Handled = True
        Logger.Error(e.Exception, "程序出现未处理的异常", LogBehavior.AlertThenFeedback)
    End Sub

    Private Sub OnDomainUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' Only logged, with no notice to the user. TryCast yields Nothing when the thrown object
        ' is not an Exception.
        Logger.Error(TryCast(e.ExceptionObject, Exception), "程序出现未处理的异常，即将退出", LogBehavior.None)
    End Sub

    Private Sub OnUnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        ' SetObserved stops the runtime from escalating the task's exception, so it ends up only
        ' as a warning.
        e.SetObserved()
        Logger.Warn(e.Exception, "后台任务出现未处理的异常", LogBehavior.ToastIfDebug)
    End Sub

    ''' <summary>把日志中要求提示用户的内容显示出来：Toast 为提示条，Alert 为弹窗。</summary>
    Private Sub OnUserNotice(Message As String, Level As LogLevel, Behavior As LogBehavior, Ex As Exception)
        ' The short text appends only Ex.Message; the full Ex.ToString() appears only in the
        ' feedback dialog.
        Dim Text = If(Ex Is Nothing, Message, Message & "：" & Ex.Message)
        ' The toast and dialog checks are independent, so one behavior can produce both. Warn and
        ' above give a red hint, lower levels a blue one.
        If Behavior.HasFlag(LogBehavior.Toast) OrElse (ModeDebug AndAlso Behavior.HasFlag(LogBehavior.ToastIfDebug)) Then
            Hint(Text, If(Level >= LogLevel.Warn, HintType.Red, HintType.Blue), False)
        End If
        ' Example: Behavior Alert at level Info is not Feedback, so it gives a plain "提示" box.
        ' AlertThenFeedback at level Error gives "出现错误" with the detail text and a copy button.
        Dim Feedback = Behavior.HasFlag(LogBehavior.AlertThenFeedback) OrElse (ModeDebug AndAlso Behavior.HasFlag(LogBehavior.FeedbackIfDebug))
        If Not Feedback AndAlso Not Behavior.HasFlag(LogBehavior.Alert) Then Return
        Dim Title = If(Level >= LogLevel.Error, "出现错误", "提示")
        ' Shown later on the UI thread, so the thread that logged is not held up.
        RunInUi(Sub()
                    If Not Feedback Then
                        MyMsgBox(Text, Title, "确定", "", "", Level >= LogLevel.Error)
                        Return
                    End If
                    Dim Detail = Message & If(Ex Is Nothing, "", vbCrLf & vbCrLf & Ex.ToString())
                    ' A result of 2 matches the second button, 复制错误信息, and copies the message
                    ' together with the full exception text.
                    If MyMsgBox(Detail & vbCrLf & vbCrLf & "如需反馈，可复制以上信息，或在「设置 → 关于」导出诊断包。", Title, "确定", "复制错误信息", "", True) = 2 Then
                        ClipboardSet(Detail, True)
                    End If
                End Sub)
    End Sub

#End Region

End Class
