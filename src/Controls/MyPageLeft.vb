''' <summary>Base of the left-pane pages. FormMain reads PageID and calls PageGet/PageChange on pages that have sub-pages.</summary>
Public Class MyPageLeft
    Inherits Grid
End Class
