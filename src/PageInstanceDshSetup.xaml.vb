''' <summary>
''' Settings page for the instance being edited in PageInstanceLeft. It shows and saves that entry's
''' harness port and LAN access, and opens the upstream and environment editors on
''' FrmDshSelectRight. Each handler fetches the entry again through RequireEditingEntry instead of
''' keeping it.
''' </summary>
Public Class PageInstanceDshSetup
    Inherits MyPageRight

    Private Sub LoadedPage() Handles Me.Loaded
        Try
            Dim entry = PageInstanceLeft.RequireEditingEntry()
            LabTarget.Text = $"{entry.Display} · {entry.Profile}"
            ' Shows the entry's own port when it is positive, otherwise the base harness port, and
            ' never less than 1.
            TextPort.Text = Math.Max(1, If(GetEntryPort(entry.EntryKey) > 0, GetEntryPort(entry.EntryKey), BaseHarnessPort())).ToString()
            CheckLan.Checked = GetEntryLanAccess(entry.EntryKey)
            CheckLan.IsEnabled = PageInstanceLeft.Context.IsNative
            BtnSaveLan.IsEnabled = PageInstanceLeft.Context.IsNative
            ' Entries of kind "dist" disable the whole page, as does a failed lookup caught below.
            Me.IsEnabled = entry.Kind <> "dist"
        Catch ex As Exception
            LabTarget.Text = ex.Message
            Me.IsEnabled = False
        End Try
    End Sub

    Private Sub SaveLan() Handles BtnSaveLan.Click
        SetEntryLanAccess(PageInstanceLeft.RequireEditingEntry().EntryKey, CheckLan.Checked)
        Hint("已保存局域网访问设置，重启此实例后生效。", ModMain.HintType.Green, True)
    End Sub

    Private Sub SavePort() Handles BtnSavePort.Click
        Dim port As Integer
        If Not Integer.TryParse(TextPort.Text, port) OrElse port < 1 OrElse port > 65535 Then
            Hint("端口须为 1—65535 的整数。", ModMain.HintType.Red, True)
            Return
        End If
        Dim entry = PageInstanceLeft.RequireEditingEntry()
        SetEntryPort(entry.EntryKey, port)
        ' When the edited entry is also the current one, the global HarnessPort setting is updated
        ' as well.
        If CurrentEntry()?.EntryKey = entry.EntryKey Then Settings.Set("HarnessPort", port, Nothing)
        Hint("已保存端口，下次启动该版本时生效。", ModMain.HintType.Green, True)
    End Sub

    Private Sub EditUpstream() Handles BtnUpstream.Click
        ' The right page is created on demand when it does not exist yet, so the editor call
        ' always has a target.
        If FrmDshSelectRight Is Nothing Then FrmDshSelectRight = New PageDshSelectRight()
        FrmDshSelectRight.EditEntryUpstream(PageInstanceLeft.RequireEditingEntry())
    End Sub

    Private Sub EditEnv() Handles BtnEnv.Click
        If FrmDshSelectRight Is Nothing Then FrmDshSelectRight = New PageDshSelectRight()
        FrmDshSelectRight.EditEntryPackEnv(PageInstanceLeft.RequireEditingEntry())
    End Sub

End Class
