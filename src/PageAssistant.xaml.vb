' Hosts the assistant chat page, which mirrors a shared conversation owned by ModCassie and does
' not keep its own. Whenever the shared state raises CassieChanged, SharedChatChanged copies the
' snapshot, busy flag and status into this page's fields, then Render rebuilds every bubble from
' History. Send hands user text to SendCassieAsync, and the replies come back through that same
' change event. While a request is running, a single status line sits below the bubbles, and any
' error is shown as a final red bubble.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Newtonsoft.Json.Linq

Public Class PageAssistant
Inherits MyPageRight

    '当前的持有对话记录
    Private History As New List(Of JObject)
    Private Busy As Boolean = False
    ''' <summary>
    ''' Nothing means no error bubble is shown. Both SharedChatChanged and RoundFailed set it.
    ''' </summary>
    Private LastError As String = Nothing

    '加载时
    Private Sub PageAssistant_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        ' The handler is removed before it is added so that a page which is unloaded and loaded
        ' again stays subscribed exactly once.
        RemoveHandler ModCassie.CassieChanged, AddressOf SharedChatChanged
        AddHandler ModCassie.CassieChanged, AddressOf SharedChatChanged
        SharedChatChanged()
        PickupPendingText()
        ' Settings are refreshed and the first render happens only on the first load, although the
        ' shared chat is resynced on every load.
        If Not InitializedChat Then
            Me.InitializedChat = True
            SettingService.RefreshSettings(Me)
            Render()
        End If
    End Sub

    '拾取其他页面传来的文本，并填入到输入框
    Public Sub PickupPendingText()
        ' If no text is waiting, the input box keeps whatever it already holds.
        Dim pendingText As String = TakePendingAnalyzeText()
        If pendingText Is Nothing Then Exit Sub
        TextInput.Text = pendingText
        Try
            TextInput.Focus()
        Catch
        End Try
    End Sub

#Region "对话流程"

    Private StatusItem As TextBlock = Nothing
    Private InitializedChat As Boolean = False

    '清空聊天
    Public Sub ClearChat()
        ' Clearing is refused while a reply is pending, so that a running round cannot write into
        ' a conversation that was just wiped.
        If Busy Then
            Hint("正在等待回复，请稍后再清空", HintType.Blue, True)
            Return
        End If
        ModCassie.ClearCassie()
        ' History is re-read from the shared snapshot instead of being set to an empty list, so
        ' the page shows whatever ModCassie kept after clearing.
        History = CassieSnapshot()
        LastError = Nothing
        Render()
        Hint("已清空对话", HintType.Green, True)
    End Sub

    Private Sub SharedChatChanged()
        ModBase.RunInUi(Sub()
                            History = CassieSnapshot()
                            Busy = CassieBusy
                            ' A status is shown as an error only when no request is running. For
                            ' example, Busy=False with status "timeout" gives LastError "timeout",
                            ' while a busy status goes to the status line instead.
                            LastError = If(Not Busy AndAlso CassieStatus <> "", CassieStatus, Nothing)
                            SetBusy(Busy)
                            Render()
                            ' Val turns a missing or non-numeric setting into 0, which selects the
                            ' first item (默认模式). A stored "2" selects 只读模式.
                            If Not Busy Then ComboPermission.SelectedIndex = Val(Settings.Get(Of String)("AssistantPermissionMode", Nothing))
                            ' This must come after Render, because Render clears PanChat and drops
                            ' StatusItem. SetStatus then creates a fresh status line at the end.
                            If Busy Then SetStatus(CassieStatus)
                        End Sub, False)
    End Sub

    Private Sub SharedChatUnloaded(sender As Object, e As EventArgs) Handles Me.Unloaded
        RemoveHandler ModCassie.CassieChanged, AddressOf SharedChatChanged
    End Sub

    '标题栏按钮
    Private Sub BtnSave_Click() Handles BtnSave.Click
        FrmAssistantLeft.ItemUpstream.IsSelected = True
    End Sub
    Private Sub BtnClearChat_Click() Handles BtnClearChat.Click
        ClearChat()
    End Sub
    Private Sub BtnRefreshKnowledge_Click() Handles BtnRefreshKnowledge.Click
        RunInNewThread(Sub()
                           Try
                               Dim Target = ModPluginExperience.CapturePluginTarget()
                               Hint($"已重新读取 {Target.Display} 的插件列表（{ModPluginExperience.ReadInstalledPlugins(Target).Count} 个）", HintType.Green)
                           Catch ex As Exception
                               Hint("读取插件列表失败：" & ex.Message, HintType.Red)
                           End Try
                       End Sub, "刷新插件信息")
    End Sub

    '中止
    Private Sub StopChat(sender As Object, e As EventArgs) Handles BtnStop.Click
        ModCassie.StopCassie()
    End Sub

    Private Sub TextInput_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TextInput.PreviewKeyDown
        ' Enter alone sends, and marking the event handled stops the key from reaching the box.
        ' Shift+Enter is not handled here.
        If e.Key = Key.Enter AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = 0 Then
            e.Handled = True
            Send()
        End If
    End Sub

    Private Sub SetBusy(Value As Boolean)
        Busy = Value
        ' Input and Send stay enabled in both states. Only the permission combo and the Stop
        ' button follow the busy flag.
        TextInput.IsEnabled = True
        BtnSend.IsEnabled = True
        ComboPermission.IsEnabled = If(Value, False, True)
        BtnStop.Visibility = If(Value, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub SetStatus(Text As String)
        ' The status line is created lazily, once, at the current end of the chat. Later calls
        ' only replace its text.
        If StatusItem Is Nothing Then
            StatusItem = New TextBlock() With {
                .FontSize = 11,
                .Opacity = 0.55,
                .Margin = New Thickness(2, 2, 0, 2),
                .TextWrapping = TextWrapping.Wrap
            }
            PanChat.Children.Add(StatusItem)
        End If
        StatusItem.Text = Text
        ScrollToEnd()
    End Sub

    Private Sub RemoveStatus()
        If StatusItem IsNot Nothing Then
            PanChat.Children.Remove(StatusItem)
            StatusItem = Nothing
        End If
    End Sub

    Private Sub RoundDone()
        RemoveStatus()
        SetBusy(False)
        Render()
    End Sub

    Private Sub RoundFailed(Msg As String)
        RemoveStatus()
        ' The message is kept in LastError so that it survives the Render that follows and any
        ' later re-render, until LastError is cleared or overwritten.
        LastError = "对话失败：" & Msg & vbCrLf & "请检查左侧的 API 地址、Key 与模型配置后重试。"
        SetBusy(False)
        Render()
    End Sub

#End Region

#Region "UI 渲染"

    Private Sub Render()
        PanChat.Children.Clear()
        ' Children.Clear has already detached the old status block, so the reference is dropped to
        ' let SetStatus build a new one.
        StatusItem = Nothing
        ' When the conversation is empty, the page shows only the greeting and returns early, so
        ' LastError is not displayed in that case.
        If History.Count = 0 Then
            PanChat.Children.Add(MakeBubble("助手",
                "你好，我是启动鱼 🌸" & vbCrLf &
                "遇到报错、启动失败、插件安装问题都可以直接发给我；日志页面和任务管理的失败项上也有「交给 Agent 分析」按钮，会自动把内容带过来。" & vbCrLf &
                "我可以查看已连接实例的会话、派发任务、协调跨实例工作流，任务完成后汇报通知。也可以管理插件与排查报错。" & vbCrLf & vbCrLf &
                "使用前请在「助手 → 默认上游」配置 API 地址、Key 和模型（默认兼容 DeepSeek 官方接口，只需填 Key）。",
                False))
            ScrollToEnd()
            Exit Sub
        End If
        For Each item In History
            ' A missing key reads as "". Roles other than "user" and "assistant" are skipped, and
            ' so are assistant entries whose content is blank.
            Dim role = If(item("role") Is Nothing, "", item("role").ToString)
            Dim content = If(item("content") Is Nothing, "", item("content").ToString)
            Select Case role
                Case "user"
                    PanChat.Children.Add(MakeBubble("你", content, True))
                Case "assistant"
                    If String.IsNullOrWhiteSpace(content) Then Continue For
                    PanChat.Children.Add(MakeBubble("助手", content, False))
            End Select
        Next
        '末尾的错误信息
        If LastError IsNot Nothing Then PanChat.Children.Add(MakeBubble("错误", LastError, False, IsError:=True))
        ScrollToEnd()
    End Sub

    '内建一个对话气泡，用于实现按字选中
    Private Function MakeBubble(Role As String, Text As String, IsUser As Boolean,
                                Optional IsTool As Boolean = False, Optional IsError As Boolean = False) As Border
        Dim bubble As New Border() With {
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(14, 10, 14, 10),
            .Margin = New Thickness(0, 4, 0, 4),
            .BorderThickness = New Thickness(1),
            .BorderBrush = DirectCast(FindResource("ColorBrushGray6"), Brush)
        }
        ' User bubbles and all other bubbles take their backgrounds from two different theme
        ' resources.
        bubble.Background = DirectCast(FindResource(If(IsUser, "ColorBrush7", "ColorBrushHalfWhite")), Brush)
        Dim sp As New StackPanel()
        sp.Children.Add(New TextBlock() With {.Text = Role, .FontSize = 10, .Opacity = 0.55, .Margin = New Thickness(0, 0, 0, 2)})
        '这里手搓一个只读 TextBox，不然就不能按字选择了……
        Dim body As New TextBox() With {
            .Text = Text,
            .TextWrapping = TextWrapping.Wrap,
            .FontSize = 12.5,
            .IsReadOnly = True,
            .IsReadOnlyCaretVisible = True,
            .BorderThickness = New Thickness(0),
            .Background = Brushes.Transparent,
            .Padding = New Thickness(0),
            .IsTabStop = False,
            .Cursor = Cursors.IBeam
        }
        If IsTool Then body.FontFamily = New FontFamily("Consolas")
        If IsError Then body.Foreground = New SolidColorBrush(Color.FromRgb(&HD9, &H3B, &H30))
        sp.Children.Add(body)
        bubble.Child = sp
        Return bubble
    End Function

    Private Sub ScrollToEnd()
        ' The null-conditional call lets rendering run even before the scroll viewer exists.
        PanChatScroll?.ScrollToEnd()
    End Sub

#End Region

#Region "发送"

    Private Async Sub Send() Handles BtnSend.Click
        Dim Text As String = TextInput.Text.Trim
        ' The text is trimmed before the check, so input made only of whitespace sends nothing and
        ' stays in the box.
        If Text = "" Then Exit Sub
        If Not IsAssistantConfigured() Then
            Hint("请先在助手的「默认上游」中配置启动鱼模型。", HintType.Red, True)
            Exit Sub
        End If
        ' The box is cleared before awaiting. If the send throws, the text is not restored, and
        ' the exception message becomes the trailing error bubble.
        TextInput.Text = ""
        Try
            Await SendCassieAsync(Text)
        Catch ex As Exception
            LastError = ex.Message
            Render()
        End Try
    End Sub

#End Region

End Class
