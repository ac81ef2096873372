Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' A radio button. Checking one unchecks the others of its GroupName, or, without a GroupName, the
''' other radio boxes in the same panel. Check is raised whenever it becomes checked.
''' </summary>
Public Class MyRadioBox
    Inherits ContentControl
    Implements IMyRadio

    Public Event Check(sender As Object, e As RouteEventArgs) Implements IMyRadio.Check

    Private Shared ReadOnly Groups As New Dictionary(Of String, List(Of WeakReference(Of MyRadioBox)))

    Private ReadOnly Ring As New Ellipse With {.Width = 16, .Height = 16, .StrokeThickness = 1.5, .Fill = Brushes.Transparent}
    Private ReadOnly Dot As New Ellipse With {.Width = 8, .Height = 8}
    Private ReadOnly LabText As New TextBlock With {.Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}

    Public Sub New()
        Cursor = Cursors.Hand
        Background = Brushes.Transparent
        Dot.SetResourceReference(Shape.FillProperty, "ColorBrush2")
        LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        Dim Mark As New Grid With {.VerticalAlignment = VerticalAlignment.Center}
        Mark.Children.Add(Ring)
        Mark.Children.Add(Dot)
        Dim Panel As New StackPanel With {.Orientation = Orientation.Horizontal, .Background = Brushes.Transparent}
        Panel.Children.Add(Mark)
        Panel.Children.Add(LabText)
        Content = Panel
        AddHandler IsEnabledChanged, Sub() Opacity = If(IsEnabled, 1, 0.4)
        UpdateVisual()
    End Sub

    Public Property Text As String Implements IMyRadio.Text
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Private _GroupName As String = ""
    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = If(value, "")
            If _GroupName = "" Then Return
            SyncLock Groups
                If Not Groups.ContainsKey(_GroupName) Then Groups(_GroupName) = New List(Of WeakReference(Of MyRadioBox))
                Groups(_GroupName).RemoveAll(Function(r) Not r.TryGetTarget(Nothing))
                Groups(_GroupName).Add(New WeakReference(Of MyRadioBox)(Me))
            End SyncLock
        End Set
    End Property

    Private _Checked As Boolean
    Public Property Checked As Boolean Implements IMyRadio.Checked
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            SetChecked(value, False)
        End Set
    End Property

    Private Sub SetChecked(Value As Boolean, User As Boolean)
        If _Checked = Value Then Return
        _Checked = Value
        UpdateVisual()
        If Not Value Then Return
        For Each Other In GroupMembers()
            If Other IsNot Me Then Other.SetChecked(False, User)
        Next
        RaiseEvent Check(Me, New RouteEventArgs(User))
    End Sub

    Private Function GroupMembers() As List(Of MyRadioBox)
        Dim Result As New List(Of MyRadioBox)
        If GroupName <> "" Then
            SyncLock Groups
                For Each Ref In Groups(GroupName)
                    Dim Target As MyRadioBox = Nothing
                    If Ref.TryGetTarget(Target) Then Result.Add(Target)
                Next
            End SyncLock
        ElseIf TypeOf Parent Is Panel Then
            Result.AddRange(DirectCast(Parent, Panel).Children.OfType(Of MyRadioBox))
        End If
        Return Result
    End Function

    Private Sub UpdateVisual()
        Dot.Visibility = If(Checked, Visibility.Visible, Visibility.Hidden)
        Ring.SetResourceReference(Shape.StrokeProperty, If(Checked, "ColorBrush2", "ColorBrushGray3"))
    End Sub

    Private Pressed As Boolean
    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Pressed = True
        e.Handled = True
    End Sub
    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not Pressed Then Return
        Pressed = False
        e.Handled = True
        SetChecked(True, True)
    End Sub
    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        Pressed = False
    End Sub
End Class
