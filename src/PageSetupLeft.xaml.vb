''' <summary>
''' Left navigation for the settings area: maps a sub-page ID to its page, selects the matching
''' item, and creates that page object on first use, then reuses it. PageGet falls back to PageID
''' when no ID is given and throws for any other ID. PageChange asks the main window to switch only
''' when the ID differs, and clicks reach it through PageCheck.
''' </summary>
Public Class PageSetupLeft
    Public PageID As FormMain.PageSubType = FormMain.PageSubType.Default

    Private Sub PageCheck(sender As FrameworkElement, e As RouteEventArgs) Handles ItemLaunch.Check, ItemAbout.Check
        ' Selection set from code (PageGet) must not start a second switch.
        If Not e.RaiseByMouse Then Return
        If sender.Tag IsNot Nothing Then PageChange(Val(sender.Tag))
    End Sub

    Public Function PageGet(Optional ID As FormMain.PageSubType = -1)
        If ID = -1 Then ID = PageID
        Select Case ID
            Case FormMain.PageSubType.Default
                ItemLaunch.IsSelected = True
                If FrmSetupLaunch Is Nothing Then FrmSetupLaunch = New PageSetupLaunch
                Return FrmSetupLaunch
            Case FormMain.PageSubType.OtherAbout
                ItemAbout.IsSelected = True
                If FrmAboutDshl Is Nothing Then FrmAboutDshl = New PageAboutDshl
                Return FrmAboutDshl
            Case Else
                Throw New Exception("未知的设置子页面种类：" & ID)
        End Select
    End Function

    Public Sub PageChange(ID As FormMain.PageSubType)
        If PageID = ID Then Return
        FrmMain.PageChange(FormMain.PageType.Setup, ID)
    End Sub
End Class
