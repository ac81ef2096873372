Imports MeloongCore

''' <summary>
''' Base of the right-pane pages. FormMain and the left pages call PageOnEnter when a page is shown,
''' PageOnExit when it starts to leave and PageOnForceExit when it is taken out of the pane.
''' </summary>
Public Class MyPageRight
    Inherits Grid

    ''' <summary>Set on the root element in XAML (Grid has no IsTabStop of its own).</summary>
    Public Property IsTabStop As Boolean
        Get
            Return KeyboardNavigation.GetIsTabStop(Me)
        End Get
        Set(value As Boolean)
            KeyboardNavigation.SetIsTabStop(Me, value)
        End Set
    End Property

    Public Overridable Sub PageOnEnter()
        Opacity = 1
        IsHitTestVisible = True
    End Sub
    Public Overridable Sub PageOnExit()
        ' The page stays visible while the switch runs but takes no more input.
        IsHitTestVisible = False
    End Sub
    Public Overridable Sub PageOnForceExit()
        IsHitTestVisible = False
        Opacity = 0
    End Sub

    ''' <summary>
    ''' Runs a loader for the page: PanLoad (holding the MyLoading) shows while it runs or has failed,
    ''' PanContent shows once it finished, and FinishedInvoke fills the content. PanAlways stays shown.
    ''' Clicking the loading control after a failure starts the loader again.
    ''' </summary>
    Public Sub PageLoaderInit(LoadingControl As MyLoading, PanLoad As FrameworkElement, PanContent As FrameworkElement,
                              PanAlways As FrameworkElement, Loader As LoaderBase, FinishedInvoke As Action)
        Dim Apply =
            Sub(State As LoadState)
                If PanAlways IsNot Nothing Then PanAlways.Visibility = Visibility.Visible
                Select Case State
                    Case LoadState.Finished
                        PanLoad.Visibility = Visibility.Collapsed
                        PanContent.Visibility = Visibility.Visible
                        Try
                            FinishedInvoke?.Invoke()
                        Catch ex As Exception
                            Logger.Error(ex, "加载页面内容失败", LogBehavior.Toast)
                        End Try
                    Case LoadState.Failed
                        PanLoad.Visibility = Visibility.Visible
                        PanContent.Visibility = Visibility.Collapsed
                        LoadingControl.IsError = True
                        LoadingControl.Text = "加载失败：" & If(Loader.Error?.Message, "未知错误") & vbCrLf & "点击重试"
                    Case Else
                        PanLoad.Visibility = Visibility.Visible
                        PanContent.Visibility = Visibility.Collapsed
                        LoadingControl.IsError = False
                        LoadingControl.Text = "加载中……"
                End Select
            End Sub
        AddHandler Loader.OnStateChangedUi, Sub(Sender As LoaderBase, NewState As LoadState, OldState As LoadState) Apply(NewState)
        AddHandler LoadingControl.MouseLeftButtonUp,
            Sub()
                If Loader.State = LoadState.Failed Then Loader.Start(Nothing, True)
            End Sub
        If Loader.State <> LoadState.Finished AndAlso Loader.State <> LoadState.Loading Then Loader.Start(Nothing, False)
        Apply(Loader.State)
    End Sub
End Class
