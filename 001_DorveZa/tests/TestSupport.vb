''' <summary>
''' Helpers shared by the tests: FreePort binds a loopback listener to port 0 to learn an unused
''' port, then releases it; WaitUntil polls a condition every 50 ms and throws TimeoutException
''' after ten seconds; StubsFolder climbs upward from the test binary's folder until a stubs
''' subfolder exists.
''' </summary>
Friend Module TestSupport
    Friend Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Friend Sub WaitUntil(ByVal Condition As Func(Of Boolean))
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not Condition()
            If DateTime.Now > Deadline Then Throw New TimeoutException()
            Thread.Sleep(50)
        End While
    End Sub

    Friend Function StubsFolder() As String
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        End While
        Return Path.Combine(Folder, "stubs")
    End Function
End Module
