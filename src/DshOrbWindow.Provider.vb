' Holds the floating orb window's shared state and works out where the orb may sit on screen. The
' state covers the two watcher dictionaries, the close delay timer, the pinned and docked flags,
' the drag tracking values, the avatar player and the orb face border. The UI code reads this
' state from its pointer handlers. CurrentOrbWorkArea gives the current monitor's work area in the
' same units as Left and Top, so the UI code can clamp and dock the orb. OrbEdgeIsShared stops
' docking on an edge that borders another monitor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>DshOrbWindow Provider — 启动鱼窗口状态字段、工作区与边缘停靠判定。</summary>
Partial Friend Class DshOrbWindow

#Region "状态"
    ReadOnly Browsers As New Dictionary(Of ModHarness.HarnessWatcher, DshWebWindow)
    ReadOnly Contents As New Dictionary(Of ModHarness.HarnessWatcher, FrameworkElement)
    ''' <summary>
    ''' One-shot grace period before the card closes. Leaving the orb or the card starts it,
    ''' entering either one stops it, and its Tick handler stops it again before it decides whether
    ''' to close.
    ''' </summary>
    ReadOnly Delay As New Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(450)}
    ''' <summary>
    ''' Pinned keeps the card open after the pointer leaves it; a click or keyboard focus in the
    ''' card sets it, and a plain click on the orb toggles it. Docked means the orb is shrunk to a
    ''' 24-wide strip at a screen edge.
    ''' </summary>
    Dim Pinned, Docked As Boolean
    ''' <summary>
    ''' Down and Start are screen positions in device pixels, taken at the left press: the pointer
    ''' and the window origin. Dragging lasts from the press until release or capture loss. Moved
    ''' turns true once the pointer has travelled more than 4 px.
    ''' </summary>
    Dim Down, Start As Point, Dragging, Moved As Boolean
    Dim Avatar As OrbAvatarPlayer
    ''' <summary>
    ''' Size OrbSize+40 less the 20 margin on each side leaves an OrbSize square. The centred
    ''' ScaleTransform must stay a ScaleTransform, because AnimateFace casts RenderTransform to it.
    ''' </summary>
    ReadOnly Face As New Border With {.CornerRadius = New CornerRadius(24), .Margin = New Thickness(20), .Background = New SolidColorBrush(Color.FromRgb(24, 24, 27)), .BorderBrush = New SolidColorBrush(Color.FromRgb(45, 45, 49)), .BorderThickness = New Thickness(1), .Cursor = Cursors.Hand, .RenderTransformOrigin = New Point(0.5, 0.5), .RenderTransform = New ScaleTransform(1, 1)}
#End Region

#Region "工作区"
    ''' <summary>CurrentOrbWorkArea — 返回承载悬浮球显示器的工作区。</summary>
    Private Function CurrentOrbWorkArea() As Rect
        ' No handle exists until SourceInitialized, so an earlier call falls back to the primary
        ' work area.
        Dim Handle = New Interop.WindowInteropHelper(Me).Handle
        If Handle = IntPtr.Zero Then Return SystemParameters.WorkArea
        Dim Screen = Forms.Screen.FromHandle(Handle)
        ' The Forms working area and PointToScreen are both in device pixels. Only their
        ' difference is converted to DIPs and added to Left/Top, so the result shares the window's
        ' coordinate space. Example at 150%: origin 3000 px and working-area left 2560 px give a
        ' -440 px offset, which is -293.3 DIP.
        Dim Origin = PointToScreen(New Point(0, 0))
        Dim ToDevice = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice
        Dim Offset = ToDevice.Transform(New Vector(Screen.WorkingArea.Left - Origin.X, Screen.WorkingArea.Top - Origin.Y))
        Dim Size = ToDevice.Transform(New Vector(Screen.WorkingArea.Width, Screen.WorkingArea.Height))
        Return New Rect(Left + Offset.X, Top + Offset.Y, Size.X, Size.Y)
    End Function

    ''' <summary>OrbEdgeIsShared — 检测边界是否为相邻显示器的公共边界。</summary>
    Private Function OrbEdgeIsShared(RightEdge As Boolean) As Boolean
        Dim Screen = Forms.Screen.FromHandle(New Interop.WindowInteropHelper(Me).Handle)
        Dim Bounds = Screen.Bounds
        Dim EdgeX = If(RightEdge, Bounds.Right, Bounds.Left)
        ' The orb's centre is in device pixels, matching the Forms screen bounds it is compared
        ' with below.
        Dim CenterY = PointToScreen(New Point(Me.Width / 2, Me.Height / 2)).Y
        '相邻显示器的对侧边界与本边界在 2px 容差内对齐，且悬浮球中心位于其纵向范围内
        Return Forms.Screen.AllScreens.Any(Function(other As Forms.Screen)
                                               ' The device name check leaves the orb's own monitor
                                               ' out of the comparison.
                                               Return other.DeviceName <> Screen.DeviceName AndAlso
                                           Math.Abs((If(RightEdge, other.Bounds.Left, other.Bounds.Right)) - EdgeX) <= 2 AndAlso
                                           CenterY >= other.Bounds.Top AndAlso CenterY < other.Bounds.Bottom
                                           End Function)
    End Function
#End Region

End Class
