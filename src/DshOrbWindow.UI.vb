' Builds the orb window and its pop-up card, and wires the pointer logic that drives them. The
' constructor sizes the orb from the settings and restores its saved position. It assembles the
' card: a header with collapse and launcher buttons, a title, an instance picker and a clear
' button, then chat and notification tabs. Hovering the orb calls OpenPanel. Leaving the orb or
' card starts Delay, and its tick closes the card unless it is pinned or the pointer is still over
' it. A drag moves the window in device pixels. On release the orb is clamped, or docked to a
' non-shared edge, and the position is saved. A click without a drag toggles Pinned.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

''' <summary>DshOrbWindow UI — 控件布局、头部按钮、Tab 的外观与构造。</summary>
Partial Friend Class DshOrbWindow

#Region "控件"
    ''' <summary>
    ''' StaysOpen is True, so outside clicks never close the card. It closes only through the Delay
    ''' tick, the collapse button, a drag or the window closing.
    ''' </summary>
    ReadOnly Pop As New Popup With {.AllowsTransparency = True, .StaysOpen = True}
    ReadOnly Picker As New ComboBox With {.DisplayMemberPath = "InstanceName", .MinWidth = 180}
    ReadOnly Tabs As New TabControl With {.BorderThickness = New Thickness(0), .Background = Brushes.White}
    ReadOnly Panel As New DockPanel
    ReadOnly View As New ContentControl
#End Region

#Region "构造"
    Public Sub New()
        ' The size setting is clamped to 40..80. For example, 100 becomes 80 and gives a 120×120
        ' window.
        Dim OrbSize = Math.Max(40, Math.Min(80, Settings.Get(Of Integer)("UiOrbSize", Nothing)))
        Width = OrbSize + 40
        Height = OrbSize + 40
        Topmost = True
        ShowInTaskbar = False
        ' A newly shown orb does not take focus from the active app. The card calls Activate
        ' itself when the user presses inside it.
        ShowActivated = False
        WindowStyle = WindowStyle.None
        ResizeMode = ResizeMode.NoResize
        AllowsTransparency = True
        Background = Brushes.Transparent
        Title = "DSHL 悬浮球"
        Dim AvatarImage As New Image With {.Stretch = Stretch.UniformToFill, .Clip = New EllipseGeometry(New Point(OrbSize / 2, OrbSize / 2), OrbSize / 2, OrbSize / 2)}
        Face.Child = AvatarImage
        Avatar = New OrbAvatarPlayer(AvatarImage, True, Nothing)
        Face.ClipToBounds = False
        Face.Effect = New Effects.DropShadowEffect With {.BlurRadius = 12, .ShadowDepth = 2, .Color = Color.FromRgb(30, 35, 50), .Opacity = 0.18}
        Content = Face
        Dim Area = SystemParameters.WorkArea
        ' Default spot is 18 DIP in from the right edge of the primary work area, at 55% of its
        ' height.
        Left = Area.Right - Width - 18
        Top = Area.Top + Area.Height * 0.55
        ' The position is stored as "left|top" with invariant-culture numbers, such as
        ' "1500.5|300". Any other shape or an unparsable part leaves the default spot.
        Dim Position = Settings.Get(Of String)("UiOrbPosition", Nothing).Split("|"c)
        Dim SavedLeft, SavedTop As Double
        If Position.Length = 2 AndAlso Double.TryParse(Position(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, SavedLeft) AndAlso Double.TryParse(Position(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, SavedTop) Then
            Left = SavedLeft
            Top = SavedTop
        End If
        ' The clamp waits for SourceInitialized because CurrentOrbWorkArea needs the window
        ' handle. It pulls a saved position back inside the current monitor's work area, including
        ' a strip-docked position saved with the 24 width.
        AddHandler SourceInitialized, Sub()
            Dim WorkArea = CurrentOrbWorkArea()
            Left = Math.Max(WorkArea.Left, Math.Min(WorkArea.Right - Width, Left))
            Top = Math.Max(WorkArea.Top, Math.Min(WorkArea.Bottom - Height, Top))
        End Sub
        ' Panel size is capped at 420 and keeps 64 DIP free on small screens. RefreshNotifications
        ' recomputes it every time it runs.
        Panel.Width = Math.Min(420, Area.Width - 64)
        Panel.Height = Math.Min(420, Area.Height - 64)
        Panel.Background = Brushes.White
        Dim Header As New DockPanel With {.Margin = New Thickness(10, 8, 10, 10), .LastChildFill = False}
        ' Both buttons dock right in a DockPanel without last-child fill, so the first one added
        ' ("收起") ends up at the far right.
        For Each Caption In {"收起", "启动器"}
            Dim HeaderButton As New Button With {.Content = OrbHeaderIcon(Caption = "收起"), .ToolTip = Caption, .Width = 28, .Height = 28, .Margin = New Thickness(8, 0, 0, 0), .Style = OrbButtonStyle()}
            Automation.AutomationProperties.SetName(HeaderButton, Caption)
            ' Each loop pass captures its own flag, so every click handler knows which button it
            ' belongs to.
            Dim IsLauncher = Caption = "启动器"
            AddHandler HeaderButton.Click, Sub()
                ' The launcher button only brings the main window forward and leaves the card as
                ' it is. The collapse button unpins and closes the card.
                If IsLauncher Then ModMain.FrmMain.ShowWindowToTop() : Return
                Pinned = False
                Pop.IsOpen = False
            End Sub
            DockPanel.SetDock(HeaderButton, Dock.Right)
            Header.Children.Add(HeaderButton)
        Next
        Dim TitleText As New TextBlock With {.Text = "启动鱼", .FontSize = 14, .FontWeight = FontWeights.SemiBold, .Foreground = New SolidColorBrush(Color.FromRgb(74, 80, 92)), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 14, 0)}
        DockPanel.SetDock(TitleText, Dock.Left)
        Header.Children.Add(TitleText)
        DockPanel.SetDock(Picker, Dock.Left)
        Header.Children.Add(Picker)
        Picker.FontSize = 12
        Picker.Height = 28
        Picker.MaxWidth = 240
        Picker.Style = OrbPickerStyle()
        ' DisplayMemberPath is cleared because WPF rejects an ItemsControl that has both
        ' DisplayMemberPath and ItemTemplate set.
        Picker.DisplayMemberPath = ""
        Dim ItemText As New FrameworkElementFactory(GetType(TextBlock))
        ' A binding with no path passes the whole item to the converter. That item is either the
        ' "全部实例" string or a watcher.
        ItemText.SetBinding(TextBlock.TextProperty, New Binding With {.Converter = New OrbInstanceNameConverter})
        ItemText.SetValue(FrameworkElement.MarginProperty, New Thickness(8, 6, 8, 6))
        Picker.ItemTemplate = New DataTemplate With {.VisualTree = ItemText}
        Dim ClearButton As New Button With {.Content = "清通知", .Width = 52, .Height = 28, .Style = OrbButtonStyle()}
        AddHandler ClearButton.Click, Sub()
            ModTaskNotifications.ClearTaskNotifications()
            RefreshNotifications()
        End Sub
        ' The clear button appears only while the notifications tab (index 1) is selected.
        ClearButton.Visibility = Visibility.Collapsed
        DockPanel.SetDock(ClearButton, Dock.Right)
        Header.Children.Add(ClearButton)
        DockPanel.SetDock(Header, Dock.Top)
        Tabs.ItemContainerStyle = XamlReader.Parse("<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='TabItem'><Setter Property='Template'><Setter.Value><ControlTemplate TargetType='TabItem'><Border x:Name='B' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' Background='Transparent' CornerRadius='12' Padding='14,7' Margin='2,0,4,8'><ContentPresenter ContentSource='Header' TextElement.Foreground='#78808E'/></Border><ControlTemplate.Triggers><Trigger Property='IsSelected' Value='True'><Setter TargetName='B' Property='Background' Value='#EDF3FD'/><Setter TargetName='B' Property='TextElement.Foreground' Value='#2865C5'/></Trigger><Trigger Property='IsMouseOver' Value='True'><Setter TargetName='B' Property='Background' Value='#F1F4F9'/></Trigger></ControlTemplate.Triggers></ControlTemplate></Setter.Value></Setter></Style>")
        Tabs.Items.Add(New TabItem With {.Header = "对话", .Content = New OrbCassieChat})
        Tabs.Items.Add(New TabItem With {.Header = "任务通知", .Content = View})
        ' SelectionChanged is a routed event, so selectors inside the tab content raise it through
        ' Tabs as well. The source check reacts only to real tab switches.
        AddHandler Tabs.SelectionChanged, Sub(Sender, E)
            If E.Source Is Tabs Then
                ClearButton.Visibility = If(Tabs.SelectedIndex = 1, Visibility.Visible, Visibility.Collapsed)
                ' Refreshing here also resizes the panel, because the two tabs use different
                ' height rules.
                RefreshNotifications()
            End If
        End Sub
        Panel.Children.Add(Header)
        Panel.Children.Add(Tabs)
        Dim Card As New Border With {.Child = Panel, .CornerRadius = New CornerRadius(24), .Background = Brushes.White, .Padding = New Thickness(10), .Margin = New Thickness(18), .BorderBrush = New SolidColorBrush(Color.FromRgb(227, 230, 236)), .BorderThickness = New Thickness(1), .Effect = New Effects.DropShadowEffect With {.BlurRadius = 14, .ShadowDepth = 3, .Opacity = 0.16}}
        ' The window starts without activation, so a press in the card activates it to let
        ' keyboard input reach the card. It also pins the card and cancels any pending close.
        AddHandler Card.PreviewMouseDown, Sub()
            Pinned = True
            Delay.Stop()
            Activate()
        End Sub
        AddHandler Card.GotKeyboardFocus, Sub()
            Pinned = True
            Delay.Stop()
        End Sub
        Pop.PopupAnimation = PopupAnimation.Fade
        ' The card opens to the left of the orb at first. After each drag it flips to the side
        ' facing the screen centre.
        Pop.HorizontalOffset = -2
        Pop.Child = Card
        Pop.PlacementTarget = Face
        Pop.Placement = PlacementMode.Left
        AddHandler Picker.SelectionChanged, Sub() SelectInstance()
        ' Entering the orb cancels a pending close and enlarges the face. If the orb is docked, it
        ' first turns the strip back into the full orb.
        AddHandler Face.MouseEnter, Sub()
            Delay.Stop()
            AnimateFace(1.06)
            If Docked Then
                Dim WorkArea = CurrentOrbWorkArea()
                ' A right-docked strip sits at WorkArea.Right-24, and moving it left by OrbSize+16
                ' puts it at Right-(OrbSize+40), flush with the edge at full width. A left-docked
                ' strip sits at WorkArea.Left and does not move.
                If Left > WorkArea.Left + 30 Then Left -= OrbSize + 16
                Width = OrbSize + 40
                Docked = False
                Face.MaxHeight = Double.PositiveInfinity
                Face.CornerRadius = New CornerRadius(24)
                Face.Background = New SolidColorBrush(Color.FromRgb(24, 24, 27))
                Face.Margin = New Thickness(20)
                Face.Child.Visibility = Visibility.Visible
            End If
            ' The card does not open on hover while a drag is in progress.
            If Not Dragging Then OpenPanel()
        End Sub
        AddHandler Face.MouseLeave, Sub()
            AnimateFace(1)
            If Not Pinned AndAlso Not Dragging Then Delay.Start()
        End Sub
        AddHandler Card.MouseEnter, Sub() Delay.Stop()
        AddHandler Card.MouseLeave, Sub()
            If Not Pinned Then Delay.Start()
        End Sub
        ' The timer is stopped first, so each start gives exactly one check. The pointer test
        ' covers the gap between orb and card: the card closes only when the pointer is over
        ' neither one and the card has no keyboard focus.
        AddHandler Delay.Tick, Sub()
            Delay.Stop()
            If Not Pinned AndAlso Not Card.IsKeyboardFocusWithin AndAlso Not IsPointerInside(Card) AndAlso Not IsPointerInside(Face) Then Pop.IsOpen = False
        End Sub
        ' Capture can be lost without a button release, for example through a window switch. This
        ' ends the drag and resets the scale, but skips the release logic, so nothing is clamped
        ' or saved.
        AddHandler Face.LostMouseCapture, Sub()
            Dragging = False
            AnimateFace(1)
        End Sub
        ' However the card closes, pin state and border colour are reset, so the next open starts
        ' unpinned.
        AddHandler Pop.Closed, Sub()
            Delay.Stop()
            Pinned = False
            Card.BorderBrush = New SolidColorBrush(Color.FromRgb(227, 230, 236))
        End Sub
        ' Coordinates are taken in device pixels so the drag math below is free of DPI. Capturing
        ' the mouse keeps move and release events coming after the pointer leaves the small face.
        AddHandler Face.MouseLeftButtonDown, Sub(Sender, E)
            AnimateFace(0.94)
            Down = PointToScreen(E.GetPosition(Me))
            Start = PointToScreen(New Point(0, 0))
            Dragging = True
            Moved = False
            Face.CaptureMouse()
            E.Handled = True
        End Sub
        AddHandler Face.MouseMove, Sub(Sender, E)
            If Dragging Then
                Dim Current = PointToScreen(E.GetPosition(Me))
                ' The 4 px threshold tells a drag from a click. Once it is passed, Moved stays
                ' true until the next press and the card is closed.
                If (Current - Down).Length > 4 Then
                    Moved = True
                    Pop.IsOpen = False
                End If
                If Moved Then
                    ' The target origin is the start origin plus the pointer's travel. Subtracting
                    ' the current origin leaves the remaining device offset, which is converted to
                    ' DIPs and added. Example: start (1000,500), travel (+30,+10), current origin
                    ' (1010,500) gives a device offset of (20,10), which is (16,8) DIP at 125%.
                    Dim Target = Start + (Current - Down)
                    Dim Offset = PresentationSource.FromVisual(Me).CompositionTarget.TransformFromDevice.Transform(Target - PointToScreen(New Point(0, 0)))
                    Left += Offset.X
                    Top += Offset.Y
                End If
            End If
        End Sub
        AddHandler Face.MouseLeftButtonUp, Sub(Sender, E)
            If Dragging Then
                Dragging = False
                Face.ReleaseMouseCapture()
                AnimateFace(If(Face.IsMouseOver, 1.06, 1))
                If Moved Then
                    Dim WorkArea = CurrentOrbWorkArea()
                    Top = Math.Max(WorkArea.Top, Math.Min(WorkArea.Bottom - Height, Top))
                    ' The side is chosen by comparing Left with the middle of the work area.
                    Dim RightSide = Left > WorkArea.Left + WorkArea.Width / 2
                    ' The orb docks within 24 DIP of an edge, except where that edge borders
                    ' another monitor. Example: work area 0..1920, Width 104, Left 1800 gives 1904
                    ' > 1896, so the orb docks right at Left 1896.
                    If (Left < WorkArea.Left + 24 OrElse Left + Width > WorkArea.Right - 24) AndAlso Not OrbEdgeIsShared(RightSide) Then
                        Width = 24
                        Docked = True
                        Left = If(RightSide, WorkArea.Right - Width, WorkArea.Left)
                        Face.Margin = New Thickness(5, 12, 5, 12)
                        Face.MaxHeight = 44
                        Face.VerticalAlignment = VerticalAlignment.Center
                        Face.CornerRadius = New CornerRadius(7)
                        Face.Background = New SolidColorBrush(Color.FromRgb(167, 172, 182))
                        Face.Child.Visibility = Visibility.Collapsed
                    Else
                        Left = Math.Max(WorkArea.Left, Math.Min(WorkArea.Right - Width, Left))
                    End If
                    Pop.Placement = If(RightSide, PlacementMode.Left, PlacementMode.Right)
                    ' The saved position is the one after clamping or docking, so a docked orb
                    ' saves its strip position.
                    Settings.Set("UiOrbPosition", Left.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & Top.ToString(Globalization.CultureInfo.InvariantCulture), Nothing)
                    Return
                End If
                ' A click without a drag toggles the pin and darkens the card border while pinned.
                ' The card opens either way, and once unpinned it closes through Delay after the
                ' pointer leaves.
                Pinned = Not Pinned
                Card.BorderBrush = New SolidColorBrush(If(Pinned, Color.FromRgb(151, 163, 182), Color.FromRgb(227, 230, 236)))
                OpenPanel()
            End If
        End Sub
        Dim Menu As New ContextMenu
        Dim HideItem As New MenuItem With {.Header = "隐藏悬浮球"}
        ' Hiding turns the orb setting off before the module disposes the orb.
        AddHandler HideItem.Click, Sub()
            Settings.Set("UiOrbEnabled", False, Nothing)
            ModDshOrb.OrbDispose()
        End Sub
        Menu.Items.Add(HideItem)
        Face.ContextMenu = Menu
        ' Closing stops both timers and the avatar player, closes the card and releases embedded
        ' content from every browser window in Browsers.
        AddHandler Closed, Sub()
            Avatar.Dispose()
            Delay.Stop()
            NoticeRefresh.Stop()
            Pop.IsOpen = False
            For Each Browser In Browsers.Values
                Browser.ReleaseEmbeddedContent()
            Next
        End Sub
    End Sub
#End Region

#Region "按钮样式"
    ''' <summary>OrbHeaderIcon — 生成收起（向下箭头）或启动器（房屋）图标。</summary>
    Private Shared Function OrbHeaderIcon(Collapse As Boolean) As FrameworkElement
        ' Both paths are drawn in a 14-unit square, and Uniform stretch keeps them centred in the
        ' 28-px buttons.
        Return New Shapes.Path With {
            .Data = Geometry.Parse(If(Collapse, "M 2,5 L 7,10 L 12,5", "M 1,7 L 7,1 L 13,7 M 3,6 L 3,13 L 6,13 L 6,9 L 8,9 L 8,13 L 11,13 L 11,6")),
            .Stroke = New SolidColorBrush(Color.FromRgb(82, 88, 102)), .StrokeThickness = 1.4,
            .StrokeStartLineCap = PenLineCap.Round, .StrokeEndLineCap = PenLineCap.Round, .StrokeLineJoin = PenLineJoin.Round,
            .Width = 14, .Height = 14, .Stretch = Stretch.Uniform,
            .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
    End Function

    ''' <summary>IsPointerInside — 指针是否仍在控件范围内。</summary>
    Private Shared Function IsPointerInside(Element As FrameworkElement) As Boolean
        ' PointFromScreen needs the element to be connected to a PresentationSource, so hidden or
        ' unattached elements count as outside.
        If Not Element.IsVisible OrElse PresentationSource.FromVisual(Element) Is Nothing Then Return False
        ' The Forms cursor position is in device pixels, which is what PointFromScreen expects.
        Dim Pointer = Forms.Cursor.Position
        Dim Position = Element.PointFromScreen(New Point(Pointer.X, Pointer.Y))
        Return Position.X >= 0 AndAlso Position.Y >= 0 AndAlso Position.X <= Element.ActualWidth AndAlso Position.Y <= Element.ActualHeight
    End Function

    ''' <summary>AnimateFace — 球体缩放动画。</summary>
    Private Sub AnimateFace(Value As Double)
        ' The animation has no From value, so each call starts from the current animated scale and
        ' replaces any running animation. This makes quick hover and press changes blend smoothly.
        Dim Scale = CType(Face.RenderTransform, ScaleTransform)
        Dim Animation As New Animation.DoubleAnimation(Value, TimeSpan.FromMilliseconds(160)) With {.EasingFunction = New Animation.CubicEase With {.EasingMode = System.Windows.Media.Animation.EasingMode.EaseOut}}
        Scale.BeginAnimation(ScaleTransform.ScaleXProperty, Animation)
        Scale.BeginAnimation(ScaleTransform.ScaleYProperty, Animation)
    End Sub

    Private Shared Function OrbButtonStyle() As Style
        ' The style is parsed again on every call, so each button gets its own Style instance.
        Return XamlReader.Parse("<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' TargetType='Button'><Setter Property='Cursor' Value='Hand'/><Setter Property='Foreground' Value='#525866'/><Setter Property='Template'><Setter.Value><ControlTemplate TargetType='Button'><Border Name='B' Background='#F0F1F4' CornerRadius='16'><ContentPresenter HorizontalAlignment='Center' VerticalAlignment='Center'/></Border><ControlTemplate.Triggers><Trigger Property='IsMouseOver' Value='True'><Setter TargetName='B' Property='Background' Value='#E3E7EE'/></Trigger><Trigger Property='IsPressed' Value='True'><Setter TargetName='B' Property='Background' Value='#CCD4E1'/></Trigger><Trigger Property='IsKeyboardFocused' Value='True'><Setter TargetName='B' Property='BorderBrush' Value='#5083CE'/><Setter TargetName='B' Property='BorderThickness' Value='1'/></Trigger></ControlTemplate.Triggers></ControlTemplate></Setter.Value></Setter></Style>")
    End Function

    Private Shared Function OrbPickerStyle() As Style
        ' The collapsed picker shows text bound to the ComboBox's Tag, not its selected item.
        ' PART_Popup is the name ComboBox looks for to host its drop-down.
        Return XamlReader.Parse("<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='ComboBox'><Setter Property='Foreground' Value='#414959'/><Setter Property='Template'><Setter.Value><ControlTemplate TargetType='ComboBox'><Grid><ToggleButton x:Name='Toggle' Focusable='False' IsChecked='{Binding IsDropDownOpen, RelativeSource={RelativeSource TemplatedParent}, Mode=TwoWay}'><ToggleButton.Template><ControlTemplate TargetType='ToggleButton'><Border x:Name='B' Background='#F3F4F6' CornerRadius='16' Padding='12,0'><Grid><Grid.ColumnDefinitions><ColumnDefinition/><ColumnDefinition Width='18'/></Grid.ColumnDefinitions><TextBlock Text='{Binding Tag, RelativeSource={RelativeSource AncestorType=ComboBox}}' VerticalAlignment='Center' TextTrimming='CharacterEllipsis'/><Path Grid.Column='1' Data='M0,0 L4,4 L8,0' Stroke='#7B8290' StrokeThickness='1.3' HorizontalAlignment='Right' VerticalAlignment='Center'/></Grid></Border><ControlTemplate.Triggers><Trigger Property='IsMouseOver' Value='True'><Setter TargetName='B' Property='Background' Value='#E9ECF1'/></Trigger></ControlTemplate.Triggers></ControlTemplate></ToggleButton.Template></ToggleButton><Popup x:Name='PART_Popup' IsOpen='{TemplateBinding IsDropDownOpen}' Placement='Bottom' AllowsTransparency='True' Focusable='False' PopupAnimation='Fade'><Border Background='White' CornerRadius='12' BorderBrush='#E0E4EB' BorderThickness='1' Padding='6' Margin='0,6,0,0' MinWidth='240'><ScrollViewer MaxHeight='240'><ItemsPresenter KeyboardNavigation.DirectionalNavigation='Contained'/></ScrollViewer></Border></Popup></Grid></ControlTemplate></Setter.Value></Setter></Style>")
    End Function
#End Region

End Class
