Imports System.Windows.Media

''' <summary>A tinted box with an accent bar holding a line of advice.</summary>
Public Class MyHint
    Inherits Border

    Private ReadOnly LabText As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontSize = 13}

    Public Sub New()
        CornerRadius = New CornerRadius(4)
        ' Only the left side has a border, 3 wide, which draws the accent bar.
        BorderThickness = New Thickness(3, 0, 0, 0)
        Padding = New Thickness(12, 8, 12, 8)
        ' Colors are resource references, so they follow changes to those brushes.
        SetResourceReference(BorderBrushProperty, "ColorBrush2")
        SetResourceReference(BackgroundProperty, "ColorBrush7")
        LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        Child = LabText
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property
End Class
