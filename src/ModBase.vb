Imports System.Text.RegularExpressions
Imports MeloongCore

''' <summary>
''' 线程、路径与系统交互的基础方法。
''' WPF 只出现在 *Ui 结尾的私有方法与少数界面专用方法中：没有界面（测试、启动前）时，其余方法不会碰到 WPF。
''' </summary>
Public Module ModBase

#Region "状态与路径"

    ''' <summary>加载器的状态。</summary>
    Public Enum LoadState
        ''' <summary>尚未开始，或在组合加载器中排队。</summary>
        Waiting
        ''' <summary>
        ''' Start sets this for the length of a run, and WaitForExit and LoaderCombo keep polling
        ''' while a loader is in this state or in Waiting.
        ''' </summary>
        Loading
        ''' <summary>
        ''' A loader reaches this only when Run returned with no exception and no cancellation; a
        ''' later Start with the same input may then be skipped.
        ''' </summary>
        Finished
        Failed
        Canceled
    End Enum

    ''' <summary>调试模式：显示启动日志面板等调试信息。附加调试器运行时开启。</summary>
    Public ModeDebug As Boolean = Debugger.IsAttached

    ''' <summary>
    ''' 界面线程的 Dispatcher，由 Application 启动时设置（类型为 Object，使没有 WPF 的环境不必加载它）。
    ''' 为 Nothing 时界面尚未启动，RunInUi 直接在当前线程运行。
    ''' </summary>
    Public UiDispatcher As Object = Nothing

    ''' <summary>注册表中本程序的子键名（HKCU\Software\ 下）。</summary>
    Public Const RegFolder As String = "DSHL"

    ''' <summary>程序的临时文件夹（已创建），以目录分隔符结尾。</summary>
    Public ReadOnly PathTemp As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DSHL")).FullName & Path.DirectorySeparatorChar

    ''' <summary>
    ''' Shared by all callers and changed only through Interlocked.Increment, so two folders
    ''' requested in the same second by one process still get different names.
    ''' </summary>
    Private TaskTempCount As Integer = 0
    ''' <summary>
    ''' 为一个任务新建一个空的临时文件夹并返回其路径（以目录分隔符结尾）。
    ''' RequireNonSpace 为 True 时，路径中不含空格（若临时目录含空格，则改放在其所在盘的根目录下）。
    ''' </summary>
    Public Function RequestTaskTempFolder(Optional RequireNonSpace As Boolean = False) As String
        Dim Root = PathTemp & "TaskTemp" & Path.DirectorySeparatorChar
        ' Example: the root C:\My Temp\DSHL\TaskTemp\ contains a space, so the root becomes
        ' C:\DSHLTemp\, built on the drive root that Path.GetPathRoot returns.
        If RequireNonSpace AndAlso Root.Contains(" ") Then Root = Path.Combine(Path.GetPathRoot(Root), "DSHLTemp") & Path.DirectorySeparatorChar
        ' The folder name joins a 14-digit local timestamp to the second, the process id and the
        ' counter with hyphens.
        Dim Folder = Root & $"{Date.Now:yyyyMMddHHmmss}-{Environment.ProcessId}-{Interlocked.Increment(TaskTempCount)}" & Path.DirectorySeparatorChar
        ' A leftover folder of the same name is deleted with its contents, so the caller always
        ' gets an empty folder.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    Private UuidCount As Integer = 0
    ''' <summary>返回一个本次运行内不重复的整数。</summary>
    Public Function GetUuid() As Integer
        Return Interlocked.Increment(UuidCount)
    End Function

#End Region

#Region "线程"

    ''' <summary>
    ''' 在界面线程运行。已在界面线程，或界面尚未启动时，直接运行。
    ''' ForceWait 为 False 时从其他线程调用不等待其完成，异常只记录日志；为 True 时等待完成并传出异常。
    ''' </summary>
    Public Sub RunInUi(Action As Action, Optional ForceWait As Boolean = False)
        If UiDispatcher IsNot Nothing Then
            InvokeUi(Action, ForceWait)
        ElseIf ForceWait Then
            ' With no UI yet, the action runs here and any exception reaches the caller.
            Action()
        Else
            ' Without a window, actions that update the screen fail; that is only logged.
            Try
                Action()
            Catch ex As Exception
                Logger.Warn(ex, "界面任务出错", LogBehavior.None)
            End Try
        End If
    End Sub
    Private Sub InvokeUi(Action As Action, ForceWait As Boolean)
        Dim Dispatcher = DirectCast(UiDispatcher, System.Windows.Threading.Dispatcher)
        ' On the UI thread the action runs inline whatever ForceWait says, so its exceptions go
        ' straight to the caller.
        If Dispatcher.CheckAccess() Then
            Action()
        ElseIf ForceWait Then
            ' Invoke blocks this thread until the UI thread has run the action and passes its
            ' exception back, so the UI thread must not be waiting on this thread at the same
            ' time.
            Dispatcher.Invoke(Action)
        Else
            Dispatcher.BeginInvoke(Action)
        End If
    End Sub

    ''' <summary>在界面线程运行并等待其完成，异常会传给调用方。</summary>
    Public Sub RunInUiWait(Action As Action)
        RunInUi(Action, True)
    End Sub
    ''' <summary>在界面线程运行并等待其完成，返回其结果。</summary>
    Public Function RunInUiWait(Of T)(Func As Func(Of T)) As T
        Dim Result As T = Nothing
        ' The closure writes Result, and because ForceWait returns only after the function has
        ' run, Result holds its value by the next line.
        RunInUi(Sub() Result = Func(), True)
        Return Result
    End Function

    ''' <summary>在后台线程池运行。未处理的异常记录日志并提示。</summary>
    Public Sub RunInThread(Action As Action)
        ThreadPool.QueueUserWorkItem(Sub() RunGuarded(Action, "后台任务"))
    End Sub

    ''' <summary>在新的后台线程运行并返回该线程。未处理的异常记录日志并提示。</summary>
    Public Function RunInNewThread(Action As Action, Name As String, Optional Priority As ThreadPriority = ThreadPriority.Normal) As Thread
        Dim NewThread As New Thread(Sub() RunGuarded(Action, Name)) With {.Name = Name, .IsBackground = True, .Priority = Priority}
        NewThread.Start()
        Return NewThread
    End Function

    Private Sub RunGuarded(Action As Action, Name As String)
        Try
            Action()
        Catch ex As Exception When TypeOf ex Is ThreadInterruptedException OrElse TypeOf ex Is OperationCanceledException
            Logger.Info($"[Thread] {Name} 已中止")
        Catch ex As Exception
            Logger.Error(ex, $"{Name}出现未处理的异常", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

#End Region

#Region "系统交互"

    ''' <summary>启动进程并返回它；无法启动时抛出异常。</summary>
    Public Function StartProcess(StartInfo As ProcessStartInfo) As Process
        Dim Result = Process.Start(StartInfo)
        ' Process.Start can return Nothing when it starts no new process, so a null result becomes
        ' an exception.
        If Result Is Nothing Then Throw New InvalidOperationException($"无法启动进程：{StartInfo.FileName}")
        Return Result
    End Function

    ''' <summary>用系统默认浏览器打开网址。</summary>
    Public Sub OpenWebsite(Url As String)
        Try
            ' UseShellExecute must be True for a URL to be handed to the default browser.
            Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
        Catch ex As Exception
            Logger.Error(ex, $"无法打开网页：{Url}", LogBehavior.Toast)
        End Try
    End Sub

    ''' <summary>在资源管理器中打开文件夹；给出文件时打开其所在文件夹并选中它。</summary>
    Public Sub OpenExplorer(Location As String)
        Try
            ' File.Exists is False for folders and missing paths, and those are passed as a plain
            ' quoted path; the file C:\a\b.txt gives /select,"C:\a\b.txt".
            Dim Arguments = If(File.Exists(Location), $"/select,""{Location}""", $"""{Location}""")
            Process.Start(New ProcessStartInfo("explorer.exe", Arguments) With {.UseShellExecute = True})
        Catch ex As Exception
            Logger.Error(ex, $"无法打开文件夹：{Location}", LogBehavior.Toast)
        End Try
    End Sub

    ''' <summary>把文本复制到剪贴板（在界面线程进行）；ShowHint 为 True 时提示已复制。</summary>
    Public Sub ClipboardSet(Text As String, Optional ShowHint As Boolean = True)
        ' The clipboard is used on the UI thread, and the caller does not wait, so errors show as
        ' a toast instead of being thrown.
        RunInUi(Sub()
                    Try
                        SetClipboardUi(Text)
                        If ShowHint Then Hint("已复制！", HintType.Green, False)
                    Catch ex As Exception
                        Logger.Error(ex, "复制到剪贴板失败", LogBehavior.Toast)
                    End Try
                End Sub)
    End Sub
    Private Sub SetClipboardUi(Text As String)
        Clipboard.SetText(If(Text, ""))
    End Sub

#End Region

#Region "文本"

    ''' <summary>取字符串开头的数字，无法识别时为 0。</summary>
    Public Function Val(Input As Object) As Double
        Try
            ' Conversion.Val reads the leading number and ignores the rest, so "3.5GB" gives 3.5,
            ' "abc" gives 0, and Nothing becomes "" and gives 0.
            Return Conversion.Val(If(Input?.ToString(), ""))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>把路径中的当前用户名（Users\名称、home/名称）替换为 ***。</summary>
    Public Function FilterUserName(Text As String) As String
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Environment.UserName) Then Return Text
        ' Example with the user name dev: C:\Users\dev\a.log becomes C:\Users\***\a.log.
        ' C:\Users\developer is left alone, because the name must be followed by a separator, a
        ' quote, whitespace or the end. Case is ignored.
        Return Regex.Replace(Text, "(?i)([\\/](?:Users|home)[\\/])" & Regex.Escape(Environment.UserName) & "(?=[\\/""'\s]|$)", "$1***")
    End Function

    ''' <summary>把网址中的 token 参数与 Bearer 凭据替换为 ***。</summary>
    Public Function FilterAccessToken(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return Text
        ' Example: ?token=abc&x=1 becomes ?token=***&x=1, because the value stops at &, whitespace
        ' or a quote.
        Text = Regex.Replace(Text, "(?i)([?&#]token=)[^&\s""']+", "$1***")
        Return Regex.Replace(Text, "(?i)(bearer\s+)[^\s""']+", "$1***")
    End Function

#End Region

#Region "界面"

    Public Function ToVisibility(Visible As Boolean) As Visibility
        Return If(Visible, Visibility.Visible, Visibility.Collapsed)
    End Function

    ''' <summary>把 XAML 文本解析为对象（界面线程调用）。</summary>
    Public Function GetObjectFromXML(Xaml As String) As Object
        Return Markup.XamlReader.Parse(Xaml)
    End Function

#End Region

End Module
