' Builds a chat panel with a scrolling transcript on top, a status line, and a footer holding a
' multi-line input box and a round send/stop button. The constructor wires clicks and Enter to
' Submit. Submit either adds text to a busy conversation, stops it, or starts a new send guarded
' by the Sending flag. While loaded, the panel listens to ModCassie.CassieChanged, and each
' notification runs Changed on the UI thread. Changed refreshes the button and status, and
' rebuilds the transcript only when the message history differs from the last one rendered.
' UpdateSend is shared by Changed and the text handler, so the button follows both the busy state
' and the input.
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

''' <summary>
''' Laid out as three rows: transcript, status line and footer.
''' </summary>
Friend Class OrbCassieChat
    Inherits Grid

    ''' <summary>
    ''' Holds one child per rendered message, or the empty-state prompt; Changed clears and refills
    ''' it on every rebuild.
    ''' </summary>
    Private ReadOnly Transcript As New StackPanel() With {
        .Margin = New Thickness(8, 6, 8, 6)}
    Private ReadOnly Scroll As New ScrollViewer() With {
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
        .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
    ''' <summary>
    ''' MinHeight and MaxHeight let the box grow with wrapped lines up to 118 pixels, after which
    ''' its own scrollbar takes over.
    ''' </summary>
    Private ReadOnly Input As New TextBox() With {
        .AcceptsReturn = True,
        .TextWrapping = TextWrapping.Wrap,
        .MinHeight = 46,
        .MaxHeight = 118,
        .BorderThickness = New Thickness(0),
        .Background = Brushes.Transparent,
        .Padding = New Thickness(14, 12, 4, 12),
        .FontSize = 13,
        .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
    ''' <summary>
    ''' The "↑" text is only initial content; UpdateSend replaces it with an arrow or a square
    ''' shape.
    ''' </summary>
    Private ReadOnly Send As New Button() With {.Content = "↑", .Width = 30, .Height = 30, .Margin = New Thickness(7), .VerticalAlignment = VerticalAlignment.Bottom}
    Private ReadOnly Status As New TextBlock() With {.FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(10, 6, 10, 8), .TextWrapping = TextWrapping.Wrap, .MaxHeight = 36}
    ''' <summary>
    ''' Joined string form of the last rendered history, compared in Changed to skip rebuilding an
    ''' unchanged transcript.
    ''' </summary>
    Private LastKey As String
    ''' <summary>
    ''' True only while a send started from the idle state is in flight, so Enter and a click cannot
    ''' start two at once.
    ''' </summary>
    Private Sending As Boolean

    Public Sub New()
        ' Row 0 takes the leftover height while rows 1 and 2 size to content, so the transcript
        ' shrinks as the input box grows.
        RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Scroll.Content = Transcript
        Children.Add(Scroll)
        Grid.SetRow(Status, 1)
        Children.Add(Status)

        Dim Footer As New DockPanel() With {.LastChildFill = True}
        ' The IsEnabled trigger greys the button, which UpdateSend relies on when there is nothing
        ' to send.
        Send.Style = XamlReader.Parse("<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='Button'><Setter Property='Foreground' Value='White'/><Setter Property='Cursor' Value='Hand'/><Setter Property='FontSize' Value='20'/><Setter Property='Template'><Setter.Value><ControlTemplate TargetType='Button'><Border x:Name='B' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' CornerRadius='15' Background='#2E70E8'><ContentPresenter HorizontalAlignment='Center' VerticalAlignment='Center'/></Border><ControlTemplate.Triggers><Trigger Property='IsMouseOver' Value='True'><Setter TargetName='B' Property='Background' Value='#1D5BC9'/></Trigger><Trigger Property='IsPressed' Value='True'><Setter TargetName='B' Property='Opacity' Value='.75'/></Trigger><Trigger Property='IsEnabled' Value='False'><Setter TargetName='B' Property='Background' Value='#E4E9F2'/><Setter Property='Foreground' Value='#9BA9BE'/></Trigger></ControlTemplate.Triggers></ControlTemplate></Setter.Value></Setter></Style>")
        ' 不使用 WPF 默认黑描边焦点框和默认编辑栏
        Input.Template = XamlReader.Parse("<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='TextBox'><ScrollViewer x:Name='PART_ContentHost' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' Margin='0' Focusable='False'/></ControlTemplate>")
        Input.Foreground = New SolidColorBrush(Color.FromRgb(&H2E, &H35, &H41))
        Input.CaretBrush = New SolidColorBrush(Color.FromRgb(&H2E, &H70, &HE8))
        Input.SelectionBrush = New SolidColorBrush(Color.FromRgb(&HCF, &HE0, &HFC))
        DockPanel.SetDock(Send, Dock.Right)
        Footer.Children.Add(Send)
        Dim InputHost As New Grid()
        ' Overlays Input in the same Grid cell; IsHitTestVisible False lets clicks on the hint
        ' reach the TextBox.
        Dim Placeholder As New TextBlock() With {.Text = "把目标交给启动鱼…", .Foreground = New SolidColorBrush(Color.FromRgb(&H94, &H9D, &HAC)), .Margin = New Thickness(14, 12, 0, 0), .FontSize = 13, .IsHitTestVisible = False}
        InputHost.Children.Add(Input)
        InputHost.Children.Add(Placeholder)
        Footer.Children.Add(InputHost)
        ' Shows the hint only for an empty box and re-evaluates the button on every edit.
        AddHandler Input.TextChanged, Sub()
                                          Placeholder.Visibility = If(Input.Text.Length = 0, Visibility.Visible, Visibility.Collapsed)
                                          UpdateSend()
                                      End Sub
        Dim FooterBorder As New Border() With {.Child = Footer, .Background = New SolidColorBrush(Color.FromRgb(&HF6, &HF7, &HF9)), .CornerRadius = New CornerRadius(18), .BorderBrush = New SolidColorBrush(Color.FromRgb(&HE7, &HEA, &HF0)), .BorderThickness = New Thickness(1), .Margin = New Thickness(6, 0, 6, 6)}
        FooterBorder.CornerRadius = New CornerRadius(16)
        FooterBorder.Background = New SolidColorBrush(Color.FromRgb(&HF9, &HFA, &HFC))
        Dim FooterBorderBrush As New SolidColorBrush(Color.FromRgb(&HE2, &HE7, &HEF))
        FooterBorder.BorderBrush = FooterBorderBrush
        ' Picks the border colour by priority: keyboard focus first, then hover, then rest. It
        ' animates there over 140 ms from the current colour, and each new BeginAnimation replaces
        ' the running one, so fast enter and leave events do not pile up.
        Dim AnimateFooterBorder As Action =
            Sub()
                Dim Target = If(Input.IsKeyboardFocusWithin, Color.FromRgb(&H73, &H9E, &HE9),
                          If(FooterBorder.IsMouseOver, Color.FromRgb(&HC2, &HCF, &HE4), Color.FromRgb(&HE2, &HE7, &HEF)))
                FooterBorderBrush.BeginAnimation(
                    SolidColorBrush.ColorProperty,
                    New ColorAnimation(Target, TimeSpan.FromMilliseconds(140)))
            End Sub
        AddHandler Input.GotKeyboardFocus, Sub() AnimateFooterBorder()
        AddHandler Input.LostKeyboardFocus, Sub() AnimateFooterBorder()
        AddHandler FooterBorder.MouseEnter, Sub() AnimateFooterBorder()
        AddHandler FooterBorder.MouseLeave, Sub() AnimateFooterBorder()
        Dim Bottom As New StackPanel()
        Bottom.Children.Add(FooterBorder)
        Bottom.Children.Add(New TextBlock() With {.Text = "Enter 发送 · Shift+Enter 换行", .FontSize = 10, .Foreground = New SolidColorBrush(Color.FromRgb(&H8F, &H95, &HA0)), .Margin = New Thickness(12, 0, 12, 4)})
        Grid.SetRow(Bottom, 2)
        Children.Add(Bottom)

        AutomationProperties.SetName(Input, "给启动鱼的消息")
        ' Focus is queued at Input priority so it runs after the mouse-down has been processed,
        ' setting both logical and keyboard focus.
        AddHandler Input.PreviewMouseLeftButtonDown, Sub() Input.Dispatcher.BeginInvoke(DispatcherPriority.Input, New Action(Sub()
                                                                                                                                 Input.Focus()
                                                                                                                                 Keyboard.Focus(Input)
                                                                                                                             End Sub))
        ' The button passes True so an empty box while busy stops the assistant; Enter passes
        ' False, so Enter on an empty box never stops it.
        AddHandler Send.Click, Async Sub() Await Submit(True)
        AddHandler Input.PreviewKeyDown, Async Sub(sender, e)
                                             ' Enter without Shift is swallowed and submits;
                                             ' Shift+Enter falls through to AcceptsReturn and
                                             ' inserts a newline.
                                             If e.Key = Key.Enter AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = 0 Then
                                                 e.Handled = True
                                                 Await Submit(False)
                                             End If
                                         End Sub
        ' Removing before adding keeps a repeated Loaded from subscribing twice; the direct call
        ' renders the current state at once.
        AddHandler Loaded, Sub()
                               RemoveHandler ModCassie.CassieChanged, AddressOf Changed
                               AddHandler ModCassie.CassieChanged, AddressOf Changed
                               Changed()
                           End Sub
        ' Detaching stops the shared event from updating a panel that is no longer in the tree.
        AddHandler Unloaded, Sub() RemoveHandler ModCassie.CassieChanged, AddressOf Changed
    End Sub

    ''' <summary>
    ''' The event may be raised off the UI thread, so all work goes through RunInUi.
    ''' </summary>
    Private Sub Changed()
        RunInUi(Sub()
                    UpdateSend()

                    Dim ConnectedCount As Integer = ModLauncherLink.ConnectedLauncherInstances().Count()
                    ' A non-empty CassieStatus takes precedence; otherwise the text reports
                    ' whether any instances are connected.
                    Status.Text = If(ModCassie.CassieStatus <> "", ModCassie.CassieStatus,
                        If(ConnectedCount = 0, "暂无连接实例 · 可以直接与启动鱼对话", "已连接 " & ConnectedCount & " 个实例 · 启动鱼自动协调"))
                    ' Keeps user and assistant messages with content, then uses
                    ' Reverse/Take/Reverse to keep the last 60 in original order. For example, 75
                    ' eligible messages yield messages 16 to 75.
                    Dim History = ModCassie.CassieSnapshot().Where(Function(m) {"user", "assistant"}.Contains(CType(m("role"), String)) AndAlso Not String.IsNullOrEmpty(CType(m("content"), String))).Reverse.Take(60).Reverse.ToArray()
                    ' Comparing this key with LastKey avoids rebuilding on notifications that only
                    ' changed status or busy state; an empty transcript always forces a build.
                    Dim Key As String = String.Join("|", History.Select(Function(m) m.ToString()))
                    If LastKey <> Key OrElse Transcript.Children.Count <= 0 Then
                        Dim Viewport = Scroll.VerticalOffset
                        ' The view follows new messages only if it was within 32 pixels of the
                        ' bottom. For example, ScrollableHeight 500 and offset 480 leave 20, so it
                        ' follows.
                        Dim FollowBottom = Scroll.ScrollableHeight - Scroll.VerticalOffset < 32
                        LastKey = Key
                        Transcript.Children.Clear()
                        ' With no history, a heading, subtitle and suggestion buttons are shown
                        ' instead.
                        If History.Length = 0 Then
                            Transcript.Children.Add(New TextBlock() With {.Text = "把目标交给启动鱼", .FontSize = 20, .FontWeight = FontWeights.SemiBold, .Foreground = New SolidColorBrush(Color.FromRgb(&H28, &H2C, &H34)), .Margin = New Thickness(10, 10, 10, 8)})
                            Transcript.Children.Add(New TextBlock() With {.Text = "安排会话协作，跟进任务，再向你汇报。", .TextWrapping = TextWrapping.Wrap, .FontSize = 13, .Foreground = Brushes.Gray, .Margin = New Thickness(10, 0, 10, 12)})
                            For Each Suggestion In {"查看已连接实例和会话", "汇报当前任务进度", "帮我安排多会话协作"}
                                Dim Text = Suggestion
                                Dim Button As New Button() With {.Content = Text & "  ›", .HorizontalContentAlignment = HorizontalAlignment.Left, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(8, 0, 8, 6), .BorderThickness = New Thickness(0), .Background = New SolidColorBrush(Color.FromRgb(&HF5, &HF7, &HFB)), .Foreground = New SolidColorBrush(Color.FromRgb(&H4D, &H56, &H66)), .Cursor = Cursors.Hand}
                                Button.Style = XamlReader.Parse("<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='Button'><Setter Property='FontSize' Value='12'/><Setter Property='Template'><Setter.Value><ControlTemplate TargetType='Button'><Border x:Name='B' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' Background='#F5F7FB' CornerRadius='10' Padding='{TemplateBinding Padding}'><ContentPresenter HorizontalAlignment='Left'/></Border><ControlTemplate.Triggers><Trigger Property='IsMouseOver' Value='True'><Setter TargetName='B' Property='Background' Value='#EAF1FC'/></Trigger><Trigger Property='IsPressed' Value='True'><Setter TargetName='B' Property='Background' Value='#DBE7FA'/></Trigger></ControlTemplate.Triggers></ControlTemplate></Setter.Value></Setter></Style>")
                                ' A suggestion only fills Input and puts the caret at the end; the
                                ' user still has to send it.
                                AddHandler Button.Click, Sub()
                                                             Input.Text = Text
                                                             Input.CaretIndex = Input.Text.Length
                                                             Input.Focus()
                                                         End Sub
                                Transcript.Children.Add(Button)
                            Next
                        End If
                        For Each m In History
                            ' User bubbles are indented 32 pixels on the left with a tinted
                            ' background; assistant text stays transparent with an 8-pixel right
                            ' margin.
                            Dim IsUser = CStr(m("role")) = "user"
                            Dim Doc = ModMarkdown.Render(CStr(m("content")), "", "", Me)
                            Doc.Foreground = New SolidColorBrush(Color.FromRgb(&H2D, &H31, &H39))
                            Doc.PagePadding = New Thickness(0)
                            ' Scrollbars are disabled so each message sizes to its content and
                            ' only the outer Scroll scrolls.
                            Dim Body As New RichTextBox() With {.Document = Doc, .IsReadOnly = True, .IsReadOnlyCaretVisible = False, .BorderThickness = New Thickness(0), .Background = Brushes.Transparent, .Padding = New Thickness(0), .VerticalScrollBarVisibility = ScrollBarVisibility.Disabled, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
                            Transcript.Children.Add(New Border() With {.Child = Body, .Padding = New Thickness(12, 9, 12, 9), .Margin = New Thickness(If(IsUser, 32, 0), 3, CDbl(If(IsUser, 0, 8)), 10), .CornerRadius = New CornerRadius(16), .Background = If(IsUser, New SolidColorBrush(Color.FromRgb(&HEE, &HF3, &HFC)), Brushes.Transparent)})
                        Next
                        ' Scrolling is queued at Loaded priority so layout of the new children has
                        ' run and ScrollableHeight includes them; otherwise the earlier offset is
                        ' restored.
                        If FollowBottom Then
                            Scroll.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub() Scroll.ScrollToEnd()))
                        Else
                            Scroll.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub() Scroll.ScrollToVerticalOffset(Viewport)))
                        End If
                    End If
                End Sub, False)
    End Sub

    ''' <summary>
    ''' The stop icon shows only when the assistant is busy and the box is blank; typing while busy
    ''' brings back the arrow for a follow-up message.
    ''' </summary>
    Private Sub UpdateSend()
        Dim Busy As Boolean = ModCassie.CassieBusy AndAlso String.IsNullOrWhiteSpace(Input.Text)
        If Busy Then
            ' The square takes Send.Foreground as it is now rather than binding to it.
            Send.Content = New Rectangle() With {.Width = 10, .Height = 10, .RadiusX = 2, .RadiusY = 2, .Fill = Send.Foreground}
        Else
            ' The arrow's stroke is bound to Send.Foreground so the style's disabled colour
            ' reaches it.
            Dim UpIcon As New Shapes.Path() With {.Data = Geometry.Parse("M 1,6 L 6,1 L 11,6 M 6,1 L 6,12"), .Width = 12, .Height = 13, .Stretch = Stretch.Uniform, .StrokeThickness = 1.8, .StrokeStartLineCap = PenLineCap.Round, .StrokeEndLineCap = PenLineCap.Round, .StrokeLineJoin = PenLineJoin.Round}
            UpIcon.SetBinding(Shape.StrokeProperty, New Binding("Foreground") With {.Source = Send})
            Send.Content = UpIcon
        End If
        Send.ToolTip = If(Busy, "停止启动鱼", "发送")
        ' Stays enabled while busy even with no text, so the stop action remains
        ' clickable. Used by both Changed and the TextChanged handler.
        Send.IsEnabled = ModCassie.CassieBusy OrElse Not String.IsNullOrWhiteSpace(Input.Text)
    End Sub

    ''' <summary>
    ''' AllowStop is True only from the button, which is the only path that can stop a busy
    ''' assistant.
    ''' </summary>
    Private Async Function Submit(Optional AllowStop As Boolean = False) As Task
        Dim Text As String = Input.Text.Trim()
        ' While busy, non-empty text is sent as a follow-up without the Sending guard; blank text
        ' stops the assistant only when AllowStop is set.
        If ModCassie.CassieBusy Then
            If Text <> "" Then
                ' The box is cleared before awaiting so the user can keep typing. On failure the
                ' text is restored only if nothing new was typed.
                Input.Clear()
                Try
                    Await ModCassie.SendCassieAsync(Text)
                Catch ex As Exception
                    If Input.Text = "" Then Input.Text = Text
                    Status.Text = ex.Message
                End Try
            ElseIf AllowStop Then
                ModCassie.StopCassie()
            End If
            Return
        End If
        ' Blank text or a send already in progress does nothing.
        If Sending OrElse Text = "" Then Return
        ' The configuration check runs before clearing, so the typed text stays in the box.
        If Not ModAssistant.IsAssistantConfigured() Then
            Status.Text = "请先在助手的默认上游中配置启动鱼。"
            Return
        End If
        ' Sending is set before the await, and Finally resets it even when the send throws.
        Sending = True
        Input.Clear()
        Try
            Await ModCassie.SendCassieAsync(Text)
        Catch ex As Exception
            If Input.Text = "" Then Input.Text = Text
            Status.Text = ex.Message
        Finally
            Sending = False
        End Try
    End Function
End Class
