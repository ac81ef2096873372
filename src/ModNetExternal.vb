' Estimates how much external package managers download by watching their on-disk caches grow, and
' adds that growth to shared download counters. RunWithCacheTracking starts a sampler through
' StartCacheGrowthTracker, runs the caller's action, then stops the sampler. The sampler takes a
' baseline with SampleCache, rescans on a background thread every two seconds, and passes positive
' growth to ReportExternalNetActivity. The counters are updated with Interlocked, so several
' samplers can share them safely.
Imports MeloongCore

Public Module ModNetExternal

    Private Const SampleIntervalMs As Integer = 2000

    Public ExternalBytes As Long = 0
    Public ExternalFiles As Integer = 0

    ''' <summary>
    ''' Shared by all trackers and guarded by SyncLock. Entries are never removed, so a path that
    ''' fails once is skipped for the rest of the process.
    ''' </summary>
    Private ReadOnly BadCachePaths As New HashSet(Of String)

    Public Sub ReportExternalNetActivity(ByVal Bytes As Long, ByVal Files As Integer)
        ' Values of zero or less are ignored, so the counters only grow. Bytes go to both
        ' NetManager.DownloadDone and ExternalBytes, but ResetExternalNetActivity clears only the
        ' latter.
        If Bytes > 0 Then
            Threading.Interlocked.Add(NetManager.DownloadDone, Bytes)
            Threading.Interlocked.Add(ExternalBytes, Bytes)
        End If
        If Files > 0 Then
            Threading.Interlocked.Add(ExternalFiles, Files)
        End If
    End Sub

    Public Sub ResetExternalNetActivity()
        Threading.Interlocked.Exchange(ExternalBytes, 0L)
        Threading.Interlocked.Exchange(ExternalFiles, 0)
    End Sub

    Private Function WindowsCachePaths() As List(Of String)
        Dim Appdata As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Return New List(Of String) From {
            IO.Path.Combine(Appdata, "npm-cache", "_cacache"),
            IO.Path.Combine(Appdata, "pnpm", "store")
        }
    End Function

    Private Function WslCachePaths(ByVal DistroName As String) As List(Of String)
        If String.IsNullOrWhiteSpace(DistroName) Then Return New List(Of String)
        ' Points at the root user's home inside the distro through its UNC share. For example,
        ' "Ubuntu" gives \\wsl.localhost\Ubuntu\root.
        Dim Root = $"\\wsl.localhost\{DistroName}\root"
        Return New List(Of String) From {
            $"{Root}\.npm\_cacache",
            $"{Root}\.local\share\pnpm\store"
        }
    End Function

    Private Function SampleCache(ByVal Paths As IEnumerable(Of String)) As (Bytes As Long, Files As Integer)
        Dim Bytes As Long = 0
        Dim Files As Integer = 0
        For Each Path As String In Paths
            SyncLock BadCachePaths
                If BadCachePaths.Contains(Path) Then Continue For
            End SyncLock
            Try
                ' A missing directory adds nothing and is not marked bad, so a cache created later
                ' is counted in later samples.
                If Not IO.Directory.Exists(Path) Then Continue For
                For Each File As IO.FileInfo In New IO.DirectoryInfo(Path).EnumerateFiles("*", IO.SearchOption.AllDirectories)
                    ' A failure on one file skips only that file. A failure while enumerating goes
                    ' to the outer Catch, and the totals already added for this path are kept.
                    Try
                        Bytes += File.Length
                        Files += 1
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
                SyncLock BadCachePaths
                    ' Add returns False when the path is already present, so the warning is logged
                    ' once per path.
                    If BadCachePaths.Add(Path) Then
                        Logger.Warn(ex, $"采样缓存目录失败（后续跳过）：{Path}", LogBehavior.ToastIfDebug)
                    End If
                End SyncLock
            End Try
        Next
        Return (Bytes, Files)
    End Function

    Public Function StartCacheGrowthTracker(ByVal UseWindowsRuntime As Boolean, ByVal WslDistroName As String) As Action
        Dim CachePaths As List(Of String) = If(UseWindowsRuntime, WindowsCachePaths(), WslCachePaths(WslDistroName))
        ' The sampler thread reads this flag, and the returned action sets it. The thread notices
        ' it only after its current sleep, then exits without taking another sample.
        Dim Stopped As Boolean = False
        Dim LastSnapshot As (Bytes As Long, Files As Integer)
        Try
            ' This baseline keeps files already in the cache
            ' from counting as downloads. If it fails, no
            ' thread starts and nothing is reported.
            LastSnapshot = SampleCache(CachePaths)
        Catch ex As Exception
            Return Sub()
                   End Sub
        End Try
        Dim SamplerThread As New Threading.Thread(Sub()
                                                      While Not Stopped
                                                          Threading.Thread.Sleep(SampleIntervalMs)
                                                          If Stopped Then Exit While
                                                          Try
                                                              Dim Current = SampleCache(CachePaths)
                                                              ' Example: a baseline of 100 MB and 500 files, then
                                                              ' a sample of 130 MB and 520 files, reports 30 MB
                                                              ' and 20 files. If the cache shrinks, the snapshot
                                                              ' still moves down, and Math.Max clamps the negative
                                                              ' part to zero.
                                                              Dim DeltaB = Current.Bytes - LastSnapshot.Bytes
                                                              Dim DeltaF = Current.Files - LastSnapshot.Files
                                                              LastSnapshot = Current
                                                              If DeltaB > 0 OrElse DeltaF > 0 Then
                                                                  ReportExternalNetActivity(Math.Max(0L, DeltaB), Math.Max(0, DeltaF))
                                                              End If
                                                          Catch ex As Exception
                                                              Logger.Warn(ex, "采样缓存增长失败", LogBehavior.ToastIfDebug)
                                                          End Try
                                                      End While
                                                  End Sub) With {.IsBackground = True}
        SamplerThread.Start()
        Return Sub()
                   Stopped = True
               End Sub
    End Function

    Public Sub RunWithCacheTracking(ByVal UseWindowsRuntime As Boolean, ByVal WslDistroName As String, ByVal Action As Action)
        Dim StopSampler = StartCacheGrowthTracker(UseWindowsRuntime, WslDistroName)
        ' Finally stops the sampler even if Action throws. Growth after the last sample is never
        ' reported.
        Try
            Action.Invoke()
        Finally
            StopSampler.Invoke()
        End Try
    End Sub

End Module
