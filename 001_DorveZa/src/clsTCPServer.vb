' Runs a TCP server that serves one client at a time and is exposed to COM. StartServer turns
' IPAddress and IPPort into a listener and starts a background thread that accepts clients in a
' loop. Each accepted client becomes the one that SendMsg and ReceiveMsg use, and Connected is
' raised. When IsNotify is set, a second thread polls the stream and raises Notify while unread
' data is pending. StopServer closes the listener, which ends the blocking accept, and aborts both
' threads; IPAddress and IPPort must be set before StartServer.
Imports System.Xml.Serialization
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net

<ComClass(clsTCPServer.ClassId, clsTCPServer.InterfaceId, clsTCPServer.EventsId)> _
Public Class clsTCPServer
    ''' <summary>
    ''' Identifiers that the ComClass attribute uses for the COM class, its interface and its event
    ''' interface.
    ''' </summary>
    Public Const ClassId As String = "5a1f6889-65e5-4eac-9180-480e6bda2b8c"
    Public Const InterfaceId As String = "d121c5b4-8305-4edb-8eba-27aca7ddbcba"
    Public Const EventsId As String = "5c457ecb-3947-461c-a909-3c39fae3c14d"

    Private oClient As TcpClient
    Private oStream As NetworkStream
    Private Listener As TcpListener
    Private ServerThread As Thread
    Private NotifyThread As Thread

    Private m_IPAddress As String
    Private m_IPPort As String
    Private m_IsConnected As Boolean = False
    Private m_IsNotify As Boolean = False
    Private m_MaxBufferSize As Integer

    Public ReadOnly Property LocalIP() As String
        Get
            ' Takes the address at the index GetIPIndex chooses for the local host, which falls
            ' back to the first address when no dotted IPv4 address is found.
            Return System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(DorveZa.GetIPIndex).ToString()
        End Get
    End Property

    Public Property IPAddress() As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal value As String)
            m_IPAddress = value
        End Set
    End Property

    Public Property IPPort() As String
        Get
            Return m_IPPort
        End Get
        Set(ByVal value As String)
            m_IPPort = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property GetClient() As TcpClient
        Get
            Return oClient
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return m_IsConnected
        End Get
    End Property

    Public Property IsNotify() As Boolean
        Get
            Return m_IsNotify
        End Get
        Set(ByVal value As Boolean)
            m_IsNotify = value
            ' Turning notification off aborts a live notify thread at once, also while it sleeps.
            ' Turning it on only takes effect for the next client accepted.
            If value = False Then
                If NotifyThread IsNot Nothing Then
                    If NotifyThread.IsAlive Then NotifyThread.Abort()
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Property MaxBufferSize() As Integer
        Get
            Return m_MaxBufferSize
        End Get
        Set(ByVal value As Integer)
            m_MaxBufferSize = value
        End Set
    End Property

    Public Event Connected()
    Public Event Notify()

    Public Sub StartServer()
        If Listener Is Nothing Then
            ' The listener is built only while none exists, and StopServer does not clear it, so
            ' later changes to IPAddress or IPPort do not affect a restart; CInt throws when the
            ' port text is not numeric.
            Listener = New TcpListener(System.Net.Dns.GetHostEntry(IPAddress).AddressList(DorveZa.GetIPIndex(IPAddress)), CInt(IPPort))
        End If
        ' Started here so that a busy port reaches the caller; the server thread's Start then does
        ' nothing.
        Listener.Start()

        ServerThread = New Thread(AddressOf StartAcceptingClient)
        With ServerThread
            .Priority = ThreadPriority.Normal
            .Start()
        End With
    End Sub

    Public Sub StopServer()
        If Listener IsNot Nothing Then
            ' Closing the socket makes the AcceptTcpClient call blocked on the server thread
            ' throw, which the empty catch there swallows, ending the accept loop.
            Listener.Server.Close()
            Listener.Stop()

            If NotifyThread IsNot Nothing Then
                ' The client is disconnected here when a notify thread exists; otherwise it is
                ' closed below.
                oClient.Client.Disconnect(False)
                oClient.Close()
                NotifyThread.Abort()
                NotifyThread = Nothing
            End If

            ServerThread.Abort()
            ServerThread = Nothing
            m_IsConnected = False
            If oClient IsNot Nothing Then oClient.Close()
            oClient = Nothing
        End If
    End Sub

    Public Sub SendMsg(ByVal Msg As String)
        If oStream IsNot Nothing Then
            Dim buffer() As Byte
            buffer = System.Text.Encoding.UTF8.GetBytes(Msg)
            oStream.Write(buffer, 0, buffer.Length)
        End If
    End Sub

    ''' <summary>
    ''' Drains only the bytes already received, so the result may hold part of one message or
    ''' several joined together; Nothing is returned when there is no stream or nothing is pending.
    ''' </summary>
    Public Function ReceiveMsg() As String
        Dim ReadData As String = Nothing
        Dim bBuffer As New List(Of Byte)

        If oStream IsNot Nothing Then
            While oStream.DataAvailable
                bBuffer.Add(CByte(oStream.ReadByte))
            End While

            If bBuffer.Count > 0 Then
                ReadData = System.Text.Encoding.UTF8.GetString(bBuffer.ToArray, 0, bBuffer.Count)
            End If
        End If

        Return ReadData
    End Function

    Private Sub StartAcceptingClient()
        Try
            Listener.Start()

            Do
                ' Each accepted client replaces oClient and oStream, so only the latest connection
                ' is served; the previous one is closed.
                Dim NewClient As TcpClient = Listener.AcceptTcpClient()
                If oClient IsNot Nothing Then oClient.Close()
                oClient = NewClient
                oStream = oClient.GetStream()
                m_IsConnected = True
                ' Connected, like Notify, is raised on a worker thread, not on the thread that
                ' called StartServer.
                RaiseEvent Connected()

                'kill the previous thread
                If NotifyThread IsNot Nothing Then
                    NotifyThread.Abort()
                End If

                If IsNotify = True Then
                    NotifyThread = New Thread(AddressOf CheckIncomingMessage)
                    NotifyThread.Priority = ThreadPriority.Normal
                    NotifyThread.Start()
                End If
            Loop
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' While data stays unread, Notify is raised again on every pass with no pause, so the handler
    ''' is expected to call ReceiveMsg to drain the stream; the 100 ms sleep happens only when the
    ''' stream is empty.
    ''' </summary>
    Private Sub CheckIncomingMessage()
        While True
            If oStream.DataAvailable Then
                RaiseEvent Notify()
            Else
                Thread.Sleep(100)
            End If
        End While
    End Sub

End Class
