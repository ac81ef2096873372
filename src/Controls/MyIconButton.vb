Imports System.Windows.Media
Imports System.Windows.Shapes
Imports MeloongCore

''' <summary>
''' A round icon button. Logo is path data (drawn to fit) or, if it does not parse as path data, a
''' Segoe MDL2 Assets glyph. EventType/EventData let homepage XAML give the button an action.
''' </summary>
Public Class MyIconButton
    Inherits Border

    ''' <summary>
    ''' Raised only when a press that began on the button is released inside its bounds; RunEvent
    ''' runs right after it.
    ''' </summary>
    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    ''' <summary>Action run on click, for buttons in custom homepage XAML: "刷新主页" reloads the page holding the button.</summary>
    Public Property EventType As String = ""
    ''' <summary>
    ''' Used only in the warning written when no refreshable page is found.
    ''' </summary>
    Public Property EventData As String = ""

    Shared Sub New()
        ' Changes the type's default Width and Height to 25, so an icon button with no size given
        ' is 25×25.
        WidthProperty.OverrideMetadata(GetType(MyIconButton), New FrameworkPropertyMetadata(25.0))
        HeightProperty.OverrideMetadata(GetType(MyIconButton), New FrameworkPropertyMetadata(25.0))
    End Sub

    Public Sub New()
        Background = Brushes.Transparent
        ' A radius larger than any half-side turns the background into a circle, or a pill when
        ' the button is not square.
        CornerRadius = New CornerRadius(1000)
        Cursor = Cursors.Hand
        ' Recomputes the icon size once the real size is known and whenever it changes.
        AddHandler SizeChanged, Sub() UpdateIconSize()
        AddHandler IsEnabledChanged, Sub() Opacity = If(IsEnabled, 1, 0.4)
    End Sub

    Private _Logo As String = ""
    Public Property Logo As String
        Get
            Return _Logo
        End Get
        Set(value As String)
            _Logo = If(value, "")
            Dim Data As Geometry = Nothing
            Try
                ' Parsing decides the kind: text that throws FormatException becomes a glyph. An
                ' empty Logo skips parsing and ends up as an empty glyph TextBlock.
                If _Logo <> "" Then Data = Geometry.Parse(_Logo)
            Catch ex As FormatException
                Data = Nothing
            End Try
            If Data IsNot Nothing Then
                Dim Icon As New Path With {.Data = Data, .Stretch = Stretch.Uniform}
                Icon.SetResourceReference(Shape.FillProperty, "ColorBrush2")
                Child = Icon
            Else
                Dim Glyph As New TextBlock With {.Text = _Logo, .FontFamily = New FontFamily("Segoe MDL2 Assets"),
                    .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
                Glyph.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush2")
                Child = Glyph
            End If
            UpdateIconSize()
        End Set
    End Property

    Private _LogoScale As Double = 1
    Public Property LogoScale As Double
        Get
            Return _LogoScale
        End Get
        Set(value As Double)
            _LogoScale = value
            UpdateIconSize()
        End Set
    End Property

    ''' <summary>The icon takes half of the button's smaller side, times LogoScale.</summary>
    Private Sub UpdateIconSize()
        ' Before layout ActualWidth is 0, so the size falls back to Width. Example: at 25×25 with
        ' LogoScale 1, IconSide is 12.5. A path gets a padding of (25 − 12.5) / 2 = 6.25 on each
        ' side; a glyph gets FontSize 12.5 and no padding.
        Dim Side = Math.Min(If(ActualWidth > 0, ActualWidth, Width), If(ActualHeight > 0, ActualHeight, Height))
        ' Side is NaN when the size is Auto and layout has not run yet; the next SizeChanged call
        ' retries.
        If Double.IsNaN(Side) OrElse Side <= 0 Then Return
        ' The minimum of 1 keeps the size positive even when LogoScale is 0 or negative.
        Dim IconSide = Math.Max(1, Side * 0.5 * LogoScale)
        If TypeOf Child Is TextBlock Then
            Padding = New Thickness(0)
            DirectCast(Child, TextBlock).FontSize = IconSide
        Else
            Padding = New Thickness(Math.Max(0, (Side - IconSide) / 2))
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        SetResourceReference(BackgroundProperty, "ColorBrush7")
    End Sub
    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        ' Assigned directly, which replaces the hover resource reference.
        Background = Brushes.Transparent
    End Sub

    Private Pressed As Boolean
    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Pressed = True
        ' Capture makes the release arrive here even if the pointer left the button.
        CaptureMouse()
        e.Handled = True
    End Sub
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not Pressed Then Return
        Pressed = False
        ReleaseMouseCapture()
        e.Handled = True
        Dim P = e.GetPosition(Me)
        ' A release outside the bounds drops the press without a click.
        If P.X < 0 OrElse P.Y < 0 OrElse P.X > ActualWidth OrElse P.Y > ActualHeight Then Return
        RaiseEvent Click(Me, e)
        RunEvent()
    End Sub
    Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
        MyBase.OnLostMouseCapture(e)
        Pressed = False
    End Sub

    Private Sub RunEvent()
        ' Nothing is treated the same as an empty EventType.
        Select Case If(EventType, "")
            Case ""
                Return
            Case "刷新主页"
                ' The nearest enclosing page that can refresh itself reloads.
                Dim Current As DependencyObject = Me
                Do While Current IsNot Nothing
                    If TypeOf Current Is IRefreshable Then
                        DirectCast(Current, IRefreshable).Refresh()
                        Return
                    End If
                    ' Takes the visual parent first and falls back to the logical parent for
                    ' non-Visual nodes or when there is no visual parent, so the walk still climbs
                    ' out of content hosts.
                    Dim Parent = If(TypeOf Current Is Visual, VisualTreeHelper.GetParent(Current), Nothing)
                    Current = If(Parent, LogicalTreeHelper.GetParent(Current))
                Loop
                ' With no refreshable ancestor, only a log entry is written, while an unknown type
                ' also raises a toast.
                Logger.Warn("没有可以刷新的页面：" & EventData)
            Case Else
                Logger.Warn("未知的事件类型：" & EventType, LogBehavior.Toast)
        End Select
    End Sub
End Class
