''' <summary>
''' Subclasses ComboBoxItem without adding or overriding any member, so it behaves as a plain
''' ComboBoxItem.
''' </summary>
Public Class MyComboBoxItem
    Inherits ComboBoxItem
End Class
