Imports System.IO.Compression
Imports MeloongCore

Public Module ModModpack

    ''' <summary>
    ''' 导入一个整合包文件：.dspack 交给 InstallPackDspack，分发整合包 zip 交给 InstallPackDistribution，其余拒绝。
    ''' 返回已启动并登记到任务列表的加载器。可在任意线程调用；用户取消时抛出 OperationCanceledException。
    ''' </summary>
    ''' <param name="InstanceName">分发整合包的环境名；为空时按描述符决定或询问用户。</param>
    ''' <param name="Archive">调用方已打开的同一文件的 zip；为空时在此打开并关闭。</param>
    Public Function ModpackInstall(FileAddress As String, Optional InstanceName As String = Nothing, Optional Archive As ZipArchive = Nothing) As LoaderBase
        ' A blank path or a missing file fails here, before any zip is opened.
        If String.IsNullOrWhiteSpace(FileAddress) OrElse Not File.Exists(FileAddress) Then Throw New FileNotFoundException("整合包文件不存在：" & FileAddress)
        ' Ownership is decided once: only an archive opened here is disposed in the Finally, and
        ' one passed in by the caller is left open for the caller to close.
        Dim OwnArchive = Archive Is Nothing
        Try
            If OwnArchive Then
                Try
                    Archive = FileUtils.OpenZip(FileAddress, Nothing)
                Catch ex As InvalidDataException
                    ' Only InvalidDataException is rewrapped with the message about an
                    ' unrecognised file; any other exception from OpenZip propagates unchanged.
                    Throw New Exception("无法识别该文件：它不是有效的 zip / .dspack 整合包。", ex)
                End Try
            End If
            ' The .dspack test runs first, so an archive that would also pass the distribution
            ' test is imported as a .dspack.
            If IsDspackArchive(Archive) Then
                Logger.Info($"[Modpack] 按 .dspack 导入：{FileAddress}", LogBehavior.None)
                Return WatchImport(InstallPackDspack(FileAddress, Archive))
            End If
            Dim BaseFolder As String = ""
            If IsDistributionArchive(Archive, BaseFolder) Then
                Logger.Info($"[Modpack] 按分发整合包导入：{FileAddress}", LogBehavior.None)
                Return WatchImport(InstallPackDistribution(FileAddress, Archive, BaseFolder, InstanceName))
            End If
            Throw New Exception("无法识别该整合包：根目录既没有 dspack.json（.dspack 整合包），也没有 distribution.json（分发整合包）。")
        Finally
            If OwnArchive Then Archive?.Dispose()
        End Try
    End Function

    ''' <summary>Refreshes the version lists once the import has finished.</summary>
    Private Function WatchImport(Loader As LoaderBase) As LoaderBase
        ' The handler is called on every state change but acts only when the new state is
        ' Finished; any other new state is ignored.
        AddHandler Loader.OnStateChangedUi, Sub(l As LoaderBase, NewState As LoadState, OldState As LoadState)
                                                If NewState <> LoadState.Finished Then Return
                                                InvalidateDshEntries()
                                                ' Without a window (tests) there are no pages to refresh.
                                                If UiDispatcher IsNot Nothing Then RefreshVersionPages()
                                            End Sub
        Return Loader
    End Function

    ''' <summary>Kept apart so that code running without WPF never compiles a reference to the pages.</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Friend Sub RefreshVersionPages()
        ' The null-conditional calls skip a page that has not been created yet.
        FrmDshSelectRight?.UpdateWsl()
        FrmLaunchLeft?.RefreshButtonsUI()
    End Sub

End Module
