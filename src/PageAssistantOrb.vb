' Settings page for the floating orb. On load it syncs the controls with stored settings, builds a
' gallery of preset avatar buttons with animated previews, and starts a three-second timer that
' refreshes the agent status text. The checkbox, size list and avatar choices write straight to
' Settings. Avatar changes then go through UpdateAvatar, which rebuilds the gallery and either
' applies the avatar to a running agent or refreshes the local orb. Unloading stops the timer and
' disposes every preview player.
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Public Class PageAssistantOrb
    Inherits MyPageRight

    ''' <summary>
    ''' Stays False while loading, so the size selection made during load is not written back to
    ''' Settings.
    ''' </summary>
    Private Ready As Boolean
    Private ReadOnly Refresh As New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(3)}
    Private ReadOnly PreviewPlayers As New List(Of OrbAvatarPlayer)

    Private Sub PageAssistantOrb_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Ready = False
        SettingService.RefreshSettings(Me)
        ' A stored size outside the list gives -1, which is clamped to 0 and selects 40; a stored
        ' 72 selects index 2.
        ComboSize.SelectedIndex = Math.Max(0, Array.IndexOf({40, 56, 72, 80}, Settings.Get(Of Integer)("UiOrbSize")))
        BuildGallery()
        RefreshInstances()
        ' Removing before adding keeps exactly one Tick handler when the page is loaded more than
        ' once.
        RemoveHandler Refresh.Tick, AddressOf RefreshTick
        AddHandler Refresh.Tick, AddressOf RefreshTick
        Ready = True
        Refresh.Start()
    End Sub

    Private Sub Unload(sender As Object, e As EventArgs) Handles Me.Unloaded
        Ready = False
        Refresh.Stop()
        For Each Player In PreviewPlayers
            Player.Dispose()
        Next
        PreviewPlayers.Clear()
    End Sub

    Private Sub RefreshTick(sender As Object, e As EventArgs)
        RefreshInstances()
    End Sub

    Private Sub RefreshInstances()
        TextAgentStatus.Text = OrbAgentStatus
    End Sub

    Private Sub CheckOrb_Change(sender As Object, user As Boolean) Handles CheckOrb.Change
        If user Then
            Settings.Set("UiOrbEnabled", CheckOrb.Checked)
            OrbRefresh()
        End If
    End Sub

    Private Sub SizeChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboSize.SelectionChanged
        If Ready AndAlso ComboSize.SelectedIndex >= 0 Then
            ' The index maps back through the same size list as in load, so index 3 stores 80.
            Settings.Set("UiOrbSize", {40, 56, 72, 80}(ComboSize.SelectedIndex))
        End If
    End Sub

    Private Sub BuildGallery()
        ' Old players are disposed before their images are discarded, so each rebuild releases the
        ' previous previews.
        For Each OldPlayer In PreviewPlayers
            OldPlayer.Dispose()
        Next
        PreviewPlayers.Clear()
        PanAvatars.Children.Clear()
        Dim Ids = {"point", "rice", "heart", "cheer", "cheeks", "smile"}
        Dim Names = {"指点", "饭团", "爱心", "加油", "脸颊", "微笑"}
        For i = 0 To Ids.Length - 1
            Dim AvatarId = Ids(i)
            Dim Preview As New Image With {.Width = 56, .Height = 56}
            ' The second argument is True only for the avatar matching the stored UiOrbAvatar; the
            ' same comparison gives that button its light blue background.
            PreviewPlayers.Add(New OrbAvatarPlayer(Preview, AvatarId = Settings.Get(Of String)("UiOrbAvatar"), AvatarId))
            Dim Content As New StackPanel
            Content.Children.Add(Preview)
            Content.Children.Add(New TextBlock With {.Text = Names(i), .HorizontalAlignment = HorizontalAlignment.Center, .Margin = New Thickness(0, 6, 0, 0)})
            Dim Button As New Button With {
                .Content = Content,
                .Padding = New Thickness(10),
                .Margin = New Thickness(0, 0, 10, 10),
                .Background = If(AvatarId = Settings.Get(Of String)("UiOrbAvatar"), New SolidColorBrush(Color.FromRgb(232, 242, 255)), Brushes.Transparent),
                .BorderThickness = New Thickness(1),
                .BorderBrush = New SolidColorBrush(Color.FromRgb(224, 229, 237)),
                .Cursor = Cursors.Hand
            }
            ' AvatarId is declared inside the loop, so each handler captures its own id. Picking a
            ' preset also clears the stored custom image path.
            AddHandler Button.Click, Async Sub(sender, e)
                Settings.Set("UiOrbAvatar", AvatarId)
                Settings.Set("UiOrbCustomAvatar", "")
                Await UpdateAvatar()
            End Sub
            PanAvatars.Children.Add(Button)
        Next
    End Sub

    Private Async Function UpdateAvatar() As Task
        ' The gallery is rebuilt first, so the highlight follows the new setting even if applying
        ' it throws; any error text replaces the status message.
        BuildGallery()
        Try
            If OrbAgentRunning Then
                Await ApplyOrbAvatarAsync()
            Else
                HideNotificationOrb()
                OrbRefresh()
            End If
            TextAvatar.Text = "人物已更新。自定义图片支持 GIF、PNG、WebP，最大 2 MB。"
        Catch ex As Exception
            TextAvatar.Text = ex.Message
        End Try
    End Function

    Private Async Sub Restore(sender As Object, e As EventArgs) Handles BtnRestore.Click
        Settings.Set("UiOrbAvatar", "point")
        Settings.Set("UiOrbCustomAvatar", "")
        Await UpdateAvatar()
    End Sub

    Private Async Sub CustomAvatar(sender As Object, e As EventArgs) Handles BtnCustom.Click
        Dim Files = MeloongCore.Wpf.Dialogs.SelectFile("选择 GIF、PNG 或 WebP 人物图片")
        If Files Is Nothing OrElse Files.Count = 0 Then Return
        Try
            Dim Source = Files(0)
            Dim Extension = Path.GetExtension(Source).ToLowerInvariant
            ' The extension and the 2 MB limit (2,097,152 bytes) are checked before the file is
            ' opened.
            If Not {".gif", ".png", ".webp"}.Contains(Extension) OrElse New FileInfo(Source).Length > 2 * 1024 * 1024 Then Throw New ArgumentException("请选择不超过 2 MB 的 GIF、PNG 或 WebP 图片。")
            If Extension <> ".webp" Then
                ' GIF and PNG files are decoded only to read their size, and Using releases the
                ' file before it is copied.
                Using SourceImage = System.Drawing.Image.FromFile(Source)
                    If SourceImage.Width > 4096 OrElse SourceImage.Height > 4096 Then Throw New ArgumentException("人物图片的长宽不能超过 4096 像素。")
                End Using
            Else
                Dim Bytes = IO.File.ReadAllBytes(Source)
                ' WebP is not decoded; only the header is checked, requiring "RIFF" in bytes 0–3
                ' and "WEBP" in bytes 8–11, so files under 12 bytes are rejected.
                If Bytes.Length < 12 OrElse Encoding.ASCII.GetString(Bytes, 0, 4) <> "RIFF" OrElse Encoding.ASCII.GetString(Bytes, 8, 4) <> "WEBP" Then
                    Throw New ArgumentException("这不是有效的 WebP 图片。")
                End If
            End If
            Dim OrbDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Orb")
            IO.Directory.CreateDirectory(OrbDir)
            ' A fresh GUID in N format gives each copy a unique name, so File.Copy without
            ' overwrite never replaces an earlier avatar.
            Dim Saved = IO.Path.Combine(OrbDir, "avatar-" & Guid.NewGuid.ToString("N") & Extension)
            File.Copy(Source, Saved)
            ' The path is stored only after the copy succeeds.
            Settings.Set("UiOrbCustomAvatar", Saved)
            Await UpdateAvatar()
        Catch ex As Exception
            TextAvatar.Text = ex.Message
        End Try
    End Sub
End Class
