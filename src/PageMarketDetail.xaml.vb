' Shows the detail page for one market pack. The constructor fills the name, description and a
' meta line straight from the entry, and prepares a loader that fetches the manifest and readme
' text. On the first Loaded event that loader is tied to the page's loading and content panels.
' When it finishes, DetailFinished renders a manifest summary and the readme as a document.
' Install starts a separate install loader and registers it with the taskbar.
Imports System.Windows.Documents
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

Public Class PageMarketDetail
    Inherits MyPageRight
    Public ReadOnly Pack As ModPackMarket.MarketPack
    Public DetailLoader As LoaderTask(Of Integer, (ManifestText As String, ReadmeText As String))

    Sub New(Entry As ModPackMarket.MarketPack)
        InitializeComponent()
        Pack = Entry
        LabName.Text = Entry.DisplayName
        LabDescription.Text = Entry.Description

        ' The id-and-version part always leads; each optional part is added only when it holds a
        ' value, e.g. author "A" and size 2048 give "id @ 1.0  ·  A  ·  2 KB".
        Dim MetaParts As New List(Of String) From {Entry.Id & " @ " & Entry.Version}
        If Entry.Author <> "" Then MetaParts.Add(Entry.Author)
        If Entry.Category <> "" AndAlso Entry.Category <> "uncategorized" Then MetaParts.Add(Entry.Category)
        If Entry.DshVersion <> "" Then MetaParts.Add("dsh " & Entry.DshVersion)
        If Entry.Size > 0 Then MetaParts.Add(FormatSize(Entry.Size))
        ' Keeps at most the first 10 characters, so a shorter timestamp is shown whole.
        If Entry.UpdatedAt <> "" Then MetaParts.Add("更新于 " & Entry.UpdatedAt.Substring(0, Math.Min(10, Entry.UpdatedAt.Length)))
        LabMeta.Text = MetaParts.Where(Function(m) m <> "").Join("  ·  ")

        ' The lambda ignores the Integer input; the output tuple carries the manifest text first
        ' and the readme text second.
        DetailLoader = New LoaderTask(Of Integer, (String, String))("整合包详情 " & Entry.Id,
                                                                    Sub(this) this.Output = ModPackMarket.FetchMarketDetail(Entry))
    End Sub
    Private InitializedPage As Boolean
    Private Sub LoadedPage() Handles Me.Loaded
        ' Loaded can fire again when the page is re-shown, and this flag keeps the loader from
        ' being wired up twice.
        If InitializedPage Then Exit Sub
        InitializedPage = True
        PageLoaderInit(Load, PanLoad, PanContent, CardIntro, DetailLoader, AddressOf DetailFinished)
    End Sub
    Private Sub DetailFinished()
        Dim Results = DetailLoader.Output
        RenderManifest(Results.Item1)
        TextReadme.Document = RenderMarkdown(Results.Item2)
    End Sub

    Private Sub RenderManifest(ManifestText As String)
        ' Blank text shows a fixed fallback without attempting a parse.
        If String.IsNullOrWhiteSpace(ManifestText) Then
            LabManifest.Text = "未能加载完整清单。"
            Exit Sub
        End If
        Try
            Dim Manifest = ManifestText.DeserializeJson(Of JObject)
            Dim Lines As New List(Of String)
            ' A missing key yields Nothing through ?., so If substitutes the fallback text.
            Lines.Add("dsh 版本：" & If(Manifest("dshVersion")?.ToString(), "未声明"))
            Lines.Add("profile：" & If(Manifest("profileName")?.ToString(), "未声明"))
            Dim Bundles = TryCast(Manifest("bundles"), JArray)
            If Bundles IsNot Nothing AndAlso Bundles.Count > 0 Then
                Lines.Add("bundles：" & String.Join(", ", Bundles.Select(Function(b) b.ToString())))
            End If
            Dim Dependencies = TryCast(Manifest("dependencies"), JObject)
            If Dependencies IsNot Nothing AndAlso Dependencies.Properties().Any() Then
                Lines.Add("dependencies：")
                For Each Item In Dependencies.Properties()
                    Lines.Add("  " & Item.Name & "  →  " & Item.Value.ToString())
                Next
            End If
            LabManifest.Text = String.Join(vbCrLf, Lines)
        Catch ex As Exception
            LabManifest.Text = "清单解析失败。"
        End Try
    End Sub
    Private Function FormatSize(Size As Long) As String
        ' 3145728 bytes gives "3.0 MB"; sizes under 1024 fall through to plain bytes.
        If Size >= 1024 * 1024 Then Return String.Format("{0:N1} MB", Size / 1024 / 1024)
        If Size >= 1024 Then Return String.Format("{0:N0} KB", Size / 1024)
        Return String.Format("{0} B", Size)
    End Function

    Private Function RenderMarkdown(Value As String) As FlowDocument
        ' Relative links and images in the readme are resolved against the pack's repository at
        ' HEAD, using one base for the web view and one for raw content.
        Dim BaseUrl = String.Format("https://github.com/{0}/{1}/blob/HEAD/", Pack.Owner, Pack.Repo)
        Dim BaseApiUrl = String.Format("https://raw.githubusercontent.com/{0}/{1}/HEAD/", Pack.Owner, Pack.Repo)
        Return ModMarkdown.Render(Value, BaseUrl, BaseApiUrl, Me)
    End Function

    Private Sub Install() Handles BtnInstall.Click
        If String.IsNullOrWhiteSpace(Pack.DownloadUrl) Then
            Hint("该整合包没有提供下载地址。", HintType.Red)
            Exit Sub
        End If
        Dim InstallLoader = ModPackMarket.CreateMarketInstallLoader(Pack)
        InstallLoader.Start(0, False)
        LoaderTaskbarAdd(InstallLoader)
        FrmMain.BtnExtraDownload.ShowRefresh()
        Hint(String.Format("已开始下载并安装 {0}……", Pack.DisplayName), HintType.Blue)
    End Sub
End Class
