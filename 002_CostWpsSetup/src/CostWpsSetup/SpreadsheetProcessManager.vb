' Finds running spreadsheet processes and closes them, either by asking politely or by force. A
' process counts when its name is "et", and its chain of "wps" ancestors is counted along with it.
' The process list comes from a native Toolhelp snapshot, or from the managed process list and
' /proc when the native call is missing. The class keeps no state: IsRunning, the graceful close
' and the forced close each take fresh snapshots. Both close paths end by polling IsRunning
' through WaitUntilClosedAsync until no matching process is left or the timeout passes.
Imports System
Imports System.Diagnostics
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks

Namespace CostWpsSetup
    Friend NotInheritable Class SpreadsheetProcessManager

        ''' <summary>
        ''' The Toolhelp flag that asks for a snapshot of all processes. The second argument, 0, is
        ''' ignored for this flag.
        ''' </summary>
        Private Const SnapshotProcesses As UInteger = &H2UI

        <DllImport("kernel32.dll", EntryPoint:="CreateToolhelp32Snapshot", SetLastError:=True)>
        Private Shared Function CreateToolhelp32Snapshot(flags As UInteger, processId As UInteger) As IntPtr
        End Function

        <DllImport("kernel32.dll", EntryPoint:="Process32FirstW", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function Process32First(snapshot As IntPtr, ByRef entry As ProcessEntry32) As Boolean
        End Function

        <DllImport("kernel32.dll", EntryPoint:="Process32NextW", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function Process32Next(snapshot As IntPtr, ByRef entry As ProcessEntry32) As Boolean
        End Function

        <DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
        Private Shared Function CloseHandle(handle As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' The handle value returned when snapshot creation fails.
        ''' </summary>
        Private Shared ReadOnly InvalidHandleValue As IntPtr = New IntPtr(-1)

        ''' <summary>
        ''' True only when at least one "et" process exists, since "wps" processes are selected only
        ''' as ancestors of one.
        ''' </summary>
        Public Function IsRunning() As Boolean
            Return GetSpreadsheetProcessSnapshots().Count > 0
        End Function

        Private Shared Function GetSpreadsheetProcessSnapshots() As List(Of ProcessSnapshot)
            Dim allProcesses As List(Of ProcessSnapshot) = CaptureProcessTree()
            ' Keyed by process id, so the parent climb below is a lookup. ToDictionary throws if
            ' the same id appears twice.
            Dim processesById As Dictionary(Of Integer, ProcessSnapshot) = allProcesses.ToDictionary(Function(process) process.ProcessId)
            Dim selectedProcesses As New Dictionary(Of Integer, ProcessSnapshot)()
            ' For each "et" process, climbs through its parents while they are named "wps". With
            ' explorer(50) -> wps(100) -> et(200), ids 100 and 200 are selected and the climb
            ' stops at 50. Keying by id adds a shared "wps" parent only once.
            For Each spreadsheetProcess In allProcesses.Where(Function(process) String.Equals(process.ProcessName, "et", StringComparison.OrdinalIgnoreCase))
                selectedProcesses(spreadsheetProcess.ProcessId) = spreadsheetProcess
                Dim parentProcessId As Integer = spreadsheetProcess.ParentProcessId
                ' The climb stops at parent id 0 or at a parent that is no longer in the snapshot.
                While parentProcessId > 0 AndAlso processesById.ContainsKey(parentProcessId)
                    Dim parentProcess = processesById(parentProcessId)
                    If Not String.Equals(parentProcess.ProcessName, "wps", StringComparison.OrdinalIgnoreCase) Then
                        Exit While
                    End If

                    selectedProcesses(parentProcess.ProcessId) = parentProcess
                    parentProcessId = parentProcess.ParentProcessId
                End While
            Next

            Return selectedProcesses.Values.ToList()
        End Function

        ''' <summary>
        ''' Returns an empty list, so IsRunning reads false, when the snapshot handle is invalid or
        ''' the first entry cannot be read.
        ''' </summary>
        Private Shared Function CaptureProcessTree() As List(Of ProcessSnapshot)
            Dim processes As New List(Of ProcessSnapshot)()
            Dim snapshot As IntPtr
            Try
                snapshot = CreateToolhelp32Snapshot(SnapshotProcesses, 0UI)
            Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
                ' Without the Windows call (Mono on Linux) the list comes from the managed process list.
                Return CaptureManagedProcessTree()
            End Try
            If snapshot = IntPtr.Zero OrElse snapshot = InvalidHandleValue Then
                Return processes
            End If

            Try
                ' Toolhelp requires Size to hold the structure size before the first call.
                Dim entry As New ProcessEntry32() With {
                    .Size = CType(Marshal.SizeOf(Of ProcessEntry32)(), UInteger)
                }
                If Not Process32First(snapshot, entry) Then
                    Return processes
                End If

                Do
                    ' Toolhelp gives only the file name, for example "et.exe". Dropping the
                    ' extension lets it match the plain names used above.
                    Dim processName As String = Path.GetFileNameWithoutExtension(entry.ExecutableFile)
                    processes.Add(New ProcessSnapshot(CInt(entry.ProcessId), CInt(entry.ParentProcessId), processName))
                    ' Restores Size before each Process32Next call, which reads it again.
                    entry.Size = CType(Marshal.SizeOf(Of ProcessEntry32)(), UInteger)
                Loop While Process32Next(snapshot, entry)
            Finally
                ' The handle is closed on every path after it was created, including an early
                ' return or an exception.
                CloseHandle(snapshot)
            End Try

            Return processes
        End Function

        ''' <summary>
        ''' The executable name and the parent id are read from /proc/&lt;id&gt;/stat ("id (name) state
        ''' parent ..."); without it the name is the process name and the parent id is 0, which ends
        ''' the climb.
        ''' </summary>
        Private Shared Function CaptureManagedProcessTree() As List(Of ProcessSnapshot)
            Dim processes As New List(Of ProcessSnapshot)()
            For Each runningProcess In Process.GetProcesses()
                Try
                    Dim processName As String = runningProcess.ProcessName
                    Dim parentProcessId As Integer = 0
                    Dim statPath As String = $"/proc/{runningProcess.Id}/stat"
                    If File.Exists(statPath) Then
                        Dim stat As String = File.ReadAllText(statPath)
                        ' Takes the text between the first "(" and the last ")", so a name that
                        ' itself contains ")" stays whole. For "1234 (et) S 1000 ...", the name is
                        ' "et".
                        processName = stat.Substring(stat.IndexOf("("c) + 1, stat.LastIndexOf(")"c) - stat.IndexOf("("c) - 1)
                        ' Skips ") " to reach "S 1000 ...", where field 1 is the parent id, 1000.
                        ' A failed parse leaves 0.
                        Integer.TryParse(stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1), parentProcessId)
                    End If
                    ' The name is passed through GetFileNameWithoutExtension, like the native
                    ' path, so both sources match "et" and "wps" the same way.
                    processes.Add(New ProcessSnapshot(runningProcess.Id, parentProcessId, Path.GetFileNameWithoutExtension(processName)))
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' The process exited while it was being listed.
                Finally
                    runningProcess.Dispose()
                End Try
            Next

            Return processes
        End Function

        ''' <summary>
        ''' An immutable record of one process taken at capture time, holding its name without the
        ''' extension.
        ''' </summary>
        Private NotInheritable Class ProcessSnapshot
            Public Sub New(processId As Integer, parentProcessId As Integer, processName As String)
                Me.ProcessId = processId
                Me.ParentProcessId = parentProcessId
                Me.ProcessName = processName
            End Sub

            Public ReadOnly Property ProcessId As Integer
            Public ReadOnly Property ParentProcessId As Integer
            Public ReadOnly Property ProcessName As String
        End Class

        ''' <summary>
        ''' Does nothing when nothing matches. Otherwise it kills each chain from its top and then
        ''' waits up to 5 seconds, throwing InvalidOperationException if a matching process
        ''' survives.
        ''' </summary>
        Public Async Function ForceCloseAsync(cancellationToken As CancellationToken) As Task
            Dim spreadsheetProcesses As List(Of ProcessSnapshot) = GetSpreadsheetProcessSnapshots()
            If spreadsheetProcesses.Count = 0 Then
                Return
            End If

            Dim targetProcessIds As New HashSet(Of Integer)(spreadsheetProcesses.Select(Function(target) target.ProcessId))
            ' Keeps only the processes whose parent is outside the selected set, which are the
            ' tops of the chains. For wps(100) -> et(200), only 100 is a target, and 200 dies
            ' through KillDescendants.
            Dim terminationTargets As List(Of ProcessSnapshot) = spreadsheetProcesses.
                Where(Function(target) Not targetProcessIds.Contains(target.ParentProcessId)).
                ToList()

            For Each target In terminationTargets
                cancellationToken.ThrowIfCancellationRequested()
                Try
                    Using runningProcess = Process.GetProcessById(target.ProcessId)
                        ' Takes a new snapshot for each target, because earlier kills have already
                        ' changed the tree. Children are killed before their parent.
                        KillDescendants(target.ProcessId, CaptureProcessTree())
                        runningProcess.Kill()
                    End Using
                Catch ex As ArgumentException
                    ' The process exited before it could be terminated.
                Catch ex As InvalidOperationException
                    ' The process exited while it was being terminated.
                End Try
            Next

            If Not Await WaitUntilClosedAsync(TimeSpan.FromSeconds(5), cancellationToken) Then
                Throw New InvalidOperationException("无法关闭正在运行的表格进程。")
            End If
        End Function

        ''' <summary>
        ''' Kills the children of a process, found by the snapshot's parent ids, deepest first.
        ''' </summary>
        Private Shared Sub KillDescendants(parentProcessId As Integer, allProcesses As List(Of ProcessSnapshot))
            ' The self-parent check stops endless recursion on an entry that lists itself as its
            ' parent. Every descendant is killed, not only spreadsheet processes.
            For Each child In allProcesses.Where(Function(process) process.ParentProcessId = parentProcessId AndAlso process.ProcessId <> parentProcessId)
                ' Recursing before the Kill call is what makes grandchildren die before their
                ' parents.
                KillDescendants(child.ProcessId, allProcesses)
                Try
                    Using childProcess = Process.GetProcessById(child.ProcessId)
                        childProcess.Kill()
                    End Using
                Catch ex As ArgumentException
                Catch ex As InvalidOperationException
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Asks each spreadsheet window to close, so the user can save first, then polls for up to
        ''' two minutes. Returns True once no spreadsheet process remains.
        ''' </summary>
        Public Async Function RequestGracefulCloseAsync(cancellationToken As CancellationToken) As Task(Of Boolean)
            ' CloseMainWindow's result is ignored, so a process with no main window just keeps
            ' running until the poll times out. Nothing is killed here.
            For Each target In GetSpreadsheetProcessSnapshots()
                Try
                    Using runningProcess = Process.GetProcessById(target.ProcessId)
                        runningProcess.CloseMainWindow()
                    End Using
                Catch ex As ArgumentException
                Catch ex As InvalidOperationException
                End Try
            Next

            Return Await WaitUntilClosedAsync(TimeSpan.FromMinutes(2), cancellationToken)
        End Function

        ''' <summary>
        ''' Checks before each 150 ms sleep, then once more after the timeout. For 5 seconds that is
        ''' at most about 33 polls plus the final check, each one a full snapshot.
        ''' </summary>
        Private Async Function WaitUntilClosedAsync(timeout As TimeSpan, cancellationToken As CancellationToken) As Task(Of Boolean)
            Dim elapsedTimer As Stopwatch = Stopwatch.StartNew()
            Do
                cancellationToken.ThrowIfCancellationRequested()
                If Not IsRunning() Then
                    Return True
                End If

                ' Cancellation during the sleep throws instead of returning False.
                Await Task.Delay(150, cancellationToken)
            Loop While elapsedTimer.Elapsed < timeout

            Return Not IsRunning()
        End Function

        ''' <summary>
        ''' The sequential layout must match the native Unicode process-entry structure field for
        ''' field, because the native calls fill it in place.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure ProcessEntry32
            Public Size As UInteger
            Public Usage As UInteger
            Public ProcessId As UInteger
            ''' <summary>
            ''' Pointer-sized, so the offsets of the fields after it are correct in both 32-bit and
            ''' 64-bit processes.
            ''' </summary>
            Public DefaultHeapId As UIntPtr
            Public ModuleId As UInteger
            Public ThreadCount As UInteger
            Public ParentProcessId As UInteger
            Public BasePriority As Integer
            Public Flags As UInteger
            ''' <summary>
            ''' A fixed 260-character buffer, marshalled inline, that holds the executable file
            ''' name.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
            Public ExecutableFile As String
        End Structure
    End Class
End Namespace
