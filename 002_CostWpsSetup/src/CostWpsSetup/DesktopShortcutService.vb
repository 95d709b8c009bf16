' Copies the running program to a fixed install location and creates a desktop shortcut that
' points at that copy. EnsureShortcut installs the executable first, then creates the shortcut
' folder and drives the WScript.Shell COM object through late-bound reflection calls, releasing
' both COM objects whether or not those calls succeed.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Namespace CostWpsSetup
Friend NotInheritable Class DesktopShortcutService

    Private ReadOnly _paths As SetupPaths

    Public Sub New(paths As SetupPaths)
        _paths = paths
    End Sub

    Public ReadOnly Property ShortcutPath As String
        Get
            Return _paths.DesktopShortcutPath
        End Get
    End Property

    Public ReadOnly Property TargetPath As String
        Get
            Return _paths.ManagerExecutablePath
        End Get
    End Property

    Public Sub EnsureShortcut()
        InstallStableExecutable()

        Dim shortcutDirectory = Path.GetDirectoryName(_paths.DesktopShortcutPath)
        If String.IsNullOrWhiteSpace(shortcutDirectory) Then
            Throw New InvalidOperationException("无法确定桌面位置。")
        End If
        Directory.CreateDirectory(shortcutDirectory)

        ' CreateObject throws here when WScript.Shell is not registered, before any COM object
        ' exists.
        Dim shell = CreateObject("WScript.Shell")
        Dim shellType = shell.GetType()
        Dim shortcut As Object = Nothing
        Try
            ' CreateShortcut only builds a shortcut object; nothing is written to disk until Save
            ' is invoked after all properties are set.
            shortcut = shellType.InvokeMember(
                "CreateShortcut",
                BindingFlags.InvokeMethod,
                Nothing,
                shell,
                New Object() {_paths.DesktopShortcutPath})
            Dim shortcutType = shortcut.GetType()
            SetShortcutProperty(shortcutType, shortcut, "TargetPath", _paths.ManagerExecutablePath)
            SetShortcutProperty(shortcutType, shortcut, "WorkingDirectory", _paths.InstallRoot)
            SetShortcutProperty(shortcutType, shortcut, "Description", "造价工具箱")
            ' The ",0" suffix selects the first icon in the executable.
            SetShortcutProperty(shortcutType, shortcut, "IconLocation", _paths.ManagerExecutablePath & ",0")
            shortcutType.InvokeMember("Save", BindingFlags.InvokeMethod, Nothing, shortcut, Array.Empty(Of Object)())
        Finally
            ' shortcut is still Nothing if CreateShortcut threw, and ReleaseComObject ignores
            ' Nothing.
            ReleaseComObject(shortcut)
            ReleaseComObject(shell)
        End Try
    End Sub

    ''' <summary>
    ''' Replacement goes through a temporary copy, so the target is deleted only once the new file
    ''' has been fully copied.
    ''' </summary>
    Private Sub InstallStableExecutable()
        Dim sourcePath = Reflection.Assembly.GetEntryAssembly()?.Location
        ' GetEntryAssembly can be Nothing, so that case gets the same error as a missing file.
        If String.IsNullOrWhiteSpace(sourcePath) OrElse Not File.Exists(sourcePath) Then
            Throw New FileNotFoundException("无法定位当前程序文件。")
        End If

        ' When the program already runs from the install path, copying would target the file
        ' itself, so that step is skipped.
        If String.Equals(sourcePath, _paths.ManagerExecutablePath, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Directory.CreateDirectory(_paths.InstallRoot)
        Dim temporaryPath = _paths.ManagerExecutablePath & ".shortcut-new"
        Try
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            File.Copy(sourcePath, temporaryPath, True)
            If File.Exists(_paths.ManagerExecutablePath) Then
                ' Clearing attributes such as read-only lets the following delete succeed.
                File.SetAttributes(_paths.ManagerExecutablePath, FileAttributes.Normal)
            End If
            If File.Exists(_paths.ManagerExecutablePath) Then File.Delete(_paths.ManagerExecutablePath)
            File.Move(temporaryPath, _paths.ManagerExecutablePath)
        Finally
            ' Removes any temporary copy left behind when a step failed before the move.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub

    Private Shared Sub SetShortcutProperty(shortcutType As Type, shortcut As Object, propertyName As String, value As Object)
        shortcutType.InvokeMember(propertyName, BindingFlags.SetProperty, Nothing, shortcut, New Object() {value})
    End Sub

    ''' <summary>
    ''' FinalReleaseComObject drops every runtime reference at once; Nothing and non-COM values are
    ''' ignored.
    ''' </summary>
    Private Shared Sub ReleaseComObject(value As Object)
        If value IsNot Nothing AndAlso Marshal.IsComObject(value) Then
            Marshal.FinalReleaseComObject(value)
        End If
    End Sub
End Class
End Namespace
