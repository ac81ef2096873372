' An about page that opens clicked hyperlinks in the browser, refreshes its settings on load,
' starts a launcher update check, and exports a diagnostic zip. The export runs on a worker
' thread, sends its status hints back to the UI thread, and keeps its button disabled until the
' work ends.
Imports System.Windows.Navigation
Imports MeloongCore
Imports MeloongCore.Wpf

Public Class PageAboutDshl
    Inherits MyPageRight

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        ' A null Uri is skipped, and marking the event handled still suppresses the hyperlink's
        ' own navigation.
        If e.Uri IsNot Nothing Then OpenWebsite(e.Uri.ToString())
        e.Handled = True
    End Sub

    Private Sub PageAboutDshl_Loaded() Handles Me.Loaded
        RefreshSettings(Me)
    End Sub

    Private Sub BtnCheckUpdate_Click() Handles BtnCheckUpdate.Click
        CheckLauncherUpdate(True)
    End Sub

    Private Sub BtnExportDiag_Click(sender As Object, e As EventArgs) Handles BtnExportDiag.Click
        Dim Paths = Dialogs.SelectFolder("选择诊断包的保存位置", False, Nothing)
        ' A cancelled or empty selection aborts; only the first folder is used.
        If Paths Is Nothing OrElse Paths.Count = 0 Then Exit Sub
        ' Trimming any trailing backslash leaves exactly one separator before the timestamped file
        ' name.
        Dim TargetPath = Paths(0).TrimEnd("\"c) & $"\dshl-diagnose-{Date.Now:yyyyMMdd-HHmmss}.zip"
        BtnExportDiag.IsEnabled = False
        Hint("正在导出诊断包……", HintType.Blue, False)
        RunInNewThread(
        Sub()
            Try
                ExportDiagnosePack(TargetPath)
                RunInUi(
                Sub()
                    Hint("诊断包已导出。", HintType.Green, True)
                    OpenExplorer(TargetPath)
                End Sub, False)
            Catch ex As Exception
                Logger.Warn(ex, "导出诊断包失败", LogBehavior.ToastIfDebug)
                RunInUi(Sub() Hint("导出失败：" & ex.Message, HintType.Red, True), False)
            Finally
                ' Runs after both success and failure, so the button always comes back.
                RunInUi(Sub() BtnExportDiag.IsEnabled = True, False)
            End Try
        End Sub, "导出诊断包", Threading.ThreadPriority.Normal)
    End Sub
End Class
