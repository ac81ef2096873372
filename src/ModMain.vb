Imports System.Reflection
Imports MeloongCore

Public Module ModMain

#Region "窗体与页面"

    Public FrmMain As FormMain

    Public FrmLaunchLeft As PageLaunchLeft
    Public FrmLaunchRight As PageLaunchRight
    Public FrmSetupLeft As PageSetupLeft
    Public FrmSetupLaunch As PageSetupLaunch
    Public FrmAboutDshl As PageAboutDshl
    Public FrmAssistantLeft As PageAssistantLeft
    Public FrmAssistant As PageAssistant
    Public FrmAssistantUpstream As PageAssistantUpstream
    Public FrmAssistantOrb As PageAssistantOrb
    Public FrmAssistantMobile As PageAssistantMobile
    Public FrmDshSelectLeft As PageDshSelectLeft
    Public FrmDshSelectRight As PageDshSelectRight
    Public FrmInstanceLeft As PageInstanceLeft
    Public FrmInstanceOverall As PageInstanceDshOverall
    Public FrmInstanceSetup As PageInstanceDshSetup
    Public FrmDownloadHarness As PageDownloadHarness
    Public FrmPlugin As PagePlugin
    Public FrmMarket As PageMarket

#End Region

#Region "提示"

    Public Enum HintType
        Blue
        Red
        Green
    End Enum

    ''' <summary>
    ''' 在主窗口左下角显示一条短暂的提示。可在任意线程调用。
    ''' </summary>
    Public Sub Hint(Text As String, Optional Type As HintType = HintType.Blue, Optional Log As Boolean = True)
        If Log Then Logger.Info($"[Hint] {Text}")
        If UiDispatcher Is Nothing Then Return
        RunInUi(Sub() FrmMain?.ShowHint(Text, Type))
    End Sub

    ''' <summary>
    ''' 刷新主窗口的任务按钮。可在任意线程调用；界面尚未启动时不做任何事。
    ''' </summary>
    Public Sub RefreshTaskButton()
        If UiDispatcher IsNot Nothing Then RefreshTaskButtonUi()
    End Sub
    ' Kept apart so that the code of a caller never names the window types unless the UI runs.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub RefreshTaskButtonUi()
        FrmMain?.BtnExtraDownload.ShowRefresh()
    End Sub

#End Region

#Region "弹窗"

    ''' <summary>
    ''' 在 UI 线程上构造并显示对话框；从其他线程调用时阻塞该线程直到对话框关闭。
    ''' 界面尚未启动时无法询问用户，返回 Nothing。
    ''' </summary>
    Private Function RunDialog(Of T)(Show As Func(Of T)) As T
        If UiDispatcher Is Nothing Then
            Logger.Warn("界面尚未启动，无法显示对话框", LogBehavior.None)
            Return Nothing
        End If
        Return RunDialogUi(Show)
    End Function
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function RunDialogUi(Of T)(Show As Func(Of T)) As T
        Dim App = System.Windows.Application.Current
        If App.Dispatcher.CheckAccess() Then Return Show()
        Return App.Dispatcher.Invoke(Show)
    End Function

    ''' <summary>
    ''' 构造一个对话框窗口并模态显示。返回被点击的按钮编号（从 1 开始），直接关闭窗口时返回 0。
    ''' CanClose 返回 False 时窗口保持打开（用于输入校验）。
    ''' </summary>
    Private Function ShowDialogWindow(Title As String, Content As UIElement, Buttons As String(), IsWarn As Boolean, HighLight As Boolean,
                                      Optional CanClose As Func(Of Integer, Boolean) = Nothing, Optional FocusTarget As UIElement = Nothing) As Integer
        Dim Result As Integer = 0
        Dim Win As New Window With {
            .Title = If(String.IsNullOrEmpty(Title), "提示", Title),
            .SizeToContent = SizeToContent.WidthAndHeight,
            .ResizeMode = ResizeMode.NoResize,
            .WindowStyle = WindowStyle.ToolWindow,
            .ShowInTaskbar = False,
            .MinWidth = 360, .MaxWidth = 640, .MaxHeight = 640}
        Win.SetResourceReference(Window.BackgroundProperty, "ColorBrushWindowBackground")
        If FrmMain IsNot Nothing AndAlso FrmMain.IsVisible Then
            Win.Owner = FrmMain
            Win.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            Win.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If
        Dim Root As New StackPanel With {.Margin = New Thickness(22, 18, 22, 16)}
        Dim LabTitle As New TextBlock With {.Text = Win.Title, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 10)}
        LabTitle.SetResourceReference(TextBlock.ForegroundProperty, If(IsWarn, "ColorBrushHighlightBrushRed", "ColorBrush2"))
        Root.Children.Add(LabTitle)
        Root.Children.Add(Content)
        Dim PanButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 16, 0, 0)}
        For i = 0 To Buttons.Length - 1
            If String.IsNullOrEmpty(Buttons(i)) Then Continue For
            Dim Index = i + 1
            Dim Btn As New Button With {.Content = Buttons(i), .MinWidth = 80, .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(8, 0, 0, 0),
                                        .IsDefault = (Index = 1), .IsCancel = (Index > 1 AndAlso Index = Buttons.Where(Function(b) Not String.IsNullOrEmpty(b)).Count)}
            If Index = 1 AndAlso HighLight Then Btn.SetResourceReference(Button.ForegroundProperty, If(IsWarn, "ColorBrushHighlightBrushRed", "ColorBrush2"))
            AddHandler Btn.Click, Sub()
                                      If CanClose IsNot Nothing AndAlso Not CanClose(Index) Then Return
                                      Result = Index
                                      Win.Close()
                                  End Sub
            PanButtons.Children.Add(Btn)
        Next
        Root.Children.Add(PanButtons)
        Win.Content = Root
        If FocusTarget IsNot Nothing Then AddHandler Win.Loaded, Sub() FocusTarget.Focus()
        Win.ShowDialog()
        Return Result
    End Function

    ''' <summary>
    ''' 显示一个消息框，返回用户点击的按钮编号（1 为第一个按钮）。直接关闭时视为点击最后一个按钮。
    ''' 可在任意线程调用：工作线程会等待用户作答。
    ''' </summary>
    Public Function MyMsgBox(Caption As String, Optional Title As String = "提示",
                             Optional Button1 As String = "确定", Optional Button2 As String = "", Optional Button3 As String = "",
                             Optional IsWarn As Boolean = False, Optional HighLight As Boolean = True, Optional ForceWait As Boolean = False,
                             Optional Button1Action As Action = Nothing, Optional Button2Action As Action = Nothing, Optional Button3Action As Action = Nothing) As Integer
        ' ForceWait: the box always waits for the user, on any thread.
        Dim Buttons = {If(String.IsNullOrEmpty(Button1), "确定", Button1), Button2, Button3}
        Dim Choice As Integer = RunDialog(
            Function()
                Dim Text As New TextBox With {.Text = If(Caption, ""), .IsReadOnly = True, .BorderThickness = New Thickness(0), .Background = System.Windows.Media.Brushes.Transparent,
                                             .TextWrapping = TextWrapping.Wrap, .MaxHeight = 460, .FontSize = 13.5,
                                             .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
                Text.SetResourceReference(TextBox.ForegroundProperty, "ColorBrush1")
                Dim Clicked = ShowDialogWindow(Title, Text, Buttons, IsWarn, HighLight)
                If Clicked = 0 Then
                    ' Closing the window counts as the last button (the cancel choice where there is one).
                    Clicked = Array.FindLastIndex(Buttons, Function(b) Not String.IsNullOrEmpty(b)) + 1
                End If
                Return Clicked
            End Function)
        Dim Actions = {Button1Action, Button2Action, Button3Action}
        If Choice >= 1 AndAlso Actions(Choice - 1) IsNot Nothing Then Actions(Choice - 1)()
        Return Choice
    End Function

    ''' <summary>
    ''' 显示一个输入框，返回输入的文本；取消或关闭时返回 Nothing。给出 ValidateRules 时，只有全部通过才能确定。
    ''' </summary>
    Public Function MyMsgBoxInput(Title As String, Optional Text As String = "", Optional DefaultInput As String = "",
                                  Optional ValidateRules As ObjectModel.Collection(Of Validate) = Nothing, Optional HintText As String = "",
                                  Optional Button1 As String = "确定", Optional Button2 As String = "取消",
                                  Optional IsWarn As Boolean = False, Optional IsMultiline As Boolean = False) As String
        Return RunDialog(
            Function() As String
                Dim Panel As New StackPanel
                If Not String.IsNullOrEmpty(Text) Then
                    Dim Lab As New TextBlock With {.Text = Text, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 10), .FontSize = 13.5}
                    Lab.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
                    Panel.Children.Add(Lab)
                End If
                Dim Box As New TextBox With {.Text = If(DefaultInput, ""), .MinWidth = 320, .Padding = New Thickness(4, 3, 4, 3),
                                            .AcceptsReturn = IsMultiline, .TextWrapping = If(IsMultiline, TextWrapping.Wrap, TextWrapping.NoWrap),
                                            .MinHeight = If(IsMultiline, 90, 0), .ToolTip = If(String.IsNullOrEmpty(HintText), Nothing, HintText)}
                Box.SelectAll()
                Panel.Children.Add(Box)
                Dim LabError As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 0), .Visibility = Visibility.Collapsed}
                LabError.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushHighlightBrushRed")
                Panel.Children.Add(LabError)
                If Not String.IsNullOrEmpty(HintText) Then
                    Dim LabHint As New TextBlock With {.Text = HintText, .FontSize = 11, .Margin = New Thickness(0, 4, 0, 0)}
                    LabHint.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
                    Panel.Children.Add(LabHint)
                End If
                Dim Check As Func(Of String) =
                    Function()
                        If ValidateRules Is Nothing Then Return ""
                        For Each Rule In ValidateRules
                            Dim Message = Rule.Validate(Box.Text)
                            If Not String.IsNullOrEmpty(Message) Then Return Message
                        Next
                        Return ""
                    End Function
                AddHandler Box.TextChanged, Sub()
                                                Dim Message = Check()
                                                LabError.Text = Message
                                                LabError.Visibility = If(Message = "", Visibility.Collapsed, Visibility.Visible)
                                            End Sub
                Dim Clicked = ShowDialogWindow(Title, Panel, {If(String.IsNullOrEmpty(Button1), "确定", Button1), Button2}, IsWarn, True,
                    Function(Index)
                        If Index <> 1 Then Return True
                        Dim Message = Check()
                        LabError.Text = Message
                        LabError.Visibility = If(Message = "", Visibility.Collapsed, Visibility.Visible)
                        Return Message = ""
                    End Function, Box)
                Return If(Clicked = 1, Box.Text, Nothing)
            End Function)
    End Function

    ''' <summary>
    ''' 显示一组单选项，返回确定时选中项的序号（从 0 开始）；取消、关闭或未选择时返回 Nothing。
    ''' </summary>
    Public Function MyMsgBoxSelect(Selections As List(Of IMyRadio), Optional Title As String = "提示",
                                   Optional Button1 As String = "确定", Optional Button2 As String = "取消", Optional IsWarn As Boolean = False) As Integer?
        Return RunDialog(
            Function() As Integer?
                Dim List As New StackPanel
                For Each Radio In Selections
                    List.Children.Add(DirectCast(CObj(Radio), UIElement))
                Next
                Dim Scroll As New ScrollViewer With {.Content = List, .MaxHeight = 420, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .MinWidth = 320}
                Dim Clicked = ShowDialogWindow(Title, Scroll, {If(String.IsNullOrEmpty(Button1), "确定", Button1), Button2}, IsWarn, True)
                List.Children.Clear()
                If Clicked <> 1 Then Return Nothing
                For i = 0 To Selections.Count - 1
                    If Selections(i).Checked Then Return i
                Next
                Return Nothing
            End Function)
    End Function

#End Region

#Region "主页参数替换"

    ''' <summary>
    ''' 替换主页内容或地址中的占位符：{user} {path} {version}，以及 ReplaceTime 时的 {date} {time}。
    ''' 每个替换值都先经过 Escape，以免破坏所在的 XAML 或 URL。
    ''' </summary>
    Public Function ArgumentReplace(Text As String, Escape As Func(Of String, String), Optional ReplaceTime As Boolean = True) As String
        If Text Is Nothing Then Return Nothing
        Dim Values As New Dictionary(Of String, String) From {
            {"{user}", Environment.UserName},
            {"{path}", Paths.Base},
            {"{version}", Assembly.GetExecutingAssembly().GetName().Version.ToString()}}
        If ReplaceTime Then
            Values("{date}") = Date.Now.ToString("yyyy/M/d")
            Values("{time}") = Date.Now.ToString("HH:mm:ss")
        End If
        For Each Pair In Values
            If Text.Contains(Pair.Key) Then Text = Text.Replace(Pair.Key, If(Escape Is Nothing, Pair.Value, Escape(Pair.Value)))
        Next
        Return Text
    End Function

#End Region

#Region "更新与任务"

    ''' <summary>更新包已下载校验，等待重启（或退出时）应用。</summary>
    Public IsUpdateWaitingRestart As Boolean

    ''' <summary>应用已就绪的启动器更新；Restart 为 True 时立即退出并重启。</summary>
    Public Sub UpdateRestart(Restart As Boolean)
        ApplyPendingLauncherUpdate(Restart)
    End Sub

    ''' <summary>是否有仍在进行的任务。ShowHint 为 True 时提示用户。</summary>
    Public Function HasDownloadingTask(Optional ShowHint As Boolean = False) As Boolean
        Dim Busy As Boolean
        SyncLock LoaderTaskbar
            Busy = LoaderTaskbar.Any(Function(l) l.State = LoadState.Loading OrElse l.State = LoadState.Waiting)
        End SyncLock
        If Busy AndAlso ShowHint Then Hint("还有任务正在进行，请等待任务结束。", HintType.Blue, False)
        Return Busy
    End Function

#End Region

End Module

''' <summary>
''' 图标：ui 开头的成员用于 MyIconButton.Logo（路径数据），uiInfo 是 Segoe MDL2 Assets 字形。
''' </summary>
Public Class Logo
    Public Shared ReadOnly uiClose As String = "M2,0 L8,6 L14,0 L16,2 L10,8 L16,14 L14,16 L8,10 L2,16 L0,14 L6,8 L0,2 Z"
    Public Shared ReadOnly uiInfo As String = ChrW(&HE946)
End Class
