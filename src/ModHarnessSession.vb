' Keeps dsh instances started by the launcher recoverable across launcher restarts.
' StartPersistentHarnessProcess starts the process suspended, with stdout and stderr bound to
' per-token log files, and writes its PID, start time and image path to a DPAPI-encrypted .session
' file before resuming it. On a later launch, EnsureHarnessSessionsRestored reads each record
' once, re-checks its identity against the live process table and, for WSL records, against the
' Linux process environment. It then hands matching processes to watchers or to pack-service
' restoration. HarnessSessionLogReader reads the shared log files incrementally, and session file
' writes and deletes are serialized through SessionGate.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports MeloongCore.Logger
Imports Newtonsoft.Json

Public Module ModHarnessSession

#Region "实例记录"

    ''' <summary>
    ''' 单个 dsh 实例的最小恢复记录。该记录只描述可以从 Windows 进程表独立复核的身份，
    ''' 不把日志、生成文件或连接状态当作进程仍然存在的证据。
    ''' </summary>
    Public Class HarnessSessionRecord
        ''' <summary>
        ''' Only version 1 is accepted by ReadHarnessSession; a record with any other value fails to
        ''' read and is skipped on restore.
        ''' </summary>
        Public Version As Integer = 1
        ''' <summary>
        ''' The "N" format yields 32 lowercase hex digits, exactly what SessionPath's pattern
        ''' accepts, so the token doubles as the file name and as the value looked for in the Linux
        ''' environment check.
        ''' </summary>
        Public Token As String = Guid.NewGuid().ToString("N")
        ''' <summary>
        ''' Pid, StartedUtcTicks and ImagePath together form the identity compared by
        ''' IsHarnessSessionProcess, so a PID later reused by another program is not adopted.
        ''' </summary>
        Public Pid As Integer
        Public StartedUtcTicks As Long
        Public ImagePath As String
        Public Options As HarnessLaunchOptions
        Public EntryKey As String = ""
        Public WebUrl As String = ""
        Public WebFragment As String = ""
        Public WebIdentity As String = ""
        Public Ready As Boolean
        Public WantsToken As Boolean
        ''' <summary>
        ''' A value of 1 or less counts as unknown; VerifyLinuxSession then tries to fill it from a
        ''' marker line in the stdout log.
        ''' </summary>
        Public LinuxPid As Integer
        ''' <summary>
        ''' When set, restore goes through RestorePackServiceSession instead of a watcher, and the
        ''' WSL check looks for the service key instead of the instance key.
        ''' </summary>
        Public Service As DspackServiceDef
        Public Port As Integer
        ''' <summary>
        ''' Empty means no WSL distro is involved, and VerifyLinuxSession accepts the record without
        ''' a Linux check.
        ''' </summary>
        Public Distro As String = ""
        Public Profile As String = ""
        Public ServicePortsPath As String = ""

        ''' <summary>
        ''' Kept out of the JSON so it can hold the last written JSON without affecting it;
        ''' SaveHarnessSession compares against it to skip unchanged writes.
        ''' </summary>
        <JsonIgnore>
        Public LastSaved As String
    End Class

    ''' <summary>
    ''' Set in the Finally of EnsureHarnessSessionsRestored, so restoration runs at most once per
    ''' launcher run, even when it fails part way.
    ''' </summary>
    Private Restored As Boolean
    Public KeepHarnessSessionsOnExit As Boolean
    Private ReadOnly SessionGate As New Object()
    Private ReadOnly RestoreGate As New Object()
    Private ReadOnly SessionRoot As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DSHL", "Sessions")

    Public Function HarnessSessionDirectory() As String
        Return SessionRoot
    End Function

    ''' <summary>
    ''' Validating the token before Path.Combine keeps every session file inside the session
    ''' directory; a null token is treated as empty and also throws.
    ''' </summary>
    Private Function SessionPath(Token As String, Extension As String) As String
        If Not Regex.IsMatch(If(Token, ""), "\A[0-9a-f]{32}\z") Then Throw New InvalidDataException("无效的实例记录标识")
        Return IO.Path.Combine(HarnessSessionDirectory(), Token & Extension)
    End Function

    Public Function HarnessSessionLogPath(Record As HarnessSessionRecord,
                                          Optional Errors As Boolean = False) As String
        Return SessionPath(Record.Token, If(Errors, ".stderr.log", ".log"))
    End Function

    Public Sub SaveHarnessSession(Record As HarnessSessionRecord)
        SyncLock SessionGate
            Dim Json = JsonConvert.SerializeObject(Record)
            ' Identical JSON means nothing changed since the last successful save, so repeated
            ' saves of an unchanged record do no I/O.
            If Json = Record.LastSaved Then Return
            Directory.CreateDirectory(HarnessSessionDirectory())
            Dim Path = SessionPath(Record.Token, ".session")
            Dim Temp = Path & ".tmp"
            ' CurrentUser scope means only the same Windows user can decrypt the record again.
            Dim Bytes = ProtectedData.Protect(
                Encoding.UTF8.GetBytes(Json), Nothing, DataProtectionScope.CurrentUser)
            Using Stream As New FileStream(Temp, FileMode.Create, FileAccess.Write, FileShare.None)
                Stream.Write(Bytes, 0, Bytes.Length)
                ' Flushing to disk before the replace means a crash leaves either the old or the
                ' new record, never a half-written one.
                Stream.Flush(True)
            End Using
            ' File.Replace needs an existing destination, so the first save of a token uses Move
            ' instead.
            If File.Exists(Path) Then
                File.Replace(Temp, Path, Nothing)
            Else
                File.Move(Temp, Path)
            End If
            ' Updated only after the file is in place, so a failed write is attempted again on the
            ' next save.
            Record.LastSaved = Json
        End SyncLock
    End Sub

    Public Function ReadHarnessSession(Path As String) As HarnessSessionRecord
        Dim Bytes = ProtectedData.Unprotect(
            File.ReadAllBytes(Path), Nothing, DataProtectionScope.CurrentUser)
        Dim Result = JsonConvert.DeserializeObject(Of HarnessSessionRecord)(Encoding.UTF8.GetString(Bytes))
        ' The token inside must equal the file name, so a renamed or copied record file is
        ' rejected.
        If Result Is Nothing OrElse Result.Version <> 1 OrElse
           Not String.Equals(IO.Path.GetFileNameWithoutExtension(Path), Result.Token, StringComparison.Ordinal) Then
            Throw New InvalidDataException("实例记录版本或标识不匹配")
        End If
        ' Re-applies the token format check to the decrypted token; the returned path is
        ' discarded.
        SessionPath(Result.Token, ".session")
        Return Result
    End Function

    Public Sub ForgetHarnessSession(Record As HarnessSessionRecord)
        If Record Is Nothing Then Return
        ' Errors are logged instead of thrown because this runs on cleanup paths, including the
        ' failure path of StartPersistentHarnessProcess.
        Try
            SyncLock SessionGate
                File.Delete(SessionPath(Record.Token, ".session"))
            End SyncLock
        Catch ex As Exception
            Warn(ex, "移除已结束的实例记录失败")
        End Try
    End Sub

#End Region

#Region "进程身份"

    ''' <summary>
    ''' Start time is compared as exact UTC ticks against the value stored at launch; any exception,
    ''' such as access being denied to the start time or handle, counts as a mismatch.
    ''' </summary>
    Public Function IsHarnessSessionProcess(Record As HarnessSessionRecord, Proc As Process) As Boolean
        Try
            Return Proc IsNot Nothing AndAlso Not Proc.HasExited AndAlso
                   Proc.Id = Record.Pid AndAlso Proc.StartTime.ToUniversalTime().Ticks = Record.StartedUtcTicks AndAlso
                   String.Equals(SessionProcessImage(Proc), Record.ImagePath, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Public Function SessionProcessImage(Proc As Process) As String
        ' The 32,768-character buffer allows long paths; Size carries the capacity in and the
        ' written length out.
        Dim Path As New StringBuilder(32768)
        Dim Size = Path.Capacity
        If Not QueryFullProcessImageName(Proc.Handle, 0, Path, Size) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        Return Path.ToString()
    End Function

    ''' <summary>
    ''' For WSL records, proves that the Linux process at LinuxPid still carries this record's token
    ''' in its environment.
    ''' </summary>
    Private Function VerifyLinuxSession(Record As HarnessSessionRecord) As Boolean
        If Record.Distro = "" Then Return True
        Dim LoadedLinuxPid = Record.LinuxPid > 1
        If Not LoadedLinuxPid Then
            Using Reader As New HarnessSessionLogReader(Record)
                ' Only one Poll is made, so only the first 64 KiB of the stdout log is searched
                ' for the marker.
                Reader.Poll(Sub(Line)
                                ' Either marker name is accepted; for example
                                ' "__DSHL_SVC_PID__=412" sets LinuxPid to 412.
                                Dim Match = Regex.Match(Line, "^__(?:DHSL_PID|DSHL_SVC_PID)__=(\d+)$")
                                If Match.Success Then Integer.TryParse(Match.Groups(1).Value, Record.LinuxPid)
                            End Sub)
            End Using
            LoadedLinuxPid = Record.LinuxPid > 1
        End If
        If Not LoadedLinuxPid Then Return False
        ' Service processes are tagged with a different variable than plain instances, so the key
        ' follows the record kind.
        Dim Key = If(Record.Service Is Nothing, "DHSL_INSTANCE_ID", "DHSL_SERVICE_ID")
        ' grep -z treats the NUL-separated entries of environ as lines and -x requires a
        ' whole-entry match, so exactly "KEY=token" must be present; a missing /proc entry or a
        ' WSL failure gives a nonzero exit and the check fails.
        Return ModWsl.RunProcessCapture("wsl.exe", $"-d {QuoteWindowsArgument(Record.Distro)} --exec bash -lc {QuoteWindowsArgument($"grep -zqx '{Key}={Record.Token}' /proc/{Record.LinuxPid}/environ 2>/dev/null")}",
                                        5000, False, True).Item1 = 0
    End Function

#End Region

#Region "恢复与退出"

    Public Sub EnsureHarnessSessionsRestored()
        SyncLock RestoreGate
            Dim RestoredCount = 0
            If Restored Then Return
            Try
                ' Returning here still runs the Finally, so a missing directory also marks
                ' restoration as done.
                If Not Directory.Exists(HarnessSessionDirectory()) Then Return
                Dim Records As New List(Of HarnessSessionRecord)
                For Each Path In Directory.GetFiles(HarnessSessionDirectory(), "*.session")
                    Try
                        Records.Add(ReadHarnessSession(Path))
                    Catch ex As Exception
                        ' Unreadable records stay on disk; they are neither adopted nor deleted.
                        Warn(ex, "无法读取实例恢复记录，已跳过（不会接管或终止进程）")
                    End Try
                Next
                ' Service records get sort key 0, so they are restored before instance records.
                For Each Record In Records.OrderBy(Function(r) If(r.Service Is Nothing, 1, 0))
                    Dim Proc As Process = Nothing
                    Try
                        Try
                            Proc = Process.GetProcessById(Record.Pid)
                        Catch ex As ArgumentException
                            ForgetHarnessSession(Record)
                            Continue For
                        End Try
                        If Not IsHarnessSessionProcess(Record, Proc) Then
                            Info($"实例记录 {Record.Token} 的进程已退出或身份不符，未接管。")
                            Continue For
                        End If
                        If Not VerifyLinuxSession(Record) Then
                            Info($"实例记录 {Record.Token} 的 WSL 身份未通过检查，未接管。")
                            Continue For
                        End If
                        If Not Record.Service Is Nothing Then
                            RestorePackServiceSession(Record, Proc)
                        ElseIf Not Record.Options Is Nothing Then
                            ' Gives the restored options the record's token, so the restored link
                            ' belongs to this record.
                            Record.Options.ProcessToken = Record.Token
                            Try
                                RestoreLauncherLink(Record.Options)
                            Catch ex As Exception
                                Warn("实例连接服务端口无法恢复；实例继续运行，重启该实例可重新连接。")
                            End Try
                            Dim Watcher As New HarnessWatcher(Proc, Record.Options, Record, True)
                            ' The watcher list is shared with SaveHarnessSessionsBeforeExit, so
                            ' additions are made under its lock.
                            SyncLock HarnessWatcherList
                                HarnessWatcherList.Add(Watcher)
                            End SyncLock
                            RestoredCount += 1
                        Else
                            ' A record with neither a service nor options is left on disk
                            ' untouched and not counted.
                            Continue For
                        End If
                        ' Proc now belongs to the watcher or the service restore, so clearing the
                        ' local keeps the Finally from disposing it; on every Continue For above
                        ' it is disposed there.
                        Proc = Nothing
                    Catch ex As Exception
                        ' A failure here keeps the record file, so a later launch can try again.
                        Warn(ex, "恢复实例监控失败，已保留记录供下次重试")
                    Finally
                        If Proc IsNot Nothing Then Proc.Dispose()
                    End Try
                Next
            Catch ex As Exception
                Warn(ex, "读取实例存档失败")
            Finally
                Restored = True
                HarnessStateChanged()
                If RestoredCount > 0 Then RunInUi(Sub() Hint($"已恢复 {RestoredCount} 个仍在运行的 dsh 实例的监控。", HintType.Green))
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes a snapshot under the lock so each SaveSession call runs without holding
    ''' HarnessWatcherList.
    ''' </summary>
    Public Sub SaveHarnessSessionsBeforeExit()
        Dim Watchers As HarnessWatcher()
        SyncLock HarnessWatcherList
            Watchers = HarnessWatcherList.ToArray()
        End SyncLock
        For Each Watcher In Watchers
            Watcher.SaveSession()
        Next
        SavePackServiceSessions()
    End Sub

#End Region

#Region "持久启动"

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SecurityAttributes
        Public Length As Integer
        Public Descriptor As IntPtr
        <MarshalAs(UnmanagedType.Bool)>
        Public Inherit As Boolean
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure StartupInfo
        Public Size As Integer
        Public Reserved As String
        Public Desktop As String
        Public Title As String
        Public X As Integer
        Public Y As Integer
        Public XSize As Integer
        Public YSize As Integer
        Public XChars As Integer
        Public YChars As Integer
        Public Fill As Integer
        Public Flags As Integer
        Public Show As Short
        Public ReservedSize As Short
        Public ReservedPointer As IntPtr
        Public Input As IntPtr
        Public Output As IntPtr
        Public ErrorOutput As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure StartupInfoEx
        Public Info As StartupInfo
        Public Attributes As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure ProcessInformation
        Public ProcessHandle As IntPtr
        Public ThreadHandle As IntPtr
        Public ProcessId As Integer
        Public ThreadId As Integer
    End Structure

    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function CreateFile(Name As String, Access As UInteger, Share As UInteger,
        ByRef Security As SecurityAttributes, Creation As UInteger, Flags As UInteger, Template As IntPtr) As IntPtr : End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateProcessW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function CreateProcess(Application As String, Command As StringBuilder,
        ProcessSecurity As IntPtr, ThreadSecurity As IntPtr, Inherit As Boolean, Flags As UInteger,
        Environment As IntPtr, Directory As String, ByRef Startup As StartupInfoEx,
        ByRef Process As ProcessInformation) As Boolean : End Function

    <DllImport("kernel32.dll", EntryPoint:="InitializeProcThreadAttributeList", SetLastError:=True)>
    Private Function InitializeProcThreadAttributeList(List As IntPtr, Count As Integer, Flags As Integer,
        ByRef Size As IntPtr) As Boolean : End Function

    <DllImport("kernel32.dll", EntryPoint:="UpdateProcThreadAttribute", SetLastError:=True)>
    Private Function UpdateProcThreadAttribute(List As IntPtr, Flags As Integer, Attribute As IntPtr,
        Value As IntPtr, Size As IntPtr, Previous As IntPtr, Returned As IntPtr) As Boolean : End Function

    <DllImport("kernel32.dll", EntryPoint:="DeleteProcThreadAttributeList")>
    Private Sub DeleteProcThreadAttributeList(List As IntPtr) : End Sub

    <DllImport("kernel32.dll", EntryPoint:="ResumeThread", SetLastError:=True)>
    Private Function ResumeThread(Handle As IntPtr) As UInteger : End Function

    <DllImport("kernel32.dll", EntryPoint:="TerminateProcess")>
    Private Function TerminateProcess(Handle As IntPtr, Code As UInteger) As Boolean : End Function

    <DllImport("kernel32.dll", EntryPoint:="QueryFullProcessImageNameW", CharSet:=CharSet.Unicode,
        SetLastError:=True)>
    Private Function QueryFullProcessImageName(Handle As IntPtr, Flags As Integer,
        Path As StringBuilder, ByRef Size As Integer) As Boolean : End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")>
    Private Function CloseHandle(Handle As IntPtr) As Boolean : End Function

    ''' <summary>
    ''' 以隐藏控制台并直接继承日志文件句柄的方式启动实例。句柄从第一条输出开始即带有实例
    ''' 身份，可在 Launcher 被强制结束后由下一次启动继续读写，避免旧实例再向已删除文件写入。
    ''' </summary>
    Public Function StartPersistentHarnessProcess(Info As ProcessStartInfo,
                                                  Record As HarnessSessionRecord) As Process
        Directory.CreateDirectory(HarnessSessionDirectory())
        Dim Security As New SecurityAttributes With {
            .Length = Marshal.SizeOf(GetType(SecurityAttributes)), .Inherit = True}
        ' Stdout is opened before the Try so the Finally can close it unconditionally; the log is
        ' shared for read, write and delete so HarnessSessionLogReader can open it while the child
        ' writes.
        Dim Stdout = CreateFile(HarnessSessionLogPath(Record), &H40000000UI, 7UI, Security,
                                2UI, &H80UI, IntPtr.Zero)
        If Stdout = New IntPtr(-1) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        ' -1 is the invalid-handle value and serves as the "not opened" sentinel checked in the
        ' Finally.
        Dim Input = New IntPtr(-1)
        Dim Stderr = New IntPtr(-1)
        Dim Environment = IntPtr.Zero
        Dim HandleArray = IntPtr.Zero
        Dim Attributes = IntPtr.Zero
        Dim ProcessInfo As New ProcessInformation()
        Dim Result As Process = Nothing
        Try
            Stderr = CreateFile(HarnessSessionLogPath(Record, True), &H40000000UI, 7UI, Security,
                                2UI, &H80UI, IntPtr.Zero)
            If Stderr = New IntPtr(-1) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            ' NUL as standard input means the child sees end of file immediately if it reads
            ' input.
            Input = CreateFile("NUL", &H80000000UI, 7UI, Security,
                               3UI, &H80UI, IntPtr.Zero)
            If Input = New IntPtr(-1) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            Dim AttributeSize = IntPtr.Zero
            ' This first call with a null list fails by design and only reports the required
            ' buffer size in AttributeSize.
            InitializeProcThreadAttributeList(IntPtr.Zero, 1, 0, AttributeSize)
            Attributes = Marshal.AllocHGlobal(AttributeSize)
            If Not InitializeProcThreadAttributeList(Attributes, 1, 0, AttributeSize) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
            ' The handle list limits inheritance to exactly these three handles, so other
            ' inheritable handles in the launcher do not reach the child.
            HandleArray = Marshal.AllocHGlobal(IntPtr.Size * 3)
            Marshal.WriteIntPtr(HandleArray, Stdout)
            Marshal.WriteIntPtr(HandleArray, IntPtr.Size, Input)
            Marshal.WriteIntPtr(HandleArray, IntPtr.Size * 2, Stderr)
            If Not UpdateProcThreadAttribute(Attributes, 0, New IntPtr(&H20002), HandleArray,
                                             New IntPtr(IntPtr.Size * 3), IntPtr.Zero, IntPtr.Zero) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
            ' The startup flag makes CreateProcess use Input, Output and ErrorOutput as the
            ' child's standard streams.
            Dim Startup As New StartupInfoEx With {
                .Info = New StartupInfo With {
                    .Size = Marshal.SizeOf(GetType(StartupInfoEx)), .Flags = &H100,
                    .Input = Input, .Output = Stdout, .ErrorOutput = Stderr},
                .Attributes = Attributes}
            ' Builds a Unicode environment block in which each "name=value" ends in NUL and an
            ' extra NUL ends the block, sorted case-insensitively; for example {B=2, a=1} becomes
            ' "a=1\0B=2\0\0".
            Dim Block As New StringBuilder()
            For Each Key In Info.EnvironmentVariables.Keys.Cast(Of String).OrderBy(Function(K) K, StringComparer.OrdinalIgnoreCase)
                Block.Append(Key).Append("=").Append(Info.EnvironmentVariables(Key)).Append(ControlChars.NullChar)
            Next
            Block.Append(ControlChars.NullChar)
            Environment = Marshal.StringToHGlobalUni(Block.ToString())
            ' CreateProcess may write into the command buffer, hence a StringBuilder; only the
            ' file name is quoted, and Arguments are passed as given.
            Dim Command As New StringBuilder($"{QuoteWindowsArgument(Info.FileName)} {Info.Arguments}")
            ' The flags create the process suspended with a Unicode environment and the extended
            ' startup info, so no code runs in the child until ResumeThread below.
            If Not CreateProcess(Nothing, Command, IntPtr.Zero, IntPtr.Zero, True,
                                 &H8080404UI, Environment,
                                 If(String.IsNullOrEmpty(Info.WorkingDirectory), Nothing, Info.WorkingDirectory), Startup, ProcessInfo) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
            ' The record receives its full identity and is saved while the child is still
            ' suspended, so if the launcher dies after this point the next launch can find and
            ' verify it.
            Result = Process.GetProcessById(ProcessInfo.ProcessId)
            Record.Pid = Result.Id
            Record.StartedUtcTicks = Result.StartTime.ToUniversalTime().Ticks
            Record.ImagePath = SessionProcessImage(Result)
            SaveHarnessSession(Record)
            ' ResumeThread signals failure with the all-ones value.
            If ResumeThread(ProcessInfo.ThreadHandle) = UInteger.MaxValue Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            Return Result
        Catch ex As Exception
            ' Kills the child, whether suspended or running, and deletes its record so no process
            ' is left without a matching record before the exception is rethrown.
            If ProcessInfo.ProcessHandle <> IntPtr.Zero Then TerminateProcess(ProcessInfo.ProcessHandle, 1)
            Result?.Dispose()
            ForgetHarnessSession(Record)
            Throw
        Finally
            ' These close only the handles returned by CreateProcess; the Process object from
            ' GetProcessById uses its own.
            If ProcessInfo.ProcessHandle <> IntPtr.Zero Then CloseHandle(ProcessInfo.ProcessHandle)
            If ProcessInfo.ThreadHandle <> IntPtr.Zero Then CloseHandle(ProcessInfo.ThreadHandle)
            If Attributes <> IntPtr.Zero Then
                DeleteProcThreadAttributeList(Attributes)
                Marshal.FreeHGlobal(Attributes)
            End If
            If HandleArray <> IntPtr.Zero Then Marshal.FreeHGlobal(HandleArray)
            If Environment <> IntPtr.Zero Then Marshal.FreeHGlobal(Environment)
            ' The child holds its own inherited copies, so closing the launcher's copies does not
            ' end its output.
            If Input <> New IntPtr(-1) Then CloseHandle(Input)
            If Stderr <> New IntPtr(-1) Then CloseHandle(Stderr)
            CloseHandle(Stdout)
        End Try
    End Function

#End Region

#Region "增量日志"

    ''' <summary>
    ''' 从可共享读取的日志文件读取 UTF-8 增量文本；未完成的行会保留到下一次轮询才投递。
    ''' </summary>
    Public Class HarnessSessionLogReader
        Implements IDisposable

        Private ReadOnly Stream As FileStream
        ''' <summary>
        ''' One decoder is used for the whole stream, so a UTF-8 character split across two reads
        ''' carries over instead of being corrupted.
        ''' </summary>
        Private ReadOnly Decoder As Decoder = (New UTF8Encoding(False)).GetDecoder()
        ''' <summary>
        ''' Each Poll reads at most 65,536 bytes.
        ''' </summary>
        Private ReadOnly Buffer(65535) As Byte
        Private ReadOnly Pending As New StringBuilder()

        Public Sub New(Record As HarnessSessionRecord, Optional TailOnly As Boolean = False,
                       Optional Errors As Boolean = False)
            ' Sharing ReadWrite and Delete lets the child keep writing and the file be deleted
            ' while this reader is open.
            Stream = New FileStream(HarnessSessionLogPath(Record, Errors), FileMode.Open, FileAccess.Read,
                                   FileShare.ReadWrite Or FileShare.Delete)
            ' 256 << 10 is 262,144 bytes; with TailOnly only the last 256 KiB are read, so the
            ' first delivered line may start mid-line.
            If TailOnly AndAlso Stream.Length > 256 << 10 Then Stream.Position = Stream.Length - (256 << 10)
        End Sub

        Public ReadOnly Property IsAtEnd As Boolean
            Get
                Return Stream.Position >= Stream.Length
            End Get
        End Property

        ''' <summary>
        ''' Delivers each LF-terminated line without its trailing CR; for example, reading "a\r\nb"
        ''' delivers "a" and keeps "b" until a later LF or a final flush.
        ''' </summary>
        Public Sub Poll(Receive As Action(Of String), Optional Finished As Boolean = False)
            Dim Count = Stream.Read(Buffer, 0, Buffer.Length)
            Dim Chars(Buffer.Length + 4) As Char
            ' Passing False as flush keeps trailing partial byte sequences inside the decoder for
            ' the next call.
            Dim Added = Decoder.GetChars(Buffer, 0, Count, Chars, 0, False)
            Pending.Append(Chars, 0, Added)
            Dim Text = Pending.ToString()
            Dim StartIndex As Integer
            For Index = 0 To Text.Length - 1
                If Text(Index) <> ControlChars.Lf Then Continue For
                Receive(Text.Substring(StartIndex, Index - StartIndex).TrimEnd(ControlChars.Cr))
                StartIndex = Index + 1
            Next
            Pending.Clear().Append(Text.Substring(StartIndex))
            ' A pending tail longer than 262,144 characters is delivered as a line of its own to
            ' bound memory; Finished forces out the remainder only once the stream position has
            ' reached its end.
            If Pending.Length > 256 << 10 OrElse (Finished AndAlso Stream.Position = Stream.Length) Then
                If Pending.Length > 0 Then Receive(Pending.ToString())
                Pending.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Closes only this reader's stream; the child's handle to the log file stays open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Stream.Dispose()
        End Sub

    End Class

#End Region

End Module
