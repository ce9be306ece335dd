''' <summary>
''' Uses the DorveZa library as a caller does. The one argument is the folder that holds SbbWin.exe.
''' </summary>
Module Example
    Sub Main(ByVal Args As String())
        ' A server for many clients and one client exchange a message on loopback.
        Dim Server As New clsTCPServerM(5050, "127.0.0.1")
        Dim ClientID As Integer = 0
        AddHandler Server.ClientConnected, Sub(ID) ClientID = ID
        Server.StartServer()
        Dim Client As New clsTCPClient With {.IPAddress = "127.0.0.1", .IPPort = "5050"}
        Client.Connect()
        Client.SendMsg("Hello from the client")
        Thread.Sleep(500)
        Console.WriteLine("Server got from client " & ClientID & ": " & Server.ReceiveMsg(ClientID))
        Server.SendMsg(ClientID, "Hello from the server")
        Thread.Sleep(500)
        Console.WriteLine("Client got: " & Client.ReceiveMsg())
        Client.Disconnect()
        Thread.Sleep(1000)
        Server.StopServer()

        ' A message goes through a queue and comes back in the Received event.
        Dim Queue As New clsMSMQ With {.ComputerName = "localhost", .QueueName = "DorveZaExample"}
        AddHandler Queue.Received, Sub(Label, Body, Time) Console.WriteLine("Queue received " & Label & ": " & Body & " sent at " & Time)
        Queue.Initialize()
        Queue.StartListening()
        Queue.SendMsg("Greeting", "Hello through the queue")
        Thread.Sleep(1000)
        Queue.StopListening()

        ' The client program is started with its arguments and waited for.
        Dim Work As String = Path.GetTempPath()
        Dim Launcher As New clsLauncher With {.FennotraPvxPath = Args(0), .FennotraINIPath = "/etc/app.ini", .WorkingDirectory = Work,
            .FennotraAppName = "App", .FennotraUser = "usr", .UserPwd = "pw", .Argument = "opt", .WaitForExit = True}
        Launcher.Launch()
        Console.WriteLine("SbbWin.exe got: " & String.Join(" ", File.ReadAllLines(Path.Combine(Work, "SbbWin.args"))))
    End Sub
End Module
