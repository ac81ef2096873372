Imports System.Windows.Media

''' <summary>A small label on a coloured background.</summary>
Public Class MyTag
    Inherits TextBlock

    Public Sub New()
        Padding = New Thickness(6, 2, 6, 2)
        Margin = New Thickness(0, 0, 5, 0)
        FontSize = 11
        SetResourceReference(ForegroundProperty, "ColorBrush2")
        SetResourceReference(BackgroundProperty, "ColorBrush7")
    End Sub

    Public Property BackColor As Brush
        Get
            Return Background
        End Get
        Set(value As Brush)
            Background = value
        End Set
    End Property
End Class
