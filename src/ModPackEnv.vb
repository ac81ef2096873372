' Manages a per-profile environment file kept in the profile's DSH home. ValidatePackEnvText
' checks the text, and WritePackEnv saves or removes it. At launch the variables are applied by
' ApplyPackEnv to a Windows ProcessStartInfo, or inside WSL by the Bash text from
' PackEnvBashSnippet. Both launch paths read KEY=value lines and skip blanks and # comments. Both
' keep the first value of a repeated key and never replace a variable that is already set.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MeloongCore
Imports MeloongCore.Extensions

Public Module ModPackEnv

    ''' <summary>整合包启动时额外注入的环境变量文件，位于 DSH_HOME/.dshl-pack-env。</summary>
    Public Const PackEnvFileName As String = ".dshl-pack-env"

    Public Function PackEnvFileForAccess(ByVal profile As String, Optional ByVal distroName As String = Nothing) As String
        Return IO.Path.Combine(DshHomeForProfileAccess(profile, distroName), PackEnvFileName)
    End Function

    ''' <summary>读取指定 profile 的变量；后出现的同名键不覆盖先出现的值。</summary>
    Public Function ReadPackEnv(ByVal profile As String, Optional ByVal distroName As String = Nothing) As Dictionary(Of String, String)
        Dim ResultText As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Try
            Dim FilePath = PackEnvFileForAccess(profile, distroName)
            If Not File.Exists(FilePath) Then Return ResultText
            ' CRs are dropped before splitting on LF, so CRLF and LF files parse alike; each line
            ' is trimmed, so "X= y " gives key X and value " y".
            For Each rawLine In File.ReadAllText(FilePath).Replace(vbCr, "").Split(vbLf)
                Dim line = rawLine.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim index = line.IndexOf("="c)
                ' An index of 0 means the line starts with '=' and -1 means there is no '='; both
                ' lines are skipped silently rather than reported.
                If index <= 0 Then Continue For
                Dim keyName = line.Substring(0, index).Trim()
                ' First occurrence wins: with A=1 then A=2 the map holds A=1, which matches the
                ' Bash snippet because it skips a key once it is exported.
                If keyName = "" OrElse ResultText.ContainsKey(keyName) Then Continue For
                ResultText(keyName) = line.Substring(index + 1)
            Next
        Catch ex As Exception
            ' A failure is only logged, so callers get whatever was parsed before it instead of an
            ' exception.
            Logger.Warn(ex, $"读取 {profile} 的环境变量配置失败", LogBehavior.ToastIfDebug)
        End Try
        Return ResultText
    End Function

    ''' <summary>校验文本内容。返回空串代表合法，否则返回可读的出错原因。</summary>
    Public Function ValidatePackEnvText(ByVal text As String) As String
        Dim ValidKeys As New HashSet(Of String)(StringComparer.Ordinal)
        Dim LineNumber = 0
        For Each rawLine In text.Replace(vbCr, "").Split(vbLf)
            LineNumber += 1
            Dim line = rawLine.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            Dim index = line.IndexOf("="c)
            If index <= 0 Then Return $"第 {LineNumber} 行缺少 ""=""：{line}"
            ' The name is cut from the untrimmed line, so " A=1" or "A =1" fails the pattern
            ' below.
            Dim keyName = rawLine.Substring(0, rawLine.IndexOf("="c))
            If Not Regex.IsMatch(keyName, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Return $"第 {LineNumber} 行的变量名「{keyName}」不合法：仅限字母、数字、下划线，且不以数字开头。"
            End If
            If Not ValidKeys.Add(keyName) Then Return $"变量名「{keyName}」重复（第 {LineNumber} 行）。"
        Next
        Return ""
    End Function

    Public Sub WritePackEnv(ByVal profile As String, ByVal text As String, Optional ByVal distroName As String = Nothing)
        Dim FilePath = PackEnvFileForAccess(profile, distroName)
        If String.IsNullOrWhiteSpace(text) Then
            If File.Exists(FilePath) Then File.Delete(FilePath)
        Else
            Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath))
            ' An empty or whitespace-only text deletes the file instead. Otherwise the text is
            ' stored with LF endings, trailing whitespace removed and one final LF, in UTF-8
            ' without a byte order mark, so no mark bytes precede the first key when Bash reads
            ' it.
            File.WriteAllText(FilePath, text.Replace(vbCrLf, vbLf).TrimEnd() & vbLf, New UTF8Encoding(False))
            Logger.Info($"[PackEnv] 已保存 {profile} 的环境变量（{PackEnvFileName}）", LogBehavior.None)
        End If
    End Sub

    ''' <summary>返回一段 Bash 片段：若存在 $DSH_HOME/.dshl-pack-env，把其中的
    ''' 变量逐行 export（已存在的同名变量不被覆盖）。拼进启动脚本的 bash -c。</summary>
    Public Function PackEnvBashSnippet() As String
        ' Keeps lines containing '=' and takes the name before the first '='. Names that are
        ' empty, start with a digit or hold other characters are dropped. ${!k+x} is empty only
        ' for an unset variable, so existing values win. The read-or-non-empty test also handles a
        ' last line without a newline.
        Return "if [ -f ""$DSH_HOME/" & PackEnvFileName & """ ]; then " &
               "while IFS= read -r l || [ -n ""$l"" ]; do " &
               "case ""$l"" in ''|'#'*) continue;; *=*) ;; *) continue;; esac; " &
               "k=""${l%%=*}""; case ""$k"" in ''|[0-9]*|*[!A-Za-z0-9_]*) continue;; esac; " &
               "[ -z ""${!k+x}"" ] && export ""$k=${l#*=}""; " &
               "done < ""$DSH_HOME/" & PackEnvFileName & """; fi; "
    End Function

    ''' <summary>Windows 直跑：把变量写进进程启动环境，已存在的跳过。</summary>
    Public Sub ApplyPackEnv(ByVal Info As ProcessStartInfo, ByVal profile As String)
        If Info Is Nothing OrElse String.IsNullOrWhiteSpace(profile) Then Return
        For Each Pair In ReadPackEnv(profile, Nothing)
            If Info.EnvironmentVariables.ContainsKey(Pair.Key) Then
                Logger.Info($"[PackEnv] {profile}：{Pair.Key} 已由宿主环境提供，跳过包内值", LogBehavior.None)
                Continue For
            End If
            Info.EnvironmentVariables(Pair.Key) = Pair.Value
        Next
    End Sub

End Module
