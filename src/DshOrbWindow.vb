' Keeps the notifications tab in sync with the running, launcher-linked instances. OpenPanel
' refreshes, opens the card and (re)starts a 2-second timer, which refreshes while the card is
' open and stops itself once it is closed. RefreshNotifications copies the watcher list under a
' lock and rebuilds the picker only when that set changes. It then filters the notice snapshot by
' the chosen instance, sets the tab header and panel size, and rebuilds the list only when the
' serialized notices differ from the last render. A notice row looks up its instance again when
' clicked and opens it in the web view.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

''' <summary>DshOrbWindow — 启动鱼卡片窗口（标题行 + Tab：对话 / 任务通知）。</summary>
Partial Friend Class DshOrbWindow
    Inherits Window

    ReadOnly NoticeRefresh As New Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(2)}
    ''' <summary>
    ''' Compact-JSON join of the notices last rendered. RefreshNotifications compares against it to
    ''' skip rebuilds that would change nothing.
    ''' </summary>
    Dim LastNoticeKey As String

#Region "API"
    ''' <summary>OpenPanel — 打开卡片。</summary>
    Private Sub OpenPanel()
        RefreshNotifications()
        Pop.IsOpen = True
        ' 卡片打开期间通知列表实时刷新（任务刚完成、实例停止等场景无需重开卡片）。
        ' 通过检查 Popup.IsOpen 将定时器生命周期绑定到卡片可见性，不接入 Pop.Closed。
        NoticeRefresh.Stop()
        ' Removing before adding keeps repeated OpenPanel calls from stacking duplicate Tick
        ' handlers. RemoveHandler is a no-op when nothing is attached.
        RemoveHandler NoticeRefresh.Tick, AddressOf RefreshNoticeTick
        AddHandler NoticeRefresh.Tick, AddressOf RefreshNoticeTick
        NoticeRefresh.Start()
    End Sub

    ''' <summary>RefreshNoticeTick — 卡片打开期间的定时刷新回调。</summary>
    Private Sub RefreshNoticeTick(Sender As Object, E As EventArgs)
        If Not Pop.IsOpen Then
            '卡片已关闭，停止刷新
            NoticeRefresh.Stop()
            Return
        End If
        RefreshNotifications()
    End Sub

    ''' <summary>SelectInstance — 切换聚焦实例，刷新通知面板。</summary>
    Private Sub SelectInstance()
        ' This also runs when RefreshNotifications replaces ItemsSource. The nested call then
        ' finds the picker already matching and does not reset it again.
        RefreshNotifications()
    End Sub

    Private Shared Function OrbNotificationStyle() As Style
        Return XamlReader.Parse("<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='Button'><Setter Property='Template'><Setter.Value><ControlTemplate TargetType='Button'><Border x:Name='Card' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' Background='#F5F7FA' CornerRadius='12' BorderThickness='1' BorderBrush='#EEF0F4'><ContentPresenter HorizontalAlignment='Stretch'/></Border><ControlTemplate.Triggers><Trigger Property='IsMouseOver' Value='True'><Setter TargetName='Card' Property='Background' Value='#EAF2FF'/><Setter TargetName='Card' Property='BorderBrush' Value='#CFDFFF'/></Trigger><Trigger Property='IsPressed' Value='True'><Setter TargetName='Card' Property='Background' Value='#DCEAFF'/></Trigger></ControlTemplate.Triggers></ControlTemplate></Setter.Value></Setter></Style>")
    End Function

    Private Sub RefreshNotifications()
        ' The picker lists the running linked instances; choosing one shows only its notices.
        Dim Linked As ModHarness.HarnessWatcher()
        ' The lock is held only while the list is copied. All later work uses the copied array.
        SyncLock ModHarness.HarnessWatcherList
            ' Only running watchers with a non-empty link id are kept, because notices are matched
            ' to instances by that id.
            Linked = ModHarness.HarnessWatcherList.Where(Function(Wa) Wa.State = ModHarness.HarnessState.Running AndAlso Wa.Options.LauncherLinkId <> "").ToArray
        End SyncLock
        Picker.Visibility = If(Linked.Length = 0, Visibility.Collapsed, Visibility.Visible)
        ' OfType skips the leading "全部实例" string, so only the watchers are compared. A rebuild
        ' happens only when the set or order changes, so the user's selection survives timer
        ' ticks, and a rebuild resets the selection to "all".
        If Not Linked.SequenceEqual(Picker.Items.OfType(Of ModHarness.HarnessWatcher)) Then
            Picker.ItemsSource = New Object() {"全部实例"}.Concat(Linked).ToList
            Picker.SelectedIndex = 0
        End If
        ' Nothing here means "all" is selected, and the filter below then keeps every notice.
        Dim Focused = TryCast(Picker.SelectedItem, ModHarness.HarnessWatcher)
        Dim Notices = ModTaskNotifications.TaskNotificationSnapshot().Where(Function(N) Focused Is Nothing OrElse CStr(N("instanceId")) = Focused.Options.LauncherLinkId).ToArray
        ' The "任务通知" header set in the constructor is replaced on the first refresh. For example,
        ' 3 notices give "通知 · 3".
        DirectCast(Tabs.Items(1), TabItem).Header = If(Notices.Length = 0, "通知", "通知 · " & Notices.Length)
        Dim Area = CurrentOrbWorkArea()
        Panel.Width = Math.Min(420, Area.Width - 64)
        ' The chat tab uses the full 420 cap. The notifications tab uses 200 when empty, otherwise
        ' 82 per notice plus 100 capped at 440, and either is limited to the screen height minus
        ' 64. For example, 2 notices give 264 and 5 give 440.
        Panel.Height = If(Tabs.SelectedIndex = 0, Math.Min(420, Area.Height - 64),
            Math.Min(If(Notices.Length = 0, 200, Math.Min(440, Notices.Length * 82 + 100)), Area.Height - 64))
        Dim ContentKey = String.Join("|", Notices.Select(Function(N) N.ToString(Newtonsoft.Json.Formatting.None)))
        ' Skipping identical content keeps the scroll position and hover state intact across the
        ' 2-second ticks. The check on the existing content forces the first render.
        If ContentKey = LastNoticeKey AndAlso View.Content IsNot Nothing Then Return
        LastNoticeKey = ContentKey
        Dim List As New StackPanel With {.Margin = New Thickness(8)}
        If Notices.Length = 0 Then
            List.Children.Add(New TextBlock With {.Text = "暂无任务完成通知", .FontSize = 16, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(6, 15, 6, 10), .Foreground = Brushes.DimGray})
            List.Children.Add(New TextBlock With {.Text = "连接启动器的实例完成任务后，会显示在这里。", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(6), .Foreground = Brushes.Gray})
        End If
        For Each Notice In Notices
            Dim Body As New StackPanel With {.Margin = New Thickness(12, 10, 12, 10)}
            Body.Children.Add(New TextBlock With {.Text = "✓  " & CStr(Notice("title")), .FontWeight = FontWeights.SemiBold, .FontSize = 13, .TextTrimming = TextTrimming.CharacterEllipsis})
            Body.Children.Add(New TextBlock With {.Text = CStr(Notice("label")) & "  ·  " & CStr(Notice("time")), .FontSize = 11, .Foreground = Brushes.Gray, .Margin = New Thickness(0, 6, 0, 0)})
            ' The row's Tag carries the instance link id to the shared click handler.
            Dim Row As New Button With {.Content = Body, .Style = OrbNotificationStyle(), .HorizontalContentAlignment = HorizontalAlignment.Stretch, .Margin = New Thickness(0, 0, 0, 8), .Background = New SolidColorBrush(Color.FromRgb(245, 247, 250)), .BorderThickness = New Thickness(0), .Cursor = Cursors.Hand, .Tag = CStr(Notice("instanceId"))}
            AddHandler Row.Click, Sub(Sender, Args)
                Dim Id = CStr(DirectCast(Sender, Button).Tag)
                Dim HarnessWatcher As ModHarness.HarnessWatcher = Nothing
                SyncLock ModHarness.HarnessWatcherList
                    ' The watcher is looked up again at click time because the instance may have
                    ' stopped since the row was drawn.
                    HarnessWatcher = ModHarness.HarnessWatcherList.FirstOrDefault(Function(Wa) Wa.Options.LauncherLinkId = Id AndAlso Wa.State = ModHarness.HarnessState.Running)
                End SyncLock
                If HarnessWatcher Is Nothing Then ModMain.Hint("此实例已停止。", ModMain.HintType.Red, True) : Return
                ' The flag passed is whether the "DshOpenMode" setting equals 1.
                ModDshWeb.OpenDshWeb(HarnessWatcher, Settings.Get(Of Integer)("DshOpenMode", Nothing) = 1)
            End Sub
            List.Children.Add(Row)
        Next
        View.Content = New ScrollViewer With {.Content = List, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
    End Sub
#End Region

End Class
