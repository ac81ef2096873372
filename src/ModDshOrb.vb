''' <summary>
''' Keeps at most one orb window in a module field, shown when the "UiOrbEnabled" setting is on and
''' no orb agent is running, and otherwise closed together with the agent.
''' </summary>
Friend Module ModDshOrb

    Private Orb As DshOrbWindow

    '''刷新通知小球窗口
    Public Sub OrbRefresh()
        RunInUi(
        Sub()
            If Settings.Get(Of Boolean)("UiOrbEnabled", Nothing) Then
                StartTaskNotifications()
                RefreshOrbAgent()
                ' While the agent reports running, no window is created or shown.
                If Not OrbAgentRunning Then
                    If Orb Is Nothing Then Orb = New DshOrbWindow()
                    Orb.Show()
                End If
            Else
                ' Turning the setting off also stops the agent, which HideNotificationOrb does not
                ' do.
                OrbDispose()
            End If
        End Sub, False)
    End Sub

    '''释放浮球资源，停止其触发的后台任务
    Public Sub OrbDispose()
        StopOrbAgent()
        If Orb IsNot Nothing Then
            Orb.Close()
            Orb = Nothing
        End If
    End Sub

    '''隐藏通知小球窗口
    Public Sub HideNotificationOrb()
        RunInUi(
        Sub()
            If Orb IsNot Nothing Then
                Orb.Close()
                Orb = Nothing
            End If
        End Sub, False)
    End Sub

End Module
