' Runs a TCP server that keeps many clients at once, each known by an integer ID. StartServer
' starts the listener plus two threads. One accepts clients, numbers them from a counter and adds
' a clsTheClient whose own thread raises Notify while that client has unread data. The other
' checks every half second for clients whose peer has closed, removes them and raises
' ClientDisconnected. SendMsg and ReceiveMsg find the client by ID, and the shared client list is
' locked while it is added to, scanned for closed peers or searched.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net

Public Class clsTCPServerM
    Private Listener As TcpListener
    Private ServerThread As Thread
    Private DisconnectionThread As Thread
    ''' <summary>
    ''' Last ID handed out; both StartServer and StopServer reset it to 0, so IDs run 1, 2, 3 within
    ''' one run and are not reused until a restart.
    ''' </summary>
    Private Cnt As Integer

    Private m_IPAddress As String
    Private m_IPPort As Integer
    Private m_ServerStarted As Boolean
    Private m_TheClients As New List(Of clsTheClient)

    Public ReadOnly Property LocalIP() As String
        Get
            Return System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(DorveZa.GetIPIndex).ToString()
        End Get
    End Property

    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal Value As String)
            m_IPAddress = Value
        End Set
    End Property

    Public Property IPPort() As Integer
        Get
            Return m_IPPort
        End Get
        Set(ByVal Value As Integer)
            m_IPPort = Value
        End Set
    End Property

    Public ReadOnly Property TotalClientsConnected() As Integer
        Get
            Return TheClients.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the same list object the worker threads lock, not a copy.
    ''' </summary>
    Public ReadOnly Property TheClients() As List(Of clsTheClient)
        Get
            Return m_TheClients
        End Get
    End Property

    Public ReadOnly Property ServerStarted() As Boolean
        Get
            Return m_ServerStarted
        End Get
    End Property

    'this is the default
    Public Sub New()
        m_ServerStarted = False
    End Sub

    ''' <summary>
    ''' When no Address is given, the server binds to the local address that LocalIP picks.
    ''' </summary>
    Public Sub New(ByVal Port As Integer, Optional ByVal Address As String = Nothing)
        IPPort = Port
        If Address = Nothing Then
            IPAddress = LocalIP
        Else
            IPAddress = Address
        End If

        m_ServerStarted = False
    End Sub

    Public Event ClientConnected(ByVal ClientID As Integer)
    Public Event ClientDisconnected(ByVal ClientID As Integer)
    Public Event Notify(ByVal ClientID As Integer)

    Public Sub StartServer()
        Try
            Cnt = 0
            If Listener Is Nothing Then
                ' The listener is kept across StopServer, so IPAddress and IPPort are read only on
                ' the first start.
                Listener = New TcpListener(System.Net.Dns.GetHostEntry(IPAddress).AddressList(DorveZa.GetIPIndex(IPAddress)), IPPort)
            End If
            ' Started here so that a busy port reaches the caller; the server thread's Start then
            ' does nothing.
            Listener.Start()

            ServerThread = New Thread(AddressOf StartAcceptingClient)
            With ServerThread
                .Priority = ThreadPriority.Normal
                .Start()
            End With

            DisconnectionThread = New Thread(AddressOf CheckClientDisconnection)
            With DisconnectionThread
                .Priority = ThreadPriority.Normal
                .Start()
            End With

            m_ServerStarted = True
        Catch ex As Exception
            ' Any failure, such as a busy port, reaches the caller as an ApplicationException that
            ' carries only the original message.
            Throw New System.ApplicationException(ex.Message)
        End Try
    End Sub

    Public Sub StopServer()
        Try
            If Listener IsNot Nothing Then
                Listener.Stop()
                ServerThread.Abort()
                ServerThread = Nothing
                DisconnectionThread.Abort()
                DisconnectionThread = Nothing


                ' Clients are taken from the end of the list backwards; each one's socket is
                ' disconnected and closed and its notify thread aborted before the list is
                ' cleared.
                If TotalClientsConnected > 0 Then
                    'disconnect all client first
                    For i As Integer = (TotalClientsConnected - 1) To 0 Step -1
                        With TheClients(i)
                            .TcpClientInfo.Client.Disconnect(False)
                            .TcpClientInfo.Close()
                            .NotifyThread.Abort()
                            .NotifyThread = Nothing
                            .TcpClientInfo = Nothing
                        End With
                    Next

                    GC.Collect()
                End If

                TheClients.Clear()
                Cnt = 0
                m_ServerStarted = False
            End If
        Catch ex As Exception
            Throw New System.ApplicationException(ex.Message)
        End Try

    End Sub

    Public Sub SendMsg(ByVal ClientID As Integer, ByVal Msg As String)
        Dim bBuffer As Byte()
        Dim cIT As clsTheClient

        cIT = GetTheClientByID(ClientID)
        bBuffer = Text.Encoding.UTF8.GetBytes(Msg)
        ' For an ID not in the list, cIT is Nothing and this line raises NullReferenceException,
        ' whereas ReceiveMsg returns Nothing in that case.
        cIT.TcpClientInfo.GetStream.Write(bBuffer, 0, bBuffer.Length)
    End Sub

    Public Function ReceiveMsg(ByVal ClientID As Integer) As String
        Dim cIT As clsTheClient
        Dim ReadData As String = Nothing
        Dim bBuffer As New List(Of Byte)

        cIT = GetTheClientByID(ClientID)
        If cIT IsNot Nothing Then
            ' Reads, byte by byte, only what has already arrived, so message boundaries are not
            ' kept: the text may be part of one message or several joined.
            While cIT.TcpClientInfo.GetStream.DataAvailable
                bBuffer.Add(CByte(cIT.TcpClientInfo.GetStream.ReadByte))
            End While

            If bBuffer.Count > 0 Then
                ReadData = System.Text.Encoding.UTF8.GetString(bBuffer.ToArray, 0, bBuffer.Count)
            End If
        End If

        Return ReadData
    End Function

    Private Sub StartAcceptingClient()
        Try
            Dim objClient As TcpClient
            Dim cIT As clsTheClient

            Listener.Start()
            Do
                objClient = Listener.AcceptTcpClient()
                Cnt = Cnt + 1
                ' clsTheClient starts the notify thread in its constructor, so Notify can fire
                ' before the client is in the list and before ClientConnected is raised.
                cIT = New clsTheClient(Cnt, objClient, New Thread(AddressOf CheckIncomingMessage))
                SyncLock TheClients
                    TheClients.Add(cIT)
                End SyncLock
                RaiseEvent ClientConnected(Cnt)
            Loop
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on each client's own thread with that client passed in; Notify repeats without pause
    ''' while data stays unread, so the handler is expected to call ReceiveMsg for that ID.
    ''' </summary>
    Private Sub CheckIncomingMessage(ByVal oTheClient As clsTheClient)
        While True
            If oTheClient.TcpClientInfo.GetStream.DataAvailable Then
                RaiseEvent Notify(oTheClient.ClientID)
            Else
                Thread.Sleep(100)
            End If
        End While
    End Sub

    Private Sub CheckClientDisconnection()
        On Error Resume Next
        ' Resume Next can swallow the abort from StopServer (seen under Mono), so the loop also ends
        ' once this is no longer the DisconnectionThread.
        While DisconnectionThread Is Thread.CurrentThread
            SyncLock TheClients
                If TotalClientsConnected > 0 Then
                    For i As Integer = 0 To (TotalClientsConnected - 1)
                        ' Poll with a 10 microsecond timeout reports readable both when data is
                        ' waiting and when the peer has closed; requiring Available to be 0 keeps
                        ' only the closed case. For example, a client with 5 unread bytes gives
                        ' Available 5 and stays.
                        If TheClients(i).TcpClientInfo.Client.Poll(10, SelectMode.SelectRead) And TheClients(i).TcpClientInfo.Client.Available = 0 Then
                            Dim CID As Integer = TheClients(i).ClientID
                            TheClients(i).NotifyThread.Abort()
                            TheClients(i).NotifyThread = Nothing
                            TheClients(i).TcpClientInfo.Close()
                            TheClients(i).TcpClientInfo = Nothing
                            TheClients(i) = Nothing
                            TheClients.RemoveAt(i)
                            RaiseEvent ClientDisconnected(CID)
                            ' Only one client is removed per pass, so RemoveAt never shifts
                            ' indexes under a loop still running; any other closed clients are
                            ' found on later passes, 500 ms apart.
                            Exit For
                        End If
                    Next

                End If
            End SyncLock

            Thread.Sleep(500)
        End While

    End Sub

    Private Function GetTheClientByID(ByVal ClientID As Integer) As clsTheClient
        Dim cIT As clsTheClient = Nothing

        SyncLock TheClients
            For Each oItem As clsTheClient In TheClients
                If oItem.ClientID = ClientID Then
                    cIT = oItem
                    Exit For
                End If
            Next
        End SyncLock

        Return cIT
    End Function

End Class
