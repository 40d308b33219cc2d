Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>A new folder under the temp path for each test, deleted after it.</summary>
Public MustInherit Class TestFolder
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>A server from Debian's Python packages on 127.0.0.1, started for one test and stopped after it.</summary>
Public Class LoopbackServer
    Implements IDisposable

    Private ReadOnly _process As Process
    Public ReadOnly Port As Integer

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Runs /usr/bin/python3 with the arguments and waits until the port takes connections.</summary>
    Public Sub New(ByVal port As Integer, ByVal arguments As String)
        Me.Port = port
        _process = Process.Start(New ProcessStartInfo("/usr/bin/python3", arguments) With
            {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()
        Dim deadline As Date = Now.AddSeconds(20)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Return
            Catch ex As SocketException
                If Now > deadline OrElse _process.HasExited Then
                    Dispose()
                    Throw
                End If
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit()
    End Sub
End Class
