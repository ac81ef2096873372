Imports System.Drawing
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Class OrbAvatarPlayer : Implements IDisposable

    Private ReadOnly Target As System.Windows.Controls.Image
    Private ReadOnly Timer As New DispatcherTimer

    Private Drawing As System.Drawing.Image
    ''' <summary>
    ''' Kept open for the whole life of Drawing, since an image made by Image.FromStream needs its
    ''' stream to stay readable.
    ''' </summary>
    Private Bytes As MemoryStream

    Private Index As Integer
    Private Count As Integer

    Private Delays() As Integer

    Public Sub New(Target As System.Windows.Controls.Image, Optional Animate As Boolean = True, Optional Preset As String = Nothing)
        Me.Target = Target

        ' The custom avatar is only considered when no preset is passed; an explicit preset forces
        ' the empty string so the custom branch is skipped.
        Dim CustomPath = If(Preset Is Nothing, Settings.Get(Of String)("UiOrbCustomAvatar", Nothing), "")
        If Preset Is Nothing Then Preset = Settings.Get(Of String)("UiOrbAvatar", Nothing)
        If Not {"point", "rice", "heart", "cheer", "cheeks", "smile"}.Contains(Preset) Then Preset = "point"
        ' WebP files are excluded here; any failure below, including the 2 MiB and 4096-pixel
        ' limits, falls back to the embedded preset GIF.
        If CustomPath <> "" AndAlso File.Exists(CustomPath) AndAlso Not Path.GetExtension(CustomPath).ToLowerInvariant = ".webp" Then
            Try
                Dim CustomInfo As New FileInfo(CustomPath)
                If CustomInfo.Length > 2 * 1024 * 1024 Then Throw New IOException("Avatar too large")
                Bytes = New MemoryStream(File.ReadAllBytes(CustomPath))
                Drawing = System.Drawing.Image.FromStream(Bytes)
                If Drawing.Width > 4096 OrElse Drawing.Height > 4096 Then Throw New IOException("Avatar dimensions too large")
            Catch
                Drawing?.Dispose() : Drawing = Nothing
                Bytes?.Dispose() : Bytes = Nothing
            End Try
        End If
        If Drawing Is Nothing Then
            Using Raw = GetType(OrbAvatarPlayer).Assembly.GetManifestResourceStream($"DSHL.Orb.{Preset}.gif")
                Using Raw2 As New MemoryStream()
                    Raw.CopyTo(Raw2)
                    Bytes = New MemoryStream(Raw2.ToArray())
                End Using
            End Using
            Drawing = System.Drawing.Image.FromStream(Bytes)
        End If

        ' Only GIFs are asked for time frames; any other format is treated as a single still
        ' frame.
        Count = If(Drawing.RawFormat.Guid = System.Drawing.Imaging.ImageFormat.Gif.Guid, Drawing.GetFrameCount(System.Drawing.Imaging.FrameDimension.Time), 1)
        ReDim Delays(Count - 1)
        Try
            Dim AllDelays = Drawing.GetPropertyItem(&H5100).Value
            For i = 0 To Count - 1
                ' GIF frame delays are stored in hundredths of a second, four bytes each; a stored
                ' 5 becomes 50 ms, while 2 would give 20 and is raised to 40.
                Delays(i) = Math.Max(40, Math.Min(10000, BitConverter.ToInt32(AllDelays, i * 4) * 10))
            Next
        Catch
            For i = 0 To Count - 1
                Delays(i) = 100
            Next
        End Try
        ShowFrame()

        If Animate AndAlso Count > 1 Then
            AddHandler Timer.Tick, Sub()
                                       ' While the control is hidden the tick returns early, so
                                       ' Index does not advance and playback resumes where it
                                       ' stopped.
                                       If Not Me.Target.IsVisible OrElse Count = 1 Then Exit Sub
                                       Index = (Index + 1) Mod Count
                                       ShowFrame()
                                   End Sub
            Timer.Start()
        End If
    End Sub

    Private Sub ShowFrame()
        If Count > 1 Then Drawing.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Time, Index)
        Using Bitmap As New Bitmap(96, 96) ' 创建一个 Bitmap 实例，用于支持透明度
            Using Graphics As Graphics = Graphics.FromImage(Bitmap)
                Using Stream = New MemoryStream()
                    Graphics.Clear(Color.Transparent)
                    Graphics.DrawImage(Drawing, 0, 0, 96, 96)
                    Bitmap.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                    Stream.Position = 0
                    Dim BitmapImage As New BitmapImage()
                    BitmapImage.BeginInit()
                    ' OnLoad decodes the PNG at once, so the stream can be disposed at the end of
                    ' the Using block; Freeze makes the bitmap read-only.
                    BitmapImage.CacheOption = BitmapCacheOption.OnLoad
                    BitmapImage.StreamSource = Stream
                    BitmapImage.EndInit()
                    BitmapImage.Freeze()
                    Target.Source = BitmapImage
                End Using
            End Using
        End Using
        ' Set after drawing, so the timer waits for the delay of the frame now on screen before
        ' the next tick.
        Timer.Interval = TimeSpan.FromMilliseconds(Delays(Index))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Timer.Stop()
        Drawing?.Dispose()
        Bytes?.Dispose()
    End Sub

End Class
