Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' A rounded card with an optional title. Content that leaves room for the title (a child whose top
''' margin is 30 or more) is laid over the title area; other content starts below the title.
''' With CanSwap, clicking the title folds the content away (IsSwapped) and back.
''' </summary>
<ContentProperty("Children")>
Public Class MyCard
    Inherits Border

    ''' <summary>
    ''' Height of the title row. Content is pushed down by this amount unless it overlays the title.
    ''' </summary>
    Private Const TitleHeight As Double = 38
    ''' <summary>
    ''' Title and content share the single cell of this Grid. The content is added later, so it is
    ''' drawn above the title.
    ''' </summary>
    Private ReadOnly PanRoot As New Grid
    ''' <summary>
    ''' The transparent background makes the whole title row hit-testable for the fold click, not
    ''' only the text.
    ''' </summary>
    Private ReadOnly PanTitle As New Grid With {.Height = TitleHeight, .VerticalAlignment = VerticalAlignment.Top, .Background = Brushes.Transparent}
    ''' <summary>
    ''' The right margin of 40 leaves room for the arrow.
    ''' </summary>
    Private ReadOnly LabTitle As New TextBlock With {.Margin = New Thickness(15, 0, 40, 0), .FontSize = 13.5, .FontWeight = FontWeights.Bold,
        .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.CharacterEllipsis}
    ''' <summary>
    ''' The path draws a downward chevron. UpdateSwap rotates it 180° while the card is expanded.
    ''' </summary>
    Private ReadOnly SwapArrow As New Path With {.Data = Geometry.Parse("M0,0 L5,5 10,0"), .StrokeThickness = 1.5, .Width = 10, .Height = 6,
        .Margin = New Thickness(0, 0, 18, 0), .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center,
        .RenderTransformOrigin = New Point(0.5, 0.5), .Visibility = Visibility.Collapsed}
    Private ReadOnly PanContent As New Grid

    Public Sub New()
        CornerRadius = New CornerRadius(6)
        SetResourceReference(BackgroundProperty, "ColorBrushHalfWhite")
        LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        SwapArrow.SetResourceReference(Shape.StrokeProperty, "ColorBrush1")
        PanTitle.Children.Add(LabTitle)
        PanTitle.Children.Add(SwapArrow)
        PanRoot.Children.Add(PanTitle)
        PanRoot.Children.Add(PanContent)
        Child = PanRoot
        ' A title click toggles only when CanSwap is set; Handled keeps the click from reaching
        ' outer elements.
        AddHandler PanTitle.MouseLeftButtonUp,
            Sub(sender, e)
                If Not CanSwap Then Return
                IsSwapped = Not IsSwapped
                e.Handled = True
            End Sub
    End Sub

    ''' <summary>
    ''' Target of ContentProperty, so children written in XAML go into PanContent rather than
    ''' replacing the Border's child.
    ''' </summary>
    Public ReadOnly Property Children As UIElementCollection
        Get
            Return PanContent.Children
        End Get
    End Property

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            LabTitle.Text = value
            UpdateLayoutMode()
        End Set
    End Property

    ''' <summary>Anchor name the page XAML gives this card.</summary>
    Public Property ScrollToHash As String = ""

    Private _CanSwap As Boolean
    Public Property CanSwap As Boolean
        Get
            Return _CanSwap
        End Get
        Set(value As Boolean)
            _CanSwap = value
            UpdateSwap()
        End Set
    End Property

    Private _IsSwapped As Boolean
    Public Property IsSwapped As Boolean
        Get
            Return _IsSwapped
        End Get
        Set(value As Boolean)
            _IsSwapped = value
            UpdateSwap()
        End Set
    End Property

    Private Sub UpdateSwap()
        ' Folding only applies to cards that can swap.
        Dim Folded = CanSwap AndAlso IsSwapped
        PanContent.Visibility = If(Folded, Visibility.Collapsed, Visibility.Visible)
        SwapArrow.Visibility = If(CanSwap, Visibility.Visible, Visibility.Collapsed)
        SwapArrow.RenderTransform = New RotateTransform(If(Folded, 0, 180))
        ' Nothing lets the title inherit the cursor of its parent.
        PanTitle.Cursor = If(CanSwap, Cursors.Hand, Nothing)
    End Sub

    Private Sub UpdateLayoutMode()
        ' Example: a title with a child whose top margin is 0 gives a content top margin of 38. A
        ' child with a top margin of 40, or an empty title, gives 0, so the content overlays the
        ' title row. Only direct FrameworkElement children are checked.
        Dim Overlay = String.IsNullOrEmpty(Title) OrElse
            PanContent.Children.OfType(Of FrameworkElement).Any(Function(c) c.Margin.Top >= 30)
        PanContent.Margin = New Thickness(0, If(Overlay, 0, TitleHeight), 0, 0)
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ' Rechecked here because, when built from XAML, children are added after the Title setter
        ' may already have run; by the time Initialized fires, they are all present.
        UpdateLayoutMode()
    End Sub
End Class
