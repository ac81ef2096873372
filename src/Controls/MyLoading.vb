Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

''' <summary>A spinning ring with a line of text; shows the text in red and stops spinning on error.</summary>
Public Class MyLoading
    Inherits StackPanel

    Private ReadOnly Ring As New Path With {
        .Data = Geometry.Parse("M12,2 A10,10 0 1 1 2,12"), .StrokeThickness = 3, .Width = 28, .Height = 28,
        .Stretch = Stretch.Uniform, .RenderTransformOrigin = New Point(0.5, 0.5), .HorizontalAlignment = HorizontalAlignment.Center,
        .StrokeStartLineCap = PenLineCap.Round, .StrokeEndLineCap = PenLineCap.Round}
    Private ReadOnly Spin As New RotateTransform
    Private ReadOnly LabText As New TextBlock With {.Margin = New Thickness(0, 10, 0, 0), .TextWrapping = TextWrapping.Wrap,
        .TextAlignment = TextAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center, .Text = "加载中……"}

    Public Sub New()
        Margin = New Thickness(0, 10, 0, 10)
        Ring.RenderTransform = Spin
        Ring.SetResourceReference(Shape.StrokeProperty, "ColorBrush2")
        LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
        Children.Add(Ring)
        Children.Add(LabText)
        AddHandler Loaded, Sub() UpdateSpin()
        AddHandler Unloaded, Sub() Spin.BeginAnimation(RotateTransform.AngleProperty, Nothing)
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Private _IsError As Boolean
    Public Property IsError As Boolean
        Get
            Return _IsError
        End Get
        Set(value As Boolean)
            _IsError = value
            Cursor = If(value, Cursors.Hand, Nothing)
            LabText.SetResourceReference(TextBlock.ForegroundProperty, If(value, "ColorBrushHighlightBrushRed", "ColorBrushGray2"))
            Ring.SetResourceReference(Shape.StrokeProperty, If(value, "ColorBrushHighlightBrushRed", "ColorBrush2"))
            UpdateSpin()
        End Set
    End Property

    Private Sub UpdateSpin()
        If IsError OrElse Not IsLoaded Then
            Spin.BeginAnimation(RotateTransform.AngleProperty, Nothing)
        Else
            Spin.BeginAnimation(RotateTransform.AngleProperty, New DoubleAnimation(0, 360, TimeSpan.FromSeconds(1)) With {.RepeatBehavior = RepeatBehavior.Forever})
        End If
    End Sub
End Class
