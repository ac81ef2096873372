''' <summary>A whole-number slider from 0 to MaxValue. Change tells whether the user moved it.</summary>
Public Class MySlider
    Inherits Slider

    Public Event Change(sender As Object, user As Boolean)

    Public Sub New()
        Minimum = 0
        Maximum = 100
        TickFrequency = 1
        SmallChange = 1
        LargeChange = 1
        IsSnapToTickEnabled = True
        IsMoveToPointEnabled = True
    End Sub

    Public Property MaxValue As Integer
        Get
            Return CInt(Maximum)
        End Get
        Set(value As Integer)
            Maximum = value
        End Set
    End Property

    Protected Overrides Sub OnValueChanged(oldValue As Double, newValue As Double)
        MyBase.OnValueChanged(oldValue, newValue)
        RaiseEvent Change(Me, IsMouseCaptureWithin OrElse IsKeyboardFocusWithin)
    End Sub
End Class
