' Builds the tray icon and its two-item menu lazily, and uses them to restore or exit the main
' window. The main window is hidden to the tray only after the icon is confirmed visible. The
' tooltip counts harness watchers that are loading or running, read under the watcher list's lock.
' TrayDispose stops background services and the orb before it releases the icon and menu.
Imports MeloongCore

Friend Module ModTray

    Private TrayIcon As Forms.NotifyIcon = Nothing
    Private TrayMenu As Forms.ContextMenuStrip = Nothing
    ''' <summary>
    ''' Set before the exit callback is queued and reset in its Finally, so it stays raised only
    ''' around a tray-initiated EndProgram call, even if that throws.
    ''' </summary>
    Public IsTrayExiting As Boolean = False

    '''检查托盘是否已启用
    Public Function IsTrayEnabled() As Boolean
        ' Any failure reading the setting counts as disabled.
        Try
            Return Settings.Get(Of Boolean)("UiTrayIcon", Nothing)
        Catch
            Return False
        End Try
    End Function

    '''显示托盘图标
    Public Sub TrayShow()
        ' Later calls reuse the existing icon and menu, only making the icon visible again and
        ' refreshing its text.
        If TrayIcon IsNot Nothing Then
            TrayIcon.Visible = True
            TrayUpdateStatus()
            Return
        End If
        Try
            TrayMenu = New Forms.ContextMenuStrip()
            TrayMenu.Items.Add("打开主界面", Nothing, Sub() TrayRestoreMain())
            TrayMenu.Items.Add(New Forms.ToolStripSeparator())
            TrayMenu.Items.Add("退出", Nothing, Sub() TrayExitApp())
            TrayIcon = New Forms.NotifyIcon() With {
                .Text = "DSHL",
                .Icon = GetTrayIcon(),
                .ContextMenuStrip = TrayMenu,
                .Visible = True
        }
            AddHandler TrayIcon.DoubleClick, Sub() TrayRestoreMain()
            TrayUpdateStatus()
        Catch ex As Exception
            Logger.Warn(ex, "[Tray] 托盘图标创建失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    '''隐藏托盘图标（取消勾选托盘设置时）
    Public Sub TrayHide()
        If TrayIcon IsNot Nothing Then TrayIcon.Visible = False
    End Sub

    '''获取托盘图标
    Private Function GetTrayIcon() As Drawing.Icon
        Try
            ' Falls back to the generic application icon if the executable's icon cannot be read.
            Return Drawing.Icon.ExtractAssociatedIcon(Process.GetCurrentProcess().MainModule.FileName)
        Catch
            Return Drawing.SystemIcons.Application
        End Try
    End Function

    '''隐藏到托盘
    Public Sub HideToTray()
        ' TrayShow swallows creation failures, so the check below decides whether hiding goes
        ' ahead; the main window is kept when the icon is missing or not visible.
        TrayShow()
        RunInUi(
        Sub()
            If TrayIcon Is Nothing OrElse Not TrayIcon.Visible Then
                Hint("托盘图标创建失败，已保留主窗口。", HintType.Red, True)
                Exit Sub
            End If
            FrmMain.Hide()
            Try
                TrayIcon?.ShowBalloonTip(2000, "DSHL", "已最小化到托盘。双击图标还原，右键菜单退出。", Forms.ToolTipIcon.Info)
            Catch
            End Try
        End Sub, False)
    End Sub

    '''从托盘恢复主窗口
    Private Sub TrayRestoreMain()
        RunInUi(
        Sub()
            FrmMain.Show()
            FrmMain.WindowState = WindowState.Normal
            FrmMain.Activate()
            ' Toggling Topmost on and then off brings the window to the front without leaving it
            ' pinned above others.
            FrmMain.Topmost = True
            FrmMain.Topmost = False
        End Sub, False)
    End Sub

    '''从托盘退出应用程序
    Private Sub TrayExitApp()
        IsTrayExiting = True
        RunInUi(
        Sub()
            Try
                '确保主窗口可见，再走正常关闭流程
                FrmMain.Show()
                FrmMain.WindowState = WindowState.Normal
                FrmMain.Activate()
                FrmMain.EndProgram(True)
            Finally
                IsTrayExiting = False
            End Try
        End Sub, False)
    End Sub

    '''更新托盘图标状态
    Public Sub TrayUpdateStatus()
        If TrayIcon Is Nothing Then Exit Sub
        Try
            Dim CountRunning As Integer
            SyncLock HarnessWatcherList
                ' For example, two Running watchers and one Loading watcher give "DSHL - 3
                ' 个实例运行中"; zero gives the no-instance text.
                CountRunning = HarnessWatcherList.Where(Function(w) w.State = ModHarness.HarnessState.Loading OrElse w.State = ModHarness.HarnessState.Running).Count
            End SyncLock
            TrayIcon.Text = If(CountRunning > 0, $"DSHL - {CountRunning} 个实例运行中", "DSHL - 无实例运行")
        Catch
        End Try
    End Sub

    '''释放托盘图标附带的后台服务和浮球资源
    Public Sub TrayDispose()
        ' Services and the orb are stopped first. Errors from hiding or disposing the icon and
        ' menu are ignored.
        StopTaskNotifications()
        StopCassieAutomation()
        StopCassie()
        StopMobileServer()
        StopLauncherLink()
        OrbDispose()
        Try
            If TrayIcon IsNot Nothing Then
                TrayIcon.Visible = False
                TrayIcon.Dispose()
                TrayIcon = Nothing
            End If
            TrayMenu?.Dispose()
            TrayMenu = Nothing
        Catch
        End Try
    End Sub

End Module
