Imports System.Windows.Markup
Imports System.Windows.Media

''' <summary>A text button. Text can also be given as the element's child text.</summary>
<ContentProperty("Text")>
Public Class MyButton
    Inherits Control

    ''' <summary>
    ''' Chooses the brush pair that the ColorType setter applies to foreground and border.
    ''' </summary>
    Public Enum ColorTypes
        Normal
        Highlight
    End Enum

    ''' <summary>
    ''' Raised only when a press that began on this button is released inside its bounds. Command
    ''' runs right after the event.
    ''' </summary>
    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    ''' <summary>
    ''' A dependency property, so the template's TemplatedParent binding follows changes. The
    ''' default is an empty string.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register("Text", GetType(String), GetType(MyButton), New PropertyMetadata(""))
    Public Property Text As String
        Get
            Return GetValue(TextProperty)
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default radius of 3 reaches the template's Border through a binding.
    ''' </summary>
    Public Shared ReadOnly CornerRadiusProperty As DependencyProperty =
        DependencyProperty.Register("CornerRadius", GetType(CornerRadius), GetType(MyButton), New PropertyMetadata(New CornerRadius(3)))
    Public Property CornerRadius As CornerRadius
        Get
            Return GetValue(CornerRadiusProperty)
        End Get
        Set(value As CornerRadius)
            SetValue(CornerRadiusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Both CanExecute and Execute receive Nothing as their parameter.
    ''' </summary>
    Public Shared ReadOnly CommandProperty As DependencyProperty =
        DependencyProperty.Register("Command", GetType(ICommand), GetType(MyButton), New PropertyMetadata(Nothing))
    Public Property Command As ICommand
        Get
            Return GetValue(CommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(CommandProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' A plain field rather than a dependency property, so it cannot be bound or styled. Only the
    ''' setter changes the brushes.
    ''' </summary>
    Private _ColorType As ColorTypes = ColorTypes.Normal
    Public Property ColorType As ColorTypes
        Get
            Return _ColorType
        End Get
        Set(value As ColorTypes)
            _ColorType = value
            Dim Key = If(value = ColorTypes.Highlight, "ColorBrushHighlightBrushRed", "ColorBrush1")
            ' SetResourceReference keeps following the resource key, so replacing that brush in
            ' resources recolors the button.
            SetResourceReference(ForegroundProperty, Key)
            SetResourceReference(BorderBrushProperty, Key)
        End Set
    End Property

    ''' <summary>Explanation shown when the pointer rests on the button.</summary>
    Public Property HintText As String
        Get
            ' Only string tooltips are read back; any other ToolTip object gives Nothing.
            Return TryCast(ToolTip, String)
        End Get
        Set(value As String)
            ToolTip = value
        End Set
    End Property

    ''' <summary>
    ''' Built once by the shared field initializer and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly ButtonTemplate As ControlTemplate = CreateTemplate()
    ''' <summary>
    ''' The Border takes its background, border and corner radius from the button. The TextBlock
    ''' uses the button's Padding as its margin, so a Padding of 13,5 spaces the text 13 from each
    ''' side and 5 from the top and bottom.
    ''' </summary>
    Private Shared Function CreateTemplate() As ControlTemplate
        Dim Back As New FrameworkElementFactory(GetType(Border))
        Back.SetBinding(Border.BackgroundProperty, New Data.Binding("Background") With {.RelativeSource = Data.RelativeSource.TemplatedParent})
        Back.SetBinding(Border.BorderBrushProperty, New Data.Binding("BorderBrush") With {.RelativeSource = Data.RelativeSource.TemplatedParent})
        Back.SetBinding(Border.BorderThicknessProperty, New Data.Binding("BorderThickness") With {.RelativeSource = Data.RelativeSource.TemplatedParent})
        Back.SetBinding(Border.CornerRadiusProperty, New Data.Binding("CornerRadius") With {.RelativeSource = Data.RelativeSource.TemplatedParent})
        Dim Label As New FrameworkElementFactory(GetType(TextBlock))
        Label.SetBinding(TextBlock.TextProperty, New Data.Binding("Text") With {.RelativeSource = Data.RelativeSource.TemplatedParent})
        Label.SetBinding(TextBlock.MarginProperty, New Data.Binding("Padding") With {.RelativeSource = Data.RelativeSource.TemplatedParent})
        Label.SetValue(TextBlock.TextWrappingProperty, TextWrapping.Wrap)
        Label.SetValue(TextBlock.TextAlignmentProperty, TextAlignment.Center)
        Label.SetValue(TextBlock.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        Label.SetValue(TextBlock.VerticalAlignmentProperty, VerticalAlignment.Center)
        Back.AppendChild(Label)
        Return New ControlTemplate(GetType(MyButton)) With {.VisualTree = Back}
    End Function

    Public Sub New()
        Template = ButtonTemplate
        Padding = New Thickness(13, 5, 13, 5)
        BorderThickness = New Thickness(1)
        Cursor = Cursors.Hand
        ' The setter is called here because the field default alone applies no brushes.
        ColorType = ColorTypes.Normal
        SetResourceReference(BackgroundProperty, "ColorBrushHalfWhite")
        ' A disabled button is dimmed to 40% opacity.
        AddHandler IsEnabledChanged, Sub() Opacity = If(IsEnabled, 1, 0.4)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        ' The hover brush; OnMouseLeave restores the resting brush.
        SetResourceReference(BackgroundProperty, "ColorBrush7")
    End Sub
    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        SetResourceReference(BackgroundProperty, "ColorBrushHalfWhite")
    End Sub

    ''' <summary>
    ''' True from a press on this button until its release or the loss of mouse capture.
    ''' </summary>
    Private Pressed As Boolean
    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Pressed = True
        ' Capture makes the release arrive here even after the pointer has moved off, so Pressed
        ' is always cleared.
        CaptureMouse()
        e.Handled = True
    End Sub
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not Pressed Then Return
        Pressed = False
        ReleaseMouseCapture()
        e.Handled = True
        ' Counts as a click only when the button is released over the button.
        Dim P = e.GetPosition(Me)
        ' Example: on an 80×30 button, a release at (85, 10) has X greater than ActualWidth, so no
        ' click is raised.
        If P.X < 0 OrElse P.Y < 0 OrElse P.X > ActualWidth OrElse P.Y > ActualHeight Then Return
        RaiseEvent Click(Me, e)
        If Command IsNot Nothing AndAlso Command.CanExecute(Nothing) Then Command.Execute(Nothing)
    End Sub
    Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
        MyBase.OnLostMouseCapture(e)
        ' When capture is taken away, the press is dropped, so a later release does not count as a
        ' click.
        Pressed = False
    End Sub
End Class
