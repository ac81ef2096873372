''' <summary>
''' Subclasses ComboBox without adding or overriding any member, so it behaves as a plain ComboBox.
''' </summary>
Public Class MyComboBox
    Inherits ComboBox
End Class
