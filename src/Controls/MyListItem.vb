Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports MeloongCore

''' <summary>
''' A list row with a logo, optional header, title, info line, tags and icon buttons.
''' Type Radio: a click selects it and unselects the other Radio items of its panel; Check is raised
''' when it becomes selected. Every click raises Click.
''' </summary>
Public Class MyListItem
    Inherits Grid

    ''' <summary>
    ''' Link items only raise Click; Radio items are also selected by a click.
    ''' </summary>
    Public Enum CheckTypes
        Link
        Radio
    End Enum

    ''' <summary>
    ''' The event arguments carry whether a click caused the selection.
    ''' </summary>
    Public Event Check(sender As FrameworkElement, e As RouteEventArgs)
    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    ''' <summary>Logos named in XAML instead of an image path.</summary>
    Private Shared ReadOnly NamedLogos As New Dictionary(Of String, String) From {
        {"Folder", "M2,5 C2,3.9 2.9,3 4,3 L9,3 11,5 20,5 C21.1,5 22,5.9 22,7 L22,18 C22,19.1 21.1,20 20,20 L4,20 C2.9,20 2,19.1 2,18 Z"},
        {"Folder2", "M2,5 C2,3.9 2.9,3 4,3 L9,3 11,5 20,5 C21.1,5 22,5.9 22,7 L22,18 C22,19.1 21.1,20 20,20 L4,20 C2.9,20 2,19.1 2,18 Z M11,9 L11,12 8,12 8,14 11,14 11,17 13,17 13,14 16,14 16,12 13,12 13,9 Z"},
        {"Pack", "M12,2 L21,7 21,17 12,22 3,17 3,7 Z M12,4.3 L5.6,7.9 12,11.5 18.4,7.9 Z M5,9.6 L5,15.8 11,19.2 11,13 Z M13,13 L13,19.2 19,15.8 19,9.6 Z"}}

    ''' <summary>
    ''' Spans all three columns and shows the hover and selected background behind the row.
    ''' </summary>
    Private ReadOnly PanBack As New Border With {.CornerRadius = New CornerRadius(4), .Background = Brushes.Transparent}
    ''' <summary>
    ''' The left selection bar, visible only while IsSelected is True.
    ''' </summary>
    Private ReadOnly RectSelect As New Rectangle With {.Width = 4, .RadiusX = 2, .RadiusY = 2, .Margin = New Thickness(0, 8, 0, 8),
        .HorizontalAlignment = HorizontalAlignment.Left, .Visibility = Visibility.Collapsed}
    ''' <summary>
    ''' Shown only when Logo yields a child. PanText's left margin is 12 without a logo and 48 with
    ''' one.
    ''' </summary>
    Private ReadOnly PanLogo As New Border With {.Width = 28, .Height = 28, .Margin = New Thickness(10, 0, 0, 0),
        .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Left, .Visibility = Visibility.Collapsed}
    ''' <summary>
    ''' Header, title and info start collapsed, and SetLine shows each one only when it has text.
    ''' </summary>
    Private ReadOnly LabHeader As New TextBlock With {.FontSize = 11, .Visibility = Visibility.Collapsed, .TextTrimming = TextTrimming.CharacterEllipsis}
    Private ReadOnly LabTitle As New TextBlock With {.FontSize = 14, .Visibility = Visibility.Collapsed, .TextTrimming = TextTrimming.CharacterEllipsis}
    Private ReadOnly LabInfo As New TextBlock With {.FontSize = 11.5, .Visibility = Visibility.Collapsed, .TextTrimming = TextTrimming.CharacterEllipsis}
    ''' <summary>
    ''' Tags wrap onto new lines when the row is too narrow.
    ''' </summary>
    Private ReadOnly PanTags As New WrapPanel With {.Margin = New Thickness(0, 3, 0, 0)}
    Private ReadOnly PanText As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 6, 8, 6)}
    Private ReadOnly PanButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right,
        .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 6, 0)}

    Public Sub New()
        ' Rows keep a height of at least 40 even with little text.
        MinHeight = 40
        Background = Brushes.Transparent
        Cursor = Cursors.Hand
        RectSelect.SetResourceReference(Shape.FillProperty, "ColorBrush2")
        LabHeader.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
        LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        LabInfo.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
        ' The columns hold, in order, the logo (auto), the text (remaining width) and the buttons
        ' (auto).
        ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        SetColumnSpan(PanBack, 3)
        SetColumnSpan(RectSelect, 3)
        SetColumn(PanText, 1)
        SetColumn(PanButtons, 2)
        PanText.Children.Add(LabHeader)
        PanText.Children.Add(LabTitle)
        PanText.Children.Add(LabInfo)
        PanText.Children.Add(PanTags)
        ' Later children draw on top, so PanBack stays behind everything and RectSelect sits above
        ' it.
        Children.Add(PanBack)
        Children.Add(RectSelect)
        Children.Add(PanLogo)
        Children.Add(PanText)
        Children.Add(PanButtons)
        AddHandler IsEnabledChanged, Sub() Opacity = If(IsEnabled, 1, 0.4)
    End Sub

    ''' <summary>
    ''' A plain property. Changing it does not update the current selection or the items nearby.
    ''' </summary>
    Public Property [Type] As CheckTypes = CheckTypes.Link

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            SetLine(LabTitle, value)
        End Set
    End Property
    Public Property Header As String
        Get
            Return LabHeader.Text
        End Get
        Set(value As String)
            SetLine(LabHeader, value)
        End Set
    End Property
    Public Property Info As String
        Get
            Return LabInfo.Text
        End Get
        Set(value As String)
            SetLine(LabInfo, value)
        End Set
    End Property
    ''' <summary>
    ''' Nothing or an empty string collapses the line, so it takes no space.
    ''' </summary>
    Private Shared Sub SetLine(Lab As TextBlock, Value As String)
        Lab.Text = Value
        Lab.Visibility = If(String.IsNullOrEmpty(Value), Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>The MyTag labels under the text (XAML adds them through MyListItem.Tags).</summary>
    Public ReadOnly Property Tags As UIElementCollection
        Get
            Return PanTags.Children
        End Get
    End Property

    Private _Buttons As IEnumerable(Of MyIconButton) = {}
    Public Property Buttons As IEnumerable(Of MyIconButton)
        Get
            Return _Buttons
        End Get
        Set(value As IEnumerable(Of MyIconButton))
            ' Replaces all buttons, and Nothing clears them. Each button becomes a child of
            ' PanButtons, and a WPF element can have only one parent at a time.
            _Buttons = If(value, {})
            PanButtons.Children.Clear()
            For Each Button In _Buttons
                PanButtons.Children.Add(Button)
            Next
        End Set
    End Property

    ''' <summary>An image path ("../../images/Icons/Start.png" or a pack URI) or a named logo: Folder, Folder2, Pack.</summary>
    Private _Logo As String = ""
    Public Property Logo As String
        Get
            Return _Logo
        End Get
        Set(value As String)
            _Logo = If(value, "")
            ' The old logo is cleared first, so a failed load leaves the area empty.
            PanLogo.Child = Nothing
            ' Named logos are checked before image paths, so "Folder" is never treated as a file
            ' name.
            If NamedLogos.ContainsKey(_Logo) Then
                Dim Icon As New Path With {.Data = Geometry.Parse(NamedLogos(_Logo)), .Stretch = Stretch.Uniform, .Margin = New Thickness(3)}
                Icon.SetResourceReference(Shape.FillProperty, "ColorBrush2")
                DirectCast(Icon.Data, PathGeometry).FillRule = FillRule.EvenOdd
                PanLogo.Child = Icon
            ElseIf _Logo <> "" Then
                Try
                    ' LogoUri and BitmapImage can throw on a bad path; the catch below keeps the
                    ' row usable.
                    PanLogo.Child = New Image With {.Source = New BitmapImage(LogoUri(_Logo)), .Stretch = Stretch.Uniform}
                Catch ex As Exception
                    ' A missing image leaves the logo area blank.
                    Logger.Warn(ex, "加载列表项图标失败：" & _Logo)
                End Try
            End If
            PanLogo.Visibility = If(PanLogo.Child Is Nothing, Visibility.Collapsed, Visibility.Visible)
            ' The text margin follows whether a logo is actually shown, not whether Logo was set.
            PanText.Margin = New Thickness(If(PanLogo.Child Is Nothing, 12, 48), 6, 8, 6)
        End Set
    End Property
    ''' <summary>Relative paths point into the application's resources ("../../images/x.png" is "images/x.png").</summary>
    Private Shared Function LogoUri(Value As String) As Uri
        ' Values that contain "://" are used as absolute URIs as they are.
        If Value.Contains("://") Then Return New Uri(Value, UriKind.Absolute)
        ' Backslashes become slashes before the prefixes are stripped.
        Dim RelativePath = Value.Replace("\", "/")
        Do While RelativePath.StartsWith("../") OrElse RelativePath.StartsWith("./") OrElse RelativePath.StartsWith("/")
            RelativePath = RelativePath.Substring(RelativePath.IndexOf("/"c) + 1)
        Loop
        Return New Uri("pack://application:,,,/" & RelativePath, UriKind.Absolute)
    End Function

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            SetSelected(value, False)
        End Set
    End Property

    Private Sub SetSelected(Value As Boolean, User As Boolean)
        ' The early return stops the sibling loop from recursing and prevents repeated events.
        If _IsSelected = Value Then Return
        _IsSelected = Value
        RectSelect.Visibility = If(Value, Visibility.Visible, Visibility.Collapsed)
        UpdateBack()
        ' Unselecting raises no Check, so only the newly selected item reports.
        If Not Value Then Return
        ' Grouping works only among MyListItem siblings whose Parent is a Panel. Each unselected
        ' sibling receives the same User flag.
        If Type = CheckTypes.Radio AndAlso TypeOf Parent Is Panel Then
            For Each Other In DirectCast(Parent, Panel).Children.OfType(Of MyListItem)
                If Other IsNot Me AndAlso Other.Type = CheckTypes.Radio Then Other.SetSelected(False, User)
            Next
        End If
        ' Raised after the siblings are cleared, so handlers see a single selected item.
        RaiseEvent Check(Me, New RouteEventArgs(User))
    End Sub

    Private Sub UpdateBack()
        ' The row is highlighted while the pointer is over it or while it is selected.
        If IsMouseOver OrElse IsSelected Then
            PanBack.SetResourceReference(Border.BackgroundProperty, "ColorBrush7")
        Else
            PanBack.Background = Brushes.Transparent
        End If
    End Sub
    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        UpdateBack()
    End Sub
    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        ' No capture is taken, so leaving drops the press and a release after dragging out is not
        ' a click.
        Pressed = False
        UpdateBack()
    End Sub

    Private Pressed As Boolean
    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Pressed = True
        e.Handled = True
    End Sub
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not Pressed Then Return
        Pressed = False
        e.Handled = True
        ' A Link item's selection is left unchanged. Clicking an already selected Radio raises no
        ' Check, because SetSelected returns early, but Click is still raised.
        If Type = CheckTypes.Radio Then SetSelected(True, True)
        RaiseEvent Click(Me, e)
    End Sub
End Class
