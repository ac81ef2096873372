Imports MeloongCore

Public Class PageOtherHelp

    Private ReadOnly Entry As HelpEntry
    ''' <summary>The page that was shown before, to return to.</summary>
    Private ReadOnly Previous As FormMain.PageStackData

    Public Sub New(Entry As HelpEntry)
        InitializeComponent()
        Me.Entry = Entry
        ' Captured at construction, before EnterHelpPage replaces the right pane, so it records
        ' the page open when help was requested.
        Previous = FrmMain.PageCurrent
        CardHelp.Title = Entry.Title
        ' Link and image base paths are empty here, unlike plugin readmes, which get
        ' repository-based paths.
        TextHelp.Document = ModMarkdown.Render(Entry.Content, "", "", Me)
        ' The export panel shows only for the topic whose Title equals the export topic's title in
        ' HelpLoad; renaming that topic hides the buttons.
        PanExport.Visibility = If(Entry.Title = "整合包导出", Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>Exports the current entry's profile as a .dspack, or as a folder with a git repository.</summary>
    Private Sub BtnExport_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnExportDspack.Click, BtnExportRepo.Click
        Dim Profile = CurrentEntryProfile()
        ' An empty profile means no version is chosen on the launch page.
        If Profile = "" Then Hint("请先在启动页选择要导出的版本。", HintType.Red) : Return
        ' A cancelled dialog yields Nothing through the ?. chain; otherwise the first chosen
        ' folder is used.
        Dim Folder = MeloongCore.Wpf.Dialogs.SelectFolder("选择导出位置")?.FirstOrDefault()
        If String.IsNullOrEmpty(Folder) Then Return
        ' Both export buttons share this handler; the sender decides between repository and
        ' .dspack output.
        Dim AsRepo = sender Is BtnExportRepo
        ' Read on the UI thread before the worker starts; in Windows runtime mode no distro is
        ' passed.
        Dim Distro = If(IsWinRuntimeMode(), Nothing, ModWsl.SelectedDistro)
        RunInNewThread(Sub()
                           Try
                               ' Result is the path that was written; it is shown in the hint and
                               ' opened in the file explorer.
                               Dim Result = If(AsRepo, ExportProfileToRepo(Profile, Distro, Folder), ExportProfileToDspack(Profile, Distro, Folder))
                               Hint("整合包已导出：" & Result, HintType.Green)
                               OpenExplorer(Result)
                           Catch ex As Exception
                               Logger.Error(ex, "导出整合包失败", LogBehavior.AlertThenFeedback)
                           End Try
                       End Sub, "导出整合包")
    End Sub

    ''' <summary>Shows a help topic in the right pane. Can be called from any thread.</summary>
    Public Shared Sub EnterHelpPage(Entry As HelpEntry)
        If Entry Is Nothing Then Return
        ' The page is a WPF object, so building it and swapping the pane happen on the UI thread
        ' whatever thread the call came from.
        RunInUi(Sub()
                    Dim Page As New PageOtherHelp(Entry)
                    ' Only a MyPageRight child gets the exit callbacks; any other content is just
                    ' replaced.
                    Dim Old = TryCast(FrmMain.PanMainRight.Child, MyPageRight)
                    If Old IsNot Nothing Then
                        ' The old page gets both the normal and the forced exit callback, in that
                        ' order, before it is detached.
                        Old.PageOnExit()
                        Old.PageOnForceExit()
                    End If
                    ' PageRight and PanMainRight.Child are set together so the main window's
                    ' record matches what is shown; PageOnEnter runs only once the page is in
                    ' place.
                    FrmMain.PageRight = Page
                    FrmMain.PanMainRight.Child = Page
                    Page.PageOnEnter()
                End Sub, False)
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnBack.Click
        ' When no page was recorded at construction, Back goes to the launch page's default
        ' sub-page.
        Dim Target = If(Previous, New FormMain.PageStackData With {.Page = FormMain.PageType.Launch, .Sub = FormMain.PageSubType.Default})
        FrmMain.PageChange(Target.Page, Target.Sub)
    End Sub

End Class

''' <summary>随程序附带的帮助主题。</summary>
Public Module ModHelp

    Public Class HelpEntry
        ''' <summary>The topic name; buttons name a topic by their Tag.</summary>
        Public Title As String
        ''' <summary>Markdown text.</summary>
        Public Content As String
    End Class

    ''' <summary>Loads the help topics; callers wait for it and search Output by Title.</summary>
    Public HelpLoader As New LoaderTask(Of Integer, List(Of HelpEntry))("帮助文档加载", AddressOf HelpLoad)

    ''' <summary>
    ''' Filled synchronously with four fixed topics; their titles must match the buttons' Tag values
    ''' and the export check in the constructor.
    ''' </summary>
    Private Sub HelpLoad(Loader As LoaderTask(Of Integer, List(Of HelpEntry)))
        Loader.Output = New List(Of HelpEntry) From {
            New HelpEntry With {.Title = "什么是整合包", .Content = HelpWhatIsPack},
            New HelpEntry With {.Title = "整合包导入", .Content = HelpImport},
            New HelpEntry With {.Title = "整合包创造", .Content = HelpCreate},
            New HelpEntry With {.Title = "整合包导出", .Content = HelpExport}}
    End Sub

    Private Const HelpWhatIsPack As String =
"# 什么是整合包

整合包是一份打包好的 dsh 环境：它写明需要的 dsh 版本、要安装的插件（bundles 与 dependencies）、配置补丁、技能，以及随实例一起启动的服务。

导入后，启动器会自动安装这些内容，并把整合包作为一个独立的版本显示在版本列表中。它有自己的插件环境，与其他版本的插件和配置互不干扰。"

    Private Const HelpImport As String =
"# 整合包导入

启动器能导入两种整合包：

- **.dspack 整合包**：根目录有 `dspack.json` 与 `manifest.json`。导入后成为一个新版本；若清单要求的 dsh 版本尚未安装，会先询问是否自动安装。
- **分发整合包**：根目录（或唯一的顶层文件夹）有 `distribution.json`。导入后释放到环境库（`DSHL\Distributions`）。

导入步骤：

1. 在「启动」页左侧点「版本选择」。
2. 点「导入 .dspack / .dspmh 整合包」并选择文件；已解压的整合包可点「从文件夹导入整合包」，选择含 `manifest.json` 或 `distribution.json` 的文件夹。
3. 导入在后台进行，进度可在「下载」页的任务列表中查看。.dspack 整合包导入完成后会被设为当前版本，重启实例后生效。

同名环境已存在时，导入前会询问是否覆盖；覆盖导入失败时会还原原来的环境。"

    Private Const HelpCreate As String =
"# 创建新整合包

.dspack 是一个 zip 文件，根目录包含：

- `dspack.json`：内容为 `{""format"":""dspack"",""version"":3}`。
- `manifest.json`：整合包清单，见下。
- `pnpm-lock.yaml`、`pnpm-workspace.yaml`（可选）：锁定插件依赖的版本。
- `overrides/`：复制进插件环境目录的文件，例如 `cordis.patch.yml`。
- `home/`：复制进整合包 home 的文件；`home/skills` 会放到环境的 `.dsh/skills`。
- `vendor/`（可选）：随包附带的插件 tarball，由 `vendor/vendor.json` 列出。

最简单的 `manifest.json`：

```json
{
  ""manifestVersion"": 5,
  ""type"": ""profile"",
  ""name"": ""my-pack"",
  ""version"": ""1.0.0"",
  ""displayName"": ""我的整合包"",
  ""dshVersion"": ""0.1.7"",
  ""profileName"": ""my-pack"",
  ""bundles"": [""@deepseek-ai/dsh-base"", ""@deepseek-ai/dsh-web-app""],
  ""dependencies"": {}
}
```

- `name` 与 `profileName` 只能包含字母、数字、`-` 与 `_`。
- `dependencies` 的值可以是 npm 版本号，也可以是 `vendor:文件名`。
- 可选字段：`description`、`author`、`services`（随实例启动的服务）、`settings`（追加到 settings.yaml 的配置段）、`files`（导入时下载并按 sha256 校验的文件）。

把这些文件打包为 zip 并把扩展名改为 `.dspack`，就可以按「整合包导入」导入。"

    Private Const HelpExport As String =
"# 导出整合包

导出就是把启动页当前选中版本的插件环境打包，分享给他人或在其他电脑上导入：

1. 在启动页选中要导出的版本。
2. 点击下方「导出为 .dspack」得到一个整合包文件，或点击「导出为 Git 仓库」得到一个带清单的文件夹（已初始化为 Git 仓库）。
3. 密钥与可重新生成的内容（如 `node_modules`、`.credentials.yaml`）不会被打包。"

End Module
