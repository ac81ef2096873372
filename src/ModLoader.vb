Imports System.Runtime.ExceptionServices
Imports MeloongCore

''' <summary>
''' 加载器：在后台线程运行一项任务，并报告状态与进度。
''' LoaderTask 运行一个方法，LoaderCombo 依次运行一组加载器，LoaderDownload（ModNet）下载文件。
''' </summary>
Public Module ModLoader

#Region "LoaderBase"

    ''' <summary>
    ''' Start, Execute, Cancel and MarkWaiting change CurrentState only under RunLock, and they
    ''' raise the change notification after releasing it. A run goes from Start to Execute on a new
    ''' thread.
    ''' </summary>
    Public MustInherit Class LoaderBase

        Public Property Name As String
        ''' <summary>是否在任务列表中显示。</summary>
        Public Property Show As Boolean = True
        ''' <summary>在 LoaderCombo 中，为 True 时后续加载器要等它结束才开始；为 False 时后续加载器与它同时运行。</summary>
        Public Property Block As Boolean = True
        ''' <summary>在 LoaderCombo 中，它的进度占总进度的权重。</summary>
        Public Property ProgressWeight As Double = 1
        ''' <summary>进度，0 到 1。</summary>
        Public Property Progress As Double
        Public Property ProgressIndeterminate As Boolean
        Public Property ProgressDetail As String = ""
        ''' <summary>失败时的异常。</summary>
        Public Property [Error] As Exception
        ''' <summary>已完成的结果在多少毫秒内有效：以相同输入再次 Start 时，在此之内不重新运行。负数为一直有效。</summary>
        Public Property ReloadTimeout As Integer = -1
        ''' <summary>最近一次运行所在的线程。</summary>
        Public LastRunningThread As Thread = Nothing

        ''' <summary>状态改变时在界面线程触发（界面未启动时在当前线程）。</summary>
        Public Event OnStateChangedUi(Loader As LoaderBase, NewState As LoadState, OldState As LoadState)

        Protected Priority As ThreadPriority = ThreadPriority.Normal
        Private ReadOnly RunLock As New Object
        Private CurrentState As LoadState = LoadState.Waiting
        ''' <summary>
        ''' Each Start increments this. A run compares the number it captured with the current one,
        ''' so a superseded run that ends late cannot overwrite the newer run's state.
        ''' </summary>
        Private RunVersion As Integer = 0
        ''' <summary>
        ''' Every Start cancels the old source and replaces it, so each run sees its own token and a
        ''' restart cancels only the previous run.
        ''' </summary>
        Private Cancellation As New CancellationTokenSource
        ''' <summary>
        ''' Compared with the static Equals: two Nothing inputs are equal, and reference types
        ''' without an Equals override compare by reference.
        ''' </summary>
        Private LastInput As Object = Nothing
        Private FinishTime As Date

        Public ReadOnly Property State As LoadState
            Get
                Return CurrentState
            End Get
        End Property

        ''' <summary>在后台线程运行加载内容，抛出异常即为失败（取消异常为取消）。</summary>
        Protected MustOverride Sub Run(Input As Object, Token As CancellationToken)

        ''' <summary>把 Start 收到的输入转换为本加载器的输入。</summary>
        Protected Overridable Function PrepareInput(Input As Object) As Object
            Return Input
        End Function

        ''' <summary>取得运行结果，用于 LoaderCombo 把它交给下一个加载器；没有结果时返回 False。</summary>
        Friend Overridable Function TryGetOutput(ByRef Output As Object) As Boolean
            Return False
        End Function

        ''' <summary>状态改变后、触发 OnStateChangedUi 之前调用，在改变状态的线程上。</summary>
        Protected Overridable Sub OnStateChangedCore()
        End Sub

        ''' <summary>取消时调用（已改为 Canceled 之后）。</summary>
        Protected Overridable Sub OnCanceled()
        End Sub

        ''' <summary>
        ''' 开始运行。正在运行且输入相同、或已完成且输入相同（并在 ReloadTimeout 之内）时不做任何事；
        ''' 否则（或 IsForceRestart 为 True 时）取消正在进行的运行并重新开始。
        ''' </summary>
        Public Sub Start(Optional Input As Object = Nothing, Optional IsForceRestart As Boolean = False)
            Dim NewThread As Thread
            Dim OldState As LoadState
            SyncLock RunLock
                ' PrepareInput runs under the lock, so an override such as LoaderTask's stores the
                ' converted input before the comparison uses it.
                Input = PrepareInput(Input)
                ' Example with ReloadTimeout 5000 and the same input: a run that finished 3 s ago
                ' is kept, and one that finished 6 s ago runs again. Failed or Canceled runs
                ' always restart.
                If Not IsForceRestart AndAlso Equals(Input, LastInput) Then
                    If CurrentState = LoadState.Loading Then Return
                    If CurrentState = LoadState.Finished AndAlso
                       (ReloadTimeout < 0 OrElse (Date.Now - FinishTime).TotalMilliseconds < ReloadTimeout) Then Return
                End If
                ' Cancelling the old token tells a still-running Run to stop, and its Execute then
                ' finds RunVersion changed and leaves the state alone.
                Cancellation.Cancel()
                Cancellation = New CancellationTokenSource
                RunVersion += 1
                Dim Version = RunVersion
                Dim Token = Cancellation.Token
                LastInput = Input
                [Error] = Nothing
                Progress = 0
                ProgressIndeterminate = False
                ProgressDetail = ""
                OldState = CurrentState
                CurrentState = LoadState.Loading
                ' The thread is created under the lock but started only after the Loading
                ' notification, so that notification goes out before the run can report its end.
                NewThread = New Thread(Sub() Execute(Version, Token, Input)) With {.Name = "Loader " & Name, .IsBackground = True, .Priority = Priority}
                LastRunningThread = NewThread
            End SyncLock
            RaiseStateChanged(LoadState.Loading, OldState)
            NewThread.Start()
        End Sub

        Private Sub Execute(Version As Integer, Token As CancellationToken, Input As Object)
            Dim Failure As Exception = Nothing
            Try
                ' Any exception from Run is kept and turned into a state below, so it never
                ' escapes the loader's thread.
                Run(Input, Token)
            Catch ex As Exception
                Failure = ex
            End Try
            Dim NewState As LoadState
            SyncLock RunLock
                ' A cancelled or restarted run leaves the state to whoever changed it.
                If Version <> RunVersion OrElse CurrentState <> LoadState.Loading Then Return
                ' Cancellation wins: once the token is cancelled, the run counts as Canceled even
                ' if Run returned normally or threw another exception.
                If Token.IsCancellationRequested OrElse TypeOf Failure Is OperationCanceledException Then
                    NewState = LoadState.Canceled
                ElseIf Failure IsNot Nothing Then
                    [Error] = Failure
                    NewState = LoadState.Failed
                Else
                    Progress = 1
                    FinishTime = Date.Now
                    NewState = LoadState.Finished
                End If
                CurrentState = NewState
            End SyncLock
            ' Logging and the notification run outside the lock, so handlers can call back into
            ' the loader.
            If NewState = LoadState.Failed Then Logger.Warn(Failure, $"[Loader] {Name} 失败", LogBehavior.None)
            RaiseStateChanged(NewState, LoadState.Loading)
        End Sub

        ''' <summary>取消正在进行或排队中的运行。</summary>
        Public Sub Cancel()
            Dim OldState As LoadState
            SyncLock RunLock
                If CurrentState <> LoadState.Loading AndAlso CurrentState <> LoadState.Waiting Then Return
                Cancellation.Cancel()
                OldState = CurrentState
                ' The state changes at once without waiting for the thread, and Execute later sees
                ' a state other than Loading and returns without touching it.
                CurrentState = LoadState.Canceled
            End SyncLock
            ' This is called outside the lock; LoaderCombo uses it to cancel its children, which
            ' take their own locks.
            OnCanceled()
            RaiseStateChanged(LoadState.Canceled, OldState)
        End Sub

        ''' <summary>把已结束的加载器标为排队中（LoaderCombo 开始时对其子加载器调用）。</summary>
        Friend Sub MarkWaiting()
            Dim OldState As LoadState
            SyncLock RunLock
                ' Only loaders that have ended are reset, so a child that is running or already
                ' queued keeps its state.
                If CurrentState = LoadState.Loading OrElse CurrentState = LoadState.Waiting Then Return
                OldState = CurrentState
                CurrentState = LoadState.Waiting
                Progress = 0
            End SyncLock
            RaiseStateChanged(LoadState.Waiting, OldState)
        End Sub

        ''' <summary>当前运行的取消令牌：Cancel 或重新开始时被取消。</summary>
        Public Function CreateCancellationToken() As CancellationToken
            SyncLock RunLock
                Return Cancellation.Token
            End SyncLock
        End Function

        Private Sub RaiseStateChanged(NewState As LoadState, OldState As LoadState)
            If NewState = OldState Then Return
            Try
                ' The subclass hook runs synchronously on the thread that changed the state, and
                ' its exceptions are logged so the event below is still raised.
                OnStateChangedCore()
            Catch ex As Exception
                Logger.Error(ex, $"[Loader] {Name} 的状态处理出错", LogBehavior.AlertThenFeedback)
            End Try
            ' The event is queued to the UI thread without waiting, so a call from another thread
            ' returns before the handlers run.
            RunInUi(Sub() RaiseEvent OnStateChangedUi(Me, NewState, OldState))
        End Sub

        ''' <summary>
        ''' 等待加载器结束。尚未开始，或给出了 Input 且它已失败或取消，或 IsForceRestart 为 True 时，先开始运行。
        ''' 运行期间把进度同步到 ProgressTarget。失败时抛出其异常，取消时抛出 OperationCanceledException；
        ''' 超过 Timeout 时抛出 TimeoutException，Token 被取消时抛出 OperationCanceledException。
        ''' </summary>
        Public Sub WaitForExit(Optional Input As Object = Nothing, Optional ProgressTarget As LoaderBase = Nothing, Optional IsForceRestart As Boolean = False,
                               Optional Timeout As TimeSpan? = Nothing, Optional Token As CancellationToken? = Nothing)
            ' Example: a Failed loader waited on without Input is not restarted; the loop is
            ' skipped and its Error is thrown at once.
            If IsForceRestart OrElse CurrentState = LoadState.Waiting OrElse
               (Input IsNot Nothing AndAlso (CurrentState = LoadState.Failed OrElse CurrentState = LoadState.Canceled)) Then
                Start(Input, IsForceRestart)
            End If
            Dim Deadline = If(Timeout.HasValue, Date.Now + Timeout.Value, Date.MaxValue)
            ' Polls every 50 ms. Waiting is included because a LoaderCombo child stays in Waiting
            ' until its combo starts it.
            Do While CurrentState = LoadState.Loading OrElse CurrentState = LoadState.Waiting
                If Token.HasValue Then Token.Value.ThrowIfCancellationRequested()
                If Date.Now > Deadline Then Throw New TimeoutException($"等待 {Name} 超时")
                If ProgressTarget IsNot Nothing Then ProgressTarget.Progress = Progress
                Thread.Sleep(50)
            Loop
            ' ExceptionDispatchInfo rethrows the stored exception with its original stack trace.
            If CurrentState = LoadState.Failed Then ExceptionDispatchInfo.Capture(If([Error], New Exception($"{Name} 失败"))).Throw()
            If CurrentState = LoadState.Canceled Then Throw New OperationCanceledException($"{Name} 已取消")
        End Sub

    End Class

#End Region

#Region "LoaderTask"

    ''' <summary>在后台线程运行 Load 方法的加载器。Load 读取 Input、写入 Output，抛出异常即为失败。</summary>
    Public Class LoaderTask(Of TIn, TOut)
        Inherits LoaderBase

        ''' <summary>
        ''' PrepareInput sets this on each Start, from InputProvider or from the Start argument.
        ''' </summary>
        Public Input As TIn
        ''' <summary>
        ''' Reset to Nothing at the start of each run, so a run that never sets it yields Nothing.
        ''' </summary>
        Public Output As TOut
        ''' <summary>状态改变时调用，在改变状态的线程上。</summary>
        Public OnStateChanged As Action(Of LoaderTask(Of TIn, TOut))
        Private ReadOnly Load As Action(Of LoaderTask(Of TIn, TOut))
        Private ReadOnly InputProvider As Func(Of TIn)

        ''' <summary>InputProvider 不为 Nothing 时，每次开始都用它的结果作为输入，而不用 Start 给出的输入。</summary>
        Public Sub New(Name As String, Load As Action(Of LoaderTask(Of TIn, TOut)), Optional InputProvider As Func(Of TIn) = Nothing,
                       Optional Priority As ThreadPriority = ThreadPriority.Normal)
            Me.Name = Name
            Me.Load = Load
            Me.InputProvider = InputProvider
            Me.Priority = Priority
        End Sub

        Protected Overrides Function PrepareInput(Input As Object) As Object
            If InputProvider IsNot Nothing Then
                ' The provider's result replaces the Start argument, and because it is returned,
                ' Start also compares it with the last input.
                Me.Input = InputProvider()
            ElseIf TypeOf Input Is TIn Then
                Me.Input = DirectCast(Input, TIn)
            Else
                Me.Input = Nothing
            End If
            Return Me.Input
        End Function

        Protected Overrides Sub Run(Input As Object, Token As CancellationToken)
            Output = Nothing
            ' Load receives the loader itself and reads Input from it. The token is not passed,
            ' but Load can get it through CreateCancellationToken.
            Load(Me)
        End Sub

        Friend Overrides Function TryGetOutput(ByRef Output As Object) As Boolean
            Output = Me.Output
            ' This always reports an output, even Nothing, so the next loader in a LoaderCombo
            ' receives this Output instead of the combo's own input.
            Return True
        End Function

        Protected Overrides Sub OnStateChangedCore()
            OnStateChanged?.Invoke(Me)
        End Sub

    End Class

#End Region

#Region "LoaderCombo"

    ''' <summary>
    ''' 依次运行一组加载器。第一个收到自己的输入，之后每个收到前一个（Block 的）加载器的输出，没有输出时收到自己的输入。
    ''' 任何一个失败或取消，整体即失败或取消，并取消仍在运行的其他加载器。进度按 ProgressWeight 加权。
    ''' </summary>
    Public Class LoaderCombo(Of TIn)
        Inherits LoaderBase

        Public ReadOnly Loaders As List(Of LoaderBase)

        Public Sub New(Name As String, Loaders As IEnumerable(Of LoaderBase))
            Me.Name = Name
            Me.Loaders = Loaders.ToList()
        End Sub

        Protected Overrides Function PrepareInput(Input As Object) As Object
            Return If(TypeOf Input Is TIn, Input, Nothing)
        End Function

        Protected Overrides Sub Run(Input As Object, Token As CancellationToken)
            For Each Child In Loaders
                ' Children that have ended go back to Waiting; running children keep their state
                ' until the forced Start below restarts them.
                Child.MarkWaiting()
            Next
            Try
                Dim NextInput = Input
                Dim Started As New List(Of LoaderBase)
                For Each Child In Loaders
                    Token.ThrowIfCancellationRequested()
                    ' IsForceRestart makes each child run again, even if its last run with the
                    ' same input finished within ReloadTimeout.
                    Child.Start(NextInput, True)
                    Started.Add(Child)
                    ' A non-blocking child is not waited for, and the next child starts at once
                    ' with the same NextInput. Example: with A blocking, B not and C blocking, B
                    ' and C start together on A's output.
                    If Not Child.Block Then Continue For
                    WaitChild(Child, Token)
                    Dim Output As Object = Nothing
                    ' With no output, the next child gets the combo's own input, not an earlier
                    ' child's output.
                    NextInput = If(Child.TryGetOutput(Output), Output, Input)
                Next
                ' Every started child is waited on again, so non-blocking ones finish too;
                ' children already waited on return or throw at once.
                For Each Child In Started
                    WaitChild(Child, Token)
                Next
            Catch
                ' On failure or cancellation, still-running children are cancelled before the
                ' rethrow, and Execute then marks the combo Failed or Canceled.
                For Each Child In Loaders
                    If Child.State = LoadState.Loading Then Child.Cancel()
                Next
                Throw
            End Try
        End Sub

        Private Sub WaitChild(Child As LoaderBase, Token As CancellationToken)
            Do
                Token.ThrowIfCancellationRequested()
                UpdateProgress(Child)
                If Child.State <> LoadState.Loading AndAlso Child.State <> LoadState.Waiting Then Exit Do
                Thread.Sleep(50)
            Loop
            ' A Canceled or Failed child becomes an exception here, which the Catch in Run
            ' handles.
            Select Case Child.State
                Case LoadState.Canceled
                    Throw New OperationCanceledException($"{Child.Name} 已取消")
                Case LoadState.Failed
                    ExceptionDispatchInfo.Capture(If(Child.Error, New Exception($"{Child.Name} 失败"))).Throw()
            End Select
        End Sub

        Private Sub UpdateProgress(Current As LoaderBase)
            ' Finished children count fully, loading ones by their clamped Progress, and the rest
            ' as 0. Example: with weights 1 and 3, the first finished and the second at 0.5,
            ' Progress is (1 + 1.5) / 4 = 0.625.
            Dim Total = Loaders.Sum(Function(l) l.ProgressWeight)
            ' A total weight of zero or less leaves Progress unchanged instead of dividing by it.
            If Total <= 0 Then Return
            Dim Done = Loaders.Sum(Function(l)
                                       Select Case l.State
                                           Case LoadState.Finished : Return l.ProgressWeight
                                           Case LoadState.Loading : Return l.ProgressWeight * Math.Min(1, Math.Max(0, l.Progress))
                                           Case Else : Return 0.0
                                       End Select
                                   End Function)
            Progress = Done / Total
            ProgressIndeterminate = Current.ProgressIndeterminate
            ProgressDetail = If(String.IsNullOrEmpty(Current.ProgressDetail), Current.Name, Current.ProgressDetail)
        End Sub

        Protected Overrides Sub OnCanceled()
            For Each Child In Loaders
                Child.Cancel()
            Next
        End Sub

    End Class

#End Region

#Region "任务列表"

    ''' <summary>任务列表（下载页列出）中的加载器。读写时锁定它本身。</summary>
    Public ReadOnly LoaderTaskbar As New List(Of LoaderBase)

    ''' <summary>
    ''' 把已开始的加载器加入任务列表（尚未开始的会先开始）。同名的已结束加载器被它替换；
    ''' 它完成或取消后离开列表，失败的留在列表中以便查看原因与重试。
    ''' </summary>
    Public Sub LoaderTaskbarAdd(Loader As LoaderBase)
        If Loader.State = LoadState.Waiting Then Loader.Start()
        Dim IsNew As Boolean
        SyncLock LoaderTaskbar
            ' An ended entry with the same name is dropped, so retrying a failed task leaves no
            ' old entry; running entries of the same name stay.
            LoaderTaskbar.RemoveAll(Function(l) l IsNot Loader AndAlso l.Name = Loader.Name AndAlso
                                                l.State <> LoadState.Loading AndAlso l.State <> LoadState.Waiting)
            IsNew = Not LoaderTaskbar.Contains(Loader)
            If IsNew Then LoaderTaskbar.Add(Loader)
        End SyncLock
        ' Only a newly added loader gets the handler, so it is attached at most once per stay in
        ' the list.
        If Not IsNew Then Return
        AddHandler Loader.OnStateChangedUi, AddressOf LoaderTaskbarStateChanged
        ' It may have ended before the handler was attached.
        LoaderTaskbarStateChanged(Loader, Loader.State, LoadState.Loading)
    End Sub

    Private Sub LoaderTaskbarStateChanged(Loader As LoaderBase, NewState As LoadState, OldState As LoadState)
        ' LoaderTaskbarAdd passes Loading as the old state, so a loader that already ended is
        ' removed at once.
        If NewState <> LoadState.Finished AndAlso NewState <> LoadState.Canceled Then Return
        SyncLock LoaderTaskbar
            LoaderTaskbar.Remove(Loader)
        End SyncLock
        ' Detaching means a later restart of this loader does not touch the list until it is added
        ' again.
        RemoveHandler Loader.OnStateChangedUi, AddressOf LoaderTaskbarStateChanged
    End Sub

#End Region

#Region "可重做的后台任务"

    ''' <summary>
    ''' 在后台线程运行一项可重复请求的任务：运行期间再次 Start 时，当前运行结束后再运行一次。全部运行结束后触发 Stopped。
    ''' </summary>
    Public Class RedoableWorker

        Public ReadOnly Name As String
        Private ReadOnly Work As Action(Of CancellationToken?, ProgressProvider)
        Private ReadOnly StateLock As New Object
        ''' <summary>
        ''' IsRunning, RedoRequested, NextToken and NextProgress are written only under StateLock.
        ''' </summary>
        Private IsRunning As Boolean = False
        Private RedoRequested As Boolean = False
        Private NextToken As CancellationToken? = Nothing
        Private NextProgress As ProgressProvider = Nothing

        Public Event Stopped()

        Public Sub New(Work As Action(Of CancellationToken?, ProgressProvider), Name As String)
            Me.Work = Work
            Me.Name = Name
        End Sub

        Public ReadOnly Property Running As Boolean
            Get
                Return IsRunning
            End Get
        End Property

        ''' <summary>开始运行；正在运行时排队再运行一次。没有给出 Token 时使用不会被取消的令牌。</summary>
        Public Sub Start(Optional Token As CancellationToken? = Nothing, Optional Progress As ProgressProvider = Nothing)
            SyncLock StateLock
                NextToken = Token
                NextProgress = Progress
                ' Example: three Starts during one run cause a single extra run, which uses the
                ' third call's token and progress.
                If IsRunning Then
                    RedoRequested = True
                    Return
                End If
                IsRunning = True
            End SyncLock
            RunInNewThread(AddressOf RunLoop, Name)
        End Sub

        Private Sub RunLoop()
            Try
                Do
                    Dim Token As CancellationToken?
                    Dim Progress As ProgressProvider
                    SyncLock StateLock
                        ' The flag is cleared before Work runs, so a Start that arrives during
                        ' Work asks for one more pass.
                        RedoRequested = False
                        Token = If(NextToken, CancellationToken.None)
                        Progress = If(NextProgress, New ProgressProvider)
                    End SyncLock
                    Try
                        ' Exceptions from Work are logged and do not end the loop, so a pending
                        ' redo still runs.
                        Work(Token, Progress)
                    Catch ex As OperationCanceledException
                        Logger.Info($"[Worker] {Name} 已取消")
                    Catch ex As Exception
                        Logger.Error(ex, $"{Name} 运行失败", LogBehavior.ToastIfDebug)
                    End Try
                    SyncLock StateLock
                        ' The stop decision is taken under the lock, so a concurrent Start either
                        ' sets RedoRequested in time for another pass or sees IsRunning False and
                        ' starts a new thread.
                        If Not RedoRequested Then
                            IsRunning = False
                            Exit Do
                        End If
                    End SyncLock
                Loop
            Finally
                SyncLock StateLock
                    ' Finally resets IsRunning even if the loop is left by an exception, then
                    ' raises Stopped on the worker thread.
                    IsRunning = False
                End SyncLock
                RaiseEvent Stopped()
            End Try
        End Sub

    End Class

    ''' <summary>一项后台任务的进度。</summary>
    Public Class ProgressProvider

        ''' <summary>结束一个阶段时，其中尚未结束的子步骤如何处理：记为完成，或记为跳过。</summary>
        Public Enum ChildrenAction
            Finished
            Skiped
        End Enum

        ''' <summary>进度，0 到 1。</summary>
        Public Property Value As Double
        Public Property IsIndeterminate As Boolean
        ''' <summary>任务已结束（完成或跳过）。</summary>
        Public Property IsDone As Boolean
        ''' <summary>任务已结束，且其余步骤被跳过。</summary>
        Public Property IsSkipped As Boolean

        ''' <summary>设置进度；Children 说明进度前进时，已越过的步骤记为完成还是跳过。</summary>
        Public Sub [Set](Value As Double, IsIndeterminate As Boolean, Children As ChildrenAction)
            Me.Value = Math.Min(1, Math.Max(0, Value))
            Me.IsIndeterminate = IsIndeterminate
            ' This class only ever sets IsSkipped to True and never clears it.
            If Children = ChildrenAction.Skiped Then IsSkipped = True
        End Sub

        ''' <summary>跳过剩余步骤，结束任务。</summary>
        Public Sub Skip(Children As ChildrenAction)
            [Set](1, False, Children)
            IsSkipped = True
            IsDone = True
        End Sub

        ''' <summary>完成任务。</summary>
        Public Sub Finish(Children As ChildrenAction)
            [Set](1, False, Children)
            IsDone = True
        End Sub

    End Class

#End Region

End Module
