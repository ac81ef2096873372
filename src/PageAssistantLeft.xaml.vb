' Drives the assistant section's left-hand navigation. Checking any of the four side items passes
' its Tag to PageChange, which gets the matching right-hand page from PageGet and swaps it into
' the main window's right panel with a short animation. PageGet creates each page once on first
' request and reuses it afterwards. PageID records which sub-page is shown, and BtnClear clears
' the default page's chat.
Imports MeloongCore

Public Class PageAssistantLeft
    Public PageID As FormMain.PageSubType = FormMain.PageSubType.Default

    Private Sub PageCheck(sender As FrameworkElement, e As RouteEventArgs) Handles ItemChat.Check, ItemUpstream.Check, ItemOrb.Check, ItemMobile.Check
        If sender.Tag IsNot Nothing Then PageChange(Val(sender.Tag))
    End Sub
    ''' <summary>
    ''' An ID of -1 means the currently shown PageID. Every call also sets BtnClear's visibility for
    ''' the requested ID.
    ''' </summary>
    Public Function PageGet(Optional ID As FormMain.PageSubType = -1)
        If ID = -1 Then ID = PageID
        BtnClear.Visibility = If(ID = FormMain.PageSubType.Default, Visibility.Visible, Visibility.Collapsed)
        Select Case ID
            Case FormMain.PageSubType.Default
                If FrmAssistant Is Nothing Then FrmAssistant = New PageAssistant
                Return FrmAssistant
            Case FormMain.PageSubType.OtherAbout
                If FrmAssistantUpstream Is Nothing Then FrmAssistantUpstream = New PageAssistantUpstream
                Return FrmAssistantUpstream
            Case FormMain.PageSubType.SetupSystem
                If FrmAssistantOrb Is Nothing Then FrmAssistantOrb = New PageAssistantOrb
                Return FrmAssistantOrb
            Case FormMain.PageSubType.SetupUI
                If FrmAssistantMobile Is Nothing Then FrmAssistantMobile = New PageAssistantMobile
                Return FrmAssistantMobile
            Case Else
                Throw New Exception("未知的助手子页面种类：" & ID)
        End Select
    End Function
    Public Sub PageChange(ID As FormMain.PageSubType)
        ' Reselecting the page already shown does nothing.
        If PageID = ID Then Return
        AniControlEnabled += 1
        Try
            PageChangeRun(PageGet(ID))
            ' PageID changes only after the swap starts without throwing, so a failed switch keeps
            ' the old ID and is logged.
            PageID = ID
        Catch ex As Exception
            Logger.Error(ex, $"切换助手分页面失败（ID {ID}）", LogBehavior.AlertThenFeedback)
        Finally
            AniControlEnabled -= 1
        End Try
    End Sub
    Private Shared Sub PageChangeRun(Target As MyPageRight)
        AniStop("FrmMain PageChangeRight")
        AniStop("PageLeft PageChange")
        ' Detaches the reused page from its previous presenter first, because a WPF element can
        ' have only one parent.
        If Target.Parent IsNot Nothing Then Target.SetValue(ContentPresenter.ContentProperty, Nothing)
        FrmMain.PageRight = Target
        ' The old page is told it is exiting at once. After 130 ms it is force-exited and the new
        ' page is attached at opacity 0. After a further 30 ms the new page is shown and entered.
        DirectCast(FrmMain.PanMainRight.Child, MyPageRight).PageOnExit()
        AniStart({
            AaCode(
            Sub()
                DirectCast(FrmMain.PanMainRight.Child, MyPageRight).PageOnForceExit()
                FrmMain.PanMainRight.Child = FrmMain.PageRight
                FrmMain.PageRight.Opacity = 0
            End Sub, 130),
            AaCode(
            Sub()
                FrmMain.PageRight.Opacity = 1
                FrmMain.PageRight.PageOnEnter()
            End Sub, 30, True)
        }, "PageLeft PageChange")
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles BtnClear.Click
        If FrmAssistant IsNot Nothing Then FrmAssistant.ClearChat()
    End Sub
End Class
