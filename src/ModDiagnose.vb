' Builds a zip diagnostic pack. ExportDiagnosePack writes the tail of each of five log files, an
' environment snapshot and a settings snapshot. Each text goes through RedactText before
' WriteDiagText stores it as a UTF-8 entry. The environment snapshot enumerates HarnessWatcherList
' under a lock. The settings snapshot fully masks any setting whose name looks secret.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports MeloongCore
Module ModDiagnose

    Public Sub ExportDiagnosePack(OutPath As String)
        ' ZipArchiveMode.Create makes a new archive and throws if OutPath already exists.
        Using Zip = ZipFile.Open(OutPath, ZipArchiveMode.Create)
            For Each FileName In {"Log1.txt", "Log2.txt", "Log3.txt", "Log4.txt", "Log5.txt"}
                Dim LogFile = Paths.Base & "logs\" & FileName
                ' Missing logs are skipped, so the pack may hold fewer than five log entries.
                If Not File.Exists(LogFile) Then Continue For
                Dim Lines = File.ReadAllLines(LogFile)
                ' Keeps only the last 2000 lines: 2500 lines gives Skip(500), while 300 lines
                ' gives Skip(0) and keeps them all.
                Dim Body = String.Join(vbCrLf, Lines.Skip(Math.Max(0, Lines.Length - 2000)))
                WriteDiagText(Zip, "logs/" & FileName, RedactText(Body))
            Next
            WriteDiagText(Zip, "environment.txt", RedactText(BuildEnvSnapshot()))
            WriteDiagText(Zip, "settings.txt", RedactText(BuildSettingsSnapshot()))
        End Using
        Logger.Info($"[Diagnose] 诊断包已导出：{OutPath}", LogBehavior.None)
    End Sub

    Private Sub WriteDiagText(Zip As ZipArchive, EntryName As String, Content As String)
        Dim Entry = Zip.CreateEntry(EntryName)
        ' The encoding writes no BOM, and disposing the writer closes the entry, which Create mode
        ' needs before the next entry can be opened.
        Using W As New StreamWriter(Entry.Open(), New UTF8Encoding(False))
            W.Write(Content)
        End Using
    End Sub

    '脱敏：遮掩 token URL、Bearer 串、sk- key、常见 key/password/secret 赋值形式。
    Private Function RedactText(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return Text
        ' For example, "?token=abc&x=1" becomes "?token=***&x=1".
        Text = Regex.Replace(Text, "(?i)([?&]token=)[^&\s""']+", "$1***")
        Text = Regex.Replace(Text, "(?i)(bearer\s+)[^\s""']+", "$1***")
        Text = Regex.Replace(Text, "sk-[A-Za-z0-9]{6,}", "sk-***")
        ' For example, "api_key": "abc" becomes "api_key": "***". The masked value ends at a
        ' quote, whitespace, comma or closing brace.
        Text = Regex.Replace(Text, "(?i)(""?(?:api[-_]?key|password|secret|token)""?\s*[:=]\s*""?)[^""\s,}]+", "$1***")
        Return Text
    End Function

    Private Function BuildEnvSnapshot() As String
        Dim Sb As New StringBuilder
        Sb.AppendLine($"时间: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        Try
            ' If the version lookup fails, the exception is swallowed and the snapshot simply has
            ' no version line.
            Sb.AppendLine($"程序版本: {FileVersionInfo.GetVersionInfo(Process.GetCurrentProcess.MainModule.FileName).FileVersion}")
        Catch
        End Try
        Sb.AppendLine($"OS: {Environment.OSVersion}")
        Sb.AppendLine($"64 位进程: {Environment.Is64BitProcess}")
        Sb.AppendLine($"运行模式: {If(IsWinRuntimeMode(), "Windows 原生", "WSL2")}")
        Sb.AppendLine($"基础端口: {BaseHarnessPort()}")
        If IsWinRuntimeMode() Then
            Dim Gap = WinEnvGap()
            ' An empty gap string means the native environment is ready.
            Sb.AppendLine($"原生环境: {If(Gap = "", "就绪", "缺 " & Gap)}")
        Else
            Sb.AppendLine("WSL 发行版:")
            For Each Distro In WslDistros
                Sb.AppendLine($"  {Distro.Name} | Node {If(Distro.HasNode, Distro.NodeVersion.ToString, "无")} | dsh {If(Distro.HasDsh, Distro.DshVersion, "无")}")
            Next
        End If
        Sb.AppendLine("")
        Sb.AppendLine("实例条目:")
        For Each E In ListDshEntries()
            Sb.AppendLine($"  {E.EntryKey} | 版本 {E.DshVersionDir} | 环境 {E.Profile}")
        Next
        Sb.AppendLine("")
        Sb.AppendLine("运行中实例:")
        ' Enumerating under the lock stops changes made under the same lock from breaking the
        ' loop.
        SyncLock HarnessWatcherList
            For Each W In HarnessWatcherList
                Sb.AppendLine($"  [{W.State}] {W.InstanceName} profile={W.Options.Profile} port={W.Options.Port}")
            Next
        End SyncLock
        Return Sb.ToString
    End Function

    Private Function BuildSettingsSnapshot() As String
        Dim Sb As New StringBuilder
        For Each Key In {"HarnessRuntimeMode", "HarnessPort", "HarnessSelectedEntry", "HarnessSelectedVersion",
                         "HarnessInstancePorts", "UiTrayIcon", "SystemSystemCache", "AssistantApiUrl", "AssistantModel", "AssistantApiKey"}
            Try
                ' An unset setting comes back as Nothing and is printed as empty.
                Dim V As String = Settings.Get(Of String)(Key, Nothing)
                If V Is Nothing Then V = ""
                '凡是看起来像密钥/密码，整段遮蔽。
                If Regex.IsMatch(Key, "(?i)key|token|secret|password") Then
                    V = If(V = "", "(空)", "***")
                End If
                Sb.AppendLine($"{Key} = {V}")
            Catch Ex As Exception
                ' A failed read records the exception message instead of aborting the snapshot.
                Sb.AppendLine($"{Key} = (读取失败: {Ex.Message})")
            End Try
        Next
        Return Sb.ToString
    End Function

End Module
