' Stand-in for the MeloongCore library (MeloongCore.Logger, LogLevel, LogBehavior), written for this project.
' Plain .NET only: no WPF, no Windows-only API, so modules that log also run on Linux.
Imports MeloongCore.Extensions

Namespace MeloongCore

    Public Enum LogLevel
        Trace
        Info
        Warn
        [Error]
    End Enum

    ''' <summary>What the program should show the user besides writing the log line.</summary>
    <Flags>
    Public Enum LogBehavior
        None = 0
        Toast = 1
        ToastIfDebug = 2
        Alert = 4
        AlertThenFeedback = 8
        FeedbackIfDebug = 16
    End Enum

    ''' <summary>
    ''' Writes log lines to Paths.Base\logs\Log1.txt (this run); the files of older runs are shifted to Log2 .. Log5
    ''' on the first write of a run. Any behavior other than None raises UserNotice for the program to show.
    ''' </summary>
    Public NotInheritable Class Logger

        Private Sub New()
        End Sub

        Public Shared Event UserNotice(Message As String, Level As LogLevel, Behavior As LogBehavior, Ex As Exception)

        Private Const FileCount As Integer = 5
        Private Shared ReadOnly WriteLock As New Object
        Private Shared Rotated As Boolean = False

        Public Shared Sub Log(Text As String, Optional Level As LogLevel = LogLevel.Info, Optional Behavior As LogBehavior = LogBehavior.None)
            Write(Nothing, Text, Level, Behavior)
        End Sub
        Public Shared Sub Log(Ex As Exception, Text As String, Optional Level As LogLevel = LogLevel.Error, Optional Behavior As LogBehavior = LogBehavior.None)
            Write(Ex, Text, Level, Behavior)
        End Sub

        Public Shared Sub Info(Text As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write(Nothing, Text, LogLevel.Info, Behavior)
        End Sub

        Public Shared Sub Warn(Text As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write(Nothing, Text, LogLevel.Warn, Behavior)
        End Sub
        Public Shared Sub Warn(Ex As Exception, Text As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write(Ex, Text, LogLevel.Warn, Behavior)
        End Sub

        Public Shared Sub [Error](Ex As Exception, Text As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write(Ex, Text, LogLevel.Error, Behavior)
        End Sub

        ''' <summary>Folder of the log files; ModDiagnose reads Paths.Base &amp; "logs\" &amp; "LogN.txt".</summary>
        Private Shared ReadOnly Property LogFolder As String
            Get
                Return Paths.Base & "logs\"
            End Get
        End Property

        Private Shared Sub Write(Ex As Exception, Text As String, Level As LogLevel, Behavior As LogBehavior)
            Dim Line As String = $"[{Date.Now:yyyy-MM-dd HH:mm:ss.fff}] [{Level}] {Text}"
            If Ex IsNot Nothing Then Line &= Environment.NewLine & Ex.GetDisplay(True)
            SyncLock WriteLock
                Try
                    Dim Current = LogFolder & "Log1.txt"
                    Directory.CreateDirectory(Path.GetDirectoryName(Current))
                    If Not Rotated Then
                        Rotated = True
                        For i = FileCount - 1 To 1 Step -1
                            Dim Older = LogFolder & $"Log{i}.txt"
                            If File.Exists(Older) Then File.Move(Older, LogFolder & $"Log{i + 1}.txt", True)
                        Next
                    End If
                    ' Opened and closed per line, so the files can be read (diagnostics export) while the program runs.
                    File.AppendAllText(Current, Line & Environment.NewLine, New UTF8Encoding(False))
                Catch IoEx As Exception
                    ' A log that cannot be written must not break the caller.
                    Debug.WriteLine($"日志写入失败：{IoEx.Message}")
                End Try
            End SyncLock
            Debug.WriteLine(Line)
            If Behavior <> LogBehavior.None Then RaiseEvent UserNotice(Text, Level, Behavior, Ex)
        End Sub

    End Class

End Namespace
