''' <summary>Arguments of the Check events of MyRadioBox and MyListItem.</summary>
Public Class RouteEventArgs
    Inherits EventArgs
    ''' <summary>True when the user's click raised the event, False when code did.</summary>
    Public ReadOnly RaiseByMouse As Boolean
    Public Sub New(Optional RaiseByMouse As Boolean = False)
        Me.RaiseByMouse = RaiseByMouse
    End Sub
End Class
