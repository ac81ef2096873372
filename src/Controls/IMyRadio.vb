''' <summary>A choice that MyMsgBoxSelect lists; the checked one is the answer.</summary>
Public Interface IMyRadio
    Property Text As String
    Property Checked As Boolean
    Event Check(sender As Object, e As RouteEventArgs)
End Interface
