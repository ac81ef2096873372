''' <summary>
''' Shows the entry currently being edited, with rename, open-folder and delete actions. Each
''' handler fetches the entry afresh through PageInstanceLeft.RequireEditingEntry. The load handler
''' uses the entry's Kind and IsPack to decide which buttons are enabled. Renaming re-runs the load
''' handler to refresh the labels, and deletion is handed to a PageDshSelectRight that is created on
''' demand.
''' </summary>
Public Class PageInstanceDshOverall
    Inherits MyPageRight

    Private Sub LoadedPage() Handles Me.Loaded
        Try
            Dim Entry = PageInstanceLeft.RequireEditingEntry()
            LabName.Text = Entry.Display
            LabInfo.Text = Entry.Info
            LabRuntime.Text = If(PageInstanceLeft.Context.IsNative, "Windows 原生", "WSL · " & PageInstanceLeft.Context.Distro) & vbCrLf & "插件环境：" & Entry.Profile
            ' Only packs, "ver" and "dist" entries can be deleted, and only "dist" entries cannot
            ' be renamed.
            BtnDelete.IsEnabled = Entry.IsPack OrElse Entry.Kind = "ver" OrElse Entry.Kind = "dist"
            BtnRename.IsEnabled = Entry.Kind <> "dist"
            BtnFolder.IsEnabled = True
        Catch ex As Exception
            LabName.Text = "无法读取版本"
            LabInfo.Text = ex.Message
            ' With every button disabled, the handlers below that lack their own Try cannot be
            ' clicked while the entry is unreadable.
            BtnDelete.IsEnabled = False
            BtnRename.IsEnabled = False
            BtnFolder.IsEnabled = False
        End Try
    End Sub

    Private Sub RenameEntry() Handles BtnRename.Click
        Dim Entry = PageInstanceLeft.RequireEditingEntry()
        Dim NewAlias = MyMsgBoxInput("重命名版本", "输入显示名称；留空恢复默认。", Entry.AliasText, Nothing, "", "确定", "取消", False, False)
        ' Nothing means the dialog was cancelled. An empty string still goes on to be saved.
        If NewAlias Is Nothing Then Exit Sub
        SetEntryAlias(Entry.EntryKey, NewAlias)
        Entry.AliasText = NewAlias.Trim
        LoadedPage()
        FrmLaunchLeft?.RefreshButtonsUI()
        Hint("已保存版本名称。", HintType.Green, True)
    End Sub

    Private Sub OpenFolder() Handles BtnFolder.Click
        Try
            Dim Entry = PageInstanceLeft.RequireEditingEntry()
            ' A "dist" entry opens its own folder. Other entries open the profile directory, which
            ' is given the distro only when the context is not native.
            Dim Folder = If(Entry.Kind = "dist", Entry.FolderPath, DshProfileDirForAccess(Entry.Profile, If(PageInstanceLeft.Context.IsNative, Nothing, PageInstanceLeft.Context.Distro)))
            OpenExplorer(Folder)
        Catch ex As Exception
            Hint(ex.Message, HintType.Red, True)
        End Try
    End Sub

    Private Sub DeleteEntry() Handles BtnDelete.Click
        Dim Entry = PageInstanceLeft.RequireEditingEntry()
        If FrmDshSelectRight Is Nothing Then FrmDshSelectRight = New PageDshSelectRight
        ' Kind "dist" is tested before IsPack, so a "dist" entry is always deleted through
        ' DeleteDistEntry.
        If Entry.Kind = "dist" Then
            FrmDshSelectRight.DeleteDistEntry(Entry)
        ElseIf Entry.IsPack Then
            FrmDshSelectRight.DeleteProfile(Entry.Profile, Nothing)
        ElseIf Entry.Kind = "ver" Then
            FrmDshSelectRight.DeleteVerEntry(Entry)
        End If
    End Sub
End Class
