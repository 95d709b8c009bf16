' Test helpers for the setup program (002_CostWpsSetup): a temporary test root (COST_WPS_SETUP_TEST_ROOT,
' its own COST_WPS_SETUP_TEST_ID registry prefix and a test-wps/et.exe), running App.exe under mono,
' and pumping / answering the WinForms dialogs that the window opens on the test thread.
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

Public NotInheritable Class SetupTestRoot
    Implements IDisposable

    Public ReadOnly Property Id As String
    Public ReadOnly Property Root As String
    Public ReadOnly Property WpsPath As String

    Public Sub New()
        Id = "t" & Guid.NewGuid().ToString("N")
        Root = Path.Combine(Path.GetTempPath(), "setup-tests", Id)
        WpsPath = Path.Combine(Root, "test-wps", "et.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(WpsPath))
        WriteSpreadsheet()
        Environment.SetEnvironmentVariable("COST_WPS_SETUP_TEST_ROOT", Root)
        Environment.SetEnvironmentVariable("COST_WPS_SETUP_TEST_ID", Id)
    End Sub

    ''' <summary>
    ''' The spreadsheet program of test mode: a script whose process is named "et.exe" and runs for
    ''' two minutes unless closed.
    ''' </summary>
    Public Sub WriteSpreadsheet()
        File.WriteAllText(WpsPath, "#!/bin/sh" & vbLf & "sleep 120" & vbLf)
        Using chmod = Process.Start(New ProcessStartInfo("chmod", "+x """ & WpsPath & """") With {.UseShellExecute = False})
            chmod.WaitForExit()
        End Using
    End Sub

    Public Shared ReadOnly Property AppDirectory As String
        Get
            Return Path.GetDirectoryName(GetType(SetupTestRoot).Assembly.Location)
        End Get
    End Property

    Public Function RegistryKeyPath(relativePath As String) As String
        Return $"Software\CostSetup\Tests\{Id}\{relativePath}"
    End Function

    Public Function OpenKey(relativePath As String) As RegistryKey
        Return Registry.CurrentUser.OpenSubKey(RegistryKeyPath(relativePath))
    End Function

    ''' <summary>Runs App.exe (or another copy of it) under mono and returns its exit code.</summary>
    Public Shared Function Run(exePath As String, ParamArray args As String()) As Integer
        ' The output is read here, so that what the program (or a manager it starts) prints stays
        ' out of the test host's own output.
        Dim startInfo As New ProcessStartInfo("mono", """" & exePath & """ " & String.Join(" ", args.Select(Function(argument) """" & argument & """"))) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        Using setupProcess = Process.Start(startInfo)
            setupProcess.BeginOutputReadLine()
            setupProcess.BeginErrorReadLine()
            If Not setupProcess.WaitForExit(180000) Then
                setupProcess.Kill()
                Throw New TimeoutException("App.exe " & String.Join(" ", args))
            End If
            Return setupProcess.ExitCode
        End Using
    End Function

    ''' <summary>A running process whose command line names the program, or Nothing.</summary>
    Public Shared Function FindProcess(exePath As String) As Process
        For Each candidate In Process.GetProcesses()
            Try
                If File.ReadAllText($"/proc/{candidate.Id}/cmdline").Contains(exePath) Then Return candidate
            Catch ex As IOException
            End Try
        Next
        Return Nothing
    End Function

    Public Function RunSetup(ParamArray args As String()) As Integer
        Return Run(Path.Combine(AppDirectory, "App.exe"), args)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("COST_WPS_SETUP_TEST_ROOT", Nothing)
        Environment.SetEnvironmentVariable("COST_WPS_SETUP_TEST_ID", Nothing)
        Environment.SetEnvironmentVariable("COST_WPS_SETUP_UPDATE_URL", Nothing)
        Registry.CurrentUser.DeleteSubKeyTree($"Software\CostSetup\Tests\{Id}", False)
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

Friend Module WindowDriver
    ''' <summary>Runs the message loop of this thread until the condition holds.</summary>
    Public Sub PumpUntil(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim watch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Assert.True(condition(), "timed out waiting for " & what)
    End Sub

    ''' <summary>Waits for a task whose awaits come back to this thread's message loop.</summary>
    Public Sub RunToEnd(work As Task)
        PumpUntil(Function() work.IsCompleted, "the task")
        work.GetAwaiter().GetResult()
    End Sub

    Public Function FindControl(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single(), T)
    End Function

    Public Function AllTexts(parent As Control) As List(Of String)
        Dim texts As New List(Of String)()
        For Each child As Control In parent.Controls
            texts.Add(child.Text)
            texts.AddRange(AllTexts(child))
        Next
        Return texts
    End Function

    ''' <summary>The message of a MessageBox (Mono draws it from this field).</summary>
    Public Function MessageBoxText(dialog As Form) As String
        Dim field = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Return If(field Is Nothing, dialog.Text, Convert.ToString(field.GetValue(dialog)))
    End Function

    ''' <summary>
    ''' Opens the window the way Program.Main does, with WinForms' synchronisation context on this
    ''' thread so that the window's awaits come back here.
    ''' </summary>
    Public Function ShowInstallerWindow() As Cost.InstallerForm
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim paths = CostWpsSetup.SetupPaths.CreateFromEnvironment()
        Dim window As New Cost.InstallerForm(New CostWpsSetup.InstallationService(paths), New CostWpsSetup.OnlineUpdateService(paths))
        window.Show()
        Return window
    End Function
End Module

''' <summary>
''' Hands every modal dialog that opens on this thread (MessageBox or the program's own dialogs)
''' to the handler once, from a timer that ticks inside the dialog's message loop.
''' </summary>
Friend NotInheritable Class ModalAnswerer
    Implements IDisposable

    Private ReadOnly _timer As New System.Windows.Forms.Timer() With {.Interval = 100}
    Public ReadOnly Seen As New List(Of String)()
    ''' <summary>An exception the handler threw; the dialog is closed and the test rethrows it.</summary>
    Public Property Failure As Exception

    Public Sub New(owner As Form, handler As Action(Of Form))
        Dim handled As New HashSet(Of Form)()
        AddHandler _timer.Tick,
            Sub()
                For Each dialog In Application.OpenForms.Cast(Of Form)().ToList()
                    If dialog Is owner OrElse Not dialog.Visible OrElse Not dialog.Modal OrElse Not handled.Add(dialog) Then Continue For
                    Seen.Add(dialog.Text & ": " & MessageBoxText(dialog))
                    Try
                        handler(dialog)
                    Catch ex As Exception
                        Failure = ex
                        dialog.Close()
                    End Try
                Next
            End Sub
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        If Failure IsNot Nothing Then Throw New InvalidOperationException("dialog handler failed", Failure)
        _timer.Dispose()
    End Sub
End Class
