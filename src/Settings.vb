Imports MeloongCore
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' 程序设置：键与默认值列在 Defaults 中，修改过的值保存在 Paths.Base\DSHL\Setup.json。
''' 首次访问时读取一次文件，每次写入后立即保存。可在任意线程调用。
''' Instance 参数用于按实例区分的设置；给出时以「键@实例」保存。
''' </summary>
Public NotInheritable Class Settings

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>每个设置键的默认值。没有列出的键默认为 Nothing。</summary>
    Private Shared ReadOnly Defaults As New Dictionary(Of String, Object) From {
        {"AssistantApiKey", ""},
        {"AssistantApiUrl", ""},
        {"AssistantModel", ""},
        {"AssistantPermissionMode", "0"},
        {"CacheSavedPageUrl", ""},
        {"CacheSavedPageVersion", ""},
        {"DshEntryMeta", ""},
        {"DshHomeMode", 0},
        {"DshNpmRegistry", 0},
        {"DshOpenMode", 0},
        {"FrpAutoConnect", False},
        {"FrpUseManual", False},
        {"HarnessEntryPorts", ""},
        {"HarnessGithubAccel", "0"},
        {"HarnessGithubAccelCustom", ""},
        {"HarnessGithubProxySince", 0L},
        {"HarnessInstancePorts", ""},
        {"HarnessLastProfile", ""},
        {"HarnessPort", "10721"},
        {"HarnessRuntimeMode", "wsl"},
        {"HarnessSelectedEntry", ""},
        {"HarnessSelectedVersion", ""},
        {"HarnessSelectedVersionWin", ""},
        {"LaunchAdvanceJvm", "-XX:HeapDumpPath=MojangTricksIntelDriversForPerformance_javaw.exe_minecraft.exe.heapdump"},
        {"LaunchArgumentIndieV2", 0},
        {"LaunchRamCustom", 19},
        {"LaunchRamType", 0},
        {"LaunchShowPackCard", True},
        {"LauncherLastUpdatePlan", ""},
        {"LauncherUpdateRepository", ""},
        {"MobileServerEnabled", False},
        {"NoticeCollapsed", ""},
        {"PluginFavorites", ""},
        {"PluginTargetDistro", ""},
        {"PluginTargetProfile", ""},
        {"SystemSystemCache", ""},
        {"UiCustomNet", ""},
        {"UiCustomPreset", 0},
        {"UiCustomType", 0},
        {"UiOrbAvatar", "point"},
        {"UiOrbCustomAvatar", ""},
        {"UiOrbEnabled", False},
        {"UiOrbInstance", ""},
        {"UiOrbPosition", ""},
        {"UiOrbSize", 0},
        {"UiTrayIcon", False},
        {"WinVersionInstallRoot", ""},
        {"WinVersionRootHistory", ""},
        {"WslSelectedDistro", ""}
    }

    ''' <summary>
    ''' Guards Store and the settings file. Get, Set and Reset take it, and Save runs only inside
    ''' it, so two writers never write the temporary file at the same time.
    ''' </summary>
    Private Shared ReadOnly StoreLock As New Object
    ''' <summary>
    ''' Nothing until the first Loaded call; afterwards it is the in-memory copy of Setup.json, and
    ''' per-instance keys are separate entries.
    ''' </summary>
    Private Shared Store As JObject = Nothing

    ''' <summary>设置文件的位置。</summary>
    Friend Shared ReadOnly Property FilePath As String
        Get
            Return Path.Combine(Paths.Base, "DSHL", "Setup.json")
        End Get
    End Property

    ''' <summary>取得已读取的设置；首次调用时从文件读取。调用方须持有 StoreLock。</summary>
    Private Shared Function Loaded() As JObject
        If Store IsNot Nothing Then Return Store
        ' Store is set to an empty object before reading, so a missing, blank or unparsable file
        ' leaves it empty. Every key then reads its default, the file is not read again this run,
        ' and the next Set writes this object over the file.
        Store = New JObject
        Try
            If File.Exists(FilePath) Then
                Dim Text = File.ReadAllText(FilePath, Encoding.UTF8)
                ' JObject.Parse throws when the top-level value is not an object, and that lands
                ' in the Catch like any read error.
                If Not String.IsNullOrWhiteSpace(Text) Then Store = JObject.Parse(Text)
            End If
        Catch ex As Exception
            Logger.Error(ex, "读取设置文件失败，将使用默认设置", LogBehavior.Toast)
        End Try
        Return Store
    End Function

    ''' <summary>
    ''' The caller must hold StoreLock. The text goes to a .tmp file that is then moved over
    ''' Setup.json, so an interrupted write leaves the previous file whole. IO exceptions propagate
    ''' to the caller.
    ''' </summary>
    Private Shared Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        Dim TempPath = FilePath & ".tmp"
        File.WriteAllText(TempPath, Store.ToString(Formatting.Indented), New UTF8Encoding(False))
        File.Move(TempPath, FilePath, True)
    End Sub

    Private Shared Function StoreKey(Key As String, Instance As Object) As String
        ' For example, Key "UiOrbSize" with Instance 3 gives "UiOrbSize@3"; instances are told
        ' apart only by their ToString text.
        Return If(Instance Is Nothing, Key, Key & "@" & Instance.ToString())
    End Function

    ''' <summary>读取设置；未设置时返回默认值。</summary>
    Public Shared Function [Get](Of T)(Key As String, Optional Instance As Object = Nothing) As T
        Dim Value As JToken
        SyncLock StoreLock
            ' The indexer gives Nothing for an absent key. DeepClone detaches the token, so
            ' converting it after the lock is released cannot race with a Set on the shared Store.
            Value = Loaded()(StoreKey(Key, Instance))?.DeepClone()
        End SyncLock
        If Value IsNot Nothing Then
            Try
                Return Value.ToObject(Of T)()
            Catch ex As Exception
                ' A stored value that cannot become T, such as "abc" read as Integer, is logged
                ' without a notice and the default is used; the stored value itself stays.
                Logger.Warn(ex, $"设置 {Key} 的值无效，使用默认值", LogBehavior.None)
            End Try
        End If
        ' Defaults are looked up by the bare key, so every instance of a key shares one default.
        Dim DefaultValue = GetDefault(Key)
        If DefaultValue Is Nothing Then Return Nothing
        ' Round-tripping through JToken converts defaults the same way as stored values: the
        ' "HarnessPort" default "10721" read as Integer gives 10721. Unlike a stored value, a
        ' default that cannot convert throws here.
        Return JToken.FromObject(DefaultValue).ToObject(Of T)()
    End Function

    ''' <summary>写入设置并立即保存。</summary>
    Public Shared Sub [Set](Key As String, Value As Object, Optional Instance As Object = Nothing)
        SyncLock StoreLock
            ' Nothing is stored as a JSON null rather than removed, so for reference types Get
            ' returns Nothing instead of the default; only Reset restores the default.
            Loaded()(StoreKey(Key, Instance)) = If(Value Is Nothing, JValue.CreateNull(), JToken.FromObject(Value))
            ' Store is changed before saving, so if Save throws, the new value still holds in
            ' memory for this run.
            Save()
        End SyncLock
    End Sub

    ''' <summary>写入设置；失败时只记录日志，不抛出异常。</summary>
    Public Shared Sub SetSafe(Key As String, Value As Object, Optional Instance As Object = Nothing)
        Try
            [Set](Key, Value, Instance)
        Catch ex As Exception
            Logger.Warn(ex, $"保存设置 {Key} 失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>设置的默认值；没有默认值的键为 Nothing。</summary>
    Public Shared Function GetDefault(Key As String) As Object
        Dim Value As Object = Nothing
        Defaults.TryGetValue(Key, Value)
        Return Value
    End Function

    ''' <summary>把设置恢复为默认值并保存。</summary>
    Public Shared Sub Reset(Key As String, Optional Instance As Object = Nothing)
        SyncLock StoreLock
            ' Saves only when an entry was removed, so resetting an unset key leaves the file
            ' untouched; with Instance, only that instance's entry is removed.
            If Loaded().Remove(StoreKey(Key, Instance)) Then Save()
        End SyncLock
    End Sub

    ''' <summary>一个设置项，用于按键写入。</summary>
    Public Shared Function Entries(Key As String) As SettingEntry
        Return New SettingEntry(Key)
    End Function

    Public NotInheritable Class SettingEntry
        Public ReadOnly Key As String
        Public Sub New(Key As String)
            Me.Key = Key
        End Sub
        Public Sub [Set](Value As Object, Optional Instance As Object = Nothing)
            ' Qualified with Settings so the call binds to the shared three-argument Set, not to
            ' this class's own Set.
            Settings.Set(Key, Value, Instance)
        End Sub
    End Class

End Class
