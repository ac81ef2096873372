' Left pane of the version selection page. It labels the versions folder for the current runtime,
' either a Windows directory or ~/.dsh-versions in the selected WSL distro, and opens it. It hands
' pack import and list refresh to FrmDshSelectRight when that page exists. Importing an unpacked
' folder zips it into a temporary archive on a worker thread and passes the archive to
' ModpackInstall, so folder and archive imports share one install path. Results return to the UI
' thread through RunInUi.
Imports System.IO
Imports System.IO.Compression
Imports MeloongCore.Wpf

Public Class PageDshSelectLeft
    Inherits MyPageLeft

    Private Sub LoadedPage() Handles Me.Loaded
        BtnFolder.Info = If(IsWinRuntimeMode(), WinVersionsDir, "WSL · " & If(SelectedDistro?.Name, "未选择发行版") & " · ~/.dsh-versions")
        Dim BtnRefresh As New MyIconButton With {
            .Logo = "M512.0 838.3c-80.2 0-153.4-29.3-210.2-77.4l75.5-75.5c11.5-11.5 25.8-22.0 25.8-37.0a27.2 27.2 0 0 0-27.1-27.1H104.0c-27.1 0-27.1 23.9-27.1 27.1v271.9a27.1 27.1 0 0 0 27.1 27.1c15.0 0 27.8-16.6 42.5-31.2l77.9-77.9c76.6 67.7 177.1 108.9 287.4 108.9 221.7 0 404.5-166.0 431.2-380.6h-109.8c-25.9 154.2-159.7 271.9-321.3 271.9zM919.9 76.6c-15.0 0-27.8 16.6-42.5 31.3L799.5 185.8c-76.5-67.7-177.1-108.9-287.4-108.9-221.8 0-404.5 166.1-431.3 380.6H190.6c25.9-154.2 159.7-271.9 321.4-271.9 80.2 0 153.4 29.3 210.1 77.4l-75.5 75.5c-11.6 11.5-25.8 22.0-25.8 37.1a27.2 27.2 0 0 0 27.1 27.1h271.9c27.1 0 27.1-23.9 27.1-27.1V103.8a27.1 27.1 0 0 0-27.1-27.1z",
            .ToolTip = "刷新版本列表"
        }
        ' Refreshing drops the cached entries and then asks the right page to reload.
        AddHandler BtnRefresh.Click, Sub() RefreshList()
        BtnFolder.Buttons = {BtnRefresh}
    End Sub

    Private Sub OpenFolder() Handles BtnFolder.Click
        Try
            If IsWinRuntimeMode() Then
                Directory.CreateDirectory(WinVersionsDir)
                OpenExplorer(WinVersionsDir)
            Else
                If SelectedDistro Is Nothing Then Throw New InvalidOperationException("请先选择 WSL 发行版。")
                OpenExplorer($"\\wsl.localhost\{SelectedDistro.Name}{WslHomeBase(SelectedDistro.Name).Replace("/", "\")}\.dsh-versions")
            End If
        Catch ex As Exception
            ' Every failure ends as a red hint, including the missing-distro exception thrown
            ' above.
            Hint("无法打开版本文件夹：" & ex.Message, ModMain.HintType.Red, True)
        End Try
    End Sub

    Private Sub ImportPack() Handles BtnImportPack.Click
        FrmDshSelectRight?.InstallPack()
    End Sub

    Private Sub RefreshList()
        InvalidateDshEntries()
        FrmDshSelectRight?.UpdateWsl()
    End Sub

    ''' <summary>
    ''' 将一个已解压的整合包文件夹导入为一个新实例
    ''' 底层仍复用基于清单（manifest.json / distribution.json）的整合包导入
    ''' </summary>
    Private Sub ImportFolder() Handles BtnImportFolder.Click
        Dim Path = Dialogs.SelectFolder("选择解压后的整合包文件夹（含 manifest.json / distribution.json）", False, Nothing)?.FirstOrDefault()
        If String.IsNullOrWhiteSpace(Path) Then Exit Sub
        ' Only the chosen folder itself is checked for a manifest, and the check runs before any
        ' background work starts.
        If Not File.Exists(IO.Path.Combine(Path, "manifest.json")) AndAlso Not File.Exists(IO.Path.Combine(Path, "distribution.json")) Then
            Hint("该目录不包含整合包清单。请选择解压后的 .dspack / distribution 根目录。", ModMain.HintType.Red, True)
            Exit Sub
        End If
        ' The button stays disabled until the Finally block re-enables it on the UI thread, so a
        ' second import cannot start meanwhile.
        BtnImportFolder.IsEnabled = False
        Hint("正在读取文件夹并准备导入……", ModMain.HintType.Blue, True)
        RunInNewThread(Sub()
                           Try
                               Dim TempZip = IO.Path.Combine(RequestTaskTempFolder(False), "folder-import.zip")
                               ' Disposing the archive finishes writing the zip before
                               ' ModpackInstall reads the file.
                               Using Archive = ZipFile.Open(TempZip, ZipArchiveMode.Create)
                                   AddFolderToArchive(Archive, New DirectoryInfo(Path), "")
                               End Using
                               ModpackInstall(TempZip, Nothing, Nothing)
                               RunInUi(Sub() RefreshList(), False)
                           Catch ex As Exception
                               RunInUi(Sub() Hint("导入文件夹失败：" & ex.Message, ModMain.HintType.Red, True), False)
                           Finally
                               RunInUi((Sub() BtnImportFolder.IsEnabled = True), False)
                           End Try
                       End Sub, "Import Pack Folder", Threading.ThreadPriority.Normal)
    End Sub

    ''' <summary>
    ''' Recursively adds files under names relative to the root, joined by '/', so root\a\b.txt
    ''' becomes a/b.txt. A reparse point on any folder or file aborts the whole import with an
    ''' IOException. Directories named .git are skipped at every depth.
    ''' </summary>
    Private Shared Sub AddFolderToArchive(Zip As ZipArchive, Folder As DirectoryInfo, Prefix As String)
        If (Folder.Attributes And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("目录中含符号链接，请使用整合包导出功能生成 .dspack 后导入。")
        For Each File As FileInfo In Folder.EnumerateFiles()
            If (File.Attributes And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("目录中含文件链接，请使用整合包导出功能。")
            Zip.CreateEntryFromFile(File.FullName, Prefix & File.Name, CompressionLevel.Optimal)
        Next
        For Each SubFolder As DirectoryInfo In Folder.EnumerateDirectories()
            If SubFolder.Name = ".git" Then Continue For
            AddFolderToArchive(Zip, SubFolder, Prefix & SubFolder.Name & "/")
        Next
    End Sub
End Class
