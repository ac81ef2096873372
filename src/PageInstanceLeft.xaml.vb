Imports MeloongCore

Public Class PageInstanceLeft

    ''' <summary>The runtime the edited entry belongs to.</summary>
    Public Class InstanceContext
        Public Distro As String = ""
        Public IsNative As Boolean
    End Class

    ''' <summary>Set by the caller together with EditingEntry before it switches to the VersionSetup page.</summary>
    Public Shared Context As InstanceContext = Nothing
    Public Shared EditingEntry As DshEntry = Nothing

    ''' <summary>The entry being edited; throws when no entry was chosen.</summary>
    Public Shared Function RequireEditingEntry() As DshEntry
        If EditingEntry Is Nothing Then Throw New InvalidOperationException("没有正在编辑的版本，请先在版本列表中选择一个版本。")
        Return EditingEntry
    End Function

    ''' <summary>Sets the edited entry with the current runtime and switches to its settings.</summary>
    Friend Shared Sub OpenEntry(Entry As DshEntry, Optional ID As FormMain.PageSubType = FormMain.PageSubType.Default)
        If Entry Is Nothing Then Return
        EditingEntry = Entry
        Context = New InstanceContext With {.IsNative = IsWinRuntimeMode(), .Distro = If(SelectedDistro?.Name, "")}
        FrmMain.PageChange(FormMain.PageType.VersionSetup, ID)
    End Sub

    Public PageID As FormMain.PageSubType = FormMain.PageSubType.Default

    Private Sub LoadedPage() Handles Me.Loaded
        LabEntry.Text = If(EditingEntry Is Nothing, "未选择版本", EditingEntry.Display)
    End Sub

    Private Sub PageCheck(sender As FrameworkElement, e As RouteEventArgs) Handles ItemOverall.Check, ItemSetup.Check
        ' Selection set from code (PageGet) must not start a second switch.
        If Not e.RaiseByMouse Then Return
        If sender.Tag IsNot Nothing Then PageChange(Val(sender.Tag))
    End Sub

    Public Function PageGet(Optional ID As FormMain.PageSubType = -1)
        If ID = -1 Then ID = PageID
        LabEntry.Text = If(EditingEntry Is Nothing, "未选择版本", EditingEntry.Display)
        Select Case ID
            Case FormMain.PageSubType.Default
                ItemOverall.IsSelected = True
                If FrmInstanceOverall Is Nothing Then FrmInstanceOverall = New PageInstanceDshOverall
                Return FrmInstanceOverall
            Case FormMain.PageSubType.VersionSetup
                ItemSetup.IsSelected = True
                If FrmInstanceSetup Is Nothing Then FrmInstanceSetup = New PageInstanceDshSetup
                Return FrmInstanceSetup
            Case Else
                Throw New Exception("未知的版本设置子页面种类：" & ID)
        End Select
    End Function

    Public Sub PageChange(ID As FormMain.PageSubType)
        If PageID = ID Then Return
        FrmMain.PageChange(FormMain.PageType.VersionSetup, ID)
    End Sub

End Class
