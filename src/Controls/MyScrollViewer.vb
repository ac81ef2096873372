''' <summary>The pages' scroll area: vertical bar only when needed.</summary>
Public Class MyScrollViewer
    Inherits ScrollViewer

    Public Sub New()
        VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        AddHandler Loaded, Sub() If ScrollToTop Then ScrollToHome()
    End Sub

    ''' <summary>When True, the view goes back to the top each time it is shown.</summary>
    Public Shadows Property ScrollToTop As Boolean

    ''' <summary>Anchor name the page XAML gives this view.</summary>
    Public Property ScrollToHash As String = ""
End Class
