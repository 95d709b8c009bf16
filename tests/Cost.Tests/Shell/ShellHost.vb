Imports System.Reflection

Namespace ShellTests

''' <summary>The shell jobs' helpers on top of the shared test host: the portal stand-in on 127.0.0.1.</summary>
Friend NotInheritable Class ShellHost
    Inherits TestHost

    Private Shared _portalPort As Integer
    Private Shared _releasesFolder As String

    ' The folder whose installers the portal stand-in offers.
    Public Shared ReadOnly Property ReleasesFolder As String
        Get
            If _releasesFolder Is Nothing Then _releasesFolder = NewFolder("releases")
            Return _releasesFolder
        End Get
    End Property

    ' Runs stubs/PortalServer (built beside the tests) once, on a background thread of this
    ' process so it ends with the test run, serving ReleasesFolder.
    Public Shared Function PortalBaseUrl() As String
        If _portalPort = 0 Then
            Dim entryPoint = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(GetType(ShellHost).Assembly.Location), "PortalServer.exe")).EntryPoint
            For attempt = 1 To 5
                Dim port = New Random().Next(20000, 40000)
                Dim server As New Threading.Thread(Sub()
                                                       Try
                                                           entryPoint.Invoke(Nothing, New Object() {New String() {port.ToString(), ReleasesFolder}})
                                                       Catch
                                                           ' The port was taken; the next attempt picks another.
                                                       End Try
                                                   End Sub) With {.IsBackground = True}
                server.Start()
                If WaitFor(Function() IsListening(port) OrElse Not server.IsAlive, 5000) AndAlso server.IsAlive Then
                    _portalPort = port
                    Exit For
                End If
            Next
        End If
        Return "http://127.0.0.1:" & _portalPort.ToString()
    End Function

    Private Shared Function IsListening(port As Integer) As Boolean
        Try
            Using client As New Net.Sockets.TcpClient()
                client.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function
End Class
End Namespace
