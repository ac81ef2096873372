Imports System.Windows.Threading

Public Module ModAnimation

    ''' <summary>
    ''' Nonzero while code writes into controls; handlers check it and skip user-only reactions.
    ''' </summary>
    Public AniControlEnabled As Integer = 0

#Region "缓动"

    Public Enum AniEasePower
        Weak = 2
        Middle = 3
        Strong = 4
    End Enum

    Public MustInherit Class AniEase
        ''' <summary>Maps linear progress 0..1 to eased progress 0..1.</summary>
        Public MustOverride Function GetValue(Progress As Double) As Double
    End Class

    Public Class AniEaseLinear
        Inherits AniEase
        Public Overrides Function GetValue(Progress As Double) As Double
            Return Progress
        End Function
    End Class

    Public Class AniEaseOutFluent
        Inherits AniEase
        Private ReadOnly Power As Integer
        Public Sub New(Optional Power As AniEasePower = AniEasePower.Middle)
            Me.Power = Power
        End Sub
        Public Overrides Function GetValue(Progress As Double) As Double
            Return 1 - Math.Pow(1 - Progress, Power)
        End Function
    End Class

#End Region

#Region "动画步骤"

    ''' <summary>
    ''' One step of an animation: it waits Delay ms (counted from the start, or from the end of the
    ''' previous step when After is set), then moves a value over Time ms, or runs Code once.
    ''' </summary>
    Public Class AniData
        Public Value As Double
        Public Time As Integer
        Public Delay As Integer
        Public After As Boolean
        Public Ease As AniEase
        ''' <summary>Adds the given amount of the value change.</summary>
        Public Apply As Action(Of Double)
        Public Code As Action
        '运行状态
        Friend StartAt As Double
        Friend Done As Double
        Friend Finished As Boolean
    End Class

    Private Function AaValue(Apply As Action(Of Double), Value As Double, Time As Integer, Delay As Integer, Ease As AniEase, After As Boolean) As AniData
        Return New AniData With {.Apply = Apply, .Value = Value, .Time = Math.Max(0, Time), .Delay = Math.Max(0, Delay),
                                 .Ease = If(Ease, New AniEaseLinear), .After = After}
    End Function

    Public Function AaOpacity(Obj As UIElement, Value As Double, Optional Time As Integer = 400, Optional Delay As Integer = 0, Optional Ease As AniEase = Nothing, Optional After As Boolean = False) As AniData
        Return AaValue(Sub(d) Obj.Opacity = Math.Max(0, Math.Min(1, Obj.Opacity + d)), Value, Time, Delay, Ease, After)
    End Function

    ''' <summary>Moves the element horizontally by changing Margin.Left.</summary>
    Public Function AaX(Obj As FrameworkElement, Value As Double, Optional Time As Integer = 400, Optional Delay As Integer = 0, Optional Ease As AniEase = Nothing, Optional After As Boolean = False) As AniData
        Return AaValue(Sub(d)
                           Dim M = Obj.Margin
                           Obj.Margin = New Thickness(M.Left + d, M.Top, M.Right, M.Bottom)
                       End Sub, Value, Time, Delay, Ease, After)
    End Function

    Public Function AaGridLengthWidth(Obj As ColumnDefinition, Value As Double, Optional Time As Integer = 400, Optional Delay As Integer = 0, Optional Ease As AniEase = Nothing, Optional After As Boolean = False) As AniData
        Return AaValue(Sub(d)
                           Dim Unit = If(Obj.Width.IsAuto, GridUnitType.Star, Obj.Width.GridUnitType)
                           Obj.Width = New GridLength(Math.Max(0, Obj.Width.Value + d), Unit)
                       End Sub, Value, Time, Delay, Ease, After)
    End Function

    ''' <summary>Runs Code once after Delay ms (from the start, or from the previous step when After is set).</summary>
    Public Function AaCode(Code As Action, Optional Delay As Integer = 0, Optional After As Boolean = False) As AniData
        Return New AniData With {.Code = Code, .Delay = Math.Max(0, Delay), .After = After}
    End Function

#End Region

#Region "运行"

    Private Class AniGroup
        Public Name As String
        Public Steps As AniData()
        Public Started As Date
    End Class

    Private ReadOnly AniGroups As New Dictionary(Of String, AniGroup)
    Private AniTimer As DispatcherTimer

    ''' <summary>Starts a named animation; a running one of the same name is replaced.</summary>
    Public Sub AniStart(Steps As IEnumerable(Of AniData), Optional Name As String = "")
        If String.IsNullOrEmpty(Name) Then Name = Guid.NewGuid().ToString("N")
        Dim Group As New AniGroup With {.Name = Name, .Steps = Steps.Where(Function(s) s IsNot Nothing).ToArray(), .Started = Date.Now}
        '计算各步骤开始时间
        Dim PreviousEnd As Double = 0
        For Each [Step] In Group.Steps
            [Step].StartAt = If([Step].After, PreviousEnd, 0) + [Step].Delay
            [Step].Done = 0
            [Step].Finished = False
            PreviousEnd = [Step].StartAt + [Step].Time
        Next
        AniGroups(Name) = Group
        '立即执行到期的步骤（例如延迟为 0 的代码）
        RunGroup(Group)
        If Group.Steps.All(Function(s) s.Finished) Then
            AniGroups.Remove(Name)
            Return
        End If
        If AniTimer Is Nothing Then
            AniTimer = New DispatcherTimer(DispatcherPriority.Render) With {.Interval = TimeSpan.FromMilliseconds(15)}
            AddHandler AniTimer.Tick, AddressOf AniTick
        End If
        If Not AniTimer.IsEnabled Then AniTimer.Start()
    End Sub

    Public Sub AniStop(Name As String)
        AniGroups.Remove(Name)
    End Sub

    Public Function AniIsRun(Name As String) As Boolean
        Return AniGroups.ContainsKey(Name)
    End Function

    Private Sub AniTick(sender As Object, e As EventArgs)
        For Each Group In AniGroups.Values.ToList()
            ' A step may stop or replace its own group, so only groups still registered run.
            If Not AniGroups.ContainsKey(Group.Name) OrElse AniGroups(Group.Name) IsNot Group Then Continue For
            RunGroup(Group)
            If Group.Steps.All(Function(s) s.Finished) AndAlso AniGroups.ContainsKey(Group.Name) AndAlso AniGroups(Group.Name) Is Group Then
                AniGroups.Remove(Group.Name)
            End If
        Next
        If AniGroups.Count = 0 Then AniTimer.Stop()
    End Sub

    Private Sub RunGroup(Group As AniGroup)
        Dim Elapsed = (Date.Now - Group.Started).TotalMilliseconds
        For Each [Step] In Group.Steps
            If [Step].Finished OrElse Elapsed < [Step].StartAt Then Continue For
            Try
                If [Step].Code IsNot Nothing Then
                    [Step].Finished = True
                    [Step].Code()
                Else
                    Dim Progress = If([Step].Time = 0, 1, Math.Min(1, (Elapsed - [Step].StartAt) / [Step].Time))
                    Dim Target = If(Progress >= 1, 1, [Step].Ease.GetValue(Progress))
                    ' Only the change since the last frame is applied, so parallel changes add up.
                    [Step].Apply((Target - [Step].Done) * [Step].Value)
                    [Step].Done = Target
                    If Progress >= 1 Then [Step].Finished = True
                End If
            Catch ex As Exception
                [Step].Finished = True
                MeloongCore.Logger.Warn(ex, "动画执行失败：" & Group.Name, MeloongCore.LogBehavior.ToastIfDebug)
            End Try
        Next
    End Sub

#End Region

End Module
