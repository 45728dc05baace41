''' <summary>
''' PostInstall.exe run as a process, with HEALTH_URL pointing at this machine.
''' </summary>
Public Class HealthTests
    ''' <summary>
    ''' Binding to port 0 makes the OS choose an unused loopback port; the probe is stopped at once
    ''' so the HttpListener below can bind that port.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    <Fact>
    Public Sub SendsOneGetToTheHealthUrl()
        Dim url = $"http://127.0.0.1:{FreePort()}/"
        Using listener As New Net.HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            ' The continuation closes the response so the client gets a reply, then records method
            ' and path; reading received.Result blocks until a request has arrived.
            Dim received = listener.GetContextAsync().ContinueWith(
                Function(task)
                    task.Result.Response.Close()
                    Return task.Result.Request.HttpMethod & " " & task.Result.Request.Url.AbsolutePath
                End Function)
            Assert.Equal(0, RunMono("PostInstall.exe", "HEALTH_URL", url & "health").Code)
            Assert.Equal("GET /health", received.Result)
        End Using
    End Sub

    <Fact>
    Public Sub SwallowsAFailedRequest()
        ' Nothing listens on the fresh port, so the request fails, yet the process must still exit
        ' with code 0.
        Assert.Equal(0, RunMono("PostInstall.exe", "HEALTH_URL", $"http://127.0.0.1:{FreePort()}/health").Code)
    End Sub
End Class
