Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>A check box, or a switch with CheckType="Switch". Change tells whether the user's click caused it.</summary>
Public Class MyCheckBox
    Inherits ContentControl

    ''' <summary>
    ''' Selects how UpdateVisual draws the single Box.
    ''' </summary>
    Public Enum CheckTypes
        CheckBox
        Switch
    End Enum

    ''' <summary>
    ''' user is True only for a click; setting Checked in code passes False. The event is not raised
    ''' when the value does not change.
    ''' </summary>
    Public Event Change(sender As Object, user As Boolean)

    ''' <summary>
    ''' One Border serves both styles. UpdateVisual swaps its child between Tick and Thumb.
    ''' </summary>
    Private ReadOnly Box As New Border With {.VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly Tick As New Path With {.Data = Geometry.Parse("M3,8 L6.5,11.5 13,4.5"), .StrokeThickness = 2, .Stroke = Brushes.White}
    Private ReadOnly Thumb As New Ellipse With {.Width = 12, .Height = 12, .Fill = Brushes.White, .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly LabText As New TextBlock With {.Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center, .TextWrapping = TextWrapping.Wrap}

    Public Sub New()
        Cursor = Cursors.Hand
        Background = Brushes.Transparent
        LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        Dim Panel As New StackPanel With {.Orientation = Orientation.Horizontal, .Background = Brushes.Transparent}
        Panel.Children.Add(Box)
        Panel.Children.Add(LabText)
        Content = Panel
        AddHandler IsEnabledChanged, Sub() Opacity = If(IsEnabled, 1, 0.4)
        ' Draws the initial unchecked check box.
        UpdateVisual()
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Private _CheckType As CheckTypes = CheckTypes.CheckBox
    Public Property CheckType As CheckTypes
        Get
            Return _CheckType
        End Get
        Set(value As CheckTypes)
            _CheckType = value
            UpdateVisual()
        End Set
    End Property

    Private _Checked As Boolean
    Public Property Checked As Boolean
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            SetChecked(value, False)
        End Set
    End Property

    Private Sub SetChecked(Value As Boolean, User As Boolean)
        ' The early return prevents a redundant Change when the value is unchanged.
        If _Checked = Value Then Return
        _Checked = Value
        UpdateVisual()
        RaiseEvent Change(Me, User)
    End Sub

    Private Sub UpdateVisual()
        If CheckType = CheckTypes.Switch Then
            ' A 32×18 pill with a radius of 9, half its height. The 12-wide thumb sits 3 in from
            ' the right edge when checked and from the left edge when not.
            Box.Width = 32 : Box.Height = 18
            Box.CornerRadius = New CornerRadius(9)
            Box.BorderThickness = New Thickness(0)
            Thumb.Margin = New Thickness(3, 0, 3, 0)
            Thumb.HorizontalAlignment = If(Checked, HorizontalAlignment.Right, HorizontalAlignment.Left)
            Box.Child = Thumb
            Box.SetResourceReference(Border.BackgroundProperty, If(Checked, "ColorBrush2", "ColorBrushGray4"))
        Else
            ' A 16×16 box. Checked shows a filled box with the white tick; unchecked shows only
            ' the gray border.
            Box.Width = 16 : Box.Height = 16
            Box.CornerRadius = New CornerRadius(3)
            Box.BorderThickness = New Thickness(1.5)
            Box.SetResourceReference(Border.BorderBrushProperty, If(Checked, "ColorBrush2", "ColorBrushGray3"))
            Tick.Visibility = If(Checked, Visibility.Visible, Visibility.Collapsed)
            Box.Child = Tick
            If Checked Then
                Box.SetResourceReference(Border.BackgroundProperty, "ColorBrush2")
            Else
                ' A direct assignment replaces the earlier resource reference, so the unchecked
                ' box stays transparent even if the brush resource changes.
                Box.Background = Brushes.Transparent
            End If
        End If
    End Sub

    ''' <summary>
    ''' No capture is taken, so OnMouseLeave clears the press; dragging out and back in does not
    ''' toggle.
    ''' </summary>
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
        ' A click flips the value and reports it as a user change.
        SetChecked(Not Checked, True)
    End Sub
    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        Pressed = False
    End Sub
End Class
