Imports DorveZa

Public Class TcpTests
    <Fact>
    Public Sub ServerAndClientExchangeMessagesThroughNotify()
        ' FreePort supplies a port that was unused when probed, so the test does not rely on a
        ' fixed number being free.
        Dim Port As String = FreePort().ToString
        Dim Server As New clsTCPServer With {.IPAddress = "127.0.0.1", .IPPort = Port, .IsNotify = True}
        Dim Client As New clsTCPClient With {.IPAddress = "127.0.0.1", .IPPort = Port, .IsNotify = True}
        Dim IsConnected As Boolean = False
        Dim ServerGot As String = Nothing
        Dim ClientGot As String = Nothing
        AddHandler Server.Connected, Sub() IsConnected = True
        ' The handlers append rather than assign, so the comparison still holds if the text is
        ' read in more than one piece.
        AddHandler Server.Notify, Sub() ServerGot &= Server.ReceiveMsg()
        AddHandler Client.Notify, Sub() ClientGot &= Client.ReceiveMsg()

        Server.StartServer()
        Client.Connect()
        WaitUntil(Function() IsConnected)
        Client.SendMsg("ping")
        WaitUntil(Function() ServerGot = "ping")
        Server.SendMsg("pong")
        WaitUntil(Function() ClientGot = "pong")
        ' With IsNotify off the handlers must stay silent; the sleep gives any stray event time to
        ' arrive before the unchanged values are checked.
        Server.IsNotify = False
        Client.IsNotify = False
        Client.SendMsg("unheard")
        Server.SendMsg("unheard")
        Thread.Sleep(700)
        Assert.Equal("ping", ServerGot)
        Assert.Equal("pong", ClientGot)

        Server.StopServer()
        Client.Disconnect()
        ' Once stopped, the server reports no connection, and a new client on the same port is
        ' expected to get ApplicationException because nothing listens there.
        Assert.False(Server.IsConnected)
        Dim Late As New clsTCPClient With {.IPAddress = "127.0.0.1", .IPPort = Port}
        Assert.Throws(Of ApplicationException)(Sub() Late.Connect())
    End Sub

    <Fact>
    Public Sub ServerMServesEachClientByItsID()
        ' clsTCPServerM takes its port and address through the constructor, and exposes the port
        ' afterwards through IPPort.
        Dim Server As New clsTCPServerM(FreePort(), "127.0.0.1")
        Dim Connected As New List(Of Integer)
        Dim Left As New List(Of Integer)
        AddHandler Server.ClientConnected, Sub(ID) Connected.Add(ID)
        AddHandler Server.ClientDisconnected, Sub(ID) Left.Add(ID)
        Server.StartServer()
        Dim First As New clsTCPClient With {.IPAddress = "127.0.0.1", .IPPort = Server.IPPort.ToString}
        Dim Second As New clsTCPClient With {.IPAddress = "127.0.0.1", .IPPort = Server.IPPort.ToString}
        First.Connect()
        WaitUntil(Function() Connected.Count = 1)
        Second.Connect()
        WaitUntil(Function() Connected.Count = 2)
        ' IDs are expected to start at 1 and follow connection order.
        Assert.Equal({1, 2}, Connected)

        Server.SendMsg(2, "to two")
        Dim SecondGot As String = Nothing
        ' ReceiveMsg is called on every poll and its result appended, since a poll may find no
        ' data yet.
        WaitUntil(Function()
                      SecondGot &= Second.ReceiveMsg()
                      Return SecondGot = "to two"
                  End Function)
        First.SendMsg("from one")
        Dim ServerGot As String = Nothing
        WaitUntil(Function()
                      ServerGot &= Server.ReceiveMsg(1)
                      Return ServerGot = "from one"
                  End Function)
        ' With nothing pending, ReceiveMsg returns Nothing; on the server this holds both for a
        ' quiet client and for an ID never issued.
        Assert.Null(First.ReceiveMsg())
        Assert.Null(Server.ReceiveMsg(2))
        Assert.Null(Server.ReceiveMsg(99))

        First.Disconnect()
        WaitUntil(Function() Left.Count = 1)
        Assert.Equal(1, Left(0))
        ' ClientDisconnected carries the leaving client's ID, and the count of connected clients
        ' drops from two to one.
        Assert.Equal(1, Server.TotalClientsConnected)
        Second.Disconnect()
        WaitUntil(Function() Left.Count = 2)
        Server.StopServer()
        Assert.False(Server.ServerStarted)
    End Sub

    <Fact>
    Public Sub StartServerOnABusyPortThrows()
        Dim Port As Integer = FreePort()
        Dim Busy As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Port)
        Busy.Start()
        Dim Server As New clsTCPServer With {.IPAddress = "127.0.0.1", .IPPort = Port.ToString}
        ' On a taken port the two servers differ: clsTCPServer lets the SocketException through,
        ' while clsTCPServerM raises ApplicationException and leaves ServerStarted false.
        Assert.Throws(Of Net.Sockets.SocketException)(Sub() Server.StartServer())
        Dim ServerM As New clsTCPServerM(Port, "127.0.0.1")
        Assert.Throws(Of ApplicationException)(Sub() ServerM.StartServer())
        Assert.False(ServerM.ServerStarted)
        Busy.Stop()
    End Sub

    <Fact>
    Public Sub ConnectWithNonNumericPortThrows()
        ' A port that is not a number is expected to make Connect throw ApplicationException.
        Dim Client As New clsTCPClient With {.IPAddress = "127.0.0.1", .IPPort = "port"}
        Assert.Throws(Of ApplicationException)(Sub() Client.Connect())
    End Sub
End Class
