Partial Public Class PageAssistantOrb
End Class
