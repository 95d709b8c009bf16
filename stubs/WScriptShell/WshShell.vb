' Stand-in for the Windows shell object "WScript.Shell" (there is no COM under Mono): only the
' members the setup program calls. CreateShortcut gives a shortcut whose Save writes a plain
' text shortcut file (one "Name=Value" line per property) instead of a binary .lnk.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace WScriptShell
    <ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function CreateShortcut(pathLink As String) As WshShortcut
            Return New WshShortcut(pathLink)
        End Function
    End Class

    Public Class WshShortcut
        Public Sub New(pathLink As String)
            FullName = Path.GetFullPath(pathLink)
        End Sub

        Public ReadOnly Property FullName As String
        Public Property TargetPath As String = String.Empty
        Public Property WorkingDirectory As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property IconLocation As String = String.Empty

        Public Sub Save()
            File.WriteAllLines(FullName, {
                "[Shortcut]",
                "TargetPath=" & TargetPath,
                "WorkingDirectory=" & WorkingDirectory,
                "Description=" & Description,
                "IconLocation=" & IconLocation
            }, New UTF8Encoding(False))
        End Sub
    End Class
End Namespace
