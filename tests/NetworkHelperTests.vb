Imports Xunit

Public Class NetworkHelperTests

    <Fact>
    Public Sub LocalServerAnswersAndClosedPortDoesNot()
        Dim port As Integer = LoopbackServer.FreePort()
        Using server As New LoopbackServer(port, "-m http.server --bind 127.0.0.1 " & port)
            Assert.True(NetworkHelper.IsConnectedToInternet("http://127.0.0.1:" & port & "/"))
        End Using
        ' FreePort gives a port its listener has just released, so nothing answers there and the
        ' check must report False.
        Assert.False(NetworkHelper.IsConnectedToInternet("http://127.0.0.1:" & LoopbackServer.FreePort() & "/"))
    End Sub

End Class
