''' <summary>A page that can reload its content on request (the "刷新主页" icon event).</summary>
Public Interface IRefreshable
    Sub Refresh()
End Interface
