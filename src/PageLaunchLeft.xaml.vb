Imports MeloongCore

''' <summary>
''' Fills the launch pane's version combo box and running-instance summary, and turns the user's
''' pick into the current entry. RefreshButtonsUI updates the instance text at once, then lists
''' entries on a worker thread and hands them back to the UI thread for FillEntries. FillEntries
''' keeps ShownEntries in step with the combo items, so the selection and setup handlers can look
''' entries up by index. Filling blocks write-back while items are added from code, and the
''' Refreshing/RefreshAgain pair folds overlapping refresh requests into one follow-up run. The
''' setup button passes the selected entry to PageInstanceLeft.OpenEntry.
''' </summary>
Public Class PageLaunchLeft

    ''' <summary>Entries shown in the combo box, in the same order as its items.</summary>
    Private ShownEntries As New List(Of DshEntry)
    ''' <summary>True while the combo box is filled from code, so the selection is not written back.</summary>
    Private Filling As Boolean = False
    ''' <summary>A refresh running on a worker thread, and whether another was asked for meanwhile.</summary>
    Private Refreshing As Boolean = False
    Private RefreshAgain As Boolean = False

    Private Sub LoadedPage() Handles Me.Loaded
        ' Runs on every Loaded, so coming back to this page reloads both the list and the instance
        ' states.
        RefreshButtonsUI()
    End Sub

    ''' <summary>Reloads the version list and the state of the running instances. Called on the UI thread.</summary>
    Public Sub RefreshButtonsUI()
        ' Read synchronously from the watcher list, so the instance text updates even when the
        ' listing below is deferred.
        RefreshInstances()
        ' Only one listing runs at a time; a request during it only sets the flag, so three quick
        ' calls give two listings, not three.
        If Refreshing Then
            RefreshAgain = True
            Return
        End If
        Refreshing = True
        ' Listing entries runs wsl.exe or scans folders, so it is done off the UI thread.
        RunInThread(Sub()
                        ' Stays Nothing when listing throws; the UI step then shows an empty list.
                        Dim Entries As List(Of DshEntry) = Nothing
                        Dim Current As DshEntry = Nothing
                        Try
                            ' Dist entries are an environment library, not something that can be launched.
                            Entries = ListDshEntries().Where(Function(x) x.Kind <> "dist").ToList()
                            ' If this call throws after the listing succeeded, Entries keeps the
                            ' list and Current stays Nothing.
                            Current = CurrentEntry()
                        Catch ex As Exception
                            Logger.Warn(ex, "读取版本列表失败", LogBehavior.ToastIfDebug)
                        End Try
                        RunInUi(Sub()
                                    ' Cleared before the re-run check so the nested
                                    ' RefreshButtonsUI call below starts a real listing instead of
                                    ' being deferred again.
                                    Refreshing = False
                                    ' A failed listing becomes an empty list, which shows the "no
                                    ' versions" hint instead of failing on Count.
                                    FillEntries(If(Entries, New List(Of DshEntry)), Current)
                                    If RefreshAgain Then
                                        RefreshAgain = False
                                        RefreshButtonsUI()
                                    End If
                                End Sub, False)
                    End Sub)
    End Sub

    Private Sub FillEntries(Entries As List(Of DshEntry), Current As DshEntry)
        ' Clearing and adding items raises SelectionChanged; with Filling set the handler returns
        ' instead of writing the current entry back.
        Filling = True
        Try
            ' Replaced together with the items, so combo index N always maps to ShownEntries(N).
            ShownEntries = Entries
            ComboEntry.Items.Clear()
            For Each Entry In Entries
                Dim Item As New MyComboBoxItem With {.Content = Entry.Display, .Tag = Entry.EntryKey, .ToolTip = Entry.Info}
                ComboEntry.Items.Add(Item)
                ' Matched by EntryKey, not by reference, because Current comes from a separate
                ' call; when nothing matches, no item is selected.
                If Current IsNot Nothing AndAlso Entry.EntryKey = Current.EntryKey Then ComboEntry.SelectedItem = Item
            Next
            If Entries.Count = 0 Then
                LabEntryInfo.Text = "还没有可用的版本，请到「下载」页安装 dsh。"
            Else
                LabEntryInfo.Text = If(Current Is Nothing, "未选择版本", Current.Info)
            End If
            ' After a user pick the selection handler enables the button itself.
            BtnSetup.IsEnabled = Current IsNot Nothing
        Finally
            ' In Finally so an exception while filling cannot leave write-back blocked.
            Filling = False
        End Try
    End Sub

    ''' <summary>Shows each watcher's name and state as ModHarness reports it.</summary>
    Private Sub RefreshInstances()
        Dim Lines As New List(Of String)
        ' Holds the shared watcher list only while copying text lines; the label is set after the
        ' lock is released.
        SyncLock HarnessWatcherList
            For Each Watcher In HarnessWatcherList
                Lines.Add($"{Watcher.InstanceName}（{Watcher.Options.Profile}）：{StateText(Watcher.State)}")
            Next
        End SyncLock
        LabInstances.Text = If(Lines.Count = 0, "暂无", String.Join(vbCrLf, Lines))
        BtnLaunch.Text = If(HasRunningHarness, "再启动一个实例", "启动 Harness")
    End Sub

    Private Shared Function StateText(State As HarnessState) As String
        Select Case State
            Case HarnessState.Loading
                Return "启动中"
            Case HarnessState.Running
                Return "运行中"
            Case HarnessState.Crashed
                Return "已崩溃"
            Case HarnessState.Ended
                Return "已结束"
            ' Any state not listed above shows the cancelled text.
            Case Else
                Return "已取消"
        End Select
    End Function

    Private Sub ComboEntry_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboEntry.SelectionChanged
        ' Skips events raised while filling and indexes outside ShownEntries, such as -1 after
        ' Items.Clear.
        If Filling OrElse ComboEntry.SelectedIndex < 0 OrElse ComboEntry.SelectedIndex >= ShownEntries.Count Then Return
        Dim Entry = ShownEntries(ComboEntry.SelectedIndex)
        Try
            ' If storing fails, the info label and setup button keep their old state and a toast
            ' is shown.
            SetCurrentEntry(Entry)
            LabEntryInfo.Text = Entry.Info
            BtnSetup.IsEnabled = True
        Catch ex As Exception
            Logger.Warn(ex, "切换版本失败", LogBehavior.Toast)
        End Try
    End Sub

    Private Sub BtnLaunch_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnLaunch.Click
        Try
            HarnessLaunchStart()
        Catch ex As Exception
            Logger.Error(ex, "启动 Harness 失败", LogBehavior.AlertThenFeedback)
        End Try
        ' Runs whether or not the launch succeeded, so the list and button text follow the watcher
        ' list at once.
        RefreshInstances()
    End Sub

    Private Sub BtnSelect_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSelect.Click
        FrmMain.PageChange(FormMain.PageType.VersionSelect, FormMain.PageSubType.Default)
    End Sub

    Private Sub BtnSetup_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSetup.Click
        Dim Entry As DshEntry = Nothing
        ' Uses the same index mapping as the selection handler; it reads the combo's selection,
        ' not CurrentEntry.
        If ComboEntry.SelectedIndex >= 0 AndAlso ComboEntry.SelectedIndex < ShownEntries.Count Then Entry = ShownEntries(ComboEntry.SelectedIndex)
        If Entry Is Nothing Then
            Hint("请先选择一个版本。", HintType.Red, True)
            Return
        End If
        PageInstanceLeft.OpenEntry(Entry, FormMain.PageSubType.Default)
    End Sub

End Class
