Imports System.ComponentModel
Imports System.Windows.Threading
Imports MeloongCore

Public Class FormMain

#Region "页面种类"

    Public Enum PageType
        Launch
        Download
        Setup
        Assistant
        VersionSelect
        VersionSetup
        Plugin
        Market
    End Enum

    ''' <summary>子页面编号。值与左侧页面的 Tag 一一对应（PageAssistantLeft.xaml 的 0/80/110/140）。</summary>
    Public Enum PageSubType
        [Default] = 0
        OtherAbout = 80
        SetupSystem = 110
        SetupUI = 140
        VersionSetup = 200
    End Enum

    ''' <summary>当前页面：种类与子页面。可直接与 PageType 比较。</summary>
    Public Class PageStackData
        Public Page As PageType
        Public [Sub] As PageSubType
        Public Shared Operator =(Data As PageStackData, Type As PageType) As Boolean
            Return Data IsNot Nothing AndAlso Data.Page = Type
        End Operator
        Public Shared Operator <>(Data As PageStackData, Type As PageType) As Boolean
            Return Not (Data = Type)
        End Operator
    End Class

    Public PageCurrent As New PageStackData With {.Page = PageType.Launch, .Sub = PageSubType.Default}
    ''' <summary>当前（或正在切换到的）右侧页面。</summary>
    Public PageRight As MyPageRight = Nothing
    ''' <summary>当前左侧页面；没有左侧页面的种类为 Nothing。</summary>
    Public PageLeft As MyPageLeft = Nothing

#End Region

#Region "窗口"

    Private ReadOnly ExtraTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}

    Public Sub New()
        InitializeComponent()
        BtnExtraDownload.ShowCheck = AddressOf HasTaskbarLoaders
        BtnExtraShutdown.ShowCheck = Function() HasRunningHarness
        ' Loaders finish on their own threads; the task button follows them once a second.
        AddHandler ExtraTimer.Tick, Sub() BtnExtraDownload.ShowRefresh()
    End Sub

    ''' <summary>任务列表中有加载器（进行中，或失败待重试）时显示任务按钮。</summary>
    Private Shared Function HasTaskbarLoaders() As Boolean
        SyncLock LoaderTaskbar
            Return LoaderTaskbar.Count > 0
        End SyncLock
    End Function

    Private Sub FormMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PageChange(PageType.Launch, PageSubType.Default)
        BtnExtraDownload.ShowRefresh()
        BtnExtraShutdown.ShowRefresh()
        ExtraTimer.Start()
    End Sub

    ''' <summary>把主窗口显示到最前。</summary>
    Public Sub ShowWindowToTop()
        RunInUi(Sub()
                    Show()
                    If WindowState = WindowState.Minimized Then WindowState = WindowState.Normal
                    Activate()
                    ' Toggling Topmost brings the window above other apps without pinning it.
                    Topmost = True
                    Topmost = False
                End Sub)
    End Sub

    Private IsEnding As Boolean = False

    Private Sub FormMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If IsEnding Then Return
        e.Cancel = True
        ' With the tray icon enabled, closing the window hides it to the tray; the tray menu exits.
        If IsTrayEnabled() AndAlso Not IsTrayExiting Then
            HideToTray()
        Else
            EndProgram(True)
        End If
    End Sub

    ''' <summary>
    ''' 退出程序。SendWarning 为 True 时，若还有任务或运行中的实例，先询问用户。
    ''' </summary>
    Public Sub EndProgram(SendWarning As Boolean)
        If IsEnding Then Return
        If SendWarning Then
            If HasDownloadingTask(False) AndAlso
               MyMsgBox("还有任务正在进行，退出将中断这些任务。确定要退出吗？", "确认退出", "退出", "取消", "", True) <> 1 Then Return
            If HasRunningHarness Then
                Select Case MyMsgBox("仍有 dsh 实例在运行。" & vbCrLf &
                                     "保留运行：退出启动器后实例继续运行，下次启动时自动恢复监控。" & vbCrLf &
                                     "全部停止：退出前停止所有实例。", "确认退出", "保留运行", "全部停止", "取消")
                    Case 1
                        KeepHarnessSessionsOnExit = True
                    Case 2
                        KeepHarnessSessionsOnExit = False
                    Case Else
                        Return
                End Select
            End If
        Else
            ' Exiting without asking (e.g. to apply an update) keeps running instances for the next start.
            KeepHarnessSessionsOnExit = True
        End If
        IsEnding = True
        Logger.Info("[System] 正在退出程序")
        Hide()
        ExtraTimer.Stop()
        If KeepHarnessSessionsOnExit Then
            Try
                SaveHarnessSessionsBeforeExit()
            Catch ex As Exception
                Logger.Warn(ex, "[System] 退出时保存实例记录失败", LogBehavior.None)
            End Try
        Else
            Try
                HarnessKillAll()
            Catch ex As Exception
                Logger.Warn(ex, "[System] 退出时停止实例失败", LogBehavior.None)
            End Try
            Try
                StopAllServices()
            Catch ex As Exception
                Logger.Warn(ex, "[System] 退出时停止整合包服务失败", LogBehavior.None)
            End Try
        End If
        Try
            TrayDispose()
        Catch ex As Exception
            Logger.Warn(ex, "[System] 退出时释放托盘与后台服务失败", LogBehavior.None)
        End Try
        Try
            ' An update the user chose to apply on exit runs now (no restart).
            If IsUpdateWaitingRestart Then ApplyPendingLauncherUpdate(False)
        Catch ex As Exception
            Logger.Warn(ex, "[System] 退出时应用更新失败", LogBehavior.None)
        End Try
        Close()
        System.Windows.Application.Current.Shutdown()
    End Sub

#End Region

#Region "提示"

    ''' <summary>在左下角显示一条提示，数秒后淡出。由 ModMain.Hint 在 UI 线程调用。</summary>
    Public Sub ShowHint(Text As String, Type As HintType)
        Dim Item As New Border With {.CornerRadius = New CornerRadius(4), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(0, 6, 0, 0),
                                     .HorizontalAlignment = HorizontalAlignment.Left, .MaxWidth = 560,
                                     .Child = New TextBlock With {.Text = Text, .Foreground = System.Windows.Media.Brushes.White, .TextWrapping = TextWrapping.Wrap, .FontSize = 13}}
        Item.SetResourceReference(Border.BackgroundProperty, "ColorBrushHint" & Type.ToString())
        PanHint.Children.Add(Item)
        ' Only the latest few hints stay on screen.
        While PanHint.Children.Count > 4
            PanHint.Children.RemoveAt(0)
        End While
        AniStart({
            AaOpacity(Item, -1, 300, 3000 + Math.Min(Text.Length * 40, 4000)),
            AaCode(Sub() PanHint.Children.Remove(Item), 0, True)
        }, "Hint " & Item.GetHashCode())
    End Sub

#End Region

#Region "页面切换"

    Private ChangingTopButton As Boolean = False

    Private Sub TopButton_Checked(sender As Object, e As RoutedEventArgs) Handles BtnPageLaunch.Checked, BtnPageDownload.Checked, BtnPageSetup.Checked, BtnPageAssistant.Checked, BtnPagePlugin.Checked, BtnPageMarket.Checked
        If ChangingTopButton OrElse Not IsLoaded Then Return
        Dim Target As PageType
        If sender Is BtnPageLaunch Then
            Target = PageType.Launch
        ElseIf sender Is BtnPageDownload Then
            Target = PageType.Download
        ElseIf sender Is BtnPageSetup Then
            Target = PageType.Setup
        ElseIf sender Is BtnPagePlugin Then
            Target = PageType.Plugin
        ElseIf sender Is BtnPageMarket Then
            Target = PageType.Market
        Else
            Target = PageType.Assistant
        End If
        ' -1: the left page's current sub-page.
        PageChange(Target, CType(-1, PageSubType))
    End Sub

    Private Sub BtnExtraDownload_Click(sender As Object, e As RoutedEventArgs) Handles BtnExtraDownload.Click
        PageChange(PageType.Download, PageSubType.Default)
    End Sub

    Private Sub BtnExtraShutdown_Click(sender As Object, e As RoutedEventArgs) Handles BtnExtraShutdown.Click
        If MyMsgBox("确定要停止所有运行中的实例吗？", "全部停止", "全部停止", "取消", "", True) <> 1 Then Return
        RunInNewThread(Sub()
                           HarnessKillAll()
                           HarnessStateChanged()
                       End Sub, "停止全部 Harness 实例")
    End Sub

    ''' <summary>取得某种类的左侧页面（首次使用时创建）；没有左侧页面的种类返回 Nothing。</summary>
    Private Function GetLeftPage(Type As PageType) As MyPageLeft
        Select Case Type
            Case PageType.Launch
                If FrmLaunchLeft Is Nothing Then FrmLaunchLeft = New PageLaunchLeft
                Return FrmLaunchLeft
            Case PageType.Download, PageType.Plugin, PageType.Market
                Return Nothing
            Case PageType.Setup
                If FrmSetupLeft Is Nothing Then FrmSetupLeft = New PageSetupLeft
                Return FrmSetupLeft
            Case PageType.Assistant
                If FrmAssistantLeft Is Nothing Then FrmAssistantLeft = New PageAssistantLeft
                Return FrmAssistantLeft
            Case PageType.VersionSelect
                If FrmDshSelectLeft Is Nothing Then FrmDshSelectLeft = New PageDshSelectLeft
                Return FrmDshSelectLeft
            Case PageType.VersionSetup
                If FrmInstanceLeft Is Nothing Then FrmInstanceLeft = New PageInstanceLeft
                Return FrmInstanceLeft
            Case Else
                Throw New Exception("未知的页面种类：" & Type)
        End Select
    End Function

    ''' <summary>取得某种类与子页面的右侧页面（首次使用时创建）。SubType 为 -1 时取左侧页面当前的子页面。</summary>
    Private Function GetRightPage(Type As PageType, Left As MyPageLeft, SubType As PageSubType) As MyPageRight
        Select Case Type
            Case PageType.Launch
                If FrmLaunchRight Is Nothing Then FrmLaunchRight = New PageLaunchRight
                Return FrmLaunchRight
            Case PageType.Download
                If FrmDownloadHarness Is Nothing Then FrmDownloadHarness = New PageDownloadHarness
                Return FrmDownloadHarness
            Case PageType.Plugin
                If FrmPlugin Is Nothing Then FrmPlugin = New PagePlugin
                Return FrmPlugin
            Case PageType.Market
                If FrmMarket Is Nothing Then FrmMarket = New PageMarket
                Return FrmMarket
            Case PageType.VersionSelect
                If FrmDshSelectRight Is Nothing Then FrmDshSelectRight = New PageDshSelectRight
                Return FrmDshSelectRight
            Case Else
                ' Left pages with sub-pages: PageGet(-1) gives the current one, PageGet(ID) the given one.
                Dim LeftObj As Object = Left
                Dim Result As MyPageRight = LeftObj.PageGet(SubType)
                If SubType <> -1 Then LeftObj.PageID = SubType
                Return Result
        End Select
    End Function

    ''' <summary>
    ''' 切换到指定种类与子页面：左侧页面放入左栏，对应的右侧页面放入右栏。可在任意线程调用。
    ''' </summary>
    Public Sub PageChange(Type As PageType, Optional SubType As PageSubType = PageSubType.Default)
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.Invoke(Sub() PageChange(Type, SubType))
            Return
        End If
        AniControlEnabled += 1
        Try
            Dim Left = GetLeftPage(Type)
            Dim Right = GetRightPage(Type, Left, SubType)
            Dim CurrentSub As PageSubType = SubType
            If SubType = -1 Then
                Try
                    CurrentSub = CObj(Left).PageID
                Catch
                    CurrentSub = PageSubType.Default
                End Try
            End If
            PageCurrent = New PageStackData With {.Page = Type, .Sub = CurrentSub}
            '顶栏按钮
            ChangingTopButton = True
            BtnPageLaunch.IsChecked = (Type = PageType.Launch)
            BtnPageDownload.IsChecked = (Type = PageType.Download)
            BtnPageSetup.IsChecked = (Type = PageType.Setup)
            BtnPageAssistant.IsChecked = (Type = PageType.Assistant)
            BtnPagePlugin.IsChecked = (Type = PageType.Plugin)
            BtnPageMarket.IsChecked = (Type = PageType.Market)
            ChangingTopButton = False
            '左栏
            If PageLeft IsNot Left Then
                PageLeft = Left
                PanMainLeft.Child = Left
                PanMainLeft.Visibility = If(Left Is Nothing, Visibility.Collapsed, Visibility.Visible)
            End If
            '右栏
            PageChangeRight(Right)
        Catch ex As Exception
            Logger.Error(ex, $"切换页面失败（{Type}，{CInt(SubType)}）", LogBehavior.AlertThenFeedback)
        Finally
            AniControlEnabled -= 1
        End Try
    End Sub

    Public Sub PageChangeRight(Target As MyPageRight)
        If PanMainRight.Child Is Target Then
            PageRight = Target
            Return
        End If
        AniStop("FrmMain PageChangeRight")
        PageRight = Target
        Dim Old = TryCast(PanMainRight.Child, MyPageRight)
        If Old Is Nothing Then
            ' First page: no old page to leave.
            PanMainRight.Child = Target
            Target.Opacity = 1
            Target.PageOnEnter()
            Return
        End If
        Old.PageOnExit()
        AniStart({
            AaCode(
            Sub()
                Old.PageOnForceExit()
                PanMainRight.Child = PageRight
                PageRight.Opacity = 0
            End Sub, 130),
            AaCode(
            Sub()
                PageRight.Opacity = 1
                PageRight.PageOnEnter()
            End Sub, 30, True)
        }, "FrmMain PageChangeRight")
    End Sub

#End Region

End Class

''' <summary>
''' 顶栏右侧的按钮：ShowRefresh 按 ShowCheck 的结果显示或隐藏。可在任意线程调用。
''' </summary>
Public Class ExtraButton
    Inherits Button

    Public ShowCheck As Func(Of Boolean)

    Public Sub ShowRefresh()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf ShowRefresh))
            Return
        End If
        Dim Show As Boolean
        Try
            Show = ShowCheck IsNot Nothing AndAlso ShowCheck()
        Catch ex As Exception
            Logger.Warn(ex, "刷新顶栏按钮失败", LogBehavior.None)
        End Try
        Visibility = If(Show, Visibility.Visible, Visibility.Collapsed)
    End Sub
End Class
