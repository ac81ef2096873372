Imports System.ComponentModel
Imports System.Windows.Media

''' <summary>
''' A text box with a hint shown while empty and input rules: CanBeNull, InputType Number, the
''' characters in LimitText and ValidateRules. A text that breaks a rule gets a red border and its
''' reason in ValidateResult; ValidatedTextChanged is raised only for text that passes.
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    Public Enum InputTypes
        Text
        Number
        Code
    End Enum

    Public Event ValidatedTextChanged(sender As Object, e As TextChangedEventArgs)

    Private ReadOnly LabHint As New TextBlock With {.Margin = New Thickness(5, 0, 5, 0), .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly HintBrush As VisualBrush

    Public Sub New()
        MinHeight = 28
        Padding = New Thickness(3, 0, 3, 0)
        VerticalContentAlignment = VerticalAlignment.Center
        SetResourceReference(BorderBrushProperty, "ColorBrushGray4")
        SetResourceReference(BackgroundProperty, "ColorBrushHalfWhite")
        LabHint.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
        ' The hint is painted as the background while the box is empty. Its panel follows the box's
        ' size, so the box keeps its colour around the hint.
        Dim HintPanel As New Grid
        HintPanel.SetResourceReference(Panel.BackgroundProperty, "ColorBrushHalfWhite")
        HintPanel.SetBinding(WidthProperty, New Data.Binding("ActualWidth") With {.Source = Me})
        HintPanel.SetBinding(HeightProperty, New Data.Binding("ActualHeight") With {.Source = Me})
        HintPanel.Children.Add(LabHint)
        HintBrush = New VisualBrush(HintPanel) With {.Stretch = Stretch.None, .AlignmentX = AlignmentX.Left, .AlignmentY = AlignmentY.Top}
        AddHandler IsEnabledChanged, Sub() Opacity = If(IsEnabled, 1, 0.5)
        AddHandler Loaded, Sub() UpdateHint()
    End Sub

    Public Property Hint As String
        Get
            Return LabHint.Text
        End Get
        Set(value As String)
            LabHint.Text = value
            UpdateHint()
        End Set
    End Property

    Private Sub UpdateHint()
        If Text = "" AndAlso Not String.IsNullOrEmpty(Hint) Then
            Background = HintBrush
        Else
            SetResourceReference(BackgroundProperty, "ColorBrushHalfWhite")
        End If
    End Sub

    Private _CanBeNull As Boolean = True
    Public Property CanBeNull As Boolean
        Get
            Return _CanBeNull
        End Get
        Set(value As Boolean)
            _CanBeNull = value
            UpdateValidate()
        End Set
    End Property

    Private _InputType As InputTypes = InputTypes.Text
    Public Property InputType As InputTypes
        Get
            Return _InputType
        End Get
        Set(value As InputTypes)
            _InputType = value
            If value = InputTypes.Code Then
                FontFamily = New FontFamily("Consolas")
            Else
                ClearValue(FontFamilyProperty)
            End If
            UpdateValidate()
        End Set
    End Property

    ''' <summary>Characters the text may not contain.</summary>
    Private _LimitText As String = ""
    Public Property LimitText As String
        Get
            Return _LimitText
        End Get
        Set(value As String)
            _LimitText = If(value, "")
            UpdateValidate()
        End Set
    End Property

    Private _ValidateRules As New ObjectModel.Collection(Of Validate)
    <TypeConverter(GetType(ValidateRulesConverter))>
    Public Property ValidateRules As ObjectModel.Collection(Of Validate)
        Get
            Return _ValidateRules
        End Get
        Set(value As ObjectModel.Collection(Of Validate))
            _ValidateRules = If(value, New ObjectModel.Collection(Of Validate))
            UpdateValidate()
        End Set
    End Property

    ''' <summary>"" when the text passes every rule, else the reason of the first broken rule.</summary>
    Public ReadOnly Property ValidateResult As String = ""

    Private Sub UpdateValidate()
        Dim Value = If(Text, "")
        Dim Result = ""
        If Value = "" Then
            If Not CanBeNull Then Result = "输入内容不能为空！"
        ElseIf InputType = InputTypes.Number AndAlso Not Integer.TryParse(Value, Nothing) Then
            Result = "请输入一个整数！"
        ElseIf LimitText <> "" AndAlso Value.IndexOfAny(LimitText.ToCharArray()) >= 0 Then
            Result = "输入内容不能包含 " & String.Join(" ", LimitText.ToCharArray()) & "！"
        Else
            For Each Rule In ValidateRules
                Result = Rule.Validate(Value)
                If Result <> "" Then Exit For
            Next
        End If
        _ValidateResult = Result
        If Result = "" Then
            SetResourceReference(BorderBrushProperty, "ColorBrushGray4")
            ClearValue(ToolTipProperty)
        Else
            SetResourceReference(BorderBrushProperty, "ColorBrushHighlightBrushRed")
            ToolTip = Result
        End If
    End Sub

    Protected Overrides Sub OnPreviewTextInput(e As TextCompositionEventArgs)
        ' Number boxes take digits only (a minus sign too, at the start).
        If InputType = InputTypes.Number AndAlso Not e.Text.All(Function(c) Char.IsDigit(c) OrElse (c = "-"c AndAlso CaretIndex = 0)) Then e.Handled = True
        MyBase.OnPreviewTextInput(e)
    End Sub

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        UpdateHint()
        UpdateValidate()
        If ValidateResult = "" Then RaiseEvent ValidatedTextChanged(Me, e)
    End Sub
End Class
