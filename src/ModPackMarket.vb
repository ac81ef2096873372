' Fetches a modpack market catalog from GitHub, turns its entries into MarketPack objects, and
' builds download-and-install pipelines for chosen packs. MarketIndexLoader runs MarketIndexRun,
' which requests the candidates from MarketIndexUrls, parses the "modpacks" array, and replaces
' the shared MarketPackList only when at least one entry parsed. For a chosen pack,
' FetchMarketDetail pulls its manifest and readme from per-pack paths built by MarketDetailUrls.
' CreateMarketInstallLoader chains a download from MarketDownloadUrls with ModpackInstall on the
' same temporary file.
Imports System.IO
Imports System.Threading
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

''' <summary>
''' DSH 整合包市场。
''' index.json 与详情文件以原始文本从市场仓库直接拉取，避免中间服务器；
''' 下载地址以索引中声明的地址为准，并经 GitHub 加速镜像展开。
''' </summary>
Public Module ModPackMarket

    '市场索引的来源链路：
    ' 1. GitHub Pages 自定义域名（最稳定，解析自行管控，国内可访问）
    ' 2. 原始 raw 索引（经 GitHub 加速镜像透传，作为兜底，不依赖任何中间服务器）
    Private Const MARKET_INDEX_RAW As String = "https://raw.githubusercontent.com/example-org/catalog/main/index/index.json"
    Private Const MARKET_INDEX_PAGES As String = "https://catalog.example/index.json"
    ''' <summary>
    ''' Both base addresses end with a slash because MarketDetailUrls appends the relative pack path
    ''' directly.
    ''' </summary>
    Private Const MARKET_BASE_PAGES As String = "https://catalog.example/"
    Private Const MARKET_BASE_RAW As String = "https://raw.githubusercontent.com/example-org/catalog/main/index/"

    ''' <summary>市场分页大小。</summary>
    Public Const MARKET_PAGE_SIZE As Integer = 20

    ''' <summary>市场中的整合包。</summary>
    Public Class MarketPack
        ''' <summary>
        ''' Every field is assigned here from the index entry, so a missing key yields "" or the
        ''' stated default rather than Nothing.
        ''' </summary>
        Public Sub New(Data As JObject)
            Id = If(Data("id")?.ToString(), "")
            Owner = If(Data("owner")?.ToString(), "")
            Repo = If(Data("repo")?.ToString(), "")
            Name = If(Data("name")?.ToString(), "")
            Version = If(Data("version")?.ToString(), "")
            DisplayName = LocalizedText(Data("displayName"))
            ' An entry with no usable localized title shows its plain name instead.
            If DisplayName = "" Then DisplayName = Name
            Description = LocalizedText(Data("description"))
            Author = If(Data("author")?.ToString(), "")
            Category = If(Data("category")?.ToString(), "uncategorized")
            DshVersion = If(Data("dshVersion")?.ToString(), "")
            ProfileName = If(Data("profileName")?.ToString(), "")
            DownloadUrl = If(Data("downloadUrl")?.ToString(), "")
            Sha256 = If(Data("sha256")?.ToString(), "")
            ' Val reads the leading number of the text, so "12abc" gives 12 and a missing or
            ' non-numeric value gives 0; a value too large for Long throws, which the caller
            ' catches per entry.
            Size = CLng(Val(Data("size")?.ToString()))
            UpdatedAt = If(Data("updatedAt")?.ToString(), "")
            ManifestVersion = CInt(Val(Data("manifestVersion")?.ToString()))
            PackType = If(Data("type")?.ToString(), "profile")
            BundleCount = CInt(Val(Data("bundleCount")?.ToString()))
            DepCount = CInt(Val(Data("depCount")?.ToString()))
        End Sub
        Public Id As String = ""
        Public Owner As String = ""
        Public Repo As String = ""
        Public Name As String = ""
        Public Version As String = ""
        Public DisplayName As String = ""
        Public Description As String = ""
        Public Author As String = ""
        Public Category As String = "uncategorized"
        Public DshVersion As String = ""
        Public ProfileName As String = ""
        Public DownloadUrl As String = ""
        Public Sha256 As String = ""
        Public Size As Long = 0
        Public UpdatedAt As String = ""
        Public ManifestVersion As Integer = 4
        Public PackType As String = "profile"
        Public BundleCount As Integer = 0
        Public DepCount As Integer = 0
    End Class

    '从 index.json 读取多语言文本（displayName / description），优先 zh-CN
    Private Function LocalizedText(Token As JToken) As String
        ' A plain string is used as is; an object is searched by language key in a fixed order,
        ' then its first property is taken; arrays, numbers and JSON null give "".
        If Token Is Nothing Then Return ""
        If Token.Type = JTokenType.String Then Return Token.ToString
        Dim Obj = TryCast(Token, JObject)
        If Obj Is Nothing Then Return ""
        For Each Lang In {"zh-CN", "zh", "en", "default"}
            If Obj(Lang) IsNot Nothing Then Return Obj(Lang).ToString
        Next
        Dim First = Obj.Properties().FirstOrDefault()
        Return If(First Is Nothing, "", First.Value.ToString)
    End Function

    Public MarketIndexLoader As New LoaderTask(Of Integer, Integer)("整合包市场索引", AddressOf MarketIndexRun, Nothing, ThreadPriority.Normal)
    Public MarketPackList As New List(Of MarketPack)

    Private Sub MarketIndexRun(Loader As LoaderTask(Of Integer, Integer))
        Dim Urls = MarketIndexUrls()
        Logger.Info($"[PackMarket] 获取市场索引：{Urls(0)}（含镜像兜底）")

        ' A failed request or unparsable body throws out of the run, so MarketPackList keeps
        ' whatever it held before.
        Dim Json = NetRequestByLoader(Urls, 45000, True, True).DeserializeJson(Of JObject)

        Dim PackArray = TryCast(Json("modpacks"), JArray)
        Dim Result As New List(Of MarketPack)
        If PackArray IsNot Nothing Then
            For Each Item In PackArray
                Try
                    ' DirectCast throws for array items that are not objects, so such items are
                    ' logged and skipped instead of aborting the whole index.
                    Result.Add(New MarketPack(DirectCast(Item, JObject)))
                Catch Ex As Exception
                    Logger.Warn(Ex, "[PackMarket] 解析整合包条目失败，已跳过", LogBehavior.ToastIfDebug)
                End Try
            Next
        End If

        ' An index with zero parsed packs counts as a failure, which also leaves the previous list
        ' in place.
        If Result.Count = 0 Then Throw New Exception("市场索引为空或格式不正确。")

        ' The reference is replaced rather than the old list cleared and refilled, so the
        ' previously held list is not modified.
        MarketPackList = Result
        Logger.Info($"[PackMarket] 获取到 {Result.Count} 个整合包")
    End Sub

    ''' <summary>市场索引的候选获取顺序（GitHub Pages → raw + 加速镜像）。</summary>
    Public Function MarketIndexUrls() As List(Of String)
        ' The Pages address is tried first, followed by every address GitHubAccelSources returns
        ' for the raw index.
        Dim Urls As New List(Of String) From {MARKET_INDEX_PAGES}
        Urls.AddRange(GitHubAccelSources(MARKET_INDEX_RAW))
        Return Urls
    End Function

    ''' <summary>
    ''' 整合包下载的候选 URL 列表（由调用方按顺序尝试）。
    ''' 以索引中声明的下载地址为准，经加速镜像展开；未声明下载地址时返回空列表。
    ''' </summary>
    Public Function MarketDownloadUrls(Pack As MarketPack) As List(Of String)
        Dim Urls As New List(Of String)
        ' A pack without a declared download address yields an empty list.
        If Not String.IsNullOrWhiteSpace(Pack.DownloadUrl) Then
            Urls.AddRange(GitHubAccelSources(Pack.DownloadUrl))
        End If
        Return Urls
    End Function

    ''' <summary>获取市场条目中某个文件（manifest.json / README.md）的候选 URL 列表（Pages → raw → 镜像）。</summary>
    Public Function MarketDetailUrls(Pack As MarketPack, FileName As String) As List(Of String)
        ' For Owner "a", Repo "b" and "README.md" this gives "packs/a.b/README.md", tried on
        ' Pages, then raw, then raw behind a proxy prefix.
        Dim Path = $"packs/{Pack.Owner}.{Pack.Repo}/{FileName}"
        Dim RawUrl = MARKET_BASE_RAW + Path
        Return New List(Of String) From {MARKET_BASE_PAGES + Path, RawUrl, "https://gh-proxy.com/" + RawUrl}
    End Function

    ''' <summary>
    ''' 拉取市场条目的 manifest.json 与 README.md 内容（原始文本）。
    ''' 任一文件拉取失败时记录日志并返回空字符串，
    ''' 调用方应在 manifest.json 为空时回退到索引内的字段。
    ''' </summary>
    Public Function FetchMarketDetail(Pack As MarketPack) As (Manifest As String, Readme As String)
        Dim Manifest As String = ""
        Dim Readme As String = ""
        Try
            ' Each file has its own Try, so a missing README does not discard a manifest that was
            ' already fetched.
            Manifest = NetRequestByLoader(MarketDetailUrls(Pack, "manifest.json"), 45000, True, True)
        Catch Ex As Exception
            Logger.Warn(Ex, $"[PackMarket] 拉取 {Pack.Id} 的 manifest.json 失败", LogBehavior.ToastIfDebug)
        End Try
        Try
            Readme = NetRequestByLoader(MarketDetailUrls(Pack, "README.md"), 20000, False, False)
        Catch Ex As Exception
            Logger.Warn(Ex, $"[PackMarket] 拉取 {Pack.Id} 的 README.md 失败", LogBehavior.ToastIfDebug)
        End Try
        Return (Manifest, Readme)
    End Function

    ''' <summary>构建“从市场下载并安装整合包”的加载流程。</summary>
    Public Function CreateMarketInstallLoader(Pack As MarketPack) As LoaderCombo(Of Integer)
        Dim DisplayName = If(Pack.DisplayName <> "", Pack.DisplayName, Pack.Name)

        Dim Checker As FileChecker = Nothing
        ' A hash check is attached only when the index supplies one; otherwise the download is not
        ' verified.
        If Not String.IsNullOrWhiteSpace(Pack.Sha256) Then
            Checker = New FileChecker With {.Hash = Pack.Sha256}
        End If

        '按下载地址真实后缀落地，目标路径不含查询串，检测器能正确按后缀识别归档格式
        Dim Extension = ".dspack"
        Try
            ' AbsolutePath drops the query string, so ".../pack.zip?t=1" gives ".zip"; an empty or
            ' relative address makes the Uri constructor throw and keeps ".dspack".
            Dim UrlExtension = Path.GetExtension(New Uri(Pack.DownloadUrl).AbsolutePath)
            If Not String.IsNullOrEmpty(UrlExtension) Then Extension = UrlExtension
        Catch
            '下载地址非常规格式时使用默认的 .dspack 后缀
        End Try
        Dim TargetFileName = $"{Pack.Name}-{Pack.Version}{Extension}"
        ' Name and version come from the index, so characters such as "/" in "1.0/beta" are
        ' replaced with "_" to keep a single file name.
        For Each InvalidChar In Path.GetInvalidFileNameChars()
            TargetFileName = TargetFileName.Replace(InvalidChar, "_"c)
        Next
        Dim TargetPath = Path.Combine(RequestTaskTempFolder(False), TargetFileName)
        ' The weights 9 and 1 make the download account for nine tenths of the combined progress.
        Return New LoaderCombo(Of Integer)($"安装整合包 {DisplayName}",
        {
            New LoaderDownload($"下载整合包 {DisplayName}", {New NetFile(MarketDownloadUrls(Pack), TargetPath, Checker, True)}) With {.ProgressWeight = 9},
            New LoaderTask(Of Integer, Integer)("安装整合包",
            Sub(Task)
                ' Installs from TargetPath, the same path the download step above writes to.
                ModpackInstall(TargetPath, Nothing, Nothing)
                Task.Progress = 1
            End Sub, Nothing, ThreadPriority.Normal) With {.ProgressWeight = 1}
        }) With {.Show = True}
    End Function

End Module
