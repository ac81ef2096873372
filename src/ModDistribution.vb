' Turns distribution.json descriptors into checked DistributionDescriptor objects, and installs,
' lists and deletes distributions under a library folder. ParseDistributionDescriptor only
' validates syntax and fills fields. AssessDistribution then sets each protocol's Status and the
' descriptor's Compatible and Issues against KnownProtocolCoordinates; callers here run parse,
' then assess. InstallPackDistribution reads the descriptor under IsDistributionArchive's base
' folder and refuses incompatible packs. It then resolves a folder name and starts a two-task
' loader that extracts the files and logs the result. ListInstalledDistributions reruns parse and
' assess for each library folder, and DistributionLibraryRoot supplies the folder for every
' operation.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

''' <summary>
''' 整合包环境分发：读取并校验分发描述符（distribution.json），评估协议兼容性，
''' 以及安装、列出与删除环境库中的分发。
''' </summary>
Public Module ModDistribution

    ''' <summary>
    ''' 协议声明经兼容性评估后的状态。
    ''' </summary>
    Public Enum DistributionProtocolStatus
        Accepted
        Unsupported
        [Unknown]
    End Enum

    ''' <summary>
    ''' 分发描述符中一条已声明的协议能力引用（坐标 + required + 内联 spec）。
    ''' [Status] 由 <see cref='AssessDistribution'/> 填写。
    ''' </summary>
    Public Class DistributionProtocolEntry

        Public ApiVersion As String
        Public Kind As String
        Public Required As Boolean
        ''' <summary>声明时内联的协议 spec 对象。</summary>
        Public Spec As JObject

        ''' <summary>
        ''' Unknown is both the value before assessment and the result for an unknown optional
        ''' protocol; the descriptor's Compatible being Nothing is what marks an unassessed
        ''' descriptor.
        ''' </summary>
        Public Status As DistributionProtocolStatus = DistributionProtocolStatus.Unknown

        ''' <summary>类型+版本坐标（apiVersion/kind）。</summary>
        Public Function Coordinate() As String
            Return ApiVersion & "/" & Kind
        End Function

    End Class

    ''' <summary>
    ''' 一个已读取的分发描述符：身份、显示名称、已声明的协议能力与兼容性评估结果。
    ''' </summary>
    Public Class DistributionDescriptor

        ''' <summary>分发自身身份的绝对 URI 形状 ID。</summary>
        Public Id As String
        Public Version As String
        Public DisplayName As String

        ''' <summary>已声明的协议能力。</summary>
        Public Protocols As New List(Of DistributionProtocolEntry)

        ''' <summary>由 <see cref='AssessDistribution'/> 填写；评估之前为 Nothing。</summary>
        Public Compatible As Boolean? = Nothing

        ''' <summary>由 <see cref='AssessDistribution'/> 填写的问题列表。</summary>
        Public Issues As New List(Of String)

    End Class

    ''' <summary>
    ''' 当前宿主已知的协议坐标。未知的必需协议会使兼容性评估失败。
    ''' </summary>
    Public ReadOnly KnownProtocolCoordinates As String() = {"composition.distribution.dsh.dev/v1alpha1/EnvironmentComposition", "layout.distribution.dsh.dev/v1alpha1/ManagedLayout", "discovery.distribution.dsh.dev/v1alpha1/EnvironmentDiscovery", "lifecycle.distribution.dsh.dev/v1alpha1/EnvironmentLifecycle", "portability.distribution.dsh.dev/v1alpha1/EnvironmentPortability"}

    ''' <summary>
    ''' Requires a scheme, a colon and a non-blank rest: "urn:dsh:demo" matches, while "demo" and
    ''' "urn: demo" do not.
    ''' </summary>
    Private ReadOnly UriShapeRegex As _
            New Regex("^[A-Za-z][A-Za-z0-9+.\-]*:\S+$", RegexOptions.Compiled)
    ''' <summary>
    ''' One group without slashes, then a slash, v and a positive major, with an optional alpha or
    ''' beta number. "x.dev/v1alpha1" and "x.dev/v2" match; "x.dev/v0", "x.dev/v1alpha0" and
    ''' "a/b/v1" do not.
    ''' </summary>
    Private ReadOnly ApiVersionRegex As _
            New Regex("^[^/]+/v[1-9][0-9]*((alpha|beta)[1-9][0-9]*)?$", RegexOptions.Compiled)
    ''' <summary>
    ''' Kinds must start with an uppercase ASCII letter followed by letters or digits, as in
    ''' "ManagedLayout".
    ''' </summary>
    Private ReadOnly KindRegex As _
            New Regex("^[A-Z][A-Za-z0-9]*$", RegexOptions.Compiled)

    ''' <summary>
    ''' 校验 `apiVersion`/`kind`/`distribution`（id+version）并读取已声明的协议能力。
    ''' 未知顶层字段、坏的 id/version、坏的协议坐标、缺少的 spec、非布尔的 `required`
    ''' 或重复的坐标都会抛出异常。
    ''' </summary>
    Public Function ParseDistributionDescriptor( _
            ByVal Json As JObject) As DistributionDescriptor

        If Json Is Nothing Then _
            Throw New Exception("描述符不是有效的 JSON 对象。")

        ' Document type is checked before the field whitelist, so a wrong apiVersion or kind is
        ' reported first even when unknown fields are also present.
        If Json("apiVersion")?.ToString <> "distribution.dsh.dev/v1alpha1" Then _
            Throw New Exception("描述符 apiVersion 不是 distribution.dsh.dev/v1alpha1。")
        If Json("kind")?.ToString <> "DistributionDescriptor" Then _
            Throw New Exception("描述符 kind 不是 DistributionDescriptor。")

        ' Field names are matched case-sensitively, so "ApiVersion" counts as a disallowed field.
        For Each field As JProperty In Json.Properties()
            If Not {
                    "apiVersion", "kind", "distribution", "displayName", "protocols"
                    }.Contains(field.Name) Then _
                Throw New Exception( _
                    $"描述符包含不允许的顶层字段：{field.Name}")
        Next

        Dim Distribution = TryCast(Json("distribution"), JObject)
        If Distribution Is Nothing Then _
            Throw New Exception("描述符缺少 distribution 对象。")

        ' displayName is optional and may stay Nothing; InstallPackDistribution falls back to the
        ' id when it is empty.
        Dim Result As New DistributionDescriptor With {
            .Id = Distribution("id")?.ToString,
            .Version = Distribution("version")?.ToString,
            .DisplayName = Json("displayName")?.ToString
        }

        If String.IsNullOrEmpty(Result.Id) OrElse _
           Not UriShapeRegex.IsMatch(Result.Id) Then _
            Throw New Exception("distribution.id 不是合法的绝对 URI 形状字符串。")
        If String.IsNullOrEmpty(Result.Version) OrElse _
           Result.Version.Any(Function(c As Char) Char.IsWhiteSpace(c)) Then _
            Throw New Exception("distribution.version 必须是非空且无空白的标识。")

        Dim Protocols = TryCast(Json("protocols"), JArray)
        If Protocols Is Nothing Then _
            Throw New Exception("描述符缺少 protocols 数组。")

        Dim SeenCoordinates As New HashSet(Of String)(StringComparer.Ordinal)
        For Each Item In Protocols
            Dim EntryObject = TryCast(Item, JObject)
            If EntryObject Is Nothing Then _
                Throw New Exception("protocols 中存在非对象条目。")

            Dim Entry As New DistributionProtocolEntry With {
                .ApiVersion = EntryObject("apiVersion")?.ToString,
                .Kind = EntryObject("kind")?.ToString,
                .Spec = TryCast(EntryObject("spec"), JObject)
            }

            ' The required flag is checked before apiVersion and kind syntax, so its error message
            ' may show empty or malformed coordinate parts.
            Dim RequiredToken = EntryObject("required")
            If RequiredToken Is Nothing OrElse _
               RequiredToken.Type <> JTokenType.Boolean Then
                Throw New Exception(
                    $"协议声明缺少 required 布尔值：{Entry.ApiVersion}/{Entry.Kind}")
            End If
            Entry.Required = RequiredToken.Value(Of Boolean)()

            If String.IsNullOrEmpty(Entry.ApiVersion) OrElse _
               Not ApiVersionRegex.IsMatch(Entry.ApiVersion) Then _
                Throw New Exception(
                    $"协议 apiVersion 语法非法：{Entry.ApiVersion}")
            If String.IsNullOrEmpty(Entry.Kind) OrElse _
               Not KindRegex.IsMatch(Entry.Kind) Then _
                Throw New Exception(
                    $"协议 kind 语法非法：{Entry.Kind}")
            If Entry.Spec Is Nothing Then _
                Throw New Exception(
                    $"协议缺少 spec 对象：{Entry.Coordinate}")
            ' Coordinates are compared ordinally and case-sensitively, so only exact repeats are
            ' rejected.
            If Not SeenCoordinates.Add(Entry.Coordinate) Then _
                Throw New Exception(
                    $"协议坐标重复声明：{Entry.Coordinate}")
            Result.Protocols.Add(Entry)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' 按 <see cref='KnownProtocolCoordinates'/> 对描述符中的协议分类，并填写兼容性与问题列表：
    ''' 已知 → [Accepted]；未知可选 → [Unknown]；未知必需 → [Unsupported] 且不兼容。
    ''' 兼容时返回 True。
    ''' </summary>
    Public Function AssessDistribution( _
            ByVal Descriptor As DistributionDescriptor) As Boolean

        ' Clearing first lets a descriptor be assessed again without duplicate issues.
        Descriptor.Issues.Clear()
        Dim Result As Boolean = True

        For Each Entry In Descriptor.Protocols
            ' Lookup is an exact string match against the five known coordinates.
            If KnownProtocolCoordinates.Contains(Entry.Coordinate) Then
                Entry.Status = DistributionProtocolStatus.Accepted
            ElseIf Entry.Required Then
                Entry.Status = DistributionProtocolStatus.Unsupported
                Descriptor.Issues.Add(
                    $"未知的必需协议：{Entry.Coordinate}（CORE-08 要求拒绝）")
                Result = False
            Else
                ' Unknown optional protocols are recorded as issues but leave Result True; a
                ' descriptor with no protocols is compatible with an empty issue list.
                Entry.Status = DistributionProtocolStatus.Unknown
                Descriptor.Issues.Add(
                    $"未知可选协议已跳过：{Entry.Coordinate}")
            End If
        Next

        Descriptor.Compatible = Result
        Return Result
    End Function

    Public Const DistributionDescriptorName = "distribution.json"
    ''' <summary>
    ''' Combined with Paths.Base, the trailing backslash makes the library root end with a
    ''' separator, which DeleteDistribution's prefix check relies on.
    ''' </summary>
    Public Const DistributionLibraryPath = "DSHL\Distributions\"

    ''' <summary>
    ''' 检测整合包 zip 是否为分发，并返回包含描述符的根目录（支持单个顶级文件夹）。
    ''' </summary>
    Public Function IsDistributionArchive(Archive As ZipArchive,
                                          ByRef BaseFolder As String) As Boolean
        ' A descriptor at the archive root wins and gives an empty base folder.
        If Archive.GetEntry(DistributionDescriptorName) IsNot Nothing Then
            BaseFolder = ""
            Return True
        End If
        For Each e In Archive.Entries
            Dim Parts = e.FullName.Split("/"c)
            ' Otherwise the first entry exactly one folder deep counts: "Pack/distribution.json"
            ' gives "Pack/", while "a/b/distribution.json" splits into three parts and is ignored.
            If Parts.Length = 2 AndAlso Parts(1) = DistributionDescriptorName Then
                BaseFolder = Parts(0) & "/"
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>从整合包读取分发描述符并解析/校验它。</summary>
    Private Function ReadDescriptorFromArchive(Archive As ZipArchive,
                                               ArchiveBaseFolder As String) As DistributionDescriptor
        Dim entry = Archive.GetEntry(ArchiveBaseFolder & DistributionDescriptorName)
        If entry Is Nothing Then Throw New Exception("整合包中未找到 distribution.json。")
        Dim Json As JObject
        Try
            ' Read and cast failures are wrapped with a corrupt-descriptor message; validation
            ' errors from ParseDistributionDescriptor below propagate unwrapped.
            Json = CType(entry.Open.ReadString(Encoding.UTF8).DeserializeJson, JObject)
        Catch ex As Exception
            Throw New Exception("distribution.json 解析失败，描述符可能损坏。", ex)
        End Try
        Return ParseDistributionDescriptor(Json)
    End Function

    ''' <summary>环境库的根目录；如有旧目录则先迁移。</summary>
    Public Function DistributionLibraryRoot() As String
        Dim Root = Path.Combine(Paths.Base, DistributionLibraryPath)
        Try
            ' Migration runs only when the new root is missing and the old one exists. The
            ' trailing backslash is trimmed for Directory.Move, and a failure is logged without
            ' stopping the call.
            Dim OldRoot = Path.Combine(Paths.Base, "PCL\Distributions")
            If Not Directory.Exists(Root) AndAlso Directory.Exists(OldRoot) Then
                Directory.Move(OldRoot, Root.TrimEnd("\"c))
            End If
        Catch ex As Exception
            Logger.Warn(ex, "迁移旧环境库目录 PCL\Distributions 失败", LogBehavior.ToastIfDebug)
        End Try
        ' Creates the root on every call if it is still absent, so callers can enumerate it
        ' without checking.
        Directory.CreateDirectory(Root)
        Return Root
    End Function

    ''' <summary>
    ''' 安装分发整合包：校验兼容性后将整合包内容释放到环境库目录中。
    ''' </summary>
    Public Function InstallPackDistribution(FileAddress As String,
                                            Archive As ZipArchive,
                                            ArchiveBaseFolder As String,
                                            Optional InstanceName As String = Nothing) _
                                            As LoaderCombo(Of String)
        Dim Descriptor = ReadDescriptorFromArchive(Archive, ArchiveBaseFolder)
        AssessDistribution(Descriptor)
        ' Compatible has a value here because AssessDistribution just set it.
        If Not Descriptor.Compatible.Value Then
            Throw New Exception("整合包要求的协议不受支持：" & vbCrLf & Descriptor.Issues.Join(vbCrLf))
        End If

        If String.IsNullOrEmpty(InstanceName) Then
            ' With no display name, the last colon-separated piece of the id is used:
            ' "urn:dsh:demo" gives "demo". A name the validator rejects is cleared so the user is
            ' asked instead, and an empty reply cancels.
            InstanceName = If(Not String.IsNullOrEmpty(Descriptor.DisplayName),
                              Descriptor.DisplayName, Descriptor.Id.Split(":"c).Last)
            Dim Validator As New ValidateFolderName(DistributionLibraryRoot(), True, Nothing)
            If Validator.Validate(InstanceName) <> "" Then InstanceName = ""
            If InstanceName = "" Then _
                InstanceName = MyMsgBoxInput("输入环境名称", "", "", New ObjectModel.Collection(Of Validate) From {Validator}, "", "确定", "取消", False, False)
            If String.IsNullOrEmpty(InstanceName) Then Throw New OperationCanceledException
        End If

        Dim LibraryRoot = DistributionLibraryRoot()
        Dim TargetDir = Path.Combine(LibraryRoot, InstanceName)
        ' An existing folder needs confirmation, and only a dialog result of 1 continues. Its
        ' contents are deleted later inside the extract task, not here.
        If Directory.Exists(TargetDir) AndAlso
           MyMsgBox($"环境 {InstanceName} 已存在，覆盖将删除原有内容。继续？",
                    "环境已存在", "覆盖安装", "取消", "", False, True, False, Nothing, Nothing, Nothing) <> 1 Then
            Throw New OperationCanceledException
        End If

        ' Reopens the zip from FileAddress inside the task instead of using Archive. Its progress
        ' weight is the file size in MiB divided by six, with a floor of one, so a 30 MiB pack
        ' weighs 5 against the register task's 0.1.
        Dim TaskExtract As New LoaderTask(Of String, Integer)("释放整合包文件",
            Sub(Task)
                If Directory.Exists(TargetDir) Then Directory.Delete(TargetDir, True)
                Directory.CreateDirectory(TargetDir)
                ' Appending a separator makes the containment check below reject siblings that
                ' share a prefix, such as ...\Demo2 for the target ...\Demo.
                Dim TargetRoot = Path.GetFullPath(TargetDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                Using zip = FileUtils.OpenZip(FileAddress, Nothing)
                    ' Entries with an empty Name are directory entries; folders are created from
                    ' the file paths instead.
                    Dim entries = zip.Entries.Where(Function(e) Not String.IsNullOrEmpty(e.Name)).ToList()
                    ' The floor of one keeps the progress division defined for an archive without
                    ' files.
                    Dim total = Math.Max(1, entries.Count)
                    Dim extracted = 0
                    For Each entry In entries
                        Dim ep = entry.FullName
                        ' With a base folder, entries outside it are skipped and the prefix is
                        ' stripped: "Pack/mods/a.jar" becomes "mods/a.jar".
                        If ArchiveBaseFolder <> "" Then
                            If Not ep.StartsWith(ArchiveBaseFolder, StringComparison.Ordinal) Then Continue For
                            ep = ep.Substring(ArchiveBaseFolder.Length)
                        End If
                        If ep = "" OrElse ep = "." OrElse ep = ".." Then Continue For
                        Dim DestPath = Path.GetFullPath(Path.Combine(TargetDir, ep.Replace("/"c, Path.DirectorySeparatorChar)))
                        ' The resolved path must stay inside the target environment folder. An entry
                        ' that escapes it through ".." or a rooted path aborts the task.
                        If Not DestPath.StartsWith(TargetRoot, StringComparison.OrdinalIgnoreCase) Then
                            Throw New Exception("整合包包含越界路径，已拒绝：" & entry.FullName)
                        End If
                        Directory.CreateDirectory(Path.GetDirectoryName(DestPath))
                        entry.ExtractToFile(DestPath, True)
                        extracted += 1
                        ' Extraction reports up to 0.95; the final step to 1 comes after the zip
                        ' is closed.
                        Task.Progress = extracted / total * 0.95
                    Next
                End Using
                Task.Progress = 1
            End Sub, Nothing, ThreadPriority.Normal) With {
                .ProgressWeight = Math.Max(1, FileUtils.GetInfo(FileAddress).Length / 1024 / 1024 / 6),
                .Block = False
            }

        Dim TaskRegister As New LoaderTask(Of Integer, String)("登记整合包环境",
            Sub(Task)
                Logger.Info($"dsh 整合包已安装：{Descriptor.DisplayName}（{Descriptor.Id} @ {Descriptor.Version}）→ {TargetDir}",
                            LogBehavior.None)
                Hint($"整合包环境 {InstanceName} 安装完成。", HintType.Green, True)
            End Sub, Nothing, ThreadPriority.Normal) With {
                .ProgressWeight = 0.1
            }

        ' The name, trailing space included, is the key for detecting an already running install
        ' of the same instance.
        Dim LoaderName = $"dsh 整合包安装：{InstanceName} "
        If LoaderTaskbar.Any(Function(l) l.Name = LoaderName) Then
            Hint("该整合包正在安装中！", HintType.Red, True)
            Throw New OperationCanceledException
        End If

        ' Extract runs first and Register second; TargetDir is the input passed to the loader.
        Dim Loader As New LoaderCombo(Of String)(LoaderName,
            {TaskExtract, TaskRegister}) With {.Show = True}
        Loader.Start(TargetDir, False)

        LoaderTaskbarAdd(Loader)
        RefreshTaskButton()
        Return Loader
    End Function

    ''' <summary>一个已安装分发的磁盘状态。</summary>
    Public Class InstalledDistribution
        Public Folder As String
        Public Name As String
        Public Descriptor As DistributionDescriptor
        Public LoadError As String
    End Class

    ''' <summary>
    ''' 枚举 <see cref='DistributionLibraryRoot'/> 下已安装的分发：对每个子文件夹尝试
    ''' <see cref='ParseDistributionDescriptor'/> + <see cref='AssessDistribution'/>；描述符缺失或损坏的条目
    ''' 仍然被列出（[LoadError]）。
    ''' </summary>
    Public Function ListInstalledDistributions() As List(Of InstalledDistribution)
        Dim Result As New List(Of InstalledDistribution)
        ' Every subfolder yields an entry, and failures are stored as LoadError rather than
        ' thrown, so one broken folder does not hide the rest.
        For Each dir As String In Directory.GetDirectories(DistributionLibraryRoot())
            Dim item As New InstalledDistribution With {.Folder = dir, .Name = Path.GetFileName(dir)}
            Dim DescriptorFile = Path.Combine(dir, DistributionDescriptorName)
            If Not File.Exists(DescriptorFile) Then
                item.LoadError = "缺少 distribution.json"
            Else
                Try
                    Dim json = CType(File.ReadAllText(DescriptorFile, Encoding.UTF8).DeserializeJson, JObject)
                    item.Descriptor = ParseDistributionDescriptor(json)
                    ' An incompatible but well-formed descriptor is not a load error; it shows up
                    ' through Compatible and Issues.
                    AssessDistribution(item.Descriptor)
                Catch ex As Exception
                    item.LoadError = ex.Message
                End Try
            End If
            Result.Add(item)
        Next
        Return Result
    End Function

    ''' <summary>删除环境库中已安装的分发文件夹；只允许删除库内的路径。</summary>
    Public Sub DeleteDistribution(Folder As String)
        Dim Root = DistributionLibraryRoot()
        Dim Target = Path.GetFullPath(Folder)
        ' A folder outside the library root is refused. Because Root ends with a separator, a
        ' sibling such as DSHL\Distributions2 does not pass.
        If Not Target.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("只允许删除环境库内的目录。")
        End If
        ' Deleting a folder that no longer exists is a silent no-op.
        If Directory.Exists(Target) Then Directory.Delete(Target, True)
    End Sub

End Module
